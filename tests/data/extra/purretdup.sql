-- Extra rows for the equal return line tests (after seed.sql): purchase 4101 from BETA PHARMA (12 April 2025)
-- has two identical purchase return lines, each 2 COUGH SYRUP 100ML expired (F) at 28 = 56 with tax 5, so
-- 4 bottles, 112 and tax 10 in all.
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('4101', '2025-04-12 00:00:00', 'BP/77', '2025-04-10 00:00:00', 102, 1400, 1400, 1400, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, discount, discountper, taxamount, taxtype, godownname, [status]) VALUES
 ('4101', 3, 'C3A', 2, 0, 28, 28, 56, 45, 0, 0, 5, '', 'MAIN', 'F'),
 ('4101', 3, 'C3A', 2, 0, 28, 28, 56, 45, 0, 0, 5, '', 'MAIN', 'F');
