-- The tax ledger of taxledger.sql (CGST 6% of plan GST12, no purchase). Credit note 1 (status F, GST12) has two lines of
-- 5 COUGH SYRUP 100ML at 50: the first under scheme 4+1, the second with no scheme entered (Null, not '').
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2020, 'CGST 6%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, applicablefor, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, schemewisetaxplan) VALUES
 ('GST12', 2020, 6, 1, 0, 0, '', 1, 0, 0, 0, '0'), ('GST12', 2020, 1, 2, 0, 0, '', 1, 0, 0, 3, '0');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (2020, 1);
INSERT INTO groupaccount (groupaccno, groupname) VALUES (20, 'DUTIES & TAXES');
UPDATE creditdetail SET taxtype = 'GST12', scheme = '4+1', rate1 = 50, rate2 = 50, amount = 250 WHERE creditno = '1';
INSERT INTO creditdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, salespersonno, [status], autoinc, scheme) VALUES
 ('1', 3, 'C3A', 5, 0, 50, 50, 250, 45, 45, 0, 0, 0, 'GST12', 'MAIN', 201, 'F', 2, NULL);
