-- Extra rows for the product wise commission test on transfers (load after seed.sql): the salesman is taken from
-- the bill lines (salespersonshow 2); transfer out 6101 to CITY MEDICALS by RAVI KUMAR on 12 May 2024,
-- 50 x PARACETAMOL (ALPHA LABS) at 20 = 1000; commission 6001 for RAVI KUMAR: 5% on ALPHA LABS products, the whole year.
UPDATE parameter SET salespersonshow = 2;
INSERT INTO transferout (invno, invdate, pcode, salespersonno, gross, total, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, [type]) VALUES
 ('6101', '2024-05-12 00:00:00', 301, 201, 1000, 1000, 1, 0, 0, 0, 0, 0, 0, 0, 'TOUT');
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, rate, amount, netamount, discount, godownname, salespersonno) VALUES
 ('6101', 1, 'P1A', 50, 0, 20, 1000, 1000, 0, 'MAIN', 201);
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('6001', 30, 0, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, partycode, pno1, prodlevel4, commissionper) VALUES ('6001', 101, '', 0, 0, 0, 5);
