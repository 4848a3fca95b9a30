-- A tax ledger as in taxledger.sql, its plan GST12 with the CGST 6% row alone, and a purchase line of 50 ANTACID GEL at 50
-- entered with no free quantity and no discount % (Null, not 0).
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2020, 'CGST 6%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, applicablefor, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, schemewisetaxplan) VALUES
 ('GST12', 2020, 6, 1, 0, 0, '', 1, 0, 0, 0, '0');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (2020, 1);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('2002', '2024-08-01 00:00:00', 'GH/2002', '2024-08-01 00:00:00', 103, 2800, 2800, 2800, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, orgmrp, salerate, traderate, netrate, total, tax, taxper, discountamount, discountper, excise, cstsuffered, godownname) VALUES
 ('2002', 5, 'G5A', 50, NULL, 0, 50, 50, 80, 0, 64, 64, 64, 2500, 300, 'GST12', 0, NULL, 0, 0, 'MAIN');
INSERT INTO groupaccount (groupaccno, groupname) VALUES (20, 'DUTIES & TAXES');
