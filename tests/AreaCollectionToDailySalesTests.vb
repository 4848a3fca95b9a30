' The entries from the area collection report to the daily sales tracker, each run from the MIS Reports menu on the seed data (bankclaimcard.sql adds bank copy,
' claim, loyalty card and bill collection rows), dialogs answered in turn.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class AreaCollectionToDailySalesTests
    Private Shared Function Year() As Action(Of Form)
        Return Period(#4/1/2024#, #3/31/2025#)
    End Function

    Private Shared Function Row(ByVal ParamArray cells() As String) As String
        Return String.Join(vbTab, cells)
    End Function

    ' Nothing ticked in the area list: every party's collection by month, as one year.
    <Test>
    Public Sub AreaCollMonthlyMYear()
        Dim rows = Cells(RunEntry("MR_AreaCollMonthlyMYear_060116", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "0.00", "0.00", "1000.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "0.00", "0.00", "2400.00")))
        Assert.That(rows, Has.Some.EndsWith(vbTab & "2400.00"))
    End Sub

    <Test>
    Public Sub BankReport()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "bankreport_main", Year(), Tick("CITY MEDICALS")))
        Assert.That(rows, Has.Some.StartsWith(Row("1000", "20/06/24", "CITY MEDICALS", "STATE BANK", "SBI MG ROAD", "MG ROAD", "ERNAKULAM", "KOCHI", "1001", "06/05/24", "2000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "G Total : ", "", "", "", "", "", "", "", "4500.00", "5", "4")))
    End Sub

    <Test>
    Public Sub BillCollectionReport()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "Sk_BillCollectionReport_250310_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("1000", "10/06/24", "RAVI KUMAR", "1000.00", "1000.00", "0.00", "0.00", "1", "1", "RAVI KUMAR")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "GRAND TOTAL : ", "2400.00", "1000.00", "1400.00", "0.00")))
    End Sub

    ' A party already counted on an earlier collection counts again on the next one (collparty.sql).
    <Test>
    Public Sub BillCollectionReportPartyPerCollection()
        Dim rows = Cells(RunEntryOn("collparty", "Sk_BillCollectionReport_250310_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("1002", "25/06/24", "RAVI KUMAR", "500.00", "500.00", "0.00", "0.00", "1", "1", "RAVI KUMAR")))
    End Sub

    ' Brand level and salesman wise (the defaults), every brand and salesman.
    <Test>
    Public Sub BrandWiseMonthlyReport()
        Dim rows = Cells(RunEntry("AS_BrandWiseMonthlyReport_201111_Main", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("PHARMA", "0.00", "3680.00", "2500.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : 2", "0.00", "5080.00", "4360.00")))
        Assert.That(rows, Has.Some.EndsWith(vbTab & "9440.00"))
    End Sub

    <Test>
    Public Sub CardList()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "MR_CardList_Main", Year()))
        Assert.That(rows, Has.Some.EqualTo(Row("1000", "02/05/24", "CITY MEDICALS", "250", "01/05/2025", "GOLD-5001", "GOLD", "5001", "100")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "Total : 1", "250")))
    End Sub

    ' A June period lists no card: the one card was issued on 02/05/24.
    <Test>
    Public Sub CardListOtherPeriod()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "MR_CardList_Main", Period(#6/1/2024#, #6/30/2024#)))
        Assert.That(rows, Has.Some.Contains("CARD NAME"))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS"))
    End Sub

    <Test>
    Public Sub CardTypeReport()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "MR_CardTypeReport_Main", Year()))
        Assert.That(rows, Has.Some.StartsWith(Row("1000", "02/05/24", "CITY MEDICALS", "15/01/80", "RAJAN", "M", "OWNER", "9400001000", "1000", "01/05/25", "GOLD-5001", "250")))
        Assert.That(rows, Has.Some.Contains(Row("Total : 1", "", "", "", "", "", "", "", "", "250", "", "", "40")))
    End Sub

    ' Cards issued before the period are left out, and a fee with paise is added in full.
    <Test>
    Public Sub CardTypeReportPeriod()
        Dim rows = Cells(RunEntryOn("loyaltyperiod", "MR_CardTypeReport_Main", Year()))
        Assert.That(rows, Has.None.Contains("OLD CARD HOLDER"))
        Assert.That(rows, Has.Some.Contains(Row("Total : 1", "", "", "", "", "", "", "", "", "100.5", "", "", "10")))
    End Sub

    <Test>
    Public Sub CashFlow()
        Dim rows = Cells(RunEntry("Sk_CashFlow_240310_main", Year()))
        Assert.That(rows, Has.Some.EqualTo(Row("Jun 24", "1000.00", "0.00", "1000.00")))
    End Sub

    <Test>
    Public Sub ClaimRegister()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "SK_ClaimRegister_Main", Year(), Tick("ALPHA LABS")))
        Assert.That(rows, Has.Some.StartsWith("ALPHA LABS"))
        Assert.That(rows, Has.Some.EqualTo(Row("1000", "10/05/24", "AL/101", "01/05/24", "PUR-1", "02/05/24", "PARACETAMOL 500 TAB", "DAMAGED", "150.00", "BROKEN STRIPS", "100.00", "15/06/2024", "CREDIT NOTE")))
    End Sub

    ' Purchases by product and month: received invoice count, quantity and value.
    <Test>
    Public Sub CoSDSKUwiseMnthwiseValVol()
        Dim rows = Cells(RunEntry("Nk_Co_SDSKUwiseMnthwiseValVol_Main", Year(), Tick()))
        Dim line = rows.First(Function(r) r.StartsWith(Row("3", "PARACETAMOL 500 TAB")))
        Assert.That(line, Does.Contain(Row("1", "200", "3000.00", "0", "0", "0", "1.00", "200.00", "3000.00")))
    End Sub

    ' Purchases and transfers-in: a transfer-in equal to the month's purchase (sametransferin.sql) adds to it.
    <Test>
    Public Sub CoSDSKUwiseMnthwiseValVolSameTransferIn()
        Dim rows = Cells(RunEntryOn("sametransferin", "Nk_Co_SDSKUwiseMnthwiseValVol_Main", Year(), Tick("TRANSFERIN")))
        Dim line = rows.First(Function(r) r.StartsWith(Row("3", "PARACETAMOL 500 TAB")))
        Assert.That(line, Does.Contain(Row("2", "400", "6000.00")))
    End Sub

    ' Sales by HSN code (product pack) with the tax plan's account columns.
    <Test>
    Public Sub CommodityWiseSale()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "RG_CommodityWiseSale_Main_g27052019", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.EqualTo(Row("3004", "20", "0", "0", "500.00", "0", "500.00", "0", "500.00", "0.00", "0.00", "0.00", "0.00", "500.00", "0.00", "0.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("Total", "20", "0", "0", "500.00")))
    End Sub

    <Test>
    Public Sub CompanyPartySaleReport()
        Dim rows = Cells(RunEntry("SK_CompanyPartySaleReport_main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("COUGH SYRUP 100ML", "30", "0", "0", "1080.00", "0.00", "1080.00", "5", "180.00", "25", "900.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL : ", "310", "7", "0", "9440.00", "0.00", "9440.00", "5", "180.00", "312", "9260.00")))
    End Sub

    <Test>
    Public Sub CompanyPartyWiseSaleSummary()
        Dim rows = Cells(RunEntry("AS_CompanyPartyWiseSaleSummary_241111_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "2", "4", "2", "2")))
        Assert.That(rows, Has.Some.EqualTo(Row("SUN AGENCIES", "1", "2", "2", "2")))
    End Sub

    ' The salesman / company / product report, from its own entry and from the one given its selections.
    <TestCase("Sk_CompanySalesSalesmanWise_Main")>
    <TestCase("Sk_CompanySalesSalesmanWise_G27052022")>
    Public Sub CompanySalesSalesmanWise(ByVal routine As String)
        Dim rows = Cells(RunEntry(routine, Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("COUGH SYRUP 100ML", "0", "0", "0", "0.00", "0", "0.00", "5", "180", "-5", "-180.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("COMPANY TOTAL : ", "", "", "", "6180.00", "0.00", "6180.00", "", "180.00", "", "6000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("COMPANY GRAND TOTAL : ", "", "", "", "9440.00", "0.00", "9440.00", "", "180.00", "", "9260.00")))
    End Sub

    ' Sale and transfer: Ravi's transfer of 30 COUGH SYRUP for 1080 (saletout) counts beside his equal sale line on 1002.
    <Test>
    Public Sub CompanySalesSalesmanWiseSaleAndTransfer()
        Dim rows = Cells(RunEntryOn("saletout", "Sk_CompanySalesSalesmanWise_G27052022", Year(), Tick("TRANSFEROUT")))
        Assert.That(rows.FindAll(Function(r) r = Row("COUGH SYRUP 100ML", "30", "0", "0", "1080.00", "0", "1080.00", "0", "0", "30", "1080.00")).Count, [Is].EqualTo(2))
        Assert.That(rows, Has.Some.StartsWith(Row("COMPANY TOTAL : ", "", "", "", "7260.00", "0.00", "7260.00", "", "180.00", "", "7080.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("COMPANY GRAND TOTAL : ", "", "", "", "10520.00", "0.00", "10520.00", "", "180.00", "", "10340.00")))
    End Sub

    ' A salesman named with an apostrophe (quote.sql) is in the list when none is ticked; the report stays whole.
    <Test>
    Public Sub CompanySalesSalesmanWiseApostrophe()
        Dim rows = Cells(RunEntryOn("quote", "Sk_CompanySalesSalesmanWise_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("COMPANY GRAND TOTAL : ", "", "", "", "9440.00", "0.00", "9440.00", "", "180.00", "", "9260.00")))
    End Sub

    ' Nothing ticked: the first month of the year (April), stock and dues per company in lakh.
    <Test>
    Public Sub CompanyWiseInvestment()
        Dim rows = Cells(RunEntry("CompanyWiseInvestment_Main", Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("1", "ALPHA LABS", "0.07", "0.00", "0.00", "0.07")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "GRAND TOTAL", "0.19", "0.00", "0.00", "0.19")))
    End Sub

    <Test>
    Public Sub CompPartyProductReport()
        Dim rows = Cells(RunEntry("SK_CompPartyProductReport_Main", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "KOCHI", "50", "2500.00", "", "", "", "", "100", "2000.00", "", "", "150", "4500.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL : ", "", "50", "2500.00", "15", "960.00", "55", "1980.00", "140", "2800.00", "50", "1200.00", "310", "9440.00")))
    End Sub

    ' Sale and transfer: LIFE CARE's transfer of 30 COUGH SYRUP for 1080 (saletout) equals its sale line on 1002; both count.
    <Test>
    Public Sub CompPartyProductReportSaleAndTransfer()
        Dim rows = Cells(RunEntryOn("saletout", "SK_CompPartyProductReport_Main", Year(), Tick("DISTRIBUTION", "TRANSFEROUT"), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("LIFE CARE PHARMACY", "KOCHI", "", "", "", "", "60", "2160.00", "", "", "25", "600.00", "85", "2760.00")))
    End Sub

    <Test>
    Public Sub CompanyPartySaleReportSaleAndTransfer()
        Dim rows = Cells(RunEntryOn("saletout", "SK_CompanyPartySaleReport_main", Year(), Tick("DISTRIBUTION", "TRANSFEROUT")))
        Assert.That(rows, Has.Some.EqualTo(Row("COUGH SYRUP 100ML", "60", "0", "0", "2160.00", "0.00", "2160.00", "5", "180.00", "55", "1980.00")))
    End Sub

    ' The last company ticked (BETA PHARMA) has several parties: its last one keeps its row above the company total.
    <Test>
    Public Sub CompPartyWiseSaleReport()
        Dim rows = Cells(RunEntry("MRV_CompPartyWiseSaleReport_G100821", Year(), Tick("ALPHA LABS", "BETA PHARMA")))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "", "2000.00", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("SUN AGENCIES", "", "", "900.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("COMAPNY TOTAL:3", "0.00", "2280.00", "900.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL", "", "5080.00", "3400.00")))
    End Sub

    ' Both monthly comparisons (all companies): month columns of amount and bill amount, and the year total.
    <TestCase("CompProductWiseSaleReportCompany_All_Main")>
    <TestCase("CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021")>
    Public Sub CompProductWiseSaleReportCompanyAll(ByVal routine As String)
        Dim rows = Cells(RunEntry(routine, Year(), Tick()))
        Dim head = rows(0).Split(CChar(vbTab))
        Assert.That(rows, Has.Some.Contains("5080.00"))
        Assert.That(rows.Where(Function(r) r.StartsWith("GRAND TOTAL : ")).Single().Split(CChar(vbTab))(Array.IndexOf(head, "TOTAL(AMT)")), [Is].EqualTo("9440.00"))
    End Sub

    ' Over a year each company row keeps its name, and a month's amount stays under that month's (AMT) heading.
    <TestCase("CompProductWiseSaleReportCompany_All_Main")>
    <TestCase("CompProductWiseSaleReportCompany_All_Main_OriginalRunning07042021")>
    Public Sub CompProductWiseSaleReportCompanyAllByMonth(ByVal routine As String)
        Dim rows = Cells(RunEntry(routine, Year(), Tick()))
        Dim alpha = rows.Single(Function(r) r.StartsWith("ALPHA LABS" & vbTab)).Split(CChar(vbTab))
        Assert.That(alpha(Array.IndexOf(rows(0).Split(CChar(vbTab)), "MAY 2024(AMT)")), [Is].EqualTo("2800.00"))
    End Sub

    ' Party wise (Check1), two companies: the last party of the last company keeps its row above the company total.
    <Test>
    Public Sub CompProductWiseSaleReportCompanyAllPartyWise()
        Dim partyWise As Action(Of Form) = Sub(f As Form)
                                               DirectCast(f, SK_FrmCuspartyForm).Check1.Checked = True
                                               Tick("ALPHA LABS", "BETA PHARMA")(f)
                                           End Sub
        Dim rows = Cells(RunEntry("CompProductWiseSaleReportCompany_All_Main", Year(), partyWise, Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("SUN AGENCIES", "MADURAI", "", "", "", "", "900.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("COMAPNY TOTAL:3", "", "0.00", "0.00", "2280.00")))
    End Sub

    <Test>
    Public Sub ContributionAnalysisPartyVsCompany()
        Dim rows = Cells(RunEntry("AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("NEW HEALTH STORES", "MADURAI", "1400.00", "27.56", "800.00", "57.14", "600.00", "42.86")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "9440.00", "", "5300.00", "", "3180.00", "", "960.00")))
    End Sub

    ' Two parties named CITY MEDICALS (samepname: the second in MADURAI buys BETA PHARMA): each row keeps its own companies.
    <TestCase("AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN")>
    <TestCase("AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN_g170318")>
    Public Sub ContributionAnalysisSamePartyName(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("samepname", routine, Year(), Tick("ALPHA LABS", "BETA PHARMA")))
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "MADURAI", "240.00", "4.51", "", "", "240.00", "100.00")))
    End Sub

    <Test>
    Public Sub ContributionAnalysisBrandWiseMonthly()
        Dim rows = Cells(RunEntry("AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN_g170318", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("May-24", "", "5080.00", "53.81")))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "KOCHI", "2500.00", "57.34")))
        Assert.That(rows, Has.Some.StartsWith(Row("Grand Total", "", "9440.00")))
    End Sub

    <Test>
    Public Sub DailySalesManReport()
        Dim rows = Cells(RunEntry("SK_DailySalesManReport", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/24", "2000.00", "20", "0", "0", "55", "0", "1", "1001")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "9440.00", "52", "15", "55", "145", "50")))
    End Sub

    ' Weekly columns of bills per salesman, company and HQ.
    <Test>
    Public Sub DailySalesTracker()
        Dim rows = Cells(RunEntry("as_dailysalestracker_290712_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("RAVI KUMAR"))
        Assert.That(rows.Single(Function(r) r.StartsWith("GRAND TOTAL : ")), Does.Contain(Row("1.00", "2000.00", "2.00", "", "", "1.00", "1680.00", "2.00", "", "", "2.00", "1400.00", "2.00")))
    End Sub

    ' A salesman who sells one company only (onecompsm.sql) leaves nothing in the next salesman's total; a bill's
    ' day is named as it falls.
    <Test>
    Public Sub DailySalesTrackerOneCompanySalesman()
        Dim rows = Cells(RunEntryOn("onecompsm", "as_dailysalestracker_290712_Main", Year(), Tick()))
        Assert.That(rows.First(Function(r) r.StartsWith("SM TOTAL : ")), Does.Contain(Row("1.00", "2000.00", "2.00", "", "", "1.00", "1680.00")))
        Assert.That(rows, Has.Some.Contains(Row("06/05/24", "Mon", "1", "2000.00")))
    End Sub

    ' ---- Branches the reports above rest on ----

    ' A ticked area narrows the report to its parties.
    <Test>
    Public Sub AreaCollOneAreaTicked()
        Dim rows = Cells(RunEntry("MR_AreaCollMonthlyMYear_060116", Year(), Tick("SOUTH")))
        Assert.That(rows, Has.Some.StartsWith(Row("NEW HEALTH STORES", "0.00", "0.00", "1400.00")))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS"))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "0.00", "0.00", "1400.00")))
    End Sub

    ' A ticked salesman in the asked-for selection narrows the daily report to him.
    <Test>
    Public Sub DailySalesManOneSalesman()
        Dim rows = Cells(RunEntry("SK_DailySalesManReport", Year(), Tick("SUNIL DAS")))
        Assert.That(rows, Has.None.Contains("RAVI KUMAR"))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : ", "3260.00", "15", "25", "40", "25")))
    End Sub

    ' After a gap, a salesman's next bills in a row are shown as one range (billgap.sql).
    <Test>
    Public Sub DailySalesManBillRange()
        Dim rows = Cells(RunEntryOn("billgap", "SK_DailySalesManReport", Year(), Tick("RAVI KUMAR")))
        Assert.That(rows, Has.Some.EqualTo(Row("15/07/24", "600.00", "0", "0", "30", "0", "3", "5001,5003 To 5004")))
    End Sub

    ' Cancelling the period or the selection asked before an entry ends it before the report starts.
    <Test>
    Public Sub AskedPeriodCancelled()
        Assert.That(Cells(RunEntry("MRV_CompPartyWiseSaleReport_G100821", Cancel())), Has.All.Matches(Of String)(Function(r) r.Trim() = ""))
        Assert.That(Cells(RunEntry("Sk_CompanySalesSalesmanWise_G27052022", Year(), Cancel())), Has.All.Matches(Of String)(Function(r) r.Trim() = ""))
    End Sub

    ' Without a tax plan for the period's sales the HSN summary says so and leaves the grid alone.
    <Test>
    Public Sub CommodityWiseSaleNoTaxPlan()
        Dim rows = Cells(RunEntry("RG_CommodityWiseSale_Main_g27052019", Year(), Tick("SALE")))
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(rows, Has.All.Matches(Of String)(Function(r) r.Trim() = ""))
    End Sub

    ' A second selection dialog after the first is answered too (the brand list, then the salesman list):
    ' ticking one salesman leaves only his row.
    <Test>
    Public Sub BrandWiseOneSalesman()
        Dim rows = Cells(RunEntry("AS_BrandWiseMonthlyReport_201111_Main", Year(), Tick(), Tick("SUNIL DAS")))
        Assert.That(rows, Has.None.Contains("RAVI KUMAR"))
        Assert.That(rows, Has.Some.StartsWith(Row("PHARMA", "0.00", "1400.00", "1860.00")))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' ---- Reports on the rows of bankclaimcard.sql ----

    ' Currency counts of the collections (tests/data/extra/bankclaimcard.sql): notes received and refunded per bill.
    <Test>
    Public Sub CurrencyTransactionReport()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "as_CurrencyTransactionReport_151011_Main", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("SALE-1000", "10/07/24", "LIFE CARE PHARMACY", "", "KOCHI", "500.00", "500.00", "0", "1", "1", "0", "0", "0", "0", "0", "0", "600.00", "0", "0", "1", "0", "0", "0", "0", "0", "0", "100.00", "500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G Total : 2", "", "", "", "", "2500.00", "2500.00", "2", "1", "1")))
        Assert.That(rows, Has.Some.EndsWith(Row("2600.00", "0", "0", "1", "0", "0", "0", "0", "0", "0", "100.00", "2500.00")))
    End Sub

    ' Purchase orders to the makers (bankclaimcard.sql), product by product.
    <Test>
    Public Sub CompanyProductwise()
        Dim rows = Cells(RunEntryOn("bankclaimcard", "NK_CompanyProductwise220713_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("PARACETAMOL 500 TAB", "300.0", "10.0", "4500.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : 2", "350.0", "10.0", "6500.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("G TOTAL : 3", "450.0", "10.0", "9300.00")))
    End Sub
End Class
