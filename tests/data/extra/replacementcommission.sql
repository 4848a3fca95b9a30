-- Extra rows for tests/RootCoverageToSalesmanCommissionTests.vb (load after seed.sql): replacement out 6001 to CITY MEDICALS on 10 May 2024
-- (10 x PARACETAMOL, 4 fixed for 80) and replacement in 6001 against it on 25 May 2024 (3 back, 60).
INSERT INTO replaceout (invno, invdate, pcode, gross, total, noitem, remarks, printcopy) VALUES
 ('6001', '2024-05-10 00:00:00', 301, 200, 200, 1, 'BROKEN STRIPS', 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, fixqty, fixrate, rate, amount, mrp, godownname) VALUES
 ('6001', 1, 'P1A', 10, 4, 80, 20, 200, 25, 'MAIN');
INSERT INTO replacein (creditno, creditdate, pcode, rploutno, amount, gross, noofitem, remarks, printcopy) VALUES
 ('6001', '2024-05-25 00:00:00', 301, '6001', 60, 60, 1, 'RETURNED', 0);
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, rate1, amount, mrp, godownname) VALUES
 ('6001', 1, 'P1A', 3, 20, 60, 25, 'MAIN');
-- One bill series, which the salesman/level entries list and require.
INSERT INTO billseries (seriesname, billtype, serialno, seriessize) VALUES ('GENERAL', 'SALE', 6001, '6');
-- Commission 6001 for the SALESMAN account group: 5% on ALPHA LABS products, all parties, the whole year.
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('6001', 30, 0, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, partycode, pno1, prodlevel4, commissionper) VALUES ('6001', 101, '', 0, 0, 0, 5);
-- Commission 6002 for the SUNDRY DEBTORS group (party commission): 2% on BETA PHARMA products.
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('6002', 1, 0, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, partycode, pno1, prodlevel4, commissionper) VALUES ('6002', 102, '', 0, 0, 0, 2);
