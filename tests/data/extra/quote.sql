-- Extra rows (load after seed.sql): a salesman whose name holds an apostrophe, with no bills of his own.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (203, 'JOHN D''SOUZA', 30, 1, NULL, 'KOCHI', NULL, NULL, 1, 'KERALA', NULL, '9400000203');
