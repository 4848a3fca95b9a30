-- The cash discount account (pcode 9) and a sale with a cash discount of 15 on the day before a purchase with no cash discount amount.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (9, 'CASH DISCOUNT', 9, 1, 1, 'KERALA', 0, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy) VALUES
 ('1012', '2024-06-02 00:00:00', 301, 201, 0, 0, 0, 0, 2, 'SALE', '', 1012, 12, 0, 0, 0, 15, 0, 0, 0, 0);
