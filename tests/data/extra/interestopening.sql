-- Interest rows (after seed.sql): party 2101 OB MEDICOS charged 18%. Its opening balance OB1 (1000, dated
-- 2024-03-01, due 2024-04-01) is unpaid. Its bill 2101 (1000, due 2024-07-01) is paid 200 on 2024-08-01 (31 days
-- late) and 300 on 2024-10-01 (61 days after that); the 500 left runs 181 days to 2025-03-31, 273 days in all.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state], interestrate) VALUES
 (2101, 'OB MEDICOS', 1, 1, 1, 'KOCHI', 'BROADWAY', 1, 'KERALA', 18);
INSERT INTO openingbalance (no1, [date], duedate, dramount, cramount, paid, pcode, [type]) VALUES
 ('OB1', '2024-03-01 00:00:00', '2024-04-01 00:00:00', 1000, 0, 0, 2101, 'Dr');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2101', '2024-06-01 00:00:00', 2101, 201, 1000, 1000, 1000, 500, 2, 'SALE', '', 2101, 2101, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2101', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('2101', '2024-08-01 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '2101', 1, 0, 'RECEIPT'),
 ('2102', '2024-10-01 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '2102', 1, 0, 'RECEIPT');
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES
 ('2101', '2101', 200, 'Distribution', 15, 1),
 ('2102', '2101', 300, 'Distribution', 15, 2);
