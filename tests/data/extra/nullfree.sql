-- Sale lines of COUGH SYRUP 100ML with no free quantity entered (Null, not 0).
UPDATE saledetail SET freequantity = NULL WHERE pno1 = 3;
