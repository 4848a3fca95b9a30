-- A purchase account (group PURCHASE) with tax plan PUR5 on it, and debit note D1 (ALPHA LABS) of 500 under that plan, with a remark.
INSERT INTO groupaccount (groupaccno, groupname) VALUES (12, 'PURCHASE');
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state], dropening, cropening) VALUES (2030, 'PURCHASE A/C', 12, 1, 1, 'KERALA', 0, 0);
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, taxplanaccount) VALUES ('PUR5', 2030, 5, 1, 0, 2030);
INSERT INTO debit (creditno, creditdate, pcode, amount, gross, lessdiscount, roundedoff, postinginaccount, printcopy, remarks) VALUES
 ('D1', '2024-07-10 00:00:00', 101, 500, 500, 0, 0, -1, 0, 'RATE DIFFERENCE');
INSERT INTO debitdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, discount, discountper, taxamount, taxtype, [status], autoinc) VALUES
 ('D1', 1, 'P1A', 25, 0, 20, 20, 500, 0, 0, 0, 'PUR5', 'F', 1);
