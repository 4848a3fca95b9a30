-- Extra rows (after seed.sql): load 7001 (company order of RAVI KUMAR, May 2024) carrying bills 1001 and 1002;
-- shortage SH7001 (PARACETAMOL 3 x 20 = 60, VITAMIN C 1 x 24 = 24) and surplus SP7001 (VITAMIN C 2 x 24 = 48) in June 2024.
INSERT INTO companyorder (sno, [date], fromdate, todate, salespersonno, pcode, gross, total, noofitem, printcopy, narration) VALUES
 ('7001', '2024-05-06 00:00:00', '2024-05-01 00:00:00', '2024-05-31 00:00:00', 201, 301, 2200, 2200, 2, 0, 'LOAD 7001');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('7001', 1, 'P1A', 60, 5, 20, 1200, 25), ('7001', 2, 'A2A', 20, 0, 50, 1000, 60);
INSERT INTO companyorderbilldetails (sno, invno, [type]) VALUES ('7001', '1001', 'SALE'), ('7001', '1002', 'SALE');
INSERT INTO shortage (invno, invdate, pcode, gross, noitem, printcopy, remarks) VALUES ('SH7001', '2024-06-25 00:00:00', 0, 84, 2, 0, 'BREAKAGE');
INSERT INTO shortagedetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, godownname) VALUES
 ('SH7001', '1', 'P1A', 3, 0, 0, 20, 'MAIN'), ('SH7001', '4', 'V4A', 1, 0, 0, 24, 'MAIN');
INSERT INTO surplus (invno, invdate, pcode, gross, noitem, printcopy, remarks) VALUES ('SP7001', '2024-06-26 00:00:00', 0, 48, 1, 0, 'EXCESS FOUND');
INSERT INTO surplusdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, godownname) VALUES
 ('SP7001', 4, 'V4A', 2, 0, 0, 24, 'MAIN');
-- Tax account 7020 OUTPUT VAT (accounttype 20: a sales register column); purchase 7001 of PARACETAMOL 100 + 2 free
-- (scheme verifying); commission 7001: salesman group 30, ALPHA LABS products at 2% for the year.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES (7020, 'OUTPUT VAT', 20, 1, 'KOCHI', 1, 'KERALA');
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('7001', '2024-05-04 00:00:00', 'AL/7001', '2024-05-04 00:00:00', 101, 1500, 1500, 1500, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('7001', 1, 'P1A', 100, 2, 0, 15, 15, 25, 20, 20, 20, 1500, 0, '0', 0, 'MAIN');
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('7001', 30, 201, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, pno1, partycode, gno, prodlevel4, commissionper) VALUES ('7001', 101, 0, 0, '', 0, 2);
-- Company scheme 7001 (ALPHA LABS, May-June 2024): 100 PARACETAMOL earn 10 PARACETAMOL free.
INSERT INTO companyscheme (sno, frmdate, todate, pcode, header, footer, narration) VALUES ('7001', '2024-05-01 00:00:00', '2024-06-30 00:00:00', 101, 'MAY-JUNE OFFER', 'ALPHA LABS', 'TARGET 100');
INSERT INTO companyschemedetail (sno, pno1, groupname, quantity, firstpno1, firstpno1qty, secondpno1, secondpno1qty) VALUES ('7001', 1, '', 100, 1, 10, 0, 0);
-- Transfers of AMOXYCILLIN in June 2024: in TI7001 10 x 40 = 400, out TO7001 5 x 50 = 250.
INSERT INTO transferin (sno, sdate, pcode, total) VALUES ('TI7001', '2024-06-10 00:00:00', 101, 400);
INSERT INTO transferindetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, discountamount, godownname) VALUES
 ('TI7001', 2, 'A2A', 10, 0, 0, 40, 0, 'MAIN');
INSERT INTO transferout (invno, invdate, pcode, total) VALUES ('TO7001', '2024-06-12 00:00:00', 301, 250);
INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, discount, godownname) VALUES
 ('TO7001', 2, 'A2A', 5, 0, 0, 50, 0, 'MAIN');
-- Bill return on sale 1003 (NEW HEALTH STORES, SUNIL DAS): 5 x PARACETAMOL at 20 = 100.
INSERT INTO salesreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, discount, discountper, taxamount, taxtype, godownname, salesmanno, [status], expdate) VALUES
 ('1003', 1, 'P1A', 5, 0, 20, 20, 100, 25, 0, 0, 0, '', 'MAIN', 202, 'F', '2026-03-31 00:00:00');
