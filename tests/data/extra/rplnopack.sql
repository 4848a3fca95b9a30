-- Extra rows (after seed.sql; ids from 6300): product 6301 WHITE GAUZE with no second pack, and replacement in
-- 6301 from CITY MEDICALS on 25 May 2024: 3 PARACETAMOL (10 a pack) for 60 and 2 WHITE GAUZE for 20.
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno, weight) VALUES
 (6301, 'P6301', 'WHITE GAUZE', 101, 'TABLETS', 1, NULL, 15, 10, 'ROLL', 'S6301', 0.1);
INSERT INTO replacein (creditno, creditdate, pcode, rploutno, amount, gross, noofitem, remarks, printcopy) VALUES
 ('6301', '2024-05-25 00:00:00', 301, '', 80, 80, 2, 'RETURNED', 0);
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, rate1, amount, mrp, godownname) VALUES
 ('6301', 1, 'P1A', 3, 20, 60, 25, 'MAIN'), ('6301', 6301, 'G1', 2, 10, 20, 15, 'MAIN');
