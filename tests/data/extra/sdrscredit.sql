-- Extra rows for the SD-RS month report with credit (load after seed.sql): in May 2024 LIFE CARE PHARMACY has
-- sale 1002 (1680), transfer out 6202 by RAVI KUMAR on 16 May (30 x COUGH SYRUP at 36 = 1080) and credit note 2
-- (100); its credit note 1 (180) is of June.
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6202', '2024-05-16 00:00:00', 302, 201, 1080, 1080, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6202', 3, 'C3A', 30, 0, 0, 36, 1080, 1080, 0, 'MAIN', 201);
INSERT INTO credit (creditno, creditdate, pcode, salespersonno, amount, gross, paid, noofitem, postinginaccount, printcopy, remarks, cashdiscountamt, freight, lessdiscount, roundedoff) VALUES
 ('2', '2024-05-25 00:00:00', 302, 201, 100, 100, 0, 1, -1, 0, 'DAMAGE', 0, 0, 0, 0);
