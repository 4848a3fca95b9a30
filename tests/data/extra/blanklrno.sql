-- Stock transfers with no lorry number (after seed.sql): 3201 (lrno NULL, 5 at 2 = 10) and 3202 (lrno empty, 4 at 2 = 8),
-- both listed under BLANK in the lorry number list; 3203 on lorry KL-07-1234 (10 at 2 = 20).
INSERT INTO stocktransfer (transferno, sdate, lrno, drivername, farechargeperqty, pno1, batchno, quantity, totalfarechargeperqtyamt, fromgno, togno) VALUES
 (3201, '2024-05-12 00:00:00', NULL, 'ANIL', 2, 1, 'P1A', 5, 10, '1', '1'),
 (3202, '2024-05-13 00:00:00', '', 'ANIL', 2, 1, 'P1A', 4, 8, '1', '1'),
 (3203, '2024-05-14 00:00:00', 'KL-07-1234', 'ANIL', 2, 1, 'P1A', 10, 20, '1', '1');
