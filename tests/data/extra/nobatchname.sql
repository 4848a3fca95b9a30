-- A parameter row with no print name.
UPDATE parameter SET batchprintname = NULL;
