-- Extra rows for the HQR/Party detail test (after seed.sql): transfer out 29001 to LIFE CARE
-- PHARMACY (KOCHI) on 22 June 2024, 10 x COUGH SYRUP (BETA PHARMA) at 36 = 360.
INSERT INTO transferout (invno, invdate, pcode, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy) VALUES
 ('29001', '2024-06-22 00:00:00', 302, 360, 360, 1, 0, 0, 0, 0, 0, 0, 0);
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, rate, amount, netamount, discount, godownname) VALUES
 ('29001', 3, 'C3A', 10, 0, 36, 360, 360, 0, 'MAIN');
