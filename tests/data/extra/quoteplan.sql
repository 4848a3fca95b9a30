-- Extra rows (load after seed.sql): production PRC-4002 (8 April 2025) under plan O'NEIL PLAN, whose name
-- holds an apostrophe.
INSERT INTO batchtable (batchtablename) VALUES ('O''NEIL PLAN');
INSERT INTO processing (processingname, dateofprocessing, batchno, planforprocessing, mfgdate, expdate, qcqty, rejqty, naration) VALUES
 ('PRC-4002', '2025-04-08 00:00:00', 'B4002', 'O''NEIL PLAN', '2025-04-08 00:00:00', '2027-03-31 00:00:00', 20, 0, 'QUOTE PLAN');
