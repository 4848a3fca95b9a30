-- Extra rows (load after seed.sql): sale 4201 to CITY MEDICALS on 10 May 2023, the year before the seeded one,
-- 10 x PARACETAMOL 500 TAB at 20 = 200.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('4201', '2023-05-10 00:00:00', 301, 201, 200, 200, 200, 0, 2, 'SALE', '', 4201, 4201, 1, 0, 0, 0, 0, 0, 0, 0, '2023-06-09 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('4201', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
