-- Breakage comparison of one maker: credit note 8101 (CITY MEDICALS, 2024-06-16) takes back as breakage ('B')
-- 2 x PARACETAMOL (ALPHA LABS) at 20 = 40 and 6 x COUGH SYRUP (BETA PHARMA) at 36 = 216;
-- breakage 8101 (2024-04-20, before May) writes off 2 + 1 free VITAMIN C at 24 = 48.
INSERT INTO credit (creditno, creditdate, pcode, salespersonno, amount, gross, paid, noofitem, postinginaccount, printcopy, remarks, cashdiscountamt, freight, lessdiscount, roundedoff) VALUES
 ('8101', '2024-06-16 00:00:00', 301, 201, 256, 256, 0, 2, -1, 0, 'DAMAGED STOCK', 0, 0, 0, 0);
INSERT INTO creditdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, salespersonno, [status], autoinc) VALUES
 ('8101', 1, 'P1A', 2, 0, 20, 20, 40, 25, 25, 0, 0, 0, '', 'MAIN', 201, 'B', 1),
 ('8101', 3, 'C3A', 6, 0, 36, 36, 216, 45, 45, 0, 0, 0, '', 'MAIN', 201, 'B', 2);
INSERT INTO breakage (invno, invdate, pcode, gross, noitem, printcopy) VALUES ('8101', '2024-04-20 00:00:00', 0, 48, 1, 0);
INSERT INTO breakagedetail (invno, pno1, batchno, quantity, freequantity, rate, repqty, godownname) VALUES ('8101', 4, 'V4A', 2, 1, 24, 0, 'MAIN');
