-- Extra rows (load after seed.sql): salesman JOHN D'SOUZA (KOCHI, sale type RETAIL), whose name holds an
-- apostrophe, pays a travel expense of 300 by voucher 2000 (15 June 2024).
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES
 (203, 'JOHN D''SOUZA', 30, 1, 1, 'KERALA'), (2010, 'TRAVEL EXPENSE', 2000, 1, 1, 'KERALA');
INSERT INTO voucher (mno, mdate, mop, narration, noofitem) VALUES ('2000', '2024-06-15 00:00:00', 'C', 'TRAVEL', 2);
INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount, cramount, autoinc) VALUES
 ('2000', '2024-06-15 00:00:00', 2010, 'Dr', 300, 0, 1), ('2000', '2024-06-15 00:00:00', 203, 'Cr', 0, 300, 2);
INSERT INTO saletype (sno, saletype) VALUES ('2000', 'RETAIL');
INSERT INTO partydetail (pcode, saletype) VALUES (203, '2000');
