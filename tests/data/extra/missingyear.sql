-- The company list names this year's own file, then a year whose file is missing (its row is left out).
INSERT INTO companylist (companyno, datafile) VALUES ('4001', 'pms17'), ('4002', 'pms16');
