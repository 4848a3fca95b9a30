-- Extra rows (after seed.sql): commission 9001 for the SALESMAN account group, the whole year: a default rule
-- of 1% (no company, product, party, level or group: gno left NULL) and a group rule of 2% on TABLETS.
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('9001', 30, 0, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, partycode, pno1, prodlevel4, commissionper) VALUES
 ('9001', 0, NULL, 0, 0, 0, 1), ('9001', 0, 'TABLETS', 0, 0, 0, 2);
