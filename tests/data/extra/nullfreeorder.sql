-- Purchase order 5003 to GAMMA HEALTH (2024-07-20): 50 ANTACID GEL at 40 = 2000, no free quantity entered (Null, not 0);
-- purchase 33 from GAMMA HEALTH (2024-08-02): 40 ANTACID GEL at 40 = 1600, no free quantity entered either.
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy, narration) VALUES
 ('5003', '2024-07-20 00:00:00', 103, 0, 2000, 2000, 1, 0, 'JULY ORDER');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES ('5003', 5, 'G5A', 50, NULL, 40, 2000, 80);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('33', '2024-08-02 00:00:00', 'GH/9', '2024-08-01 00:00:00', 103, 1600, 1600, 1600, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('33', 5, 'G5A', 40, NULL, 0, 40, 40, 80, 64, 64, 64, 1600, 0, '0', 0, 'MAIN');
