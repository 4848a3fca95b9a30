-- Extra rows (load after seed.sql): transfer-in TI4301 on 20 May 2024 with the same line as purchase 1 of that
-- month, 200 x PARACETAMOL 500 TAB at 15 = 3000.
INSERT INTO transferin (sno, sdate, pcode, total) VALUES ('TI4301', '2024-05-20 00:00:00', 101, 3000);
INSERT INTO transferindetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, discountamount, godownname) VALUES
 ('TI4301', 1, 'P1A', 200, 0, 0, 15, 0, 'MAIN');
