-- GP detail union (after seed.sql): order 2100 (LIFE CARE PHARMACY, 30 PARACETAMOL 500 TAB) quoted as Q2100,
-- billed by sale 2100 (10, lrno Q2100) and packed by pack 2100 (20, lrno Q2100): one product in both lists.
INSERT INTO orderin (sno, [date], pcode, salespersonno, refno, validdate, gross, total, noofitem, otheradj, printcopy, narration) VALUES
 ('2100', '2024-08-01 00:00:00', 302, 201, 'ORD-2100', '2024-08-31 00:00:00', 600, 600, 1, 0, 0, 'AUGUST ORDER');
INSERT INTO orderindetail (sno, pno1, quantity, free, rate, amount, mrp) VALUES ('2100', 1, 30, 0, 20, 600, 25);
INSERT INTO quotation (invno, invdate, orderno, pcode, gross, printcopy) VALUES ('Q2100', '2024-08-02 00:00:00', '2100', 302, 600, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate, lrno) VALUES
 ('2100', '2024-08-05 00:00:00', 302, 201, 200, 200, 200, 0, 2, 'SALE', '', 2100, 2100, 1, 0, 0, 0, 0, 0, 0, 0, '2024-09-04 00:00:00', 'Q2100');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2100', 1, 'P1A', 10, 0, 0, 20, 200, 200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO pack (invno, invdate, pcode, lrno, autoinc, csno, gross, noitem, printcopy, [type]) VALUES
 ('2100', '2024-08-06 00:00:00', 302, 'Q2100', 2100, 2100, 400, 1, 0, 1);
INSERT INTO packdetail (invno, pno1, batchno, quantity, freequantity, repqty, convqty, rate, discount, godownname, taxper) VALUES
 ('2100', 1, 'P1A', 20, 0, 0, 0, 20, 0, 'MAIN', '0');
