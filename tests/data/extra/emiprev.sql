-- Extra rows (load after seed.sql): LIFE CARE PHARMACY (KOCHI) pays bills 1002 and 1006 by EMIs 2101 and 2102,
-- each with an unpaid instalment of 500 on 10 June and on 10 July 2024 (nothing adjusted).
INSERT INTO emi (emino, createdate, invno, loanamount, mobileno, partyname, pcode) VALUES
 (2101, '2024-05-20 00:00:00', '1002', 1000, '9400002101', 'LIFE CARE PHARMACY', 302),
 (2102, '2024-05-25 00:00:00', '1006', 1000, '9400002101', 'LIFE CARE PHARMACY', 302);
INSERT INTO emidetail (emino, emimonth, emiamount, paid, jrlno) VALUES
 (2101, '2024-06-10 00:00:00', 500, 0, 'J2101'), (2101, '2024-07-10 00:00:00', 500, 0, 'J2102'),
 (2102, '2024-06-10 00:00:00', 500, 0, 'J2103'), (2102, '2024-07-10 00:00:00', 500, 0, 'J2104');
