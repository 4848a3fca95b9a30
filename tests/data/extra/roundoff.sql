-- The rounding account (pcode 8) with two equal credits before October 2024: 5 by money receipt and 5 by journal.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (8, 'ROUNDED OFF', 0, 1, 1, 'KERALA', 0, 0);
INSERT INTO [money] (mno, mdate, mop, narration) VALUES ('R8', '2024-05-02 00:00:00', 'C', 'ROUND OFF');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, autoinc) VALUES ('R8', '2024-05-02 00:00:00', 8, 'CR', 5, 0, 1);
INSERT INTO journal (mno, mdate, mop, narration) VALUES ('J8', '2024-05-03 00:00:00', 'C', 'ROUND OFF');
INSERT INTO journaldetail (mno, mdate, pcode, acctype, cramount, dramount, autoinc) VALUES ('J8', '2024-05-03 00:00:00', 8, 'CR', 5, 0, 1);
