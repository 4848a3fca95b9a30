-- Shared test seed for EvneVex (load after src/schema.sql). Dates are text 'yyyy-MM-dd HH:mm:ss'.
-- Seeded: financial year 2024-04-01..2025-03-31 (company); states 1 KERALA, 2 TAMIL NADU; areas 1 CENTRAL,
-- 2 SOUTH; HQs (district) 1 KOCHI, 2 MADURAI; party: makers 101 ALPHA LABS, 102 BETA PHARMA, 103 GAMMA HEALTH
-- (accounttype 2), salesmen 201 RAVI KUMAR (HQ KOCHI), 202 SUNIL DAS (HQ MADURAI) (accounttype 30),
-- customers 301 CITY MEDICALS, 302 LIFE CARE PHARMACY (KOCHI, RAVI), 303 NEW HEALTH STORES,
-- 304 SUN AGENCIES (MADURAI, SUNIL) (accounttype 1), 401 CASH (16), 402 STATE BANK (17);
-- products 1-5 with one batch each (stock, opening 100 in godown MAIN); purchases 1 and 2;
-- sale bills 1001-1005 (May-June 2024); credit note 1 and a bill return on 1004; receipts 1 (cash) and 2
-- (cheque) adjusted against 1001 and 1003; order 1; scheme on product 1.
INSERT INTO company (name, prefix, yearfrom, yearto, companyinfo) VALUES
 ('EVNEVEX TEST DISTRIBUTORS', 'EVX', '2024-04-01 00:00:00', '2025-03-31 00:00:00', 'EVNEVEX TEST DISTRIBUTORS');
INSERT INTO [state] (stateno, statename) VALUES (1, 'KERALA'), (2, 'TAMIL NADU');
INSERT INTO area (areano, areaname, stateno) VALUES (1, 'CENTRAL', 1), (2, 'SOUTH', 2);
INSERT INTO district (districtno, districtname, areano) VALUES (1, 'KOCHI', 1), (2, 'MADURAI', 2);
INSERT INTO groupaccount (groupaccno, groupname) VALUES (1, 'SUNDRY DEBTORS'), (2, 'SUNDRY CREDITORS'),
 (16, 'CASH IN HAND'), (17, 'BANK ACCOUNTS'), (30, 'SALESMAN');
INSERT INTO msr (msrno, msrname, pcode) VALUES (1, 'RAVI KUMAR', 201), (2, 'SUNIL DAS', 202);
INSERT INTO godown (godownno, godownname) VALUES (1, 'MAIN');
INSERT INTO purchasetype (sno, purchasetype) VALUES ('1', 'LOCAL');
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (101, 'ALPHA LABS', 2, 1, NULL, 'KOCHI', 'INDUSTRIAL AREA', 'ALPHA', 1, 'KERALA', NULL, '0484-100101'),
 (102, 'BETA PHARMA', 2, 2, NULL, 'MADURAI', 'SIPCOT', 'BETA', 2, 'TAMIL NADU', NULL, '0452-100102'),
 (103, 'GAMMA HEALTH', 2, 1, NULL, 'KOCHI', 'KAKKANAD', 'GAMMA', 1, 'KERALA', NULL, '0484-100103'),
 (201, 'RAVI KUMAR', 30, 1, 1, 'KOCHI', NULL, NULL, 1, 'KERALA', NULL, '9400000201'),
 (202, 'SUNIL DAS', 30, 2, 2, 'MADURAI', NULL, NULL, 2, 'TAMIL NADU', NULL, '9400000202'),
 (301, 'CITY MEDICALS', 1, 1, 1, 'KOCHI', 'MG ROAD', NULL, 1, 'KERALA', NULL, '0484-200301'),
 (302, 'LIFE CARE PHARMACY', 1, 1, 1, 'KOCHI', 'MARINE DRIVE', NULL, 1, 'KERALA', NULL, '0484-200302'),
 (303, 'NEW HEALTH STORES', 1, 2, 2, 'MADURAI', 'TOWN HALL ROAD', NULL, 2, 'TAMIL NADU', NULL, '0452-200303'),
 (304, 'SUN AGENCIES', 1, 2, 2, 'MADURAI', 'WEST MASI STREET', NULL, 2, 'TAMIL NADU', NULL, '0452-200304'),
 (401, 'CASH', 16, 1, NULL, 'KOCHI', NULL, NULL, 1, 'KERALA', NULL, NULL),
 (402, 'STATE BANK', 17, 1, NULL, 'KOCHI', NULL, NULL, 1, 'KERALA', NULL, NULL);
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight) VALUES
 (1, 'P001', 'PARACETAMOL 500 TAB', 101, 'TABLETS', 10, 10, 25, 100, 'STRIP', 'S001', 0.1),
 (2, 'P002', 'AMOXYCILLIN 250 CAP', 101, 'CAPSULES', 10, 10, 60, 100, 'STRIP', 'S002', 0.1),
 (3, 'P003', 'COUGH SYRUP 100ML', 102, 'SYRUPS', 1, 100, 45, 50, 'BOTTLE', 'S003', 0.15),
 (4, 'P004', 'VITAMIN C TAB', 102, 'TABLETS', 10, 15, 30, 100, 'STRIP', 'S004', 0.1),
 (5, 'P005', 'ANTACID GEL 200ML', 103, 'SYRUPS', 1, 200, 80, 40, 'BOTTLE', 'S005', 0.25);
INSERT INTO [group] (gno, groupname) VALUES (1, 'TABLETS'), (2, 'CAPSULES'), (3, 'SYRUPS');
INSERT INTO prodlevel1 (sno, sname) VALUES ('1', 'PHARMA');
INSERT INTO prodlevel2 (sno, sname, level1no) VALUES ('1', 'GENERAL', 1);
INSERT INTO prodlevel3 (sno, sname, level2no) VALUES ('1', 'ETHICAL', 1);
INSERT INTO prodlevel4 (sno, sname, level3no) VALUES ('1', 'LABEL A', 1);
INSERT INTO levelproducts (levelno, pno1) VALUES (1, 1), (1, 2), (1, 3), (1, 4), (1, 5);
INSERT INTO stock (pno1, batchno, mrp, purchaserate, salerate, traderate, netrate, instrate, expdate, entdate) VALUES
 (1, 'P1A', 25, 15, 20, 20, 20, 20, '2026-03-31 00:00:00', '2024-04-01 00:00:00'),
 (2, 'A2A', 60, 40, 50, 50, 50, 50, '2026-03-31 00:00:00', '2024-04-01 00:00:00'),
 (3, 'C3A', 45, 28, 36, 36, 36, 36, '2026-03-31 00:00:00', '2024-04-01 00:00:00'),
 (4, 'V4A', 30, 18, 24, 24, 24, 24, '2026-03-31 00:00:00', '2024-04-01 00:00:00'),
 (5, 'G5A', 80, 50, 64, 64, 64, 64, '2026-03-31 00:00:00', '2024-04-01 00:00:00');
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, freequantity, mrp, purchaserate, godownname) VALUES
 (1, 'P1A', 100, 0, 0, 25, 15, 'MAIN'), (2, 'A2A', 100, 0, 0, 60, 40, 'MAIN'), (3, 'C3A', 100, 0, 0, 45, 28, 'MAIN'),
 (4, 'V4A', 100, 0, 0, 30, 18, 'MAIN'), (5, 'G5A', 100, 0, 0, 80, 50, 'MAIN');
-- Purchases: 1 = 3000 + 4000 = 7000 (ALPHA LABS), 2 = 4200 + 1800 = 6000 (BETA PHARMA).
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('1', '2024-05-02 00:00:00', 'AL/101', '2024-05-01 00:00:00', 101, 7000, 7000, 7000, 0, 2, 1, 2, 0, 0, 0, 0, 0, 0, 'PUR'),
 ('2', '2024-06-03 00:00:00', 'BP/55', '2024-06-01 00:00:00', 102, 6000, 6000, 6000, 0, 2, 1, 2, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('1', 1, 'P1A', 200, 0, 0, 15, 15, 25, 20, 20, 20, 3000, 0, '0', 0, 'MAIN'),
 ('1', 2, 'A2A', 100, 0, 0, 40, 40, 60, 50, 50, 50, 4000, 0, '0', 0, 'MAIN'),
 ('2', 3, 'C3A', 150, 0, 0, 28, 28, 45, 36, 36, 36, 4200, 0, '0', 0, 'MAIN'),
 ('2', 4, 'V4A', 100, 0, 0, 18, 18, 30, 24, 24, 24, 1800, 0, '0', 0, 'MAIN');
-- Sales (gross = amount = total = sum of lines): 1001 = 2000, 1002 = 1680, 1003 = 1400, 1004 = 1860, 1005 = 2500.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1001', '2024-05-06 00:00:00', 301, 201, 2000, 2000, 2000, 1000, 2, 'SALE', '', 1001, 1, 2, 0, 0, 0, 0, 0, 0, 0, '2024-06-05 00:00:00'),
 ('1002', '2024-05-15 00:00:00', 302, 201, 1680, 1680, 1680, 0, 2, 'SALE', '', 1002, 2, 2, 0, 0, 0, 0, 0, 0, 0, '2024-06-14 00:00:00'),
 ('1003', '2024-05-20 00:00:00', 303, 202, 1400, 1400, 1400, 1400, 2, 'SALE', '', 1003, 3, 2, 0, 0, 0, 0, 0, 0, 0, '2024-06-19 00:00:00'),
 ('1004', '2024-06-05 00:00:00', 304, 202, 1860, 1860, 1860, 0, 2, 'SALE', '', 1004, 4, 2, 0, 0, 0, 0, 0, 0, 0, '2024-07-05 00:00:00'),
 ('1005', '2024-06-18 00:00:00', 301, 201, 2500, 2500, 2500, 0, 2, 'SALE', '', 1005, 5, 2, 0, 0, 0, 0, 0, 0, 0, '2024-07-18 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1001', 1, 'P1A', 50, 5, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('1001', 2, 'A2A', 20, 0, 0, 50, 1000, 1000, 50, 60, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('1002', 3, 'C3A', 30, 0, 0, 36, 1080, 1080, 36, 45, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('1002', 4, 'V4A', 25, 0, 0, 24, 600, 600, 24, 30, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('1003', 1, 'P1A', 40, 0, 0, 20, 800, 800, 20, 25, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('1003', 4, 'V4A', 25, 0, 0, 24, 600, 600, 24, 30, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('1004', 5, 'G5A', 15, 0, 0, 64, 960, 960, 64, 80, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('1004', 3, 'C3A', 25, 0, 0, 36, 900, 900, 36, 45, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('1005', 2, 'A2A', 30, 2, 0, 50, 1500, 1500, 50, 60, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('1005', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
-- Credit note 1 (sale return, LIFE CARE PHARMACY): 5 x COUGH SYRUP at 36 = 180.
INSERT INTO credit (creditno, creditdate, pcode, salespersonno, amount, gross, paid, noofitem, postinginaccount, printcopy, remarks, cashdiscountamt, freight, lessdiscount, roundedoff) VALUES
 ('1', '2024-06-12 00:00:00', 302, 201, 180, 180, 0, 1, -1, 0, 'EXPIRY RETURN', 0, 0, 0, 0);
INSERT INTO creditdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, salespersonno, [status], autoinc) VALUES
 ('1', 3, 'C3A', 5, 0, 36, 36, 180, 45, 45, 0, 0, 0, '', 'MAIN', 201, 'F', 1);
-- Bill return on sale 1004 (SUN AGENCIES): 2 x ANTACID GEL at 64 = 128.
INSERT INTO salesreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, discount, discountper, taxamount, taxtype, godownname, salesmanno, [status], expdate) VALUES
 ('1004', 5, 'G5A', 2, 0, 64, 64, 128, 80, 0, 0, 0, '', 'MAIN', 202, 'F', '2026-03-31 00:00:00');
-- Receipts: 1 = cash 1000 from CITY MEDICALS against 1001; 2 = cheque 1400 from NEW HEALTH STORES against 1003.
INSERT INTO [money] (mno, mdate, mop, mopno, mopbank, moppay, mopdate, cleardate, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('1', '2024-06-10 00:00:00', 'C', NULL, NULL, NULL, NULL, NULL, 'CASH RECEIVED', 201, 201, '1', 1, 0, 'RECEIPT'),
 ('2', '2024-06-20 00:00:00', 'H', 123456, 'SBI KOCHI', 'NEW HEALTH STORES', '2024-06-20 00:00:00', '2024-06-22 00:00:00', 'CHEQUE RECEIVED', 202, 202, '2', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('1', '2024-06-10 00:00:00', 301, 'Cr', 1000, 0, 1000, 0, 1),
 ('1', '2024-06-10 00:00:00', 401, 'Dr', 0, 1000, 0, 0, 2),
 ('2', '2024-06-20 00:00:00', 303, 'Cr', 1400, 0, 1400, 0, 1),
 ('2', '2024-06-20 00:00:00', 402, 'Dr', 0, 1400, 0, 0, 2);
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES
 ('1', '1001', 1000, 'Distribution', 15, 1),
 ('2', '1003', 1400, 'Distribution', 15, 1);
-- Order 1 (CITY MEDICALS, RAVI KUMAR): 100 x PARACETAMOL at 20 + 10 x AMOXYCILLIN at 50 = 2500.
INSERT INTO orderin (sno, [date], pcode, salespersonno, refno, validdate, gross, total, noofitem, otheradj, printcopy, narration) VALUES
 ('1', '2024-05-03 00:00:00', 301, 201, 'ORD-1', '2024-05-31 00:00:00', 2500, 2500, 2, 0, 0, 'MONTHLY ORDER');
INSERT INTO orderindetail (sno, pno1, quantity, free, rate, amount, mrp) VALUES
 ('1', 1, 100, 0, 20, 2000, 25), ('1', 2, 10, 0, 50, 500, 60);
-- Scheme: PARACETAMOL 500 TAB, 10 + 1 free, May-June 2024, all parties.
INSERT INTO scheme (pnoon, pnofrom, [from], [to], pcode, scheme1, scheme2) VALUES
 (1, 1, '2024-05-01 00:00:00', '2024-06-30 00:00:00', 0, 10, 1);
