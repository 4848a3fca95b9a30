-- Extra rows for the commission summary on collection with journals (load after seed.sql): commission 7101,
-- salesman group 30, ALPHA LABS products at 2% for the year; journal J7101 of RAVI KUMAR on 15 June 2024
-- crediting CITY MEDICALS 1000, the same amount as his cash receipt 1 of 10 June.
INSERT INTO commission (sno, acgroup, salesman, fromdate, todate) VALUES ('7101', 30, 0, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO commissiondetail (sno, company, pno1, partycode, gno, prodlevel4, commissionper) VALUES ('7101', 101, 0, 0, '', 0, 2);
INSERT INTO journal (mno, mdate, salespersonno, narration, noofitem, printcopy, [type]) VALUES
 ('J7101', '2024-06-15 00:00:00', 201, 'RATE DIFFERENCE', 1, 0, 'JOURNAL');
INSERT INTO journaldetail (mno, mdate, pcode, acctype, cramount, dramount, paid, autoinc) VALUES
 ('J7101', '2024-06-15 00:00:00', 301, 'Cr', 1000, 0, 0, 1);
