-- EvneVex database schema (SQLite). Every table and column the program's SQL names.
-- Dates are stored as text yyyy-MM-dd HH:mm:ss; Yes/No columns hold -1/0 as Access does.
-- The scratch tables (temp, temp1, temp3, temp4, tempptr, temp333, stockgodown) are ordinary tables.
CREATE TABLE IF NOT EXISTS adjustvalue (
  amount REAL,
  fromno TEXT COLLATE NOCASE,
  orderby INTEGER,
  tono TEXT COLLATE NOCASE,
  totype TEXT COLLATE NOCASE,
  [type] INTEGER
);
CREATE TABLE IF NOT EXISTS area (
  areaname TEXT COLLATE NOCASE,
  areano INTEGER,
  stateno INTEGER
);
CREATE TABLE IF NOT EXISTS bankcopy (
  add1 TEXT COLLATE NOCASE,
  add2 TEXT COLLATE NOCASE,
  bankcity TEXT COLLATE NOCASE,
  bankcode INTEGER,
  partybank TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS bankcopydetail (
  cases INTEGER,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  items INTEGER,
  lrdate DATETIME,
  lrno TEXT COLLATE NOCASE,
  pcode INTEGER,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS batchtable (
  batchtablename TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS billadjustment (
  billadjustments REAL,
  billseries TEXT COLLATE NOCASE,
  chqamt REAL,
  collectedby INTEGER,
  discount REAL,
  districtno INTEGER,
  gross REAL,
  mop TEXT COLLATE NOCASE,
  pcode INTEGER,
  salespersonno INTEGER,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE,
  tmop TEXT COLLATE NOCASE,
  total REAL,
  [type] INTEGER
);
CREATE TABLE IF NOT EXISTS billseries (
  billtype TEXT COLLATE NOCASE,
  serialno INTEGER,
  seriesname TEXT COLLATE NOCASE,
  seriessize TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS breakage (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER
);
CREATE TABLE IF NOT EXISTS breakagedetail (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE IF NOT EXISTS challan (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE,
  [type] INTEGER
);
CREATE TABLE IF NOT EXISTS challandetail (
  batchno TEXT COLLATE NOCASE,
  convqty REAL,
  discountamount REAL,
  godownname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  salerate REAL,
  sno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS claim (
  claimdate DATETIME,
  claimno INTEGER,
  pcode INTEGER,
  psno TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  settledamount REAL,
  settleddate DATETIME,
  settledmatter TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS claimdetail (
  amount REAL,
  claimno INTEGER,
  matter TEXT COLLATE NOCASE,
  pno1 INTEGER
);
CREATE TABLE IF NOT EXISTS commission (
  acgroup INTEGER,
  fromdate DATETIME,
  salesman INTEGER,
  sno TEXT COLLATE NOCASE,
  todate DATETIME
);
CREATE TABLE IF NOT EXISTS commissiondetail (
  commissionper REAL,
  company INTEGER,
  gno TEXT COLLATE NOCASE,
  partycode INTEGER,
  pno1 INTEGER,
  prodlevel4 INTEGER,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS commtt (
  commttno REAL,
  headqtr TEXT COLLATE NOCASE,
  msrno INTEGER
);
CREATE TABLE IF NOT EXISTS commttdetail (
  commttamt REAL,
  commttdate DATETIME,
  commttdonedate DATETIME,
  commttno REAL,
  invno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS company (
  companyinfo TEXT COLLATE NOCASE,
  [name] TEXT COLLATE NOCASE,
  prefix TEXT COLLATE NOCASE,
  yearfrom DATETIME,
  yearto DATETIME
);
CREATE TABLE IF NOT EXISTS companylist (
  companyno TEXT COLLATE NOCASE,
  datafile TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS companyorder (
  [date] DATETIME,
  footer TEXT COLLATE NOCASE,
  fromdate DATETIME,
  gross REAL,
  header TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  noofitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  salespersonno INTEGER,
  sno TEXT COLLATE NOCASE,
  todate DATETIME,
  total REAL
);
CREATE TABLE IF NOT EXISTS companyorderbilldetails (
  invno TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS companyorderdetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  free REAL,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS companyscheme (
  footer TEXT COLLATE NOCASE,
  frmdate DATETIME,
  header TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  pcode INTEGER,
  sno TEXT COLLATE NOCASE,
  todate DATETIME
);
CREATE TABLE IF NOT EXISTS companyschemedetail (
  firstpno1 INTEGER,
  firstpno1qty REAL,
  fromdate DATETIME,
  groupname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  secondpno1 INTEGER,
  secondpno1qty REAL,
  sno TEXT COLLATE NOCASE,
  todate DATETIME
);
CREATE TABLE IF NOT EXISTS companysub (
  cname TEXT COLLATE NOCASE,
  dbname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS credit (
  amount REAL,
  cashdiscountamt REAL,
  creditdate DATETIME,
  creditno TEXT COLLATE NOCASE,
  freight REAL,
  gross REAL,
  lessdiscount REAL,
  noofitem INTEGER,
  paid REAL,
  pcode INTEGER,
  postinginaccount INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER
);
CREATE TABLE IF NOT EXISTS creditdetail (
  amount REAL,
  autoinc INTEGER,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  salespersonno INTEGER,
  scheme TEXT COLLATE NOCASE,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS debit (
  amount REAL,
  creditdate DATETIME,
  creditno TEXT COLLATE NOCASE,
  gross REAL,
  lessdiscount REAL,
  noofitem INTEGER,
  otheradj REAL,
  pcode INTEGER,
  postinginaccount INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER
);
CREATE TABLE IF NOT EXISTS debitdetail (
  amount REAL,
  autoinc INTEGER,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  scheme TEXT COLLATE NOCASE,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS district (
  areano INTEGER,
  districtname TEXT COLLATE NOCASE,
  districtno INTEGER
);
CREATE TABLE IF NOT EXISTS doctor (
  pname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS emi (
  createdate DATETIME,
  emino INTEGER,
  invno TEXT COLLATE NOCASE,
  loanamount REAL,
  mobileno TEXT COLLATE NOCASE,
  partyname TEXT COLLATE NOCASE,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS emidetail (
  emiamount REAL,
  emimonth DATETIME,
  emino INTEGER,
  jrlno TEXT COLLATE NOCASE,
  paid REAL
);
CREATE TABLE IF NOT EXISTS footerdetail (
  acctype TEXT COLLATE NOCASE,
  autoinc INTEGER,
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  partycode INTEGER,
  pcode INTEGER,
  remarks TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS godown (
  godownname TEXT COLLATE NOCASE,
  godownno INTEGER
);
CREATE TABLE IF NOT EXISTS [group] (
  gno INTEGER,
  groupname TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS groupaccount (
  groupaccno INTEGER,
  groupname TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS hold (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER
);
CREATE TABLE IF NOT EXISTS holddetail (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE IF NOT EXISTS internalpara (
  fieldname1 TEXT COLLATE NOCASE,
  fieldvalue1 INTEGER
);
CREATE TABLE IF NOT EXISTS inventory (
  dateofinventory DATETIME,
  inventoryno INTEGER,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS inventorydetail (
  inventoryno INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE IF NOT EXISTS journal (
  cleardate DATETIME,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  mopdate DATETIME,
  mopno INTEGER,
  moppay TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  noofitem INTEGER,
  printcopy INTEGER,
  salespersonno INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS journaldetail (
  acctype TEXT COLLATE NOCASE,
  autoinc INTEGER,
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  paid REAL,
  partycode INTEGER,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS levelproducts (
  levelno INTEGER,
  pno1 INTEGER
);
CREATE TABLE IF NOT EXISTS loyaltycardtype (
  cardtypeno INTEGER,
  series TEXT COLLATE NOCASE,
  startno INTEGER,
  totalcards REAL
);
CREATE TABLE IF NOT EXISTS loyaltyparty (
  cardfee REAL,
  cardno TEXT COLLATE NOCASE,
  cardtype INTEGER,
  caste TEXT COLLATE NOCASE,
  choice TEXT COLLATE NOCASE,
  cname TEXT COLLATE NOCASE,
  curradds TEXT COLLATE NOCASE,
  cvaliddate DATETIME,
  designation TEXT COLLATE NOCASE,
  dob DATETIME,
  email TEXT COLLATE NOCASE,
  fmhname TEXT COLLATE NOCASE,
  locadds TEXT COLLATE NOCASE,
  mobileno TEXT COLLATE NOCASE,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE,
  totalpoint REAL
);
CREATE TABLE IF NOT EXISTS loyaltysetting (
  amtperpoint REAL,
  applyon TEXT COLLATE NOCASE,
  fdate DATETIME,
  gno INTEGER,
  pno1 INTEGER,
  slabrs REAL,
  tdate DATETIME
);
CREATE TABLE IF NOT EXISTS meeting (
  continue INTEGER,
  mdate DATETIME,
  narration TEXT COLLATE NOCASE,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS mjournal (
  cleardate DATETIME,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  mopdate DATETIME,
  mopno INTEGER,
  moppay TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  printcopy INTEGER,
  salespersonno INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS mjournaldetail (
  acctype TEXT COLLATE NOCASE,
  autoinc INTEGER,
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  paid REAL,
  partycode INTEGER,
  pcode INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS mledger (
  pcode INTEGER,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS [money] (
  cleardate DATETIME,
  collectedby INTEGER,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  mopdate DATETIME,
  mopno INTEGER,
  moppay TEXT COLLATE NOCASE,
  mrecno TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  noofitem INTEGER,
  printcopy INTEGER,
  salespersonno INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS moneydetail (
  acctype TEXT COLLATE NOCASE,
  autoinc INTEGER,
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  padjustment REAL,
  paid REAL,
  partycode INTEGER,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS mreceiptissue (
  fromno TEXT COLLATE NOCASE,
  issuedate DATETIME,
  issueno INTEGER,
  pcode INTEGER,
  seriesname TEXT COLLATE NOCASE,
  tono TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS msr (
  msrname TEXT COLLATE NOCASE,
  msrno INTEGER,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS openingbalance (
  cramount REAL,
  [date] DATETIME,
  dramount REAL,
  duedate DATETIME,
  narration TEXT COLLATE NOCASE,
  no1 TEXT COLLATE NOCASE,
  paid REAL,
  pcode INTEGER,
  prodgroup TEXT COLLATE NOCASE,
  salespersonno INTEGER,
  taxamount REAL,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS orderin (
  [date] DATETIME,
  footer TEXT COLLATE NOCASE,
  gross REAL,
  header TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  noofitem INTEGER,
  otheradj REAL,
  pcode INTEGER,
  printcopy INTEGER,
  refno TEXT COLLATE NOCASE,
  salespersonno INTEGER,
  sno TEXT COLLATE NOCASE,
  total REAL,
  validdate DATETIME
);
CREATE TABLE IF NOT EXISTS orderindetail (
  amount REAL,
  free REAL,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS pack (
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  autoinc INTEGER,
  [convert] INTEGER,
  csno INTEGER,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  lrdate DATETIME,
  lrno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE,
  transport TEXT COLLATE NOCASE,
  [type] INTEGER
);
CREATE TABLE IF NOT EXISTS packdetail (
  batchno TEXT COLLATE NOCASE,
  convqty REAL,
  discount REAL,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL,
  taxper TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS packreturndetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  godownname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  [status] TEXT COLLATE NOCASE,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS parameter (
  batchprintname TEXT COLLATE NOCASE,
  billseriessize INTEGER,
  centraltaxname TEXT COLLATE NOCASE,
  decimalupto INTEGER,
  discount2total INTEGER,
  discount3total INTEGER,
  discount4total INTEGER,
  discount5total INTEGER,
  godown TEXT COLLATE NOCASE,
  localtaxname TEXT COLLATE NOCASE,
  medicinecode TEXT COLLATE NOCASE,
  multidiscount INTEGER,
  outstandingage1 INTEGER,
  outstandingage2 INTEGER,
  outstandingage3 INTEGER,
  purchasereportword TEXT COLLATE NOCASE,
  salereportword TEXT COLLATE NOCASE,
  salespersonshow INTEGER,
  showkot INTEGER,
  threediscount INTEGER,
  tinreportword TEXT COLLATE NOCASE,
  toutreportword TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS party (
  accounttype INTEGER,
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  address3 TEXT COLLATE NOCASE,
  bstno TEXT COLLATE NOCASE,
  cdate DATETIME,
  city TEXT COLLATE NOCASE,
  contactperson TEXT COLLATE NOCASE,
  cropening REAL,
  cstno TEXT COLLATE NOCASE,
  dlno TEXT COLLATE NOCASE,
  dropening REAL,
  email TEXT COLLATE NOCASE,
  faxno TEXT COLLATE NOCASE,
  interestrate REAL,
  msrno INTEGER,
  partydistrict INTEGER,
  pcode INTEGER,
  phone1 TEXT COLLATE NOCASE,
  phone2 TEXT COLLATE NOCASE,
  phone3 TEXT COLLATE NOCASE,
  pincode TEXT COLLATE NOCASE,
  pname TEXT COLLATE NOCASE,
  prefby TEXT COLLATE NOCASE,
  [state] TEXT COLLATE NOCASE,
  statecode INTEGER,
  [status] TEXT COLLATE NOCASE,
  transport TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS partydetail (
  dob DATETIME,
  impdate DATETIME,
  pcode INTEGER,
  saletype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS processing (
  batchno TEXT COLLATE NOCASE,
  dateofprocessing DATETIME,
  expdate DATETIME,
  mfgcost TEXT COLLATE NOCASE,
  mfgdate DATETIME,
  naration TEXT COLLATE NOCASE,
  planforprocessing TEXT COLLATE NOCASE,
  processingname TEXT COLLATE NOCASE,
  prodloss TEXT COLLATE NOCASE,
  qcqty REAL,
  rejqty REAL,
  remarks TEXT COLLATE NOCASE,
  rnopm TEXT COLLATE NOCASE,
  rnorm TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS processingindetail (
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE,
  inpno1 INTEGER,
  inpno1qty REAL,
  processingname TEXT COLLATE NOCASE,
  rate REAL
);
CREATE TABLE IF NOT EXISTS processingoutdetail (
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE,
  outpno1 INTEGER,
  outpno1qty REAL,
  processingname TEXT COLLATE NOCASE,
  rate REAL
);
CREATE TABLE IF NOT EXISTS prodlevel1 (
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS prodlevel2 (
  level1no INTEGER,
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS prodlevel3 (
  level2no INTEGER,
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS prodlevel4 (
  level3no INTEGER,
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS prodstockopening (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  fromgno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  quantity REAL,
  quantityfree REAL,
  repqty REAL,
  [status] TEXT COLLATE NOCASE,
  togno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS product (
  commission REAL,
  company INTEGER,
  cspoint REAL,
  dpack TEXT COLLATE NOCASE,
  groupname TEXT COLLATE NOCASE,
  mrp REAL,
  noofcase INTEGER,
  pack1 INTEGER,
  pack2 INTEGER,
  pname TEXT COLLATE NOCASE,
  pno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  prodpack TEXT COLLATE NOCASE,
  rack TEXT COLLATE NOCASE,
  saleableno TEXT COLLATE NOCASE,
  unit TEXT COLLATE NOCASE,
  weight REAL
);
CREATE TABLE IF NOT EXISTS purchase (
  autoinc INTEGER,
  cashdiscount REAL,
  cashdiscountamount REAL,
  duedate DATETIME,
  exciseamt REAL,
  frieght REAL,
  gross REAL,
  invamt REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  invoicetype INTEGER,
  kotamt REAL,
  noitem INTEGER,
  otheradj REAL,
  paid REAL,
  pcode INTEGER,
  printcopy INTEGER,
  proddis REAL,
  purtype INTEGER,
  rdpermitno TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE,
  total REAL,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS purchasedetail (
  actualrate REAL,
  batchno TEXT COLLATE NOCASE,
  cstsuffered TEXT COLLATE NOCASE,
  discountamount REAL,
  discountper INTEGER,
  excise REAL,
  excisecstamt REAL,
  godownname TEXT COLLATE NOCASE,
  kotamount REAL,
  mrp REAL,
  netrate REAL,
  orgmrp INTEGER,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  salerate REAL,
  scheme TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE,
  tax REAL,
  taxper TEXT COLLATE NOCASE,
  total REAL,
  traderate REAL
);
CREATE TABLE IF NOT EXISTS purchaselabourdetail (
  batchno TEXT COLLATE NOCASE,
  labourname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  qty REAL,
  sno TEXT COLLATE NOCASE,
  unloadingrate REAL,
  unloadingtopay REAL
);
CREATE TABLE IF NOT EXISTS purchasetype (
  purchasetype TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS purreturndetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS quotation (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  orderno TEXT COLLATE NOCASE,
  pcode INTEGER,
  printcopy INTEGER
);
CREATE TABLE IF NOT EXISTS [release] (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER
);
CREATE TABLE IF NOT EXISTS releasedetail (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE IF NOT EXISTS replacein (
  amount REAL,
  creditdate DATETIME,
  creditno TEXT COLLATE NOCASE,
  gross REAL,
  lessdiscount REAL,
  noofitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  prodtax REAL,
  refno TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  rploutno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS replaceindetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  scheme TEXT COLLATE NOCASE,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS replaceout (
  cashdiscount REAL,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  prodwisediscount REAL,
  prodwisetax REAL,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  total REAL
);
CREATE TABLE IF NOT EXISTS replaceoutdetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  fixqty REAL,
  fixrate REAL,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate REAL,
  rate1 REAL,
  repqty TEXT COLLATE NOCASE,
  scheme TEXT COLLATE NOCASE,
  tax REAL,
  taxper TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS rscollectiondetail (
  camount REAL,
  detail TEXT COLLATE NOCASE,
  detailrefund TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  invtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS sale (
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  amount REAL,
  autoinc INTEGER,
  camount REAL,
  cashdiscount REAL,
  cgross REAL,
  challandate DATETIME,
  challanno TEXT COLLATE NOCASE,
  cmrprpl REAL,
  cproddiscount INTEGER,
  croundedoff REAL,
  csno INTEGER,
  doctorno INTEGER,
  duedate DATETIME,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  invoicetype INTEGER,
  lrdate DATETIME,
  lrno TEXT COLLATE NOCASE,
  nofcases INTEGER,
  noitem INTEGER,
  otheradj REAL,
  paid REAL,
  pcode INTEGER,
  printcopy INTEGER,
  privatemark REAL,
  prodwisediscount REAL,
  prodwisetax REAL,
  rdpermit TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER,
  seriesname TEXT COLLATE NOCASE,
  total REAL,
  transport TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS saledetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  batchtoprint TEXT COLLATE NOCASE,
  discount REAL,
  discount1amt REAL,
  discount2amt REAL,
  discount3amt REAL,
  discount4amt REAL,
  discountper INTEGER,
  discountrs REAL,
  disfornet REAL,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  mrp REAL,
  netamount REAL,
  netrate REAL,
  orgmrp INTEGER,
  orgrate REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  recpos INTEGER,
  repqty REAL,
  salesman TEXT COLLATE NOCASE,
  salespersonno INTEGER,
  tax REAL,
  taxper TEXT COLLATE NOCASE,
  [type] INTEGER
);
CREATE TABLE IF NOT EXISTS salesreturndetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  expdate DATETIME,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  salesmanno INTEGER,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS saletype (
  saletype TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS [sample] (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  postinginreport INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS sampledetail (
  batchno TEXT COLLATE NOCASE,
  discount REAL,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL,
  taxper TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS scheme (
  [from] DATETIME,
  pcode INTEGER,
  pnofrom INTEGER,
  pnoon INTEGER,
  scheme1 REAL,
  scheme2 REAL,
  [to] DATETIME
);
CREATE TABLE IF NOT EXISTS shiftmaster (
  fromtime DATETIME,
  shiftname TEXT COLLATE NOCASE,
  totime DATETIME
);
CREATE TABLE IF NOT EXISTS shortage (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS shortagedetail (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE IF NOT EXISTS sizedata (
  batchno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  recordof TEXT COLLATE NOCASE,
  rno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS [state] (
  statename TEXT COLLATE NOCASE,
  stateno INTEGER
);
CREATE TABLE IF NOT EXISTS statemaster (
  statecode INTEGER,
  statename TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS stock (
  batchno TEXT COLLATE NOCASE,
  entdate DATETIME,
  excise REAL,
  expdate DATETIME,
  instrate REAL,
  mrp REAL,
  netrate REAL,
  pno1 INTEGER,
  pno2 INTEGER,
  purchaserate REAL,
  salerate REAL,
  traderate REAL
);
CREATE TABLE IF NOT EXISTS stockgodown (
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS stocktransfer (
  batchno TEXT COLLATE NOCASE,
  drivername TEXT COLLATE NOCASE,
  farechargeperqty REAL,
  fromgno TEXT COLLATE NOCASE,
  lrno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  sdate DATETIME,
  togno TEXT COLLATE NOCASE,
  totalfarechargeperqtyamt REAL,
  transferno INTEGER
);
CREATE TABLE IF NOT EXISTS surplus (
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  noitem INTEGER,
  pcode INTEGER,
  printcopy INTEGER,
  remarks TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS surplusdetail (
  batchno TEXT COLLATE NOCASE,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE IF NOT EXISTS target (
  amount REAL,
  districtno INTEGER,
  msrno INTEGER,
  salesmanno INTEGER,
  targetdate DATETIME,
  targetmonth DATETIME,
  targetno INTEGER
);
CREATE TABLE IF NOT EXISTS targetdetail (
  quantity REAL,
  rate REAL,
  targetno INTEGER
);
CREATE TABLE IF NOT EXISTS taxplan (
  account INTEGER,
  afterbefore INTEGER,
  applicablefor INTEGER,
  calculateon TEXT COLLATE NOCASE,
  lessperonamt REAL,
  orderby INTEGER,
  percent REAL,
  reimbursable INTEGER,
  schemewisetaxplan TEXT COLLATE NOCASE,
  taxinqty REAL,
  taxname TEXT COLLATE NOCASE,
  taxonfree REAL,
  taxonrate REAL,
  taxplanaccount TEXT COLLATE NOCASE,
  taxsur REAL
);
CREATE TABLE IF NOT EXISTS taxplanstructure (
  accountno INTEGER,
  gsttype INTEGER
);
CREATE TABLE IF NOT EXISTS [temp] (
  dinteger INTEGER,
  dlong INTEGER,
  dlong1 INTEGER,
  dstring TEXT COLLATE NOCASE,
  dstring1 TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS temp1 (
  ddate1 DATETIME,
  ddate2 DATETIME,
  dlong INTEGER,
  dstring TEXT COLLATE NOCASE,
  dstring1 TEXT COLLATE NOCASE,
  dstring2 TEXT COLLATE NOCASE,
  dstring3 TEXT COLLATE NOCASE,
  dstring4 TEXT COLLATE NOCASE,
  dstring5 TEXT COLLATE NOCASE,
  dstring6 TEXT COLLATE NOCASE,
  dstring7 TEXT COLLATE NOCASE,
  dstring8 TEXT COLLATE NOCASE,
  pdouble1 REAL,
  pdouble2 REAL,
  pdouble3 REAL
);
CREATE TABLE IF NOT EXISTS temp3 (
  string1 TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS temp333 (
  barcodepno TEXT COLLATE NOCASE,
  batchno TEXT COLLATE NOCASE,
  dinteger1 INTEGER,
  dlong INTEGER,
  dstring TEXT COLLATE NOCASE,
  dstring1 TEXT COLLATE NOCASE,
  mfg TEXT COLLATE NOCASE,
  packing TEXT COLLATE NOCASE,
  pno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS temp4 (
  double1 REAL
);
CREATE TABLE IF NOT EXISTS tempptr (
  companyname TEXT COLLATE NOCASE,
  groupname TEXT COLLATE NOCASE,
  pno1 TEXT COLLATE NOCASE,
  productname TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS tinreturndetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS toutreturndetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  creditno TEXT COLLATE NOCASE,
  discount REAL,
  discountper INTEGER,
  expdate DATETIME,
  godownname TEXT COLLATE NOCASE,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  salesmanno INTEGER,
  [status] TEXT COLLATE NOCASE,
  taxamount REAL,
  taxtype TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS transferin (
  autoinc INTEGER,
  cashdiscount REAL,
  cashdiscountamount INTEGER,
  duedate DATETIME,
  exciseamt REAL,
  frieght REAL,
  gross REAL,
  invamt REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  invoicetype INTEGER,
  kotamt REAL,
  noitem INTEGER,
  otheradj REAL,
  paid REAL,
  pcode INTEGER,
  postinginaccount INTEGER,
  postinginreport INTEGER,
  printcopy INTEGER,
  proddis REAL,
  purtype INTEGER,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER,
  sdate DATETIME,
  sno TEXT COLLATE NOCASE,
  total REAL,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS transferindetail (
  actualrate REAL,
  batchno TEXT COLLATE NOCASE,
  batchtoprint TEXT COLLATE NOCASE,
  cstsuffered TEXT COLLATE NOCASE,
  discountamount REAL,
  discountper INTEGER,
  excise REAL,
  excisecstamt REAL,
  godownname TEXT COLLATE NOCASE,
  kotamount REAL,
  mrp REAL,
  netrate REAL,
  orgmrp INTEGER,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  salerate REAL,
  sno TEXT COLLATE NOCASE,
  tax REAL,
  taxper TEXT COLLATE NOCASE,
  total REAL,
  traderate REAL
);
CREATE TABLE IF NOT EXISTS transferout (
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  amount REAL,
  autoinc INTEGER,
  camount REAL,
  cashdiscount REAL,
  cgross REAL,
  challandate DATETIME,
  challanno TEXT COLLATE NOCASE,
  cmrprpl REAL,
  cproddiscount INTEGER,
  csno INTEGER,
  doctorno INTEGER,
  duedate DATETIME,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  invoicetype INTEGER,
  lrdate DATETIME,
  lrno TEXT COLLATE NOCASE,
  nofcases INTEGER,
  noitem INTEGER,
  otheradj REAL,
  paid REAL,
  pcode INTEGER,
  postinginaccount INTEGER,
  postinginreport INTEGER,
  printcopy INTEGER,
  privatemark REAL,
  prodwisediscount REAL,
  prodwisetax REAL,
  rdpermit TEXT COLLATE NOCASE,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  salespersonno INTEGER,
  total REAL,
  transport TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS transferoutdetail (
  amount REAL,
  batchno TEXT COLLATE NOCASE,
  batchtoprint TEXT COLLATE NOCASE,
  discount REAL,
  discount1 TEXT COLLATE NOCASE,
  discount1amt REAL,
  discount2 TEXT COLLATE NOCASE,
  discount2amt REAL,
  discount3 TEXT COLLATE NOCASE,
  discount3amt REAL,
  discount4 TEXT COLLATE NOCASE,
  discount4amt REAL,
  discount5 TEXT COLLATE NOCASE,
  discountper INTEGER,
  discountrs REAL,
  disfornet REAL,
  freequantity REAL,
  godownname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  mrp REAL,
  netamount REAL,
  netrate REAL,
  orgmrp INTEGER,
  orgrate REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  recpos INTEGER,
  repqty REAL,
  salespersonno INTEGER,
  tax REAL,
  taxper TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS unit (
  subhead1 TEXT COLLATE NOCASE,
  unitname TEXT COLLATE NOCASE,
  unitno TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS userlog (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  logdate DATETIME,
  operator TEXT COLLATE NOCASE,
  title TEXT COLLATE NOCASE,
  details TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS vchtype (
  entype INTEGER,
  [type] INTEGER,
  vchname TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS voucher (
  cleardate DATETIME,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  mopdate DATETIME,
  mopno INTEGER,
  moppay TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  noofitem INTEGER,
  printcopy INTEGER,
  salespersonno INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE IF NOT EXISTS voucherdetail (
  acctype TEXT COLLATE NOCASE,
  autoinc INTEGER,
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  partycode INTEGER,
  pcode INTEGER
);
CREATE TABLE IF NOT EXISTS wholesale (
  cashdiscount REAL,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT COLLATE NOCASE,
  pcode INTEGER,
  prodwisediscount REAL,
  remarks TEXT COLLATE NOCASE,
  roundedoff REAL,
  total REAL
);
CREATE TABLE IF NOT EXISTS wholesaledetail (
  amount REAL,
  discount REAL,
  invno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE
);

-- Rows the program cannot run without (defaults as the code reads them).
-- parameter: one row, read with "select * from parameter". decimalupto 2 = two decimal places,
-- batchprintname 'BATCH' (the code's fallback), godown NULL = godowns not in use,
-- salespersonshow 1 = salesman taken from the bill (2 = from the bill lines),
-- outstandingage 30/60/90 days, multidiscount/threediscount 0 = off.
INSERT INTO parameter (batchprintname, billseriessize, centraltaxname, decimalupto, discount2total, discount3total,
  discount4total, discount5total, godown, localtaxname, medicinecode, multidiscount, outstandingage1, outstandingage2,
  outstandingage3, purchasereportword, salereportword, salespersonshow, showkot, threediscount, tinreportword, toutreportword)
SELECT 'BATCH', 1, 'CST', 2, 0, 0, 0, 0, NULL, 'VAT', NULL, 0, 30, 60, 90, 'PUR', 'SALE', 1, 0, 0, 'TIN', 'TOUT'
WHERE NOT EXISTS (SELECT 1 FROM parameter);
-- internalpara: the flag the commission reports read by name (0 = off, the code's default).
INSERT INTO internalpara (fieldname1, fieldvalue1)
SELECT 'InReportUseRefbyForCompany', 0
WHERE NOT EXISTS (SELECT 1 FROM internalpara WHERE fieldname1 = 'InReportUseRefbyForCompany');
