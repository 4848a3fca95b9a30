-- Extra rows (after seed.sql): replacement out R6101 to CITY MEDICALS on 12 May 2024 (5 x PARACETAMOL, 2 fixed
-- for 40), a number with a letter, and replacement in I6101 against it on 20 May 2024 (2 back, 40).
INSERT INTO replaceout (invno, invdate, pcode, gross, total, noitem, remarks, printcopy) VALUES
 ('R6101', '2024-05-12 00:00:00', 301, 100, 100, 1, 'LETTER NO', 0);
INSERT INTO replaceoutdetail (invno, pno1, batchno, quantity, fixqty, fixrate, rate, amount, mrp, godownname) VALUES
 ('R6101', 1, 'P1A', 5, 2, 40, 20, 100, 25, 'MAIN');
INSERT INTO replacein (creditno, creditdate, pcode, rploutno, amount, gross, noofitem, remarks, printcopy) VALUES
 ('I6101', '2024-05-20 00:00:00', 301, 'R6101', 40, 40, 1, 'BACK', 0);
INSERT INTO replaceindetail (creditno, pno1, batchno, quantity, rate1, amount, mrp, godownname) VALUES
 ('I6101', 1, 'P1A', 2, 20, 40, 25, 'MAIN');
