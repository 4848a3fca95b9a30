-- The PARACETAMOL scheme kept for all parties with no party code entered (Null, not 0).
UPDATE scheme SET pcode = NULL;
