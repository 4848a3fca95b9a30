-- Extra rows (after seed.sql): the open year's file listed as a company file; a GST tax account (5001, accounttype 20)
-- whose tax plan GST12 has two lines, 12 % posted to 5001 and a 1 % cess whose account was never set; and purchase
-- 5001 from GAMMA HEALTH (2024-07-05): 40 ANTACID GEL at 50 = 2000 taxed GST12.
INSERT INTO companysub (cname, dbname, sno) VALUES ('EVNEVEX TEST DISTRIBUTORS', 'pms17', '5001');
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES (5001, 'GST 12% INPUT', 20, 1, 'KOCHI', 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, afterbefore, taxonrate, taxonfree, calculateon, taxsur, orderby, lessperonamt) VALUES
 ('GST12', 5001, 12, 0, 1, 0, '1', 1, 1, 0), ('GST12', NULL, 1, 0, 1, 0, '1', 1, 2, 0);
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (5001, 1);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, cashdiscountamount, frieght, roundedoff, otheradj, exciseamt, kotamt, proddis, salespersonno, printcopy, [type]) VALUES
 ('5001', '2024-07-05 00:00:00', 'GH/5001', '2024-07-04 00:00:00', 103, 2000, 2260, 2260, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, orgmrp, salerate, traderate, netrate, total, tax, taxper, discountper, discountamount, excise, cstsuffered, excisecstamt, godownname) VALUES
 ('5001', 5, 'G5A', 40, 0, 0, 50, 50, 80, 0, 64, 64, 64, 2000, 260, 'GST12', 0, 0, 0, '0', 0, 'MAIN');
