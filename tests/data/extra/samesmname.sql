-- A second salesman named SUNIL DAS (203) and his sale 1006 to SUN AGENCIES (MADURAI) on 2024-06-05,
-- the day of SUNIL DAS's (202) bill 1004: 5 ANTACID GEL (GAMMA HEALTH) at 64 = 320.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (203, 'SUNIL DAS', 30, 2, 2, 'MADURAI', NULL, NULL, 2, 'TAMIL NADU', NULL, '9400000203');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1006', '2024-06-05 00:00:00', 304, 203, 320, 320, 320, 0, 2, 'SALE', '', 1006, 6, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-05 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1006', 5, 'G5A', 5, 0, 0, 64, 320, 320, 64, 80, 0, 0, 0, '0', 'MAIN', 203, 1);
