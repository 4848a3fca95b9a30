-- Extra rows (after seed.sql; ids from 36000): godown 36001 BRANCH with transfer 36001 of
-- 20 PARACETAMOL from MAIN on 2024-06-22 (and 36002 of 5 back on 2024-07-06); product 36001
-- SURGICAL GLOVES (group PHYSICAL,
-- GAMMA HEALTH, opening 50 in MAIN) sold on bill 36001 (LIFE CARE PHARMACY, 2024-06-25):
-- 10 at 30 = 300 with 2 replaced; replace-out bill R36001 (CITY MEDICALS, 2024-06-26): 3
-- PARACETAMOL = 60; master ledger 36001 over CITY MEDICALS and LIFE CARE PHARMACY.
INSERT INTO godown (godownno, godownname) VALUES (36001, 'BRANCH');
INSERT INTO stocktransfer (transferno, sdate, fromgno, togno, pno1, batchno, quantity) VALUES
 (36001, '2024-06-22 00:00:00', 'MAIN', 'BRANCH', 1, 'P1A', 20),
 (36002, '2024-07-06 00:00:00', 'BRANCH', 'MAIN', 1, 'P1A', 5);
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight) VALUES
 (36001, 'P36001', 'SURGICAL GLOVES', 103, 'PHYSICAL', 1, 100, 40, 20, 'BOX', 'S36001', 0.5);
INSERT INTO stock (pno1, batchno, mrp, purchaserate, salerate, traderate, netrate, instrate, expdate, entdate) VALUES
 (36001, 'SG1', 40, 20, 30, 30, 30, 30, '2026-03-31 00:00:00', '2024-04-01 00:00:00');
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, freequantity, mrp, purchaserate, godownname) VALUES
 (36001, 'SG1', 50, 0, 0, 40, 20, 'MAIN');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('36001', '2024-06-25 00:00:00', 302, 201, 300, 300, 300, 0, 2, 'SALE', '', 36001, 36001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-25 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('36001', 36001, 'SG1', 10, 0, 2, 30, 300, 300, 30, 40, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO replaceout (invno, invdate, pcode, gross, total, noitem, printcopy, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff) VALUES
 ('R36001', '2024-06-26 00:00:00', 301, 60, 60, 1, 0, 0, 0, 0, 0, 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, freequantity, rate, amount, godownname) VALUES
 ('R36001', 1, 'P1A', 3, 0, 20, 60, 'MAIN');
-- SURGICAL GLOVES in MAIN from July: surplus U36001 +5 (07-01), shortage H36001 -4 (07-02), replace-in
-- I36001 +2 (07-03, CITY MEDICALS), packing slip K36001 -6 (07-04, CITY MEDICALS), and processing
-- GLOVE KIT (07-05) that takes 3 of them and gives 5 PARACETAMOL (MAIN).
INSERT INTO surplus (invno, invdate, pcode) VALUES ('U36001', '2024-07-01 00:00:00', NULL);
INSERT INTO surplusdetail (invno, pno1, batchno, quantity, freequantity, rate, godownname) VALUES ('U36001', 36001, 'SG1', 5, 0, 20, 'MAIN');
INSERT INTO shortage (invno, invdate, pcode) VALUES ('H36001', '2024-07-02 00:00:00', NULL);
INSERT INTO shortagedetail (invno, pno1, batchno, quantity, freequantity, rate, godownname) VALUES ('H36001', 36001, 'SG1', 4, 0, 20, 'MAIN');
INSERT INTO replacein (creditno, creditdate, pcode) VALUES ('I36001', '2024-07-03 00:00:00', 301);
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, quantityfree, rate1, amount, godownname, [status]) VALUES ('I36001', 36001, 'SG1', 2, 0, 30, 60, 'MAIN', 'F');
INSERT INTO pack (invno, invdate, pcode, [convert]) VALUES ('K36001', '2024-07-04 00:00:00', 301, 0);
INSERT INTO packdetail (invno, pno1, batchno, quantity, freequantity, repqty, convqty, rate, godownname) VALUES ('K36001', 36001, 'SG1', 6, 0, 0, 0, 30, 'MAIN');
INSERT INTO processing (processingname, dateofprocessing) VALUES ('GLOVE KIT', '2024-07-05 00:00:00');
INSERT INTO processingindetail (processingname, inpno1, inpno1qty, batchno, godownname) VALUES ('GLOVE KIT', 36001, 3, 'SG1', 'MAIN');
INSERT INTO processingoutdetail (processingname, outpno1, outpno1qty, batchno, godownname) VALUES ('GLOVE KIT', 1, 5, 'P1A', 'MAIN');
INSERT INTO mledger (pcode, sno) VALUES (301, '36001'), (302, '36001');
-- This year's own file listed as a company file (companysub, code 36001, file pms17) and as a year (companylist).
INSERT INTO companysub (cname, dbname, sno) VALUES ('EVNEVEX TEST DISTRIBUTORS', 'pms17', '36001');
INSERT INTO companylist (companyno, datafile) VALUES ('36001', 'pms17');
-- Bill series 1 (sale bills numbered 1...).
INSERT INTO billseries (billtype, serialno, seriesname, seriessize) VALUES ('SALE', 36001, '1', '4');
-- GST 12% (CGST 6% + SGST 6%, tax accounts 36101 and 36102) on product 36002 GLUCOSE POWDER (HSN 1702,
-- batch GP1 at purchase rate 20): bought on purchase 36002 (GAMMA HEALTH, 2024-06-24) 40 at 22 = 880 + 105.60
-- tax, sold on bill 36002 (COUNTER SALE, a cash party of BENGALURU, KARNATAKA, 2024-06-27) 10 at 30 = 300 + 36 tax.
INSERT INTO [state] (stateno, statename) VALUES (36001, 'KARNATAKA');
INSERT INTO area (areano, areaname, stateno) VALUES (36001, 'WEST', 36001);
INSERT INTO district (districtno, districtname, areano) VALUES (36001, 'BENGALURU', 36001);
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES
 (36101, 'CGST 6%', 20, 1, 'KOCHI', 1, 'KERALA'), (36102, 'SGST 6%', 20, 1, 'KOCHI', 1, 'KERALA'),
 (36002, 'COUNTER SALE', 16, 36001, 'BENGALURU', 36001, 'KARNATAKA');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (36101, 2), (36102, 0);
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, taxsur, taxonrate, taxonfree, calculateon, lessperonamt, schemewisetaxplan) VALUES
 ('GST 12%', 36101, 6, 1, 1, 0, 1, 0, '2', 0, '0'), ('GST 12%', 36102, 6, 2, 1, 0, 1, 0, '2', 0, '0');
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight, prodpack) VALUES
 (36002, 'P36002', 'GLUCOSE POWDER', 103, 'POWDERS', 1, 500, 40, 20, 'JAR', 'S36002', 0.5, '1702');
INSERT INTO stock (pno1, batchno, mrp, purchaserate, salerate, traderate, netrate, instrate, expdate, entdate) VALUES
 (36002, 'GP1', 40, 20, 30, 30, 30, 30, '2026-03-31 00:00:00', '2024-04-01 00:00:00');
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('36002', '2024-06-24 00:00:00', 'GH/36002', '2024-06-23 00:00:00', 103, 880, 985.60, 985.60, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, orgmrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('36002', 36002, 'GP1', 40, 0, 0, 22, 22, 40, 40, 30, 30, 30, 880, 105.60, 'GST 12%', 0, 'MAIN');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('36002', '2024-06-27 00:00:00', 36002, 201, 336, 300, 336, 336, 1, 'SALE', '', 36002, 36002, 1, 0, 36, 0, 0, 0, 0, 0, '2024-06-27 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, orgrate, amount, netamount, netrate, mrp, orgmrp, discount, discountper, disfornet, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('36002', 36002, 'GP1', 10, 0, 0, 30, 30, 300, 300, 30, 40, 40, 0, 0, 0, 36, 'GST 12%', 'MAIN', 201, 1);
