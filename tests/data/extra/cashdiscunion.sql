-- The cash discount account (pcode 9, accounttype 9) and two equal cash discounts of 10 before October 2024: on a sale and on a wholesale bill.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (9, 'CASH DISCOUNT', 9, 1, 1, 'KERALA', 0, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy) VALUES
 ('1011', '2024-05-08 00:00:00', 301, 201, 0, 0, 0, 0, 2, 'SALE', '', 1011, 11, 0, 0, 0, 10, 0, 0, 0, 0);
INSERT INTO wholesale (invno, invdate, pcode, gross, total, prodwisediscount, cashdiscount, frieght, roundedoff) VALUES
 ('W1', '2024-05-09 00:00:00', 302, 0, 0, 0, 10, 0, 0);
