-- Extra rows for the loyalty card type period test (after seed.sql): card 2000 issued in the year with a
-- fee of 100.50, and card 2001 issued the year before, which the year's report leaves out.
INSERT INTO loyaltyparty (sno, sdate, cname, dob, fmhname, caste, designation, mobileno, cardtype, cvaliddate, cardno, cardfee, email, choice, totalpoint, curradds, locadds) VALUES
 ('2000', '2024-06-10 00:00:00', 'CITY MEDICALS', '1980-01-15 00:00:00', 'RAJAN', 'M', 'OWNER', '9400001000', 1000, '2025-06-09 00:00:00', 'GOLD-5002', 100.5, 'city@example.com', 'SMS', 10, 'MG ROAD', 'KOCHI'),
 ('2001', '2023-06-10 00:00:00', 'OLD CARD HOLDER', '1975-03-01 00:00:00', 'MENON', 'M', 'OWNER', '9400002000', 1000, '2024-06-09 00:00:00', 'GOLD-5003', 50, 'old@example.com', 'SMS', 5, 'MG ROAD', 'KOCHI');
