-- COUGH SYRUP 100ML's only batch entered on the year's last day, so it has no rate before the year's end.
UPDATE stock SET entdate = '2025-03-31 00:00:00' WHERE pno1 = 3;
