-- A sale account (group SALE) with tax plan SAL5 on it, and wholesale bill W1 (CITY MEDICALS) of 400 under that plan.
INSERT INTO groupaccount (groupaccno, groupname) VALUES (13, 'SALE');
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (2031, 'SALE A/C', 13, 1, 1, 'KERALA', 0, 0);
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, taxplanaccount) VALUES ('SAL5', 2031, 5, 1, 0, 2031);
INSERT INTO wholesale (invno, invdate, pcode, gross, total, cashdiscount, frieght, prodwisediscount, roundedoff, remarks) VALUES
 ('W1', '2024-07-12 00:00:00', 301, 400, 400, 0, 0, 0, 0, 'COUNTER');
INSERT INTO wholesaledetail (invno, amount, discount, taxper) VALUES ('W1', 400, 0, 'SAL5');
