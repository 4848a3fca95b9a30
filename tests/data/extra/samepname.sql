-- Extra rows (load after seed.sql): a second CITY MEDICALS (305, MADURAI) and its sale 1007 on 10 May 2024,
-- 10 x VITAMIN C TAB (BETA PHARMA) at 24 = 240.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (305, 'CITY MEDICALS', 1, 2, 2, 'MADURAI', 'EAST GATE', NULL, 2, 'TAMIL NADU', NULL, '0452-200305');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1007', '2024-05-10 00:00:00', 305, 202, 240, 240, 240, 0, 2, 'SALE', '', 1007, 7, 1, 0, 0, 0, 0, 0, 0, 0, '2024-06-09 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1007', 4, 'V4A', 10, 0, 0, 24, 240, 240, 24, 30, 0, 0, 0, '0', 'MAIN', 202, 1);
