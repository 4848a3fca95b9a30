-- A transport named with an apostrophe (after seed.sql): sale bill 8101 (CITY MEDICALS, 2024-06-21, 500) carried by O'BRIEN ROADWAYS.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate, transport) VALUES
 ('8101', '2024-06-21 00:00:00', 301, 201, 500, 500, 500, 0, 2, 'SALE', '', 8101, 8101, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-21 00:00:00', 'O''BRIEN ROADWAYS');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('8101', 1, 'P1A', 25, 0, 0, 20, 500, 500, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
