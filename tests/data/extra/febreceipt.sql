-- Extra rows (load after seed.sql): receipt 3101 = cash 300 from CITY MEDICALS (KOCHI) on 14 February 2025,
-- collected by RAVI KUMAR; receipt 3102 = cash 200 from SUN AGENCIES (MADURAI) on 15 July 2024, collected by
-- SUNIL DAS; and the open company file listed as another year (multi-year reports).
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('3101', '2025-02-14 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '3101', 1, 0, 'RECEIPT'),
 ('3102', '2024-07-15 00:00:00', 'C', 'CASH RECEIVED', 202, 202, '3102', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('3101', '2025-02-14 00:00:00', 301, 'Cr', 300, 0, 300, 0, 1), ('3101', '2025-02-14 00:00:00', 401, 'Dr', 0, 300, 0, 0, 2),
 ('3102', '2024-07-15 00:00:00', 304, 'Cr', 200, 0, 200, 0, 1), ('3102', '2024-07-15 00:00:00', 401, 'Dr', 0, 200, 0, 0, 2);
INSERT INTO companylist (companyno, datafile) VALUES ('3001', 'pms17');
