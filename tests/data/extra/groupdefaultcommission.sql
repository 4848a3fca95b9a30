-- Extra rows (after seed.sql). Commission 13001 for account group 30 (salesmen) and 13002 for group 1
-- (customers), each: ALPHA LABS 2%, group SYRUPS 3%, and a default 1% (a row with no company, product,
-- party, level or group).
INSERT INTO commission (sno, salesman, acgroup, fromdate, todate) VALUES
 ('13001', 0, 30, '2024-04-01 00:00:00', '2025-03-31 00:00:00'), ('13002', 0, 1, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, pno1, prodlevel4, partycode, commissionper) VALUES
 ('13001', 101, '', 0, 0, 0, 2), ('13001', 0, 'SYRUPS', 0, 0, 0, 3), ('13001', 0, NULL, 0, 0, 0, 1),
 ('13002', 101, '', 0, 0, 0, 2), ('13002', 0, 'SYRUPS', 0, 0, 0, 3), ('13002', 0, NULL, 0, 0, 0, 1);
