-- Extra rows for the root coverage test (after seed.sql): customer 305 FAR MEDICALS has no HQ (district 0), and
-- transfer out 6301 to it on 25 May 2024, 10 x PARACETAMOL (ALPHA LABS) at 20 = 200.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, statecode, [state]) VALUES
 (305, 'FAR MEDICALS', 1, 0, 1, 'ALUVA', 1, 'KERALA');
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6301', '2024-05-25 00:00:00', 305, 201, 200, 200, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6301', 1, 'P1A', 10, 0, 0, 20, 200, 200, 0, 'MAIN', 201);
