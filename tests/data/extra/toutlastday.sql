-- Extra rows (load after seed.sql): transfer out 6301 to CITY MEDICALS by RAVI KUMAR on 31 March 2025, the
-- last day of the year, 10 + 3 free x PARACETAMOL 500 TAB at 20 = 200.
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6301', '2025-03-31 00:00:00', 301, 201, 200, 200, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6301', 1, 'P1A', 10, 3, 0, 20, 200, 200, 0, 'MAIN', 201);
