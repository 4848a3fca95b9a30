-- Extra rows (load after seed.sql): a bank copy, a claim, a loyalty card, two bill collections, currency counts and purchase orders.
-- Bank copy 1000 (STATE BANK) sends bills 1001 and 1005 of CITY MEDICALS.
INSERT INTO bankcopy (sno, sdate, bankcode, partybank, add1, add2, bankcity, remarks) VALUES
 ('1000', '2024-06-20 00:00:00', 402, 'SBI MG ROAD', 'MG ROAD', 'ERNAKULAM', 'KOCHI', 'SENT BY COURIER');
INSERT INTO bankcopydetail (sno, pcode, invno, invdate, gross, cases, items, lrno, lrdate) VALUES
 ('1000', 301, '1001', '2024-05-06 00:00:00', 2000, 2, 2, 'LR-1000', '2024-05-07 00:00:00'),
 ('1000', 301, '1005', '2024-06-18 00:00:00', 2500, 3, 2, 'LR-1001', '2024-06-19 00:00:00');
-- Claim 1000 on purchase 1 (ALPHA LABS): 150 for broken strips of PARACETAMOL, settled with 100.
INSERT INTO claim (claimno, claimdate, pcode, [type], psno, remarks, settledamount, settleddate, settledmatter) VALUES
 (1000, '2024-05-10 00:00:00', 101, 'PUR', '1', 'BROKEN STRIPS', 100, '2024-06-15 00:00:00', 'CREDIT NOTE');
INSERT INTO claimdetail (claimno, pno1, matter, amount) VALUES (1000, 1, 'DAMAGED', 150);
-- Loyalty card type 1000 (series GOLD) and its card issued to CITY MEDICALS.
INSERT INTO loyaltycardtype (cardtypeno, series, startno, totalcards) VALUES (1000, 'GOLD', 5001, 100);
INSERT INTO loyaltyparty (sno, sdate, cname, dob, fmhname, caste, designation, mobileno, cardtype, cvaliddate, cardno, cardfee, email, choice, totalpoint, curradds, locadds) VALUES
 ('1000', '2024-05-02 00:00:00', 'CITY MEDICALS', '1980-01-15 00:00:00', 'RAJAN', 'M', 'OWNER', '9400001000', 1000, '2025-05-01 00:00:00', 'GOLD-5001', 250, 'city@example.com', 'SMS', 40, 'MG ROAD', 'KOCHI');
-- Bill collections: 1000 by RAVI KUMAR (cash 1000 from CITY MEDICALS), 1001 by SUNIL DAS (cheque 1400 from NEW HEALTH STORES).
INSERT INTO billadjustment (sno, sdate, salespersonno, districtno, billseries, pcode, total, discount, gross, chqamt, mop, tmop, billadjustments, collectedby, [type]) VALUES
 ('1000', '2024-06-10 00:00:00', 201, 1, '', 301, 1000, 0, 1000, 0, 'C', '', '', 201, 1),
 ('1001', '2024-06-20 00:00:00', 202, 2, '', 303, 1400, 0, 1400, 1400, 'H', '', '', 202, 1);
-- Tax plan '0' (the seed lines' tax) posts to account 1000 (accounttype 20), for the HSN summary.
INSERT INTO party (pcode, pname, accounttype, partydistrict, statecode, [state]) VALUES (1000, 'GST SALE 0%', 20, 1, 1, 'KERALA');
INSERT INTO taxplan (taxname, account, percent) VALUES ('0', 1000, 0);
-- Product 1000 (HSN 3004) and sale 1000 of it: 20 x ORS POWDER at 25 = 500 to LIFE CARE PHARMACY.
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, mrp, unit, prodpack) VALUES (1000, 'P1000', 'ORS POWDER', 103, 'SYRUPS', 1, 1, 30, 'SACHET', '3004');
INSERT INTO sale (invno, invdate, pcode, salespersonno, amount, gross, total, paid, invoicetype, [type], seriesname, csno, autoinc, noitem, printcopy, duedate) VALUES
 ('1000', '2024-07-10 00:00:00', 302, 201, 500, 500, 500, 0, 2, 'SALE', '', 1000, 1000, 1, 0, '2024-08-09 00:00:00');
INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, repqty, rate, amount, netamount, netrate, mrp, discount, discountper, tax, taxper, godownname, salespersonno, [type]) VALUES
 ('1000', 1000, 'O1A', 20, 0, 0, 25, 500, 500, 25, 30, 0, 0, 0, '0', 'MAIN', 201, 1);
-- Currency counts of collections: sale 1001 (2000 as 2 x 1000), sale 1000 (500 as 1 x 500 + 1 x 100, 1 x 100 refunded).
INSERT INTO rscollectiondetail (invno, invtype, camount, detail, detailrefund) VALUES
 ('1001', 'SALE', 2000, '2 0 0 0 0 0 0 0 0', ''),
 ('1000', 'SALE', 500, '0 1 1 0 0 0 0 0 0', '0 0 1 0 0 0 0 0 0');
-- Purchase orders to makers: 1000 to ALPHA LABS (300 + 10 free PARACETAMOL = 4500, 50 AMOXYCILLIN = 2000), 1001 to BETA PHARMA (100 COUGH SYRUP = 2800).
INSERT INTO companyorder (sno, [date], pcode, salespersonno, gross, noofitem, printcopy, narration) VALUES
 ('1000', '2024-05-01 00:00:00', 101, 0, 6500, 2, 0, 'MAY ORDER'),
 ('1001', '2024-06-01 00:00:00', 102, 0, 2800, 1, 0, 'JUNE ORDER');
INSERT INTO companyorderdetail (sno, pno1, batchno, quantity, free, rate, amount, mrp) VALUES
 ('1000', 1, '', 300, 10, 15, 4500, 25), ('1000', 2, '', 50, 0, 40, 2000, 60), ('1001', 3, '', 100, 0, 28, 2800, 45);
