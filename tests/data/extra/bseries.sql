-- Extra row for the bill series collection sheet (after seed.sql): series '10' of two characters, which holds
-- every seeded sale bill (1001-1005).
INSERT INTO billseries (seriesname, billtype, serialno, seriessize) VALUES ('10', 'SALE', 1001, '2');
