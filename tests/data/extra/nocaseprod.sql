-- Extra rows (after seed.sql; ids from 6200): product 6201 ZINC TAB with no units a case, and salesman VINOD NAIR
-- (in service) loaded on company order 6201 (2025-04-05) with 60 PARACETAMOL (100 a case) and 30 ZINC TAB.
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight) VALUES
 (6201, 'P6201', 'ZINC TAB', 101, 'TABLETS', 10, 10, 15, NULL, 'STRIP', 'S6201', 0.1);
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, statecode, [state], status) VALUES
 (6201, 'VINOD NAIR', 30, 1, NULL, 'KOCHI', 1, 'KERALA', 'Continue');
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy) VALUES ('6201', '2025-04-05 00:00:00', 301, 6201, 1500, 1500, 2, 0);
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('6201', 1, 'P1A', 60, 0, 20, 1200, 25), ('6201', 6201, 'Z1', 30, 0, 10, 300, 15);
-- His bill 6201 (2025-04-10) sold 40 PARACETAMOL at 20 and 10 ZINC TAB at 10.
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('6201', '2025-04-10 00:00:00', 301, 6201, 900, 900, 900, 0, 2, 'SALE', '', 6201, 6201, 2, 0, 0, 0, 0, 0, 0, 0, '2025-05-10 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('6201', 1, 'P1A', 40, 0, 0, 20, 800, 800, 20, 25, 0, 0, 0, '0', 'MAIN', 6201, 1),
 ('6201', 6201, 'Z1', 10, 0, 0, 10, 100, 100, 10, 15, 0, 0, 0, '0', 'MAIN', 6201, 1);
