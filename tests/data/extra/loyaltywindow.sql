-- Extra rows for the loyalty scheme window tests (after seed.sql): two schemes that run only from
-- 1 to 20 June 2024, inside the year asked. Every 500 of TABLETS earns a point worth 2 (bill 1005:
-- 1000 of TABLETS), and every bill over 1500 earns a point worth 1 (bills 1004: 960 + 900 and
-- 1005: 1500 + 1000). The May bills fall before the schemes.
INSERT INTO loyaltysetting (applyon, gno, pno1, slabrs, amtperpoint, fdate, tdate) VALUES
 ('AMOUNT', 1, 0, 500, 2, '2024-06-01 00:00:00', '2024-06-20 00:00:00'),
 ('INVOICE BILL', 0, 0, 1500, 1, '2024-06-01 00:00:00', '2024-06-20 00:00:00');
