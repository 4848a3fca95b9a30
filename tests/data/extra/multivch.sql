-- Multi vouchers in late June 2024: MJ9 (CONTRA, cheque 654321 into STATE BANK) credits CITY MEDICALS 500 and
-- NEW HEALTH STORES 200; MJ10 (ADJUST) credits SUN AGENCIES 100; MJ11 (MISC, a type missing from vchtype) 50.
INSERT INTO vchtype (vchname, [type], entype) VALUES ('CONTRA', 1, 1), ('ADJUST', 1, 1);
INSERT INTO mjournal (mno, mdate, mop, mopno, mopdate, narration, printcopy, salespersonno, [type]) VALUES
 ('MJ9', '2024-06-26 00:00:00', 'H', 654321, '2024-06-26 00:00:00', 'CHEQUE', 0, 201, 'CONTRA'),
 ('MJ10', '2024-06-27 00:00:00', NULL, NULL, NULL, 'ADJUSTED', 0, 201, 'ADJUST'),
 ('MJ11', '2024-06-28 00:00:00', NULL, NULL, NULL, 'OTHER', 0, 201, 'MISC');
INSERT INTO mjournaldetail (mno, mdate, pcode, acctype, cramount, dramount, paid, autoinc, [type]) VALUES
 ('MJ9', '2024-06-26 00:00:00', 301, 'Cr', 500, 0, 0, 1, 'CONTRA'), ('MJ9', '2024-06-26 00:00:00', 303, 'Cr', 200, 0, 0, 2, 'CONTRA'),
 ('MJ9', '2024-06-26 00:00:00', 402, 'Dr', 0, 700, 0, 3, 'CONTRA'), ('MJ10', '2024-06-27 00:00:00', 304, 'Cr', 100, 0, 0, 1, 'ADJUST'),
 ('MJ10', '2024-06-27 00:00:00', 401, 'Dr', 0, 100, 0, 2, 'ADJUST'), ('MJ11', '2024-06-28 00:00:00', 304, 'Cr', 50, 0, 0, 1, 'MISC'),
 ('MJ11', '2024-06-28 00:00:00', 401, 'Dr', 0, 50, 0, 2, 'MISC');
