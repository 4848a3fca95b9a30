-- Packing 2801 (CITY MEDICALS, 2024-06-20) with 4 PARACETAMOL 500 TAB (batch P1A, 80) returned in good condition ('F').
INSERT INTO pack (invno, invdate, pcode, [convert], gross, noitem, printcopy, autoinc) VALUES ('2801', '2024-06-20 00:00:00', 301, 0, 0, 1, 0, 2801);
INSERT INTO packreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, amount, discount, taxtype, godownname, [status]) VALUES
 ('2801', 1, 'P1A', 4, 0, 20, 80, 0, '', 'MAIN', 'F');
