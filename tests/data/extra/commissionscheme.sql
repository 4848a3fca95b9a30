-- Extra rows (after seed.sql). Commission 12001 for account group 30 (salesmen): ALPHA LABS 2%, BETA PHARMA 3%,
-- group TABLETS 1%, SYRUPS 2%; commission 12002 for group 1 (customers, party commission): ALPHA LABS 5%, group CAPSULES 4%.
INSERT INTO commission (sno, salesman, acgroup, fromdate, todate) VALUES
 ('12001', 0, 30, '2024-04-01 00:00:00', '2025-03-31 00:00:00'), ('12002', 0, 1, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, gno, pno1, prodlevel4, partycode, commissionper) VALUES
 ('12001', 101, '', 0, 0, 0, 2), ('12001', 102, '', 0, 0, 0, 3), ('12001', 0, 'TABLETS', 0, 0, 0, 1), ('12001', 0, 'SYRUPS', 0, 0, 0, 2),
 ('12002', 101, '', 0, 0, 0, 5), ('12002', 0, 'CAPSULES', 0, 0, 0, 4);
-- Company scheme 12001 (ALPHA LABS, May-June 2024): 100 PARACETAMOL earn 10 AMOXYCILLIN free;
-- scheme 12002 (BETA PHARMA, May-June 2024): 50 of group SYRUPS earn 2 COUGH SYRUP free.
INSERT INTO companyscheme (sno, pcode, frmdate, todate, narration, header, footer) VALUES
 ('12001', 101, '2024-05-01 00:00:00', '2024-06-30 00:00:00', 'TARGET 100', 'MAY-JUNE OFFER', 'ALPHA LABS'),
 ('12002', 102, '2024-05-01 00:00:00', '2024-06-30 00:00:00', 'SYRUP DRIVE', 'MAY-JUNE OFFER', 'BETA PHARMA');
INSERT INTO companyschemedetail (sno, pno1, groupname, quantity, firstpno1, firstpno1qty, secondpno1, secondpno1qty, fromdate, todate) VALUES
 ('12001', 1, '', 100, 2, 10, 0, 0, '2024-05-01 00:00:00', '2024-06-30 00:00:00'),
 ('12002', 0, 'SYRUPS', 50, 3, 2, 0, 0, '2024-05-01 00:00:00', '2024-06-30 00:00:00');
