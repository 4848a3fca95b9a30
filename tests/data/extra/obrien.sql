-- Supplier O'BRIEN PHARMA and its price-difference debit note 2703 (2024-06-28): 2 x VITAMIN C
-- at 3 less = 6.
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, prefby, statecode, [state], status, phone1) VALUES
 (104, 'O''BRIEN PHARMA', 2, 1, NULL, 'KOCHI', 'PORT ROAD', 'OBRIEN', 1, 'KERALA', NULL, '0484-100104');
INSERT INTO debit (creditno, creditdate, pcode, amount, gross, noofitem, postinginaccount, printcopy, remarks, lessdiscount, otheradj, roundedoff) VALUES
 ('2703', '2024-06-28 00:00:00', 104, 6, 6, 1, -1, 0, 'RATE DIFFERENCE', 0, 0, 0);
INSERT INTO debitdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, [status], autoinc) VALUES
 ('2703', 4, 'V4A', 2, 0, 15, 18, 6, 30, 30, 0, 0, 0, '', 'MAIN', 'P', 1);
