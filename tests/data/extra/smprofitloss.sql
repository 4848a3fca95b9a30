-- Extra rows for the salesman-wise net sale tests (after seed.sql), in July 2024 where the seed has no sale:
-- bill 37001 (CITY MEDICALS, RAVI KUMAR): 10 x PARACETAMOL 500 TAB at net rate 25 against the stock's 20 (profit 50
-- on 250) and 10 x VITAMIN C TAB at net rate 20 against the stock's 24 (loss 40 on 200);
-- bill 37002 (NEW HEALTH STORES, SUNIL DAS): free goods only, 5 x COUGH SYRUP 100ML and 5 x ANTACID GEL 200ML at rate 0.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('37001', '2024-07-10 00:00:00', 301, 201, 450, 450, 450, 0, 2, 'SALE', '', 37001, 37001, 2, 0, 0, 0, 0, 0, 0, 0, '2024-08-09 00:00:00'),
 ('37002', '2024-07-12 00:00:00', 303, 202, 0, 0, 0, 0, 2, 'SALE', '', 37002, 37002, 2, 0, 0, 0, 0, 0, 0, 0, '2024-08-11 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('37001', 1, 'P1A', 10, 0, 0, 25, 250, 250, 25, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('37001', 4, 'V4A', 10, 0, 0, 20, 200, 200, 20, 30, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('37002', 3, 'C3A', 0, 5, 0, 0, 0, 0, 36, 45, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('37002', 5, 'G5A', 0, 5, 0, 0, 0, 0, 64, 80, 0, 0, 0, '0', 'MAIN', 202, 1);
