-- Purchase interest with payments (load after seed.sql): DELTA DRUGS (3001) charges 12%; its purchase 3000 (1600,
-- due 2024-06-09) is paid 600 by voucher V31 on 2024-07-10 and 400 by debit note D31 on 2024-06-29.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, address1, statecode, [state], interestrate) VALUES
 (3001, 'DELTA DRUGS', 2, 1, 'KOCHI', 'EDAPPALLY', 1, 'KERALA', 12);
INSERT INTO purchase (sno, sdate, invno, invdate, duedate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, printcopy, [type]) VALUES
 ('3000', '2024-05-10 00:00:00', 'DD/9', '2024-05-10 00:00:00', '2024-06-09 00:00:00', 3001, 1600, 1600, 1600, 1000, 2, 1, 1, 0, 'PUR');
INSERT INTO voucher (mno, mdate, narration, noofitem, printcopy) VALUES ('V31', '2024-07-10 00:00:00', 'PAID', 2, 0);
INSERT INTO debit (creditno, creditdate, pcode, gross, amount, noofitem, printcopy) VALUES ('D31', '2024-06-29 00:00:00', 3001, 400, 400, 1, 0);
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES
 ('V31', '3000', 600, 'Purchase', 4, 1),
 ('D31', '3000', 400, 'Purchase', 11, 2);
