-- The tax ledger of taxledger.sql (CGST 6% of plan GST12, no purchase), and credit note 1's line (status F) under GST12 with a
-- scheme of 5 and no free part.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2020, 'CGST 6%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, applicablefor, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, schemewisetaxplan) VALUES
 ('GST12', 2020, 6, 1, 0, 0, '', 1, 0, 0, 0, '0'), ('GST12', 2020, 1, 2, 0, 0, '', 1, 0, 0, 3, '0');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (2020, 1);
INSERT INTO groupaccount (groupaccno, groupname) VALUES (20, 'DUTIES & TAXES');
UPDATE creditdetail SET taxtype = 'GST12', scheme = '5' WHERE creditno = '1';
