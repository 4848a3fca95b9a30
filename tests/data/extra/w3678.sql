-- W3678 extra rows (after seed.sql; ids from 36000): godown 36001 BRANCH with transfer 36001 of
-- 20 PARACETAMOL from MAIN on 2024-06-22; product 36001 SURGICAL GLOVES (group PHYSICAL,
-- GAMMA HEALTH, opening 50 in MAIN) sold on bill 36001 (LIFE CARE PHARMACY, 2024-06-25):
-- 10 at 30 = 300 with 2 replaced; replace-out bill R36001 (CITY MEDICALS, 2024-06-26): 3
-- PARACETAMOL = 60; master ledger 36001 over CITY MEDICALS and LIFE CARE PHARMACY.
INSERT INTO godown (godownno, godownname) VALUES (36001, 'BRANCH');
INSERT INTO stocktransfer (transferno, sdate, fromgno, togno, pno1, batchno, quantity) VALUES
 (36001, '2024-06-22 00:00:00', '1', '36001', 1, 'P1A', 20);
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight) VALUES
 (36001, 'P36001', 'SURGICAL GLOVES', 103, 'PHYSICAL', 1, 100, 40, 20, 'BOX', 'S36001', 0.5);
INSERT INTO stock (pno1, batchno, mrp, purchaserate, salerate, traderate, netrate, instrate, expdate, entdate) VALUES
 (36001, 'SG1', 40, 20, 30, 30, 30, 30, '2026-03-31 00:00:00', '2024-04-01 00:00:00');
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, freequantity, mrp, purchaserate, godownname) VALUES
 (36001, 'SG1', 50, 0, 0, 40, 20, 'MAIN');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('36001', '2024-06-25 00:00:00', 302, 201, 300, 300, 300, 0, 2, 'SALE', '', 36001, 36001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-25 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('36001', 36001, 'SG1', 10, 0, 2, 30, 300, 300, 30, 40, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO replaceout (invno, invdate, pcode, gross, total, noitem, printcopy, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff) VALUES
 ('R36001', '2024-06-26 00:00:00', 301, 60, 60, 1, 0, 0, 0, 0, 0, 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, freequantity, rate, amount, godownname) VALUES
 ('R36001', 1, 'P1A', 3, 0, 20, 60, 'MAIN');
INSERT INTO mledger (pcode, sno) VALUES (301, '36001'), (302, '36001');
-- This year's own file listed as a company file (companysub, sno = the file) and as a year (companylist).
INSERT INTO companysub (cname, dbname, sno) VALUES ('EVNEVEX TEST DISTRIBUTORS', 'pms17', 'pms17');
INSERT INTO companylist (companyno, datafile) VALUES ('36001', 'pms17');
-- Bill series 1 (sale bills numbered 1...).
INSERT INTO billseries (billtype, serialno, seriesname, seriessize) VALUES ('SALE', 36001, '1', '4');
