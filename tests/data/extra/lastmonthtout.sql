-- Extra rows for the outlet tracker (load after seed.sql): transfer out 6301 to CITY MEDICALS by RAVI KUMAR on
-- 8 May 2024, 100 x PARACETAMOL at 20 = 2000, the same as his sale 1001 of that month.
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6301', '2024-05-08 00:00:00', 301, 201, 2000, 2000, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6301', 1, 'P1A', 100, 0, 0, 20, 2000, 2000, 0, 'MAIN', 201);
