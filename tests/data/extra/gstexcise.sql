-- GST with excise: tax plan GST12 = CGST 6% (account 2020) + SGST 6% (account 2021); purchase 2002 (01/08/24: 50 ANTACID GEL
-- at 50, excise 1 a unit) and sale 2003 (10/08/24: 10 ANTACID GEL at 64 = 640 + 76.80 tax) carry it.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2020, 'CGST 6%', 20, 1, 1, 'KERALA'), (2021, 'SGST 6%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, applicablefor, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, schemewisetaxplan) VALUES
 ('GST12', 2020, 6, 1, 0, 0, '', 1, 0, 0, 0, '0'), ('GST12', 2021, 6, 2, 0, 0, '', 1, 0, 0, 0, '0');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (2020, 1), (2021, 2);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('2002', '2024-08-01 00:00:00', 'GH/2002', '2024-08-01 00:00:00', 103, 2850, 2850, 2850, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname, excise, cstsuffered) VALUES
 ('2002', 5, 'G5A', 50, 0, 0, 50, 50, 80, 64, 64, 64, 2500, 306, 'GST12', 0, 'MAIN', 1, '0');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2003', '2024-08-10 00:00:00', 303, 202, 716.8, 640, 716.8, 0, 2, 'SALE', '', 2003, 2003, 1, 0, 76.8, 0, 0, 0, 0, 0, '2024-09-09 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, orgmrp, orgrate, discount, discountper, disfornet, discountrs, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2003', 5, 'G5A', 10, 0, 0, 64, 640, 640, 64, 80, 80, 64, 0, 0, 0, 0, 76.8, 'GST12', 'MAIN', 202, 1);
