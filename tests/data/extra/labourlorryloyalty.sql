-- Extra rows for the interest, labour, lorry, LC, receipt book and loyalty reports (load after seed.sql). Ids from 3000.
-- DELTA DRUGS (3001, maker) charges 12% interest; its purchase 3000 (1600, due 2024-06-09) bought
-- PARACETAMOL batch P1A at 16 where the stock row says 15.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, address1, statecode, [state], interestrate) VALUES
 (3001, 'DELTA DRUGS', 2, 1, 'KOCHI', 'EDAPPALLY', 1, 'KERALA', 12);
INSERT INTO purchase (sno, sdate, invno, invdate, duedate, pcode, gross, total, invamt, paid, invoicetype, purtype, noitem, printcopy, [type]) VALUES
 ('3000', '2024-05-10 00:00:00', 'DD/9', '2024-05-10 00:00:00', '2024-06-09 00:00:00', 3001, 1600, 1600, 1600, 0, 2, 1, 1, 0, 'PUR');
INSERT INTO purchasedetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, actualrate, mrp, salerate, total, godownname) VALUES
 ('3000', 1, 'P1A', 100, 0, 0, 16, 16, 25, 20, 1600, 'MAIN');
-- Unloading labour on purchases 1 and 2: MURUGAN 100 + 50, RAJU 150.
INSERT INTO purchaselabourdetail (sno, pno1, batchno, qty, labourname, unloadingrate, unloadingtopay) VALUES
 ('1', 1, 'P1A', 200, 'MURUGAN', 0.5, 100), ('1', 2, 'A2A', 100, 'MURUGAN', 0.5, 50), ('2', 3, 'C3A', 150, 'RAJU', 1, 150);
-- Lorry KL-07-1234 (ANIL): transfer 3001 (70 at 2 = 140) and 3002 (30 at 2 = 60); lorry TN-59-7777 (KUMAR): 3003 (10 at 3 = 30).
INSERT INTO stocktransfer (transferno, sdate, lrno, drivername, farechargeperqty, pno1, batchno, quantity, totalfarechargeperqtyamt, fromgno, togno) VALUES
 (3001, '2024-05-12 00:00:00', 'KL-07-1234', 'ANIL', 2, 1, 'P1A', 50, 100, '1', '1'),
 (3001, '2024-05-12 00:00:00', 'KL-07-1234', 'ANIL', 2, 3, 'C3A', 20, 40, '1', '1'),
 (3002, '2024-06-15 00:00:00', 'KL-07-1234', 'ANIL', 2, 2, 'A2A', 30, 60, '1', '1'),
 (3003, '2024-06-20 00:00:00', 'TN-59-7777', 'KUMAR', 3, 4, 'V4A', 10, 30, '1', '1');
-- Packing slips: 3001 without an LC (lorry) number, 3002 with one.
INSERT INTO pack (invno, invdate, pcode, gross, lrno, lrdate, transport, printcopy, autoinc) VALUES
 ('3001', '2024-05-08 00:00:00', 301, 2000, '', NULL, 'ROAD', 0, 3001),
 ('3002', '2024-06-07 00:00:00', 304, 1860, 'LR-77', '2024-06-08 00:00:00', 'VRL', 0, 3002);
-- Order 1 quoted as Q-1, billed as sale 3001 (CITY MEDICALS, 60 x PARACETAMOL at 20 = 1200, LC Q-1).
INSERT INTO quotation (invno, invdate, orderno, pcode, gross, printcopy) VALUES ('Q-1', '2024-05-04 00:00:00', '1', 301, 2500, 0);
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, printcopy, lrno, duedate) VALUES
 ('3001', '2024-06-25 00:00:00', 301, 201, 1200, 1200, 1200, 0, 2, 'SALE', '', 3001, 3001, 1, 0, 'Q-1', '2024-07-25 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('3001', 1, 'P1A', 60, 0, 0, 20, 1200, 1200, 20, 25, 0, 0, 0, '0', 'MAIN', 201, 1);
-- Manual receipt books issued to the salesmen.
INSERT INTO mreceiptissue (issueno, issuedate, pcode, seriesname, fromno, tono) VALUES
 (3001, '2024-05-02 00:00:00', 201, 'MR', '1', '50'), (3002, '2024-05-03 00:00:00', 202, 'MR', '51', '100');
-- Receipts written on them: seed receipts 1 (RAVI KUMAR) and 2 (SUNIL DAS) as MR1 and MR51, and
-- 3001 = MR2, cash 500 from LIFE CARE PHARMACY collected by RAVI KUMAR.
UPDATE [money] SET mrecno = 'MR1' WHERE mno = '1';
UPDATE [money] SET mrecno = 'MR51' WHERE mno = '2';
INSERT INTO [money] (mno, mdate, mop, narration, salespersonno, collectedby, mrecno, noofitem, printcopy, [type]) VALUES ('3001', '2024-06-12 00:00:00', 'C', 'CASH RECEIVED', 201, 201, 'MR2', 1, 0, 'RECEIPT');
INSERT INTO moneydetail (mno, mdate, pcode, acctype, cramount, dramount, paid, padjustment, autoinc) VALUES
 ('3001', '2024-06-12 00:00:00', 302, 'Cr', 500, 0, 500, 0, 1), ('3001', '2024-06-12 00:00:00', 401, 'Dr', 0, 500, 0, 0, 2);
-- The open company file listed as another year (multi-year reports).
INSERT INTO companylist (companyno, datafile) VALUES ('3001', 'pms17');
-- Loyalty: every 500 of TABLETS bought (group 1) earns a point worth 2, all year.
INSERT INTO loyaltysetting (applyon, gno, pno1, slabrs, amtperpoint, fdate, tdate) VALUES
 ('AMOUNT', 1, 0, 500, 2, '2024-04-01 00:00:00', '2025-03-31 00:00:00');
-- Salesman expenses: RAVI KUMAR 750 in May, SUNIL DAS 400 in June.
INSERT INTO voucher (mno, mdate, narration, noofitem, printcopy) VALUES
 ('3001', '2024-05-20 00:00:00', 'TA/DA', 2, 0), ('3002', '2024-06-25 00:00:00', 'TA/DA', 2, 0);
INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount, cramount, autoinc) VALUES
 ('3001', '2024-05-20 00:00:00', 201, 'DR', 750, 0, 1), ('3001', '2024-05-20 00:00:00', 401, 'CR', 0, 750, 2),
 ('3002', '2024-06-25 00:00:00', 202, 'DR', 400, 0, 1), ('3002', '2024-06-25 00:00:00', 401, 'CR', 0, 400, 2);
