Partial Class frmMDIForME
    ' MIS Reports: family | caption | routine of EvneVex. Every entry opens a new Extra1New.
    Private Shared ReadOnly MisReports() As String = { _
        "AgeOutMASTERParty|AGE OUTSTANDING MASTER PARTY WISE|NK_AgeOutMASTERParty_MAIN", _
        "AgeOutState|State Wise Age Wise Outstanding|AgeOutState_main", _
        "AreaCollMonthlyMYear|Area Wise Monthly Collection Report(Multi Year)|MR_AreaCollMonthlyMYear_060116", _
        "bankreport|Bank Copy Report [Party Wise]|bankreport_main", _
        "BillCollectionReport|Product Wise Report For Sales Man|Sk_BillCollectionReport_250310_Main", _
        "BillWiseCollectionReport|Bill Collection Detail Report|as_BillWiseCollectionReport_230911_Main", _
        "BillWiseCollectionReport|Product Wise Report For Sales Man|as_BillWiseCollectionReport_230911_Main_g170318", _
        "BrandWiseMonthlyReport|BRAND SM-HQ-PY WISE SALE RPT (M)|AS_BrandWiseMonthlyReport_201111_Main", _
        "CardList|Loyalty Program CardList|MR_CardList_Main", _
        "CardTypeReport|LoyaltyProgram, Loyalty CardType Wise|MR_CardTypeReport_Main", _
        "CashFlow|CASH FLOW ACCOUNT SPECIAL|Sk_CashFlow_240310_main", _
        "ClaimRegister|OTHER REPORT CLAIM REGISTER|SK_ClaimRegister_Main", _
        "Co_SDSKUwiseMnthwiseValVol|Co_SD SKUwise Mnthwise Val Vol|Nk_Co_SDSKUwiseMnthwiseValVol_Main", _
        "CommodityWiseSale|Sale HSN Summary Report - RG_CommodityWiseSale_Main|RG_CommodityWiseSale_Main", _
        "CommodityWiseSale|Sale HSN Summary Report - RG_CommodityWiseSale_Main_g27052019|RG_CommodityWiseSale_Main_g27052019", _
        "CompanyPartySaleReport|Party Wise Company Sale Report|SK_CompanyPartySaleReport_main", _
        "CompanyPartyWiseSaleSummary|BILLING TREND COMPANY/ PARTY WISE|AS_CompanyPartyWiseSaleSummary_241111_Main", _
        "CompanyProductwise|Purchase Order Product Wise|NK_CompanyProductwise220713_Main", _
        "CompanyProfitReport|HQtr/Party Wise Sale Report|SK_CompanyProfitReport_MAIN", _
        "CompanySalesSalesmanWise||| SalesMan Wise Company Wise Special Report |||Sk_CompanySalesSalesmanWise_G27052022", _
        "CompanySalesSalesmanWise|SALES MAN WISE COMPANY WISE SALE|Sk_CompanySalesSalesmanWise_Main", _
        "CompanyWiseInvestment|Investment Analysis, Company Wise|CompanyWiseInvestment_Main", _
        "CompPartyProductReport|Company/Party Wise Comparative Analysis|SK_CompPartyProductReport_Main", _
        "CompPartyWiseSaleReport||| Monthly Company Comparative Analysis |||MRV_CompPartyWiseSaleReport_G100821", _
        "CompProductWiseSaleReportCompany_All|Monthly Comparison (All Company) - CompProductWiseSaleReportCompany_All_Main|CompProductWiseSaleReportCompany_All_Main", _
        "CompProductWiseSaleReportCompany_All|Monthly Comparison (All Company) - CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021|CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021", _
        "ContributionAnalysisPartyVsCompany_Report|Contribution Report Total Monthl Company Party|AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN", _
        "ContributionAnalysisPartyVsCompany_Report|Brand Wise Monthly Report|AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN_g170318", _
        "CurrencyTransactionReport|Currency Collection Report|as_CurrencyTransactionReport_151011_Main", _
        "DailySalesManReport||| SalesMan Wise Daily Special Report |||SK_DailySalesManReport", _
        "dailysalestracker|DAILY SALES TRACKER SALESMAN WISE|as_dailysalestracker_290712_Main", _
        "DailySalesummary|PLU SALE REPORT (DAILY -Z)|RG_DailySalesummary_g030119", _
        "DailySaleTransferReport|Daily Sale/Transferout Report|SK_DailySaleTransferReport_main", _
        "DailyStatusReport|Daily Check LIST|SK_DailyStatusReport_Main", _
        "Disp_ReportCommTT30|Bill Wise Outstanding Committment Report|K_Disp_ReportCommTT30_Main", _
        "EmiDueList|EMI Due List Interest Calculation|MR_EmiDueList", _
        "EmiList||| EMI Listing Interest Calculation |||MR_EmiList", _
        "ExpenseReport|Expense Monthly Accounts Special|SK_ExpenseReport_NOV2009_Main", _
        "ExpenseReport_SaleType_State_SalesManWise|Sale type wise Report|as_ExpenseReport_SaleType_State_SalesManWise_main", _
        "ExtractRegister|EXTRACT OF WAREHOUSE STOCK REGISTER - MR_ExtractRegister_Main|MR_ExtractRegister_Main", _
        "ExtractRegister|EXTRACT OF WAREHOUSE STOCK REGISTER - MR_ExtractRegister_Main_Original|MR_ExtractRegister_Main_Original", _
        "Form11Registers||Form11Registers", _
        "FreeRplDiscountReport|Scheme Ledger(Product Wise)|FreeRplDiscountReport_MAIN", _
        "GodownTransactionProductWise|Godown Wise Stock Ledger|Sk_GodownTransactionProductWise_MAIN", _
        "GodownTransactionProductWise|DAILY SALES TRACKER|Sk_GodownTransactionProductWise_MAIN_g300418", _
        "GodownWiseStock|Comapny Wise Godown Wise Stock / Godown Wise Stock|RG_GodownWiseStock", _
        "GPDetail|GP DETAIL REPORT - MR_GPDetail_g26042018|MR_GPDetail_g26042018", _
        "GPDetail|GP DETAIL REPORT - MR_GPDetail_Main|MR_GPDetail_Main", _
        "GPDetail|LC REGISTER|MR_GPDetail_Main_Original", _
        "GroupProductDetailReport|GROUP WISE STOCK REPORT|Sk_GroupProductDetailReport_main", _
        "GstInputOutput|GST SALE BASED TAX REPORT - MR_GstInputOutput_g23022019|MR_GstInputOutput_g23022019", _
        "GstInputOutput|GST SALE BASED TAX REPORT - MR_GstInputOutput_Main|MR_GstInputOutput_Main", _
        "GstInputOutput|GST SALE BASED TAX REPORT - MR_GstInputOutput_Main_SingleYear|MR_GstInputOutput_Main_SingleYear", _
        "HeadQtrOutstandings|HQtr Outstandings SuMMary|SK_HeadQtrOutstandings_NOV2009_main", _
        "HQRCompLevelProdSale|Company Wise Level Product Sale Report|Sk_HQRCompLevelProdSale_280510_MAIN", _
        "HQRLevelPartySale|HQtr/LEVEL/PARTY WISE SALE REPORT|Sk_HQRLevelPartySale_280510_main", _
        "HQRLevelProdSale|HQtr/Level Wise Product Sale Report|Sk_HQRLevelProdSale_280510_main", _
        "HQRMBODetailReport|HQtr WISE MBO REPORT|Sk_HQRMBODetailReport_MAIN", _
        "HQRWiseSalesmanPayment|SALES MAN BILL PAYMENT DETAIL|Sk_HQRWiseSalesmanPayment_250310_Main", _
        "HSNBillCopyDateWise|HSN BILL COPY|RG_HSNBillCopyDateWise_Main", _
        "ImportantDateAndMeetingReport|Important Date && Meeting Report|As_ImportantDateAndMeetingReport_240511_Main", _
        "IncomeReportAREA|Income Report Area Wise|NK_IncomeReportAREA_MAIN", _
        "interest_DueDate|OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ] - NK_interest_DueDate_Main|NK_interest_DueDate_Main", _
        "interest_DueDate|OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ] - NK_interest_DueDate_Main_Original|NK_interest_DueDate_Main_Original", _
        "interest_PURCHASE|COMPANY WISE DUE DATE INTEREST|NK_interest_PURCHASE_Main", _
        "invoiceprintreport|Additional Report->Invoice Print Report|as_invoiceprintreport_200911_MAIN", _
        "LableWiseSale|LABEL WISE SALE REPORT BILL ALL|NK_LableWiseSale_Main", _
        "Labourledger|Labour Ledger|MR_Labourledger_Main", _
        "LCNum|ADDITIONAL REPORT>LC NUMBER REPORT|MR_LCNum_Main", _
        "LCNum|LC Number Report|MR_LCNum_Main_G140318", _
        "LCRegister|LC REGISTER|MR_LCRegister_Main", _
        "ledgerpartywise|Ledger With Prod Detail|ledgerpartywise_Main_p", _
        "Lorryledger|OTHER REPORT>ADDITIONAL REPORT>LC Number Report|MR_Lorryledger_Main", _
        "LoyaltyDetail|Loyalty Program, Loyalty Detail Summary - LoyaltyDetailDetail|LoyaltyDetailDetail", _
        "LoyaltyDetail|Loyalty Program, Loyalty Detail Summary - LoyaltyDetailSummary|LoyaltyDetailSummary", _
        "LoyaltyDetail|LoyaltyProgram, LoyaltyDetailSummary|LoyaltyDetailSummary_main_Original", _
        "MainWithDetailCompare|DATA DIFF - Sk_MainWithDetailCompare_main|Sk_MainWithDetailCompare_main", _
        "MainWithDetailCompare|DATA DIFF - Sk_MainWithDetailCompare_main_g170318|Sk_MainWithDetailCompare_main_g170318", _
        "ManualReceiptIssueDetailReport|Company/Product Wise Debit Register|As_ManualReceiptIssueDetailReport_240511_Main", _
        "MasterMonthlyReportAREA||| Master Monthly [State / Area] Wise (Other Report) |||SK_MasterMonthlyReportAREA_Main", _
        "MasterMonthlyReportHQR||| Master Monthly HQtr Wise (Other Report) |||SK_MasterMonthlyReportHQR_Main", _
        "MasterMonthlyReportParty||| HQtr Party Wise Master Monthly Report |||SK_MasterMonthlyReportParty", _
        "MasterMonthlyReportParty|Master Monthly Report Party|SK_MasterMonthlyReportParty_g13022019", _
        "MoneyReceiptRegister||Sk_MoneyReceiptRegister_NOV2009_g311218", _
        "MonthExecutiveProductGroupWiseSummary|EXUCITIVE GROUP SALES SUMMARY|as_MonthExecutiveProductGroupWiseSummary_Main", _
        "MonthExecutiveProductGroupWiseSummary||| EXECUTIVE GROUP SALES SUMMARY-TE (Special Report) |||as_Report2_SummaryEXP", _
        "MonthlyCompanyReport|Comparative Analysis,Company Wise (Monthly)|SK_MonthlyCompanyReport_MAIN", _
        "MonthlyPartyReportnew|Company/Product Wise Debit Register|SK_MonthlyPartyReportnew_Main", _
        "MonthlyReport|Monthly Analysis,Monthly Sale/Purchase Report|SK_MonthlyReport_Main", _
        "MOST_FASTMOVINGREPORT|MOST FAST MOVING REPORT|NK_MOST_FASTMOVINGREPORT_Main", _
        "MReceiptDetail|Salesman Manual Receipt Bills Detail|SK_MReceiptDetail_100710_Main", _
        "MultipleYearCollectionHqr|MULTIYEAR-COLLECTION [HQtr/PARTY WISE]|SK_MultipleYearCollectionHqr_090210_Main", _
        "MultipleYearSaleReportComp|MULTIYEAR->SALE COMPANY/PRODUCT|SK_MultipleYearSaleReportComp_090210_Main", _
        "MultipleYearSaleReportHqr|MULTIYEAR->SALE HQTR/PRODUCT|SK_MultipleYearSaleReportHqr_090210_Main", _
        "MultipleYearSaleReportHqrParty|Multi Year Sale HQtr / Party|SK_MultipleYearSaleReportHqrParty_090210_main", _
        "MultiYearSaleStateMonthly|MULTIYEAR SALE COLL CREDIT[STATE/PARTY WISE]|SK_MultiYearSaleStateMonthly_090210_Main", _
        "NonMvngStkReportVolVal||| RSwise Mnthwse PB Bill Vol Val (Special Report) |||nk_NonMvngStkReportVolVal", _
        "OrderinBillwise|Godown Transfer Product Wise|NK_OrderinBillwise210713_Main", _
        "OrderinProductwise|Sale Order Product Wise [Special Other Report]|NK_OrderinProductwise220713_Main", _
        "OutletTraker|OUTLET CONVERTER SALESMAN WISE|as_OutletTraker_290712_Main", _
        "OutStandingsSalesManWise|Salesman Wise Outstandings|SK_OutStandingsSalesManWise_Main", _
        "PartyBirthDateAndImportantDateReport|OTHER REPORT->PARTY BIRTH DAY/IMP. DAY REPORT|As_PartyBirthDateAndImportantDateReport_040611_MAIN", _
        "PartyCompReport|Party Wise/Company Wise Product Sale Report|SK_PartyCompReport_Main", _
        "PartyProdCreditRegister||| Party/Product Wise Credit Register[P DIFF] Accounts |||Sk_PartyProdCreditRegister_NOV2009_g25022019", _
        "PartyPurchTranSferInReport|SUPPLIER WISE BILL DETAIL|SK_PartyPurchTranSferInReport_Main", _
        "PartySaleTranSferOutReport|PARTYWISE BILL DETAIL|SK_PartySaleTranSferOutReport_Main", _
        "PartySummaryReport|Party Summary Report With Opening / Party Summary Report|SK_PartySummaryReport_Main", _
        "PartyWiseQtyWiseSaleReport|Party Qty Wise Sale Report|SK_PartyWiseQtyWiseSaleReport_MAIN", _
        "PrepairReport_041211 (bill salesman-wise)||| Bill SalesMan Wise Sales Specail Report |||AS_PrepairReport_041211", _
        "ProcessingReportDateWise|Production Report Date Wise - ProcessingReportDateWise_MAIN|ProcessingReportDateWise_MAIN", _
        "ProcessingReportDateWise|Production Report Date Wise - ProcessingReportDateWise_MAIN_g190318|ProcessingReportDateWise_MAIN_g190318", _
        "ProcessingReportDateWiseProduct|Production Report Date Wise - ProcessingReportDateWiseProduct_MAIN|ProcessingReportDateWiseProduct_MAIN", _
        "ProcessingReportDateWiseProduct|Production Report Date Wise - ProcessingReportDateWiseProduct_MAIN_g170318|ProcessingReportDateWiseProduct_MAIN_g170318", _
        "PRODUCT_WISE_RETURN_SUPPLIER|RETURN TO SUPPLIER PRODUCT WISE|NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN", _
        "ProductChallan|Product Wise Report For Sales Man|ProductChallan_MAIN", _
        "ProductLedgerBySalesMan_Time|Road Challan - ProductLedgerBySalesMan_Time_Main|ProductLedgerBySalesMan_Time_Main", _
        "ProductLedgerBySalesMan_Time|Road Challan - ProductLedgerBySalesMan_Time_Main_Original|ProductLedgerBySalesMan_Time_Main_Original", _
        "ProductStockReport|Comparative Analysis, Stock Report (Transacted Product)|SK_ProductStockReport_g221218", _
        "ProductStockReport|Transacted Products Stock Report|SK_ProductStockReport_Main", _
        "ProductWiseDebitNoteRegister|PURCHASE RETURN PRODUCT WISE/COMPANY WISE|AS_ProductWiseDebitNoteRegister_090311_MAIN", _
        "ProductWiseDebitNoteRegister|Company Wise / Supplier Wise Debit Note Register|AS_ProductWiseDebitNoteRegister_090311_MAIN_G140318", _
        "ProductWiseSalesmanSale|Salesman By Product[SpecialReport]|Sk_ProductWiseSalesmanSale_250310_MAIN_g10012019", _
        "ProductWiseStock|PRODUCT WISE DAY WISE STOCK REPORT - MR_ProductWiseStock_Main|MR_ProductWiseStock_Main", _
        "ProductWiseStock|PRODUCT WISE DAY WISE STOCK REPORT - MR_ProductWiseStock_Main_Original|MR_ProductWiseStock_Main_Original", _
        "ProdwiseRInRegister|HQtr/Party Wise Sale Report|ProdwiseRInRegister_MAIN", _
        "ProdwiseRInROutegister|HQtr / Party Wise Sale Report|ProdwiseRInROutegister_MAIN", _
        "ProdwiseRInROutegisterPustakP|Replace In Product Wise Report|ProdwiseRInROutegisterPustakP_main", _
        "ProdwiseROutRegister|Replace Out Product Wise Report|ProdwiseROutRegister_main", _
        "ProfitBillWiseSalesExe|Bill Wise Profit By Sales Exec|ProfitBillWiseSalesExe_Main", _
        "PurchaseOrderReport|PURCHASE ORDER->ORDER REPORT|As_PurchaseOrderReport_200511_MAIN", _
        "PurchasePendingOrderReport|PURCHASE ORDER PENDING ORDER|As_PurchasePendingOrderReport_220511_main", _
        "PurchaseRegisterAccount|PURCHASE RAGISTER ACCOUNT|PurchaseRegisterAccount_MAIN", _
        "PurchaseRegisterParty|MULTIHEAD->PURCHASE REGISTER(SUPPLIER)|MR_PurchaseRegisterParty_main", _
        "PurchaseRegisterR|MultiHead Purchase Register|MR_PurchaseRegisterR_MAIN", _
        "PurchaseRegisterSingleCompany|Purchase Regiser(supplier detail)|PurchaseRegisterSingleCompany_Main", _
        "PurchaseReportProductBySupplier|PRODUCT WISE PURCHASE (SUPPLIER DETAIL)|PurchaseReportProductBySupplier_MAIN", _
        "PurProductDetailSno|Purchase Product Wise Report|Sk_PurProductDetailSno_100909_main", _
        "Reconcile|Party Wise Reconcile|SK_Reconcile_main", _
        "RemarksReport|OTHER REPORT->REMARKS REPORT|Sk_RemarksReport_160510_MAIN", _
        "RemarksReport|Bill Wise Remarks Report|Sk_RemarksReport_160510_MAIN_g170318", _
        "ReplaceInOutBillCopy_status|Replacement In Bill Copy Register|NK_ReplaceInOutBillCopy_status_g160318", _
        "ReplaceInOutBillCopy_status|REPLACEMENT REPORTS-BILL COPY STATUS WISE|NK_ReplaceInOutBillCopy_status_MAIN", _
        "ReplaceInOutBillCopyRegister|REPLACEMENT REPORTS->BILL COPY|AS_ReplaceInOutBillCopyRegister_150911_MAIN", _
        "ReplaceInOutBillCopyRegister|Replacement In Bill Copy Register|AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318", _
        "ReplacementStockLedger|REPLACEMENT STOCK LEDGER - NK_ReplacementStockLedger_main|NK_ReplacementStockLedger_main", _
        "ReplacementStockLedger|REPLACEMENT STOCK LEDGER - NK_ReplacementStockLedger_main_g160318|NK_ReplacementStockLedger_main_g160318", _
        "ReplInRegister|Replace In Report All|ReplInRegister_main", _
        "ReplInReplOutRegister||ReplInReplOutRegister", _
        "ReplInReplOutRegister|Replace In And Replace Out Report|ReplInReplOutRegister_MAIN_g160318", _
        "ReplOutRegister|Replace Out Report All|ReplOutRegister_MAIN", _
        "Report_All|OTHER REPORT-BANK(CLEAR DATE/TRANS. DATE)|K_Report_All_Main", _
        "Report_AllClear|CLEAR DATE REPORT|K_Report_AllClear_Main", _
        "RootCoverageReport|ROOT ACTIVITY RPT|as_RootCoverageReport_291111_Main", _
        "RootCoverageReport|Root Coverage Report|as_RootCoverageReport_291111_Main_g170318", _
        "RplInOutRegister_Detail|Rpl In Out Register (Detail) - RG_RplInOutRegister_Detail|RG_RplInOutRegister_Detail", _
        "RplInOutRegister_Detail|Rpl In Out Register (Detail) - RG_RplInOutRegister_Detail_g01082018|RG_RplInOutRegister_Detail_g01082018", _
        "RplInOutRegister_Detail|Rpl In Out Register (Detail) - RG_RplInOutRegister_Detail_g160318|RG_RplInOutRegister_Detail_g160318", _
        "RplInOutRegister_Summary|REPLACE IN / OUT REGISTER SUMMARY|RG_RplInOutRegister_Summary", _
        "RplInOutRegister_Summary|Rpl In Out Register (Summary)|RG_RplInOutRegister_Summary_g01082018", _
        "RplInOutReport|Party Wise Rpl-In/Out|Sk_RplInOutReport_071009_main", _
        "RS_OS_Val_Report_Daywise|RS OS Val Report Daywise|NK_RS_OS_Val_Report_Daywise_MAIN", _
        "RsWiseMnthwisePBbillVolVal|SD-RS MONTH SR Wise Val Report|nk_RsWiseMnthwisePBbillVolVal_Main", _
        "SalemanPartyProdReport|SALESMAN HQtr/PARTY/PRODUCT WISE REPORT|SK_SalemanPartyProdReport_250310_Main", _
        "SALEOUTSTANDING_COMPANY_MONTH|SALE OUTSTANDING REPORT|NK_SALEOUTSTANDING_COMPANY_MONTH_Main", _
        "SaleReport_Party_BrandWise|BRAND PARTY WISE REPORT|AS_SaleReport_Party_BrandWise_231111_Main", _
        "SaleReportBillAllBillBySalesMan|BILL WISE SALE BY SALES EXEC SPECIAL REPORT|SaleReportBillAllBillBySalesMan_Main", _
        "SaleReportCompHqrPartyDetail|HQR/Party Wise Sale Report|SK_SaleReportCompHqrPartyDetail_MAIN", _
        "SaleReportCompHqrPartySuMMary|HQtr/Party Wise Sale Report|SK_SaleReportCompHqrPartySuMMary_MAIN", _
        "SaleReportHqtr_ProductGroupWise|SALE-HQtr-Party Group Report|as_SaleReportHqtr_ProductGroupWise_191111_Main", _
        "SaleReportHqtr_ProductGroupWise|Product Wise Report For Sales Man|as_SaleReportHqtr_ProductGroupWise_191111_Main_g170318", _
        "SaleReportInMonthBasis|SALESMAN-HQtr-PARTY BRAND QTY WISE SALE REPORT (MONTH)|as_SaleReportInMonthBasis_301111_Main", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN|SK_SalesCoMMissionCompGroupWise_MAIN", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020|SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN_g21092020|SK_SalesCoMMissionCompGroupWise_MAIN_g21092020", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN_OriginalRunningWorksBeforeMOdifiedbyU16_11092020|SK_SalesCoMMissionCompGroupWise_MAIN_OriginalRunningWorksBeforeMOdifiedbyU16_11092020", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN_U16_12092020|SK_SalesCoMMissionCompGroupWise_MAIN_U16_12092020", _
        "SalesCoMMissionCompGroupWise|COMMISSION REPORT - SK_SalesCoMMissionCompGroupWise_MAIN_WorkingCopyChangedForMultiYear_17092020|SK_SalesCoMMissionCompGroupWise_MAIN_WorkingCopyChangedForMultiYear_17092020", _
        "SalesCoMMissionPartyWise|PRODUCT WISE …|NK_SalesCoMMissionPartyWise_201114", _
        "SalesCoMMissionPartyWise|COMMISSION REPORT PRODUCT WISE - SK_SalesCoMMissionPartyWise_Main|SK_SalesCoMMissionPartyWise_Main", _
        "SalesCoMMissionPartyWise|COMMISSION REPORT PRODUCT WISE - SK_SalesCoMMissionPartyWise_Main_g160318|SK_SalesCoMMissionPartyWise_Main_g160318", _
        "SalesCoMMissionPartyWise|COMMISSION REPORT PRODUCT WISE - SK_SalesCoMMissionPartyWise_Main_Original12102020|SK_SalesCoMMissionPartyWise_Main_Original12102020", _
        "Salesman_BillSeriesWiseCollectionSheet|SALES MAN DAILY SALES COLL SHEET|AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main", _
        "SalesmanBIllwise|SALES MAN /ROUTE WISE BILL REPORT|SK_SalesmanBIllwise_MAIN", _
        "SalesmanBillWiseComReport|COMMISSION REPORT BILL WISE|SK_SalesmanBillWiseComReport_050408_MAIN_Original_06102020", _
        "SalesmanBillWiseComReport_050408PARTY|COMMISSION REPORT PARTY WISE|SK_SalesmanBillWiseComReport_050408PARTY_main", _
        "SalesmanBillWiseComReport_050408PARTY|COMMISSION REPORT SUMMARY|SK_SalesmanBillWiseComReport_050408PARTY_main_g160318", _
        "SalesmanBillWiseComReport_050408PARTY||| SalesMan Commission Party Wise (Other Report) |||SK_SalesmanBillWiseComReport_050408PARTY_Original10102020", _
        "SalesmanCollection|Scheme Ledger|SK_SalesmanCollection_Main", _
        "SalesmanCompLevelProdSale|SalesMan/Company Wise Level Product Sale Report|Sk_SalesmanCompLevelProdSale_280510_MAIN", _
        "SalesmanHqtrCompanySummary|Daily-Salesman-HQtr-Company|as_SalesmanHqtrCompanySummary_Main", _
        "SALESMANLEDGER|Sales Man Wise Ledger|NK_SALESMANLEDGER_MAIN", _
        "SalesmanLevelPartySale|SALESMAN/LEVEL/PARTY WISE SALE REPORT|Sk_SalesmanLevelPartySale_280510_main", _
        "SalesmanLevelProdSale|Level Wise Salesman/Product|Sk_SalesmanLevelProdSale_280510_Main", _
        "SalesmanLevelProdSale||Sk_SalesmanLevelProdSale_280510_Main_g210318", _
        "SalesmanLevelProdSaleParty|Level Wise SalesMan/Party/Product|Sk_SalesmanLevelProdSaleParty_280510_Main", _
        "SalesmanOutstandingsAnalysis|SALESMAN/ROUTE WISE OUTSTANDING|SK_SalesmanOutstandingsAnalysis_Main", _
        "SalesManProdCompReport|Sales Man Wise All SalesMan|SalesManProdCompReport_MAIN", _
        "SalesmanSaleReport|SalesMan Summary|Sk_SalesmanSaleReport_250310_Main", _
        "SalesmanSaleReport||Sk_SalesmanSaleReport_250310_Main_g170318", _
        "SalesmanSaleReportCombined| - Sk_SalesmanSaleReportCombined_250310|Sk_SalesmanSaleReportCombined_250310", _
        "SalesmanSaleReportCombined| - Sk_SalesmanSaleReportCombined_250310_g170318|Sk_SalesmanSaleReportCombined_250310_g170318", _
        "SalesmanwiseCollection|Product Wise Report For Sales Man|Sk_SalesmanwiseCollection_250310_Main", _
        "SalesmanWiseComReportSuMMary|COMMISSION REPORT SUMMARY - SK_SalesmanWiseComReportSuMMary_050408_MAIN|SK_SalesmanWiseComReportSuMMary_050408_MAIN", _
        "SalesmanWiseComReportSuMMary|COMMISSION REPORT SUMMARY - SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318|SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318", _
        "SalesmanWiseHqtrSummary|SM-DATE-HQ SALE SUMMARY|as_SalesmanWiseHqtrSummary_061211_Main", _
        "SalesManWiseMonthlyCollection|Collection Details SalesMan Wise Special Report|RG_SalesManWiseMonthlyCollection_Detail", _
        "SalesManWiseMonthlyCollection||| SalesMan Wise Monthly Collection Special Report |||RG_SalesManWiseMonthlyCollection_Summary", _
        "SalesManWiseSalesReport|SalesMan Wise Sales Return Report|AS_SalesManWiseSalesReport_030411_Main", _
        "SalesRegister||| Sales Register Multi Disc [Account Special] |||SalesRegister", _
        "SalesRegisterParty|MULTIHEAD SALE REGISTER PARTY|MR_SalesRegisterParty_main", _
        "SalesRegisterPartyDetail|Sales Register Party Detail|SalesRegisterPartyDetail_Main", _
        "SalesRegisterR|COMPARATIVE ANALYSIS SALE R|MR_SalesRegisterR_Main", _
        "SalesReportSalesMan|Sales Man Product Wise|SK_SalesReportSalesMan_MAIN", _
        "SalesStockCompany|Company Wise Sales && Stock Report Analysis|SalesStockCompany_Main", _
        "SaleSummary_SalesMan_Hqtr_Party_MRPWise|SM-HQ-PY MRP WISE SALE RPT|AS_SaleSummary_SalesMan_Hqtr_Party_MRPWise_241111_Main", _
        "SalesVsCompanyVsSalesMan|Product Wise Report For Sales Man|as_SalesVsCompanyVsSalesMan_111211_Main", _
        "SaleWithoutLrnoReport|OTHER REPORT-NOT HAVING LR REPORT|SK_SaleWithoutLrnoReport_Main", _
        "SaleWithoutLrnoReport|Bill wise Report for Not Having Lr No. from : … To : …|SK_SaleWithoutLrnoReport_Main_g160318", _
        "SchemeCircular|Scheme Circular Detail Report|MR_SchemeCircular_main", _
        "SchemeCircular|Scheme Circular Summary Report / Scheme Circular Detail Report|MR_SchemeCircular_main_g06072019", _
        "SchemeCircularCompParty|Scheme Circular Company/Party wise Detail Report|MR_SchemeCircularCompParty_main", _
        "SchemeCircularCompParty|Scheme Circular Company/Party wise Summary Report / Scheme Circular Company/Party wise Detail Report|MR_SchemeCircularCompParty_main_g06072019", _
        "SchemeCircularPartyComp|Scheme Circular Group Wise Party Wise Detail Report|MR_SchemeCircularPartyComp_main", _
        "SchemeCircularPartyComp|Scheme Circular Party Wise Company Wise Summary Report / Scheme Circular Party Wise Company Wise Detail Report|MR_SchemeCircularPartyComp_main_g06072019", _
        "SchemeDiff|Scheme Master|NK_SchemeDiff_Main", _
        "SchemeLedger|SCHEME LEDGER BILL WISE|SK_SchemeLedger_MAIN", _
        "SchemeVerifying|Scheme verifying Report|RG_SchemeVerifying", _
        "SchemeVerifying|Scheme Verifying Report|RG_SchemeVerifying_g01082018", _
        "SD_Mnthwse_SKUwise_Clsg_VolVal|SD Mnthwse SKUwise Clsg Vol Val|nk_SD_Mnthwse_SKUwise_Clsg_VolVal_Main", _
        "SD_RS_MONTH_SR|SD-RS MONTH SR Wise Val Report|nk_SD_RS_MONTH_SR_Main", _
        "SD_RS_MONTHWISE_SRRSVOL|SD-RS Mnthwise SR RS Vol Report|nk_SD_RS_MONTHWISE_SRRSVOL_Main", _
        "SDRS_DepotMnthSKUwseValVol|SD-RS MONTH SR Wise Val Report|NK_SDRS_DepotMnthSKUwseValVol_Main", _
        "ShortageSurplusBillwise|SHORTAGE/SURPLUS REGISTER|Sk_ShortageSurplusBillwise_main", _
        "ShortageSurplusProductwise|SHORTAGE/SURPLUS REGISTER(PRODUCT WISE)|Sk_ShortageSurplusProductwise", _
        "ShortageSurplusProductwise|Shortage / Surplus Report (Product wise)|Sk_ShortageSurplusProductwise_g01082018", _
        "sm_hqtr_party_WiseProfitAnalysis|SM-HQ-PY WISE NET SALE RPT|AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main", _
        "SPProdcutwise|Company/Product Wise Debit Register|MR_SPProdcutwise_Main", _
        "StateCollMonthlyMYear|State Wise Monthly Collection Report(Multi Year)|SK_StateCollMonthlyMYear_090210", _
        "StatReportDatewise|Daily Check LIST|SK_StatReportDatewise_main", _
        "StatReportDatewise||SK_StatReportDatewise_main_g210318", _
        "StockLedgerProductGodown|GODOWN WISE PRODUCT LEDGER|StockLedgerProductGodown_Main", _
        "StockLedgerProductGodown||StockLedgerProductGodown_Main_g170318", _
        "StockRecGodownGroup|Sales & Stock Statement Group Wise Summary|StockRecGodownGroup_Main", _
        "StockRecGodownGroup|Sales & Stock Statement (Summary) Report All Godown For Group|StockRecGodownGroup_Main_g170318", _
        "StockReconciliationAllBreakageComp|STOCK BREKAGE RECONCILIATION REPORT|StockReconciliationAllBreakageComp_main", _
        "StockReconciliationAllSummaryGS|Sales & Stock Statement ALL Summary|StockReconciliationAllSummaryGS_Main", _
        "STOCKRegister|Stock Register|MR_STOCKRegister_Main", _
        "StockReportDetail|MULTIHEAD->ALL SOPC - MR_StockReportDetail_Main|MR_StockReportDetail_Main", _
        "StockReportDetail|MULTIHEAD->ALL SOPC - MR_StockReportDetail_Main_Original|MR_StockReportDetail_Main_Original", _
        "StockReportDetail|Comparative Analysis, All SOPC Report|SK_StockReportDetail_Main", _
        "StockTransferReport|Godown Wise Godown Transfer|StockTransferReport_MAIN", _
        "SupplierProductByPurchaseMULTI|Multi Year Supplier Company Wise Product|SupplierProductByPurchaseMULTI_Main", _
        "TargetSalesWise|Sales Man Wise Ledger|TargetSalesWiseMain", _
        "TopCustomerReport|TOP PARTY ANALYSIS|as_TopCustomerReport_031211_Main_Original", _
        "TrailBalanceHqtr||| Account Special Party Summary (Special Report) |||TrailBalanceHqtr", _
        "UN_TRANSACTED_PARTY|UNTRANSACTED PARTY|NK_UN_TRANSACTED_PARTY_g10052019", _
        "UN_TRANSACTED_PARTY|MOST FAST MOVING REPORT|NK_UN_TRANSACTED_PARTY_MAIN", _
        "VatWise_ProductInputCredit|TAX WISE PRODUCT INPUT CREDIT|RG_VatWise_ProductInputCredit", _
        "vehiclesummary|Vehicle Report Vehicle Summary - MR_vehiclesummary|MR_vehiclesummary", _
        "vehiclesummary|Vehicle Report Vehicle Summary - MR_vehiclesummary_g18102019|MR_vehiclesummary_g18102019", _
        "VoucherReportCheque|CHEQUE ISSUE/RECEIVED DETAIL|SK_VoucherReportCheque_MAIN", _
        "VoucherTypeMnodetail|OTHER REPORT-MULTI TYPE VOUCHER REGISTER - SK_VoucherTypeMnodetail_Main|SK_VoucherTypeMnodetail_Main", _
        "VoucherTypeMnodetail|OTHER REPORT-MULTI TYPE VOUCHER REGISTER - SK_VoucherTypeMnodetail_Main_g31072019|SK_VoucherTypeMnodetail_Main_g31072019"}

    Private Function MisReportsMenu() As ToolStripMenuItem
        Dim top As New ToolStripMenuItem("MIS Reports")
        Dim family As ToolStripMenuItem = Nothing
        For Each entry As String In MisReports
            Dim part() As String = entry.Split("|"c)
            If family Is Nothing OrElse family.Text <> part(0) Then
                family = New ToolStripMenuItem(part(0))
                top.DropDownItems.Add(family)
            End If
            Dim item As New ToolStripMenuItem(String.Join("|", part, 1, part.Length - 2))
            item.Tag = part(part.Length - 1)
            AddHandler item.Click, AddressOf MisReport_Click
            family.DropDownItems.Add(item)
        Next
        Return top
    End Function

    ' Calls the entry with the standard report arguments, matched by parameter name.
    Private Sub MisReport_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim entry As Reflection.MethodInfo = GetType(EvneVex).GetMethod(CStr(item.Tag), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
        Dim form As New Extra1New
        form.MdiParent = Me
        form.Text = item.Text
        form.Show()
        Dim params() As Reflection.ParameterInfo = entry.GetParameters()
        Dim args(params.Length - 1) As Object
        ' An entry that takes its period and selections as parameters has them asked by Args_<entry>.
        Dim ask As Reflection.MethodInfo = GetType(frmMDIForME).GetMethod("Args_" & CStr(item.Tag), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
        If ask IsNot Nothing Then
            args = ask.Invoke(Me, New Object() {form})
            If args Is Nothing Then Exit Sub
        End If
        For i As Integer = 0 To If(ask Is Nothing, params.Length - 1, -1)
            Select Case params(i).Name.ToLower()
                Case "myform", "form11" : args(i) = form
                Case "constring", "adostrcnn" : args(i) = ADOStrcnn
                Case "usereportdateuniv" : args(i) = Convert.ChangeType(UseReportDateUniv, params(i).ParameterType) ' some entries take it as text
                Case "cddt1", "cdt1" : args(i) = cdt1
                Case "cddt2", "cdt2" : args(i) = cdt2
                Case "dispstack" : args(i) = DispStack
                Case "disprecord" : args(i) = DispRecord
                Case "loginoperator" : args(i) = LoginOperator
                Case "rptmenupath" : args(i) = "MIS Reports\" & item.OwnerItem.Text & "\" & item.Text
                Case Else : args(i) = Type.Missing
            End Select
        Next
        Dim result As Object = entry.Invoke(Rpt, Reflection.BindingFlags.OptionalParamBinding, Nothing, args, Nothing)
        If TypeOf result Is Specialized.ListDictionary Then
            DispStack = DirectCast(result, Specialized.ListDictionary)("1")
            DispRecord = DirectCast(result, Specialized.ListDictionary)("2")
        End If
    End Sub
End Class
