-- A freight account with one footer entry: 50 credited to it on sale bill 1005 (CITY MEDICALS).
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (2040, 'FREIGHT A/C', 12, 1, 1, 'KERALA', 0, 0);
INSERT INTO footerdetail (mno, mdate, pcode, partycode, acctype, dramount, cramount, [type], remarks) VALUES
 ('1005', '2024-06-18 00:00:00', 2040, 301, 'CR', 0, 50, 'SALE', 'FREIGHT');
