-- Extra rows (load after seed.sql): sale 1008 to NEW HEALTH STORES (MADURAI) on 1 July 2024, 10 x ANTACID GEL
-- (GAMMA HEALTH) at 64 with no discount recorded (NULL).
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('1008', '2024-07-01 00:00:00', 303, 202, 640, 640, 640, 0, 2, 'SALE', '', 1008, 8, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-31 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1008', 5, 'G5A', 10, 0, 0, 64, 640, 640, 64, 80, NULL, 0, 0, '0', 'MAIN', 202, 1);
