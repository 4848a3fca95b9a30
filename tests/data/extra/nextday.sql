-- Extra rows (load after seed.sql): party EARLY MEDICALS (KOCHI) with one sale, 1007 of 2 April 2024 (the day after the
-- year start): 20 x COUGH SYRUP at 35, 700.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state]) VALUES
 (305, 'EARLY MEDICALS', 1, 1, 1, 'KOCHI', 'MG ROAD', 1, 'KERALA');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1007', '2024-04-02 00:00:00', 305, 201, 700, 700, 700, 0, 2, 'SALE', '', 1007, 7, 1, 0, 0, 0, 0, 0, 0, 0, '2024-05-02 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type], discountrs, disfornet) VALUES
 ('1007', 3, 'C3A', 20, 0, 0, 35, 700, 700, 35, 45, 0, 0, 0, '0', 'MAIN', 201, 1, 0, 0);
