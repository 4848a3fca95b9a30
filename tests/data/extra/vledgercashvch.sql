-- A purchase account (group PURCHASE) and cash voucher 1: 50 debited to it and credited to CASH, paid in cash (mop C)
-- with cheque number 0, a blank bank and payee, and its own date as cheque and clearing date.
INSERT INTO groupaccount (groupaccno, groupname) VALUES (12, 'PURCHASE');
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (2031, 'PURCHASE A/C', 12, 1, 1, 'KERALA', 0, 0);
INSERT INTO voucher (mno, mdate, mop, mopno, mopbank, moppay, mopdate, cleardate, narration, noofitem, printcopy, [type]) VALUES
 ('1', '2024-07-01 00:00:00', 'C', 0, '', '', '2024-07-01 00:00:00', '2024-07-01 00:00:00', 'CASH PURCHASE', 2, 0, 'PAYMENT');
INSERT INTO voucherdetail (mno, mdate, pcode, acctype, cramount, dramount, autoinc) VALUES
 ('1', '2024-07-01 00:00:00', 2031, 'Dr', 0, 50, 1),
 ('1', '2024-07-01 00:00:00', 401, 'Cr', 50, 0, 2);
