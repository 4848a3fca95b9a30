-- SalesmanAndCollectionSheetTests: bill collections (BillAdjustment) for the bill collection detail report: 1000 cash against
-- 1001 (RAVI KUMAR, KOCHI) and 1400 by cheque against 1003 (SUNIL DAS, MADURAI).
INSERT INTO billadjustment (sno, sdate, pcode, salespersonno, districtno, collectedby, mop, total, discount, gross, chqamt, billseries, [type]) VALUES
 ('1001', '2024-06-10 00:00:00', 301, 201, 1, 201, 'C', 2000, 0, 1000, 0, '', 45001),
 ('1003', '2024-06-20 00:00:00', 303, 202, 2, 202, 'H', 1400, 0, 1400, 1400, '', 45002);
-- Bill series 1 (the seed's bills 1001-1005 are numbered in it).
INSERT INTO billseries (billtype, serialno, seriesname, seriessize) VALUES ('SALE', 45001, '1', '4');
-- A salesman in service (status 'Continue': the road challan lists only those), MOHAN LAL (KOCHI), with load
-- 45001 of 1 July 2024 (30 PARACETAMOL at 20 issued) settled by his bill 45001 of 2 July to LIFE CARE PHARMACY:
-- 10 PARACETAMOL at 20 = 200.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, statecode, [state], status) VALUES
 (45001, 'MOHAN LAL', 30, 1, NULL, 'KOCHI', 1, 'KERALA', 'Continue');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('45001', '2024-07-02 00:00:00', 302, 45001, 200, 200, 200, 0, 2, 'SALE', '', 45001, 45001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-08-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('45001', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 45001, 1);
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy, narration) VALUES
 ('45001', '2024-07-01 00:00:00', 0, 45001, 600, 600, 1, 0, 'LOAD 45001');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES ('45001', 1, 'P1A', 30, 0, 20, 600, 25);
INSERT INTO companyorderbilldetails (sno, invno, [type]) VALUES ('45001', '45001', 'SALE');
