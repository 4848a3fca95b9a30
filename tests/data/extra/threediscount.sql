-- The three-discount option on (a Yes flag, -1), with tax account 7020 OUTPUT VAT (accounttype 20: a sales register column).
UPDATE parameter SET threediscount = -1;
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, [state]) VALUES (7020, 'OUTPUT VAT', 20, 1, 'KOCHI', 1, 'KERALA');
