-- Extra rows (load after seed.sql): sale 1006 to LIFE CARE PHARMACY (KOCHI) on 25 May 2024 with the same
-- lines as its sale 1002 of 15 May (30 x COUGH SYRUP at 36, 25 x V4A at 24: 1680), and an other discount
-- of 50 on its first line.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1006', '2024-05-25 00:00:00', 302, 201, 1680, 1680, 1680, 0, 2, 'SALE', '', 1006, 6, 2, 0, 0, 0, 0, 0, 0, 0, '2024-06-24 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type], discountrs, disfornet) VALUES
 ('1006', 3, 'C3A', 30, 0, 0, 36, 1080, 1080, 36, 45, 0, 0, 0, '0', 'MAIN', 201, 1, 50, 0),
 ('1006', 4, 'V4A', 25, 0, 0, 24, 600, 600, 24, 30, 0, 0, 0, '0', 'MAIN', 201, 1, NULL, NULL);
