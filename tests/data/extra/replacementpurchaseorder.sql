-- Extra rows (after seed.sql): replacement in 5001 (LIFE CARE PHARMACY, 10 x COUGH SYRUP at 36 = 360, expiry)
-- and replacement out 5001 (LIFE CARE PHARMACY, 10 x VITAMIN C TAB at 24 = 240), both in May-June 2024.
INSERT INTO replacein (creditno, creditdate, pcode, amount, gross, lessdiscount, noofitem, printcopy, prodtax, refno, remarks, roundedoff, rploutno) VALUES
 ('5001', '2024-05-25 00:00:00', 302, 360, 360, 0, 1, 0, 0, 'RI-5001', 'EXPIRY', 0, '5001');
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, quantityfree, rate1, amount, mrp, discount, discountper, taxamount, taxtype, godownname, [status]) VALUES
 ('5001', 3, 'C3A', 10, 0, 36, 360, 45, 0, 0, 0, '', 'MAIN', 'E');
INSERT INTO replaceout (invno, invdate, pcode, total, gross, cashdiscount, frieght, noitem, printcopy, prodwisediscount, prodwisetax, remarks, roundedoff) VALUES
 ('5001', '2024-06-08 00:00:00', 302, 240, 240, 0, 0, 1, 0, 0, 0, 'AGAINST RI-5001', 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, freequantity, quantityfree, rate, rate1, amount, mrp, discount, discountper, tax, taxper, repqty, godownname) VALUES
 ('5001', 4, 'V4A', 10, 0, 0, 24, 24, 240, 30, 0, 0, 0, '0', '0', 'MAIN');
-- Purchase orders to makers: 5001 to ALPHA LABS (300 + 10 free PARACETAMOL at 15 = 4500, 50 AMOXYCILLIN at 40 = 2000),
-- 5002 to BETA PHARMA (100 COUGH SYRUP at 28 = 2800).
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy, narration) VALUES
 ('5001', '2024-04-25 00:00:00', 101, 0, 6500, 6500, 2, 0, 'APRIL ORDER'),
 ('5002', '2024-05-20 00:00:00', 102, 0, 2800, 2800, 1, 0, 'MAY ORDER');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('5001', 1, '', 300, 10, 15, 4500, 25), ('5001', 2, '', 50, 0, 40, 2000, 60), ('5002', 3, '', 100, 0, 28, 2800, 45);
-- This year's own file listed as a company file, for the multi-company purchase registers.
INSERT INTO companysub (cname, dbname, sno) VALUES ('EVNEVEX TEST DISTRIBUTORS', 'pms17', '5001');
-- A GST tax account (5001, accounttype 20) with its tax plan GST12 (12 % on the rate) and purchase 5001 from
-- GAMMA HEALTH (2024-07-05): 40 ANTACID GEL at 50 = 2000 taxed GST12, 240 tax.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES (5001, 'GST 12% INPUT', 20, 1, 'KOCHI', 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, afterbefore, taxonrate, taxonfree, calculateon, taxsur, orderby, lessperonamt) VALUES ('GST12', 5001, 12, 0, 1, 0, '1', 1, 1, 0);
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (5001, 1);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, cashdiscountamount, frieght, roundedoff, otheradj, exciseamt, kotamt, proddis, salespersonno, printcopy, [type]) VALUES
 ('5001', '2024-07-05 00:00:00', 'GH/5001', '2024-07-04 00:00:00', 103, 2000, 2240, 2240, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, orgmrp, salerate, traderate, netrate, total, tax, taxper, discountper, discountamount, excise, cstsuffered, excisecstamt, godownname) VALUES
 ('5001', 5, 'G5A', 40, 0, 0, 50, 50, 80, 0, 64, 64, 64, 2000, 240, 'GST12', 0, 0, 0, '0', 0, 'MAIN');
