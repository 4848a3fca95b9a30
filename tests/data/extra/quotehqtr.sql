-- Extra rows (load after seed.sql): HQtr 3 ST. MARY'S (area CENTRAL) with its party ST. MARY'S PHARMACY, who pays
-- 500 in cash on 12 August 2024 (receipt 3301, collected by RAVI KUMAR); and the open company file listed as another year (multi-year reports).
INSERT INTO district (districtno, districtname, areano) VALUES (3, 'ST. MARY''S', 1);
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, address1, statecode, [state]) VALUES
 (3301, 'ST. MARY''S PHARMACY', 1, 3, 'KOCHI', 'CHURCH ROAD', 1, 'KERALA');
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('3301', '2024-08-12 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '3301', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('3301', '2024-08-12 00:00:00', 3301, 'Cr', 500, 0, 500, 0, 1), ('3301', '2024-08-12 00:00:00', 401, 'Dr', 0, 500, 0, 0, 2);
INSERT INTO companylist (companyno, datafile) VALUES ('3001', 'pms17');
