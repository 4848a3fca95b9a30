-- A packing slip with no LC (lorry) number at all (after seed.sql): 3101 to LIFE CARE PHARMACY on 10 May 2024, lrno NULL.
INSERT INTO pack (invno, invdate, pcode, gross, lrno, lrdate, transport, printcopy, autoinc) VALUES
 ('3101', '2024-05-10 00:00:00', 302, 1500, NULL, NULL, 'ROAD', 0, 3101);
