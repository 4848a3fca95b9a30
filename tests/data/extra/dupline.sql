-- Extra rows for the duplicate-line tests (after seed.sql): sale 35001 to NEW HEALTH STORES (SUNIL DAS)
-- on 20 June 2024 with two identical lines, each 10 x PARACETAMOL 500 TAB at 20 = 200, so 400 in all; and
-- one bill series, which the salesman/level entries list and require.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('35001', '2024-06-20 00:00:00', 303, 202, 400, 400, 400, 0, 2, 'SALE', '', 35001, 35001, 2, 0, 0, 0, 0, 0, 0, 0, '2024-07-20 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('35001', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 202, 1),
 ('35001', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 202, 1);
INSERT INTO billseries (seriesname, billtype, serialno, seriessize) VALUES ('GENERAL', 'SALE', 35001, '6');
