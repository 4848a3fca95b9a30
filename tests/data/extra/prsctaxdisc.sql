-- VAT 5% (tax plan V5, account VAT 5% A/C) on an August purchase from GAMMA HEALTH: 10% discount on its first
-- line, none entered (Null) on its second; neither line has excise entered (Null), as in the seed.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city) VALUES (901, 'VAT 5% A/C', 20, 1, 'KOCHI');
INSERT INTO taxplan (taxname, account, percent, taxonrate, taxonfree, afterbefore, taxsur, calculateon, orderby, schemewisetaxplan) VALUES
 ('V5', 901, 5, 1, 0, 1, 1, '2', 1, '0');
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type], proddis, exciseamt) VALUES
 ('32', '2024-08-02 00:00:00', 'GH/8', '2024-08-01 00:00:00', 103, 2000, 2000, 2000, 0, 2, 1, 2, 0, 0, 0, 0, 0, 0, 'PUR', 0, 0);
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountper, discountamount, godownname) VALUES
 ('32', 1, 'P1A', 100, 0, 0, 10, 10, 25, 20, 20, 20, 1000, 45, 'V5', 10, 100, 'MAIN'),
 ('32', 2, 'A2A', 100, 0, 0, 10, 10, 60, 50, 50, 50, 1000, 50, 'V5', NULL, 0, 'MAIN');
