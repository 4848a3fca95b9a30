-- Bill 1005's lines (30 x AMOXYCILLIN at 50, 50 x PARACETAMOL at 20) carry salesman RAVI KUMAR in batchtoprint;
-- the other eight lines carry none.
UPDATE saledetail SET batchtoprint = 'RAVI KUMAR' WHERE invno = '1005';
