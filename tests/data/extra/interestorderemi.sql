-- Extra rows (after seed.sql) for the interest, order, EMI, expense, extract and GST reports: party 2001 R2 MEDICOS (KOCHI) charged 18% interest; its unpaid bill 2001 (1000, due 2024-07-01).
INSERT INTO party (pcode, pname, accounttype, partydistrict, msrno, city, address1, statecode, [state], interestrate) VALUES
 (2001, 'R2 MEDICOS', 1, 1, 1, 'KOCHI', 'PARK AVENUE', 1, 'KERALA', 18);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2001', '2024-06-01 00:00:00', 2001, 201, 1000, 1000, 1000, 0, 2, 'SALE', '', 2001, 2001, 1, 0, 0, 0, 0, 0, 0, 0, '2024-07-01 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2001', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
-- Order 2000 (LIFE CARE PHARMACY, 60 PARACETAMOL + 20 COUGH SYRUP) quoted as Q2000 and billed by sale 2002
-- (50 PARACETAMOL + 20 COUGH SYRUP, lrno Q2000) and packed by pack 2000 (lrno Q2000: 40 x product 2000, group PHYSICAL).
INSERT INTO orderin (sno, [date], pcode, salespersonno, refno, validdate, gross, total, noofitem, otheradj, printcopy, narration) VALUES
 ('2000', '2024-07-01 00:00:00', 302, 201, 'ORD-2000', '2024-07-31 00:00:00', 1920, 1920, 2, 0, 0, 'JULY ORDER');
INSERT INTO orderindetail (sno, pno1, quantity, free, rate, amount, mrp) VALUES
 ('2000', 1, 60, 0, 20, 1200, 25), ('2000', 3, 20, 0, 36, 720, 45), ('2000', 2000, 40, 0, 10, 400, 12);
INSERT INTO quotation (invno, invdate, orderno, pcode, gross, printcopy) VALUES ('Q2000', '2024-07-02 00:00:00', '2000', 302, 1920, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate, lrno) VALUES
 ('2002', '2024-07-05 00:00:00', 302, 201, 1720, 1720, 1720, 0, 2, 'SALE', '', 2002, 2002, 2, 0, 0, 0, 0, 0, 0, 0, '2024-08-04 00:00:00', 'Q2000');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2002', 1, 'P1A', 50, 0, 0, 20, 1000, 1000, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1),
 ('2002', 3, 'C3A', 20, 0, 0, 36, 720, 720, 36, 45, 0, 0, 0, '0', 'MAIN', 201, 1);
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, noofcase, unit, saleableno) VALUES
 (2000, 'P2000', 'FIRST AID KIT', 103, 'PHYSICAL', 1, 1, 12, 10, 'BOX', 'S2000');
INSERT INTO pack (invno, invdate, pcode, lrno, autoinc, csno, gross, noitem, printcopy, [type]) VALUES
 ('2000', '2024-07-06 00:00:00', 302, 'Q2000', 2000, 2000, 400, 1, 0, 1);
INSERT INTO packdetail (invno, pno1, batchno, quantity, freequantity, repqty, convqty, rate, discount, godownname, taxper) VALUES
 ('2000', 2000, 'K1', 40, 0, 0, 0, 10, 0, 'MAIN', '0');
-- EMI 2000: CITY MEDICALS pays bill 1001's 3000 in three instalments of 1000 (Jun-Aug 2024); 1000 adjusted (journal J2000).
INSERT INTO statemaster (statecode, statename) VALUES (1, 'KERALA'), (2, 'TAMIL NADU');
INSERT INTO emi (emino, createdate, invno, loanamount, mobileno, partyname, pcode) VALUES
 (2000, '2024-05-06 00:00:00', '1001', 3000, '9400002000', 'CITY MEDICALS', 301);
INSERT INTO emidetail (emino, emimonth, emiamount, paid, jrlno) VALUES
 (2000, '2024-06-06 00:00:00', 1000, 1000, 'J2000'), (2000, '2024-07-06 00:00:00', 1000, 0, 'J2001'), (2000, '2024-08-06 00:00:00', 1000, 0, 'J2002');
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES ('2000', 'J2000', 1000, 'EMI', 15, 1);
-- Commitment 2000 (HQ KOCHI, MSR RAVI KUMAR): 1500 of bill 1005 promised on 25/06/24, due 10/07/24.
INSERT INTO commtt (commttno, headqtr, msrno) VALUES (2000, '1', 1);
INSERT INTO commttdetail (commttno, commttdate, commttdonedate, commttamt, invno) VALUES (2000, '2024-06-25 00:00:00', '2024-07-10 00:00:00', 1500, '1005');
-- Expense accounts (group 2000 EXPENSES): voucher 2000 pays RAVI KUMAR's travel 300 (Jun 24), voucher 2001 the office rent 5000 (Jul 24).
INSERT INTO groupaccount (groupaccno, groupname) VALUES (2000, 'EXPENSES');
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2010, 'TRAVEL EXPENSE', 2000, 1, 1, 'KERALA'), (2011, 'OFFICE RENT', 2000, 1, 1, 'KERALA');
INSERT INTO voucher (mno, mdate, mop, narration, noofitem) VALUES ('2000', '2024-06-15 00:00:00', 'C', 'TRAVEL', 2), ('2001', '2024-07-20 00:00:00', 'C', 'RENT', 2);
INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount, cramount, autoinc) VALUES
 ('2000', '2024-06-15 00:00:00', 2010, 'Dr', 300, 0, 1), ('2000', '2024-06-15 00:00:00', 201, 'Cr', 0, 300, 2),
 ('2001', '2024-07-20 00:00:00', 2011, 'Dr', 5000, 0, 1), ('2001', '2024-07-20 00:00:00', 401, 'Cr', 0, 5000, 2);
-- Sale type 2000 RETAIL, given to RAVI KUMAR.
INSERT INTO saletype (sno, saletype) VALUES ('2000', 'RETAIL');
INSERT INTO partydetail (pcode, saletype) VALUES (201, '2000');
-- Meetings: CITY MEDICALS on 12/06/24 (continuing), NEW HEALTH STORES on 01/07/24 (discontinued).
INSERT INTO meeting (mdate, pcode, narration, [continue]) VALUES ('2024-06-12 00:00:00', 301, 'ORDER REVIEW', -1), ('2024-07-01 00:00:00', 303, 'PAYMENT FOLLOW UP', 0);
-- Purchases 2000 (01/04/24: 40 VITAMIN C) and 2001 (05/07/24, the day of sale 2002: 100 PARACETAMOL), for the stock register's IN QTY.
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('2000', '2024-04-01 00:00:00', 'BP/2000', '2024-04-01 00:00:00', 102, 720, 720, 720, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR'),
 ('2001', '2024-07-05 00:00:00', 'AL/2001', '2024-07-05 00:00:00', 101, 1500, 1500, 1500, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('2000', 4, 'V4A', 40, 0, 0, 18, 18, 30, 24, 24, 24, 720, 0, '0', 0, 'MAIN'),
 ('2001', 1, 'P1A', 100, 0, 0, 15, 15, 25, 20, 20, 20, 1500, 0, '0', 0, 'MAIN');
-- GST: tax plan GST12 = CGST 6% (account 2020) + SGST 6% (account 2021); purchase 2002 (01/08/24: 50 ANTACID GEL at 50 = 2500 + 300 tax)
-- and sale 2003 (10/08/24: 10 ANTACID GEL at 64 = 640 + 76.80 tax to NEW HEALTH STORES) carry it.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (2020, 'CGST 6%', 20, 1, 1, 'KERALA'), (2021, 'SGST 6%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent, orderby, afterbefore, applicablefor, calculateon, taxonrate, taxonfree, lessperonamt, taxsur, schemewisetaxplan) VALUES
 ('GST12', 2020, 6, 1, 0, 0, '', 1, 0, 0, 0, '0'), ('GST12', 2021, 6, 2, 0, 0, '', 1, 0, 0, 0, '0');
INSERT INTO taxplanstructure (accountno, gsttype) VALUES (2020, 1), (2021, 2);
INSERT INTO purchase (sno, sdate, invno, invdate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, cashdiscount, frieght, roundedoff, otheradj, salespersonno, printcopy, [type]) VALUES
 ('2002', '2024-08-01 00:00:00', 'GH/2002', '2024-08-01 00:00:00', 103, 2800, 2800, 2800, 0, 2, 1, 1, 0, 0, 0, 0, 0, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, traderate, netrate, total, tax, taxper, discountamount, godownname) VALUES
 ('2002', 5, 'G5A', 50, 0, 0, 50, 50, 80, 64, 64, 64, 2500, 300, 'GST12', 0, 'MAIN');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, otheradj, printcopy, duedate) VALUES
 ('2003', '2024-08-10 00:00:00', 303, 202, 716.8, 640, 716.8, 0, 2, 'SALE', '', 2003, 2003, 1, 0, 76.8, 0, 0, 0, 0, 0, '2024-09-09 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, orgmrp, orgrate, discount, discountper, disfornet, discountrs, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('2003', 5, 'G5A', 10, 0, 0, 64, 640, 640, 64, 80, 80, 64, 0, 0, 0, 0, 76.8, 'GST12', 'MAIN', 202, 1);
-- Receipt 2001: 400 from R2 MEDICOS on 01/10/24, adjusted against its bill 2001.
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES ('2001', '2024-10-01 00:00:00', 'C', 'CASH RECEIVED', 201, 201, '2001', 1, 0, 'RECEIPT');
INSERT INTO adjustvalue (fromno, tono, amount, totype, [type], orderby) VALUES ('2001', '2001', 400, 'Distribution', 15, 1);
