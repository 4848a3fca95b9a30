-- The freight account (pcode 10) and a sale with a freight of 20 on the day before a purchase with no freight.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (10, 'FREIGHT', 10, 1, 1, 'KERALA', 0, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy) VALUES
 ('1013', '2024-06-10 00:00:00', 301, 201, 0, 0, 0, 0, 2, 'SALE', '', 1013, 13, 0, 0, 0, 0, 20, 0, 0, 0);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('3', '2024-06-11 00:00:00', 'AL/102', '2024-06-11 00:00:00', 101, 500, 500, 500, 0, 2, 1, 0, 0, 0, 0, 0, 0, 'PUR');
