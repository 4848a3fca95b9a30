-- Cheque receipt 2702 (2024-06-25) from LIFE CARE PHARMACY with no bank and no payee; its
-- detail lines leave the other side blank: 500 Cr to the party, 500 Dr to STATE BANK.
INSERT INTO [money] (mno, mdate, mop, mopno, mopbank, moppay, mopdate, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES
 ('2702', '2024-06-25 00:00:00', 'H', 777, NULL, NULL, '2024-06-25 00:00:00', 'CHEQUE RECEIVED', 201, 201, '2702', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('2702', '2024-06-25 00:00:00', 302, 'Cr', 500, NULL, 500, 0, 1), ('2702', '2024-06-25 00:00:00', 402, 'Dr', NULL, 500, 0, 0, 2);
