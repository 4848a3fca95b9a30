-- Register rows for Form11Registers and the salesman product-wise sale (after seed.sql):
-- cash payment voucher 2701 (2024-06-15): 400 paid to ALPHA LABS (Dr) out of CASH (Cr);
-- price-difference credit note 2701 (status 'P', no goods back) to LIFE CARE PHARMACY (RAVI KUMAR,
-- 2024-06-25): 10 x PARACETAMOL at 2 less = 20.
INSERT INTO voucher (mno, mdate, mop, narration, noofitem, printcopy) VALUES ('2701', '2024-06-15 00:00:00', 'C', 'FREIGHT PAID', 2, 0);
INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount, cramount, autoinc) VALUES
 ('2701', '2024-06-15 00:00:00', 101, 'Dr', 400, 0, 1), ('2701', '2024-06-15 00:00:00', 401, 'Cr', 0, 400, 2);
INSERT INTO credit (creditno, creditdate, pcode, salespersonno, amount, gross, paid, noofitem, postinginaccount, printcopy, remarks, cashdiscountamt, freight, lessdiscount, roundedoff) VALUES
 ('2701', '2024-06-25 00:00:00', 302, 201, 20, 20, 0, 1, -1, 0, 'RATE DIFFERENCE', 0, 0, 0, 0);
INSERT INTO creditdetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, amount, mrp, orgmrp, discount, discountper, taxamount, taxtype, godownname, salespersonno, [status], autoinc) VALUES
 ('2701', 1, 'P1A', 10, 0, 2, 2, 20, 25, 25, 0, 0, 0, '', 'MAIN', 201, 'P', 1);
