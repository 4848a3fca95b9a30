-- Extra rows (after seed.sql): load 7001 (company order of RAVI KUMAR, May 2024) carrying bills 1001 and 1002,
-- and a bill return on sale 1001 (CITY MEDICALS): 2 x PARACETAMOL at 20 = 40 (MRP 25), no MRP replacement flag.
INSERT INTO companyorder (sno, [date], fromdate, todate, salespersonno, pcode, gross, total, noofitem, printcopy, narration) VALUES
 ('7001', '2024-05-06 00:00:00', '2024-05-01 00:00:00', '2024-05-31 00:00:00', 201, 301, 2200, 2200, 2, 0, 'LOAD 7001');
INSERT INTO companyorderbilldetails (sno, invno, [type]) VALUES ('7001', '1001', 'SALE'), ('7001', '1002', 'SALE');
INSERT INTO salesreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, discount, discountper, taxamount, taxtype, godownname, salesmanno, [status], expdate) VALUES
 ('1001', 1, 'P1A', 2, 0, 20, 20, 40, 25, 0, 0, 0, '', 'MAIN', 201, 'F', '2026-03-31 00:00:00');
