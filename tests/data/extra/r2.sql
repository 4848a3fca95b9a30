-- R2 extra rows: party 2001 R2 MEDICOS (KOCHI) charged 18% interest; its unpaid bill 2001 (1000, due 2024-07-01).
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state], interestrate) VALUES
 (2001, 'R2 MEDICOS', 1, 1, 1, 'KOCHI', 'PARK AVENUE', 1, 'KERALA', 18);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2001', '2024-06-01 00:00:00', 2001, 201, 1000, 1000, 1000, 0, 2, 'SALE', '', 2001, 2001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2001', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
