-- Two collections of RAVI KUMAR from CITY MEDICALS, on 10 and 25 June 2024: each collection counts the party once.
INSERT INTO billadjustment (sno, sdate, salespersonno, districtno, billseries, pcode, total, discount, gross, chqamt, mop, tmop, billadjustments, collectedby, [type]) VALUES
 ('1000', '2024-06-10 00:00:00', 201, 1, '', 301, 1000, 0, 1000, 0, 'C', '', '', 201, 1),
 ('1002', '2024-06-25 00:00:00', 201, 1, '', 301, 500, 0, 500, 0, 'C', '', '', 201, 1);
