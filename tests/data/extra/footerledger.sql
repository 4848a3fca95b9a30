-- A purchase account (group PURCHASE) with one footer entry: 100 debited to it on a purchase bill of GAMMA HEALTH.
INSERT INTO groupaccount (groupaccno, groupname) VALUES (12, 'PURCHASE');
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (2030, 'PURCHASE A/C', 12, 1, 1, 'KERALA', 0, 0);
INSERT INTO footerdetail (mno, mdate, pcode, partycode, acctype, dramount, cramount, [type], remarks) VALUES
 ('7', '2024-06-10 00:00:00', 2030, 103, 'DR', 100, 0, 'PUR', 'FREIGHT');
