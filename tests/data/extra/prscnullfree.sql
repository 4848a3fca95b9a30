-- An August purchase from GAMMA HEALTH: 10 free on its first line, no free quantity entered (Null, not 0) on its second.
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type], proddis, exciseamt) VALUES
 ('31', '2024-08-02 00:00:00', 'GH/7', '2024-08-01 00:00:00', 103, 2000, 2000, 2000, 0, 2, 1, 2, 0, 0, 0, 0, 0, 0, 'PUR', 0, 0);
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('31', 1, 'P1A', 40, 10, 0, 15, 15, 25, 20, 20, 20, 600, 0, '0', 0, 'MAIN'),
 ('31', 2, 'A2A', 35, NULL, 0, 40, 40, 60, 50, 50, 50, 1400, 0, '0', 0, 'MAIN');
