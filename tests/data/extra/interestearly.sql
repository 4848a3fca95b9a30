-- Interest rows (after seed.sql): party 2201 EARLY MEDICOS charged 18%. Its bill 2201 (1000, due 2024-07-01) is paid
-- 400 on 2024-06-15, before the due date; the 600 left runs 273 days past due to 2025-03-31.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state], interestrate) VALUES
 (2201, 'EARLY MEDICOS', 1, 1, 1, 'KOCHI', 'MG ROAD', 1, 'KERALA', 18);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2201', '2024-06-01 00:00:00', 2201, 201, 1000, 1000, 1000, 400, 2, 'SALE', '', 2201, 2201, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2201', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('2201', '2024-06-15 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '2201', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('2201', '2024-06-15 00:00:00', 2201, 'Cr', 400, 0, 400, 0, 2201);
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES ('2201', '2201', 400, 'Distribution', 15, 1);
