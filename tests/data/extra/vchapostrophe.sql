-- Extra rows (after seed.sql): voucher type PARTY'S JV (credit side) and its journal PJ6101 of 20 June 2024 that
-- credits CITY MEDICALS 120 against CASH.
INSERT INTO vchtype (vchname, [type], entype) VALUES ('PARTY''S JV', 1, 1);
INSERT INTO mjournal (mno, mdate, narration, printcopy, salespersonno, [type]) VALUES ('PJ6101', '2024-06-20 00:00:00', 'RATE DIFFERENCE', 0, 201, 'PARTY''S JV');
INSERT INTO mjournaldetail (mno, mdate, pcode, acctype, cramount, dramount, paid, autoinc, [type]) VALUES
 ('PJ6101', '2024-06-20 00:00:00', 301, 'Cr', 120, 0, 0, 1, 'PARTY''S JV'),
 ('PJ6101', '2024-06-20 00:00:00', 401, 'Dr', 0, 120, 0, 2, 'PARTY''S JV');
