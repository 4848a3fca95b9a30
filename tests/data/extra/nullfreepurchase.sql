-- A July purchase of VITAMIN C TAB into MAIN with no free quantity entered (Null, not 0).
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('9', '2024-07-02 00:00:00', 'BP/90', '2024-07-01 00:00:00', 102, 900, 900, 900, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('9', 4, 'V4A', 50, NULL, 0, 18, 18, 30, 24, 24, 24, 900, 0, '0', 0, 'MAIN');
