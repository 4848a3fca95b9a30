-- Purchase orders of one product and batch from two makers: 5001 to ALPHA LABS and 5002 to BETA PHARMA,
-- each 100 PARACETAMOL (batch P1A) at 15 = 1500.
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, total, noofitem, printcopy, narration) VALUES
 ('5001', '2024-04-25 00:00:00', 101, 0, 1500, 1500, 1, 0, 'APRIL ORDER'),
 ('5002', '2024-05-20 00:00:00', 102, 0, 1500, 1500, 1, 0, 'MAY ORDER');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('5001', 1, 'P1A', 100, 0, 15, 1500, 25), ('5002', 1, 'P1A', 100, 0, 15, 1500, 25);
