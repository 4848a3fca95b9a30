-- R5 extra rows (after seed.sql): replacement in 5001 (LIFE CARE PHARMACY, 10 x COUGH SYRUP at 36 = 360, expiry)
-- and replacement out 5001 (LIFE CARE PHARMACY, 10 x VITAMIN C TAB at 24 = 240), both in May-June 2024.
INSERT INTO replacein (creditno, creditdate, pcode, amount, gross, lessdiscount, noofitem, printcopy, prodtax, refno, remarks, roundedoff, rploutno) VALUES
 ('5001', '2024-05-25 00:00:00', 302, 360, 360, 0, 1, 0, 0, 'RI-5001', 'EXPIRY', 0, '5001');
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, quantityfree, rate1, amount, mrp, discount, discountper, taxamount, taxtype, godownname, [status]) VALUES
 ('5001', 3, 'C3A', 10, 0, 36, 360, 45, 0, 0, 0, '', 'MAIN', 'E');
INSERT INTO replaceout (invno, invdate, pcode, total, gross, cashdiscount, frieght, noitem, printcopy, prodwisediscount, prodwisetax, remarks, roundedoff) VALUES
 ('5001', '2024-06-08 00:00:00', 302, 240, 240, 0, 0, 1, 0, 0, 0, 'AGAINST RI-5001', 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, freequantity, quantityfree, rate, rate1, amount, mrp, discount, discountper, tax, taxper, repqty, godownname) VALUES
 ('5001', 4, 'V4A', 10, 0, 0, 24, 24, 240, 30, 0, 0, 0, '0', '0', 'MAIN');
