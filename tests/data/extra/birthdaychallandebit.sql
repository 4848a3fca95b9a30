-- Extra rows for the multi-year, birth day, challan, debit note and processing reports (ids from 4000). The company list names this year's own file as a second year, for the multi-year reports.
INSERT INTO companylist (companyno, datafile) VALUES ('4001', 'pms17');
-- Birth day of CITY MEDICALS' owner on 3 April, an important day of SUN AGENCIES on 20 April and of LIFE CARE PHARMACY on 15 May.
INSERT INTO partydetail (pcode, dob, impdate) VALUES (301, '1980-04-03 00:00:00', NULL), (304, NULL, '2015-04-20 00:00:00'), (302, NULL, '2019-05-15 00:00:00');
-- A salesman in service (status Continue), with a load (company order) and a sale in April 2025, after the seeded year.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, statecode, [state], status) VALUES
 (4001, 'ANIL MENON', 30, 1, NULL, 'KOCHI', 1, 'KERALA', 'Continue');
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy) VALUES ('4001', '2025-04-05 00:00:00', 301, 4001, 1600, 1600, 2, 0);
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('4001', 1, 'P1A', 60, 0, 20, 1200, 25), ('4001', 3, 'C3A', 10, 0, 40, 400, 45);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('4001', '2025-04-10 00:00:00', 301, 4001, 800, 800, 800, 0, 2, 'SALE', '', 4001, 4001, 1, 0, 0, 0, 0, 0, 0, 0, '2025-05-10 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('4001', 1, 'P1A', 40, 2, 0, 20, 800, 800, 20, 25, 0, 0, 0, '0', 'MAIN', 4001, 1);
-- Debit note 4001 (return to BETA PHARMA, April 2025): 5 COUGH SYRUP expired (F), 3 VITAMIN C broken (B), 2 VITAMIN C price difference (P).
INSERT INTO debit (creditno, creditdate, pcode, amount, gross, noofitem, postinginaccount, printcopy, remarks, lessdiscount, otheradj, roundedoff) VALUES
 ('4001', '2025-04-15 00:00:00', 102, 230, 230, 3, -1, 0, 'RETURN TO SUPPLIER', 0, 0, 0);
INSERT INTO debitdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, [status], autoinc) VALUES
 ('4001', 3, 'C3A', 5, 0, 28, 28, 140, 45, 45, 0, 0, 0, '', 'MAIN', 'F', 1),
 ('4001', 4, 'V4A', 3, 0, 18, 18, 54, 30, 30, 0, 0, 0, '', 'MAIN', 'B', 2),
 ('4001', 4, 'V4A', 2, 0, 18, 18, 36, 30, 30, 0, 0, 0, '', 'MAIN', 'P', 3);
-- Production 4001 under plan PLAN-4001 (April 2025): 10 COUGH SYRUP in, 20 ANTACID GEL out.
INSERT INTO batchtable (batchtablename) VALUES ('PLAN-4001');
INSERT INTO processing (processingname, dateofprocessing, batchno, planforprocessing, mfgdate, expdate, qcqty, rejqty, naration) VALUES
 ('PRC-4001', '2025-04-08 00:00:00', 'B4001', 'PLAN-4001', '2025-04-08 00:00:00', '2027-03-31 00:00:00', 20, 0, 'TEST BATCH');
INSERT INTO processingindetail (processingname, batchno, inpno1, inpno1qty, rate, godownname) VALUES ('PRC-4001', 'C3A', 3, 10, 28, 'MAIN');
INSERT INTO processingoutdetail (processingname, batchno, outpno1, outpno1qty, rate, godownname) VALUES ('PRC-4001', 'B4001', 5, 20, 50, 'MAIN');
