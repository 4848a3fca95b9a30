-- Extra rows for the daily salesman bill range test (after seed.sql): RAVI KUMAR's bills 5001, 5003 and 5004 to
-- CITY MEDICALS on 15 July 2024, each 10 PARACETAMOL 500 TAB at 20 = 200; 5002 is not his.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('5001', '2024-07-15 00:00:00', 301, 201, 200, 200, 200, 0, 2, 'SALE', '', 5001, 5001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-08-14 00:00:00'),
 ('5003', '2024-07-15 00:00:00', 301, 201, 200, 200, 200, 0, 2, 'SALE', '', 5003, 5003, 1, 0, 0, 0, 0, 0, 0, 0, '2024-08-14 00:00:00'),
 ('5004', '2024-07-15 00:00:00', 301, 201, 200, 200, 200, 0, 2, 'SALE', '', 5004, 5004, 1, 0, 0, 0, 0, 0, 0, 0, '2024-08-14 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('5001', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('5003', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('5004', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
