-- Extra rows (load after seed.sql): sale 4101 to CITY MEDICALS (KOCHI, RAVI KUMAR) on 12 February 2025,
-- 10 x PARACETAMOL 500 TAB at 20 = 200; and the open company file listed as another year (multi-year reports).
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('4101', '2025-02-12 00:00:00', 301, 201, 200, 200, 200, 0, 2, 'SALE', '', 4101, 4101, 1, 0, 0, 0, 0, 0, 0, 0, '2025-03-12 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('4101', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO companylist (companyno, datafile) VALUES ('4101', 'pms17');
