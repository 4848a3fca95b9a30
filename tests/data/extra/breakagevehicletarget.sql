-- Extra rows (after seed.sql): credit note 8001 (CITY MEDICALS, 2024-06-15) taking back damaged stock:
-- 4 x COUGH SYRUP at 36 = 144 as breakage ('B') and 3 x VITAMIN C at 24 = 72 as expiry ('E');
-- one other company file (CompanySub 8001) offered by the multi-company stock report.
-- sale bills 8001 and 8003 (CITY MEDICALS) carried by KL-07-AB-1234 and 8002 (SUN AGENCIES) by TN-59-CD-5678 in late June 2024;
-- monthly targets 8001 (May: 100 + 100 at 25) and 8002 (June: 150 at 40) of RAVI KUMAR, and 8003 (June) of SUNIL DAS.
-- journal voucher J8001 (2024-06-25, type JOURNAL): 150 discount allowed to CITY MEDICALS (Cr) against CASH (Dr).
INSERT INTO credit (creditno, creditdate, pcode, salespersonno, amount, gross, paid, noofitem, postinginaccount, printcopy, remarks, cashdiscountamt, freight, lessdiscount, roundedoff) VALUES
 ('8001', '2024-06-15 00:00:00', 301, 201, 216, 216, 0, 2, -1, 0, 'DAMAGED STOCK', 0, 0, 0, 0);
INSERT INTO creditdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, salespersonno, [status], autoinc) VALUES
 ('8001', 3, 'C3A', 4, 0, 36, 36, 144, 45, 45, 0, 0, 0, '', 'MAIN', 201, 'B', 1),
 ('8001', 4, 'V4A', 3, 0, 24, 24, 72, 30, 30, 0, 0, 0, '', 'MAIN', 201, 'E', 2);
INSERT INTO companysub (cname, dbname, sno) VALUES ('EVNEVEX BRANCH', 'pms18', '8001');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate, transport) VALUES
 ('8001', '2024-06-20 00:00:00', 301, 201, 600, 600, 600, 0, 2, 'SALE', '', 8001, 8001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-20 00:00:00', 'KL-07-AB-1234'),
 ('8002', '2024-06-22 00:00:00', 304, 202, 360, 360, 360, 0, 2, 'SALE', '', 8002, 8002, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-22 00:00:00', 'TN-59-CD-5678'),
 ('8003', '2024-06-24 00:00:00', 301, 201, 400, 400, 400, 0, 2, 'SALE', '', 8003, 8003, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-24 00:00:00', 'KL-07-AB-1234');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('8001', 4, 'V4A', 25, 0, 0, 24, 600, 600, 24, 30, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('8002', 3, 'C3A', 10, 0, 0, 36, 360, 360, 36, 45, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('8003', 1, 'P1A', 20, 0, 0, 20, 400, 400, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO target (targetno, salesmanno, msrno, districtno, targetdate, targetmonth, amount) VALUES
 (8001, 201, 1, 1, '2024-05-01 00:00:00', '2024-05-01 00:00:00', 5000),
 (8002, 201, 1, 1, '2024-06-01 00:00:00', '2024-06-01 00:00:00', 6000),
 (8003, 202, 2, 2, '2024-06-01 00:00:00', '2024-06-01 00:00:00', 4000);
INSERT INTO targetdetail (targetno, quantity, rate) VALUES (8001, 100, 25), (8001, 100, 25), (8002, 150, 40), (8003, 100, 40);
INSERT INTO vchtype (vchname, [type], entype) VALUES ('JOURNAL', 1, 1);
INSERT INTO mjournal (mno, mdate, narration, printcopy, salespersonno, [type]) VALUES ('J8001', '2024-06-25 00:00:00', 'DISCOUNT ALLOWED', 0, 201, 'JOURNAL');
INSERT INTO mjournaldetail (mno, mdate, pcode, acctype, cramount, dramount, paid, autoinc, [type]) VALUES
 ('J8001', '2024-06-25 00:00:00', 301, 'Cr', 150, 0, 0, 1, 'JOURNAL'),
 ('J8001', '2024-06-25 00:00:00', 401, 'Dr', 0, 150, 0, 2, 'JOURNAL');
-- A GST tax account (8001, accounttype 20) with its tax plan GST12 (12 % on the rate, gsttype 1) and purchase 8001
-- from GAMMA HEALTH (2024-07-10): 40 ANTACID GEL at 50 = 2000 taxed GST12; the scratch table temp holds the
-- product's tax plan (dlong1 = pno1, dstring1 = tax name) as the report expects.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES (8001, 'GST 12% INPUT', 20, 1, 'KOCHI', 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, afterbefore, taxonrate, taxonfree, calculateon, taxsur, orderby, lessperonamt) VALUES ('GST12', 8001, 12, 0, 1, 0, '1', 1, 1, 0);
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (8001, 1);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, cashdiscountamount, frieght, roundedoff, otheradj, exciseamt, kotamt, proddis, salespersonno, printcopy, [type]) VALUES
 ('8001', '2024-07-10 00:00:00', 'GH/8001', '2024-07-08 00:00:00', 103, 2000, 2240, 2240, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, orgmrp, salerate, traderate, netrate, total, tax, taxper, discountper, discountamount, excise, cstsuffered, excisecstamt, godownname) VALUES
 ('8001', 5, 'G5A', 40, 0, 0, 50, 50, 80, 0, 64, 64, 64, 2000, 240, 'GST12', 0, 0, 0, '0', 0, 'MAIN');
INSERT INTO [temp] (dlong1, dstring1) VALUES (5, 'GST12');
