-- W45Tests: bill collections (BillAdjustment) for the bill collection detail report: 1000 cash against
-- 1001 (RAVI KUMAR, KOCHI) and 1400 by cheque against 1003 (SUNIL DAS, MADURAI).
INSERT INTO billadjustment (sno, sdate, pcode, salespersonno, districtno, collectedby, mop, total, discount, gross, chqamt, billseries, [type]) VALUES
 ('1001', '2024-06-10 00:00:00', 301, 201, 1, 201, 'C', 2000, 0, 1000, 0, '', 45001),
 ('1003', '2024-06-20 00:00:00', 303, 202, 2, 202, 'H', 1400, 0, 1400, 1400, '', 45002);
