-- Two products with CS points (10 to a case): 6 POINT TAB A (2 points a case) and 7 POINT TAB B (3 points a
-- case), both ALPHA LABS. Bill 6001 (2024-07-01, CITY MEDICALS): 20 A and 30 B = 4 + 9 points; bill 6002
-- (2024-07-02, LIFE CARE PHARMACY): 50 B = 15 points.
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, cspoint) VALUES
 (6, 'P006', 'POINT TAB A', 101, 'TABLETS', 10, 10, 20, 10, 'STRIP', 2),
 (7, 'P007', 'POINT TAB B', 101, 'TABLETS', 10, 10, 20, 10, 'STRIP', 3);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('6001', '2024-07-01 00:00:00', 301, 201, 800, 800, 800, 0, 2, 'SALE', '', 6001, 6001, 2, 0, 0, 0, 0, 0, 0, 0, '2024-07-31 00:00:00'),
 ('6002', '2024-07-02 00:00:00', 302, 201, 800, 800, 800, 0, 2, 'SALE', '', 6002, 6002, 1, 0, 0, 0, 0, 0, 0, 0, '2024-08-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('6001', 6, 'A6', 20, 0, 0, 16, 320, 320, 16, 20, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('6001', 7, 'B7', 30, 0, 0, 16, 480, 480, 16, 20, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('6002', 7, 'B7', 50, 0, 0, 16, 800, 800, 16, 20, 0, 0, 0, '0', 'MAIN', 201, 1);
