-- BatchName and DecimalUpto24Num read the parameter row: a print name and three decimals.
UPDATE parameter SET batchprintname = 'LOT', decimalupto = 3;
