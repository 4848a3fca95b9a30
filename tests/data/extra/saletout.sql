-- Extra rows for the salesman / company / product report of sale and transfer (load after seed.sql): transfer out
-- 6201 to LIFE CARE PHARMACY by RAVI KUMAR on 16 May 2024, 30 x COUGH SYRUP at 36 = 1080, the same line as his
-- sale 1002.
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6201', '2024-05-16 00:00:00', 302, 201, 1080, 1080, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6201', 3, 'C3A', 30, 0, 0, 36, 1080, 1080, 0, 'MAIN', 201);
