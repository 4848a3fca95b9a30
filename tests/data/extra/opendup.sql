-- Opening rows (after seed.sql): party 2201 TWIN MEDICALS has an opening sale balance OPS1 of 500 and, before the
-- year, sale 2201 of 500 on 2024-03-15: two equal amounts, so its opening at 1 April 2024 is 1000.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state]) VALUES
 (2201, 'TWIN MEDICALS', 1, 1, 1, 'KOCHI', 'BROADWAY', 1, 'KERALA');
INSERT INTO openingbalance (no1, [date], duedate, dramount, cramount, paid, pcode, [type]) VALUES
 ('OPS1', '2024-03-01 00:00:00', '2024-04-01 00:00:00', 500, 0, 0, 2201, 'Distribution');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2201', '2024-03-15 00:00:00', 2201, 201, 500, 500, 500, 0, 2, 'SALE', '', 2201, 2201, 1, 0, 0, 0, 0, 0, 0, 0, '2024-04-15 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2201', 1, 'P1A', 25, 0, 0, 20, 500, 500, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
