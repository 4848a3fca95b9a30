-- Label wise sale of both invoice types: sale bill 8301 (CITY MEDICALS, 2024-06-26) holds the same line twice,
-- 10 x PARACETAMOL (batch P1A) at 20 = 200 each, so the bill lists two equal lines.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('8301', '2024-06-26 00:00:00', 301, 201, 400, 400, 400, 0, 2, 'SALE', '', 8301, 8301, 2, 0, 0, 0, 0, 0, 0, 0, '2024-07-26 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('8301', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('8301', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
