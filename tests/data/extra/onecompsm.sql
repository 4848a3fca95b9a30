-- Extra rows for the daily sales tracker (load after seed.sql): salesman 203 ANIL MENON sells one company only,
-- BETA PHARMA: bill 1006 to CITY MEDICALS (KOCHI) on 6 May 2024, 10 x COUGH SYRUP at 36 = 360.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (203, 'ANIL MENON', 30, 1, NULL, 'KOCHI', NULL, NULL, 1, 'KERALA', NULL, '9400000203');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1006', '2024-05-06 00:00:00', 301, 203, 360, 360, 360, 0, 2, 'SALE', '', 1006, 6, 1, 0, 0, 0, 0, 0, 0, 0, '2024-06-05 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1006', 3, 'C3A', 10, 0, 0, 36, 360, 360, 36, 45, 0, 0, 0, '0', 'MAIN', 203, 1);
