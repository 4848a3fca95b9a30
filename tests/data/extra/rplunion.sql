-- Equal rows from the two members of a UNION (after seed.sql), May 2025: debit note 4501 returns 5 COUGH SYRUP
-- (expired) to BETA PHARMA, purchase 4501 and transfer-in TI4501 each replace 2 of them (4 in all); replacement
-- in 4502 (LIFE CARE PHARMACY) holds two identical lines of 5 COUGH SYRUP at 36 = 180, and 4503 one more: 540 in all.
INSERT INTO debit (creditno, creditdate, pcode, amount, gross, noofitem, postinginaccount, printcopy, remarks, lessdiscount, otheradj, roundedoff) VALUES
 ('4501', '2025-05-10 00:00:00', 102, 140, 140, 1, -1, 0, 'RETURN TO SUPPLIER', 0, 0, 0);
INSERT INTO debitdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, [status], autoinc) VALUES
 ('4501', 3, 'C3A', 5, 0, 28, 28, 140, 45, 45, 0, 0, 0, '', 'MAIN', 'F', 1);
INSERT INTO purchase (sno, sdate, pcode, total) VALUES ('4501', '2025-05-12 00:00:00', 102, 0);
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, godownname) VALUES ('4501', 3, 'C3A', 0, 0, 2, 28, 'MAIN');
INSERT INTO transferin (sno, sdate, pcode, total) VALUES ('TI4501', '2025-05-14 00:00:00', 102, 0);
INSERT INTO transferindetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, discountamount, godownname) VALUES ('TI4501', 3, 'C3A', 0, 0, 2, 28, 0, 'MAIN');
INSERT INTO replacein (creditno, creditdate, pcode, amount, gross, lessdiscount, noofitem, printcopy, prodtax, refno, remarks, roundedoff, rploutno) VALUES
 ('4502', '2025-05-20 00:00:00', 302, 360, 360, 0, 2, 0, 0, 'RI-4502', 'EXPIRY', 0, ''),
 ('4503', '2025-05-22 00:00:00', 302, 180, 180, 0, 1, 0, 0, 'RI-4503', 'EXPIRY', 0, '');
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, quantityfree, rate1, amount, mrp, discount, discountper, taxamount, taxtype, godownname, [status]) VALUES
 ('4502', 3, 'C3A', 5, 0, 36, 180, 45, 0, 0, 0, '', 'MAIN', 'E'),
 ('4502', 3, 'C3A', 5, 0, 36, 180, 45, 0, 0, 0, '', 'MAIN', 'E'),
 ('4503', 3, 'C3A', 5, 0, 36, 180, 45, 0, 0, 0, '', 'MAIN', 'E');
