' The salesman outstanding/sale/commission/collection, sales register,
' scheme, SD-RS and shortage/surplus entries, run from the MIS Reports menu on the seeded data.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SalesmanOutstandingToShortageSurplusTests
    Private ReadOnly FY1 As Date = #4/1/2024#, FY2 As Date = #3/31/2025#
    Private Const T As String = vbTab

    Private Function Run(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Cells(RunEntry(routine, answers))
    End Function

    Private Function RunWithExtraRows(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Cells(RunEntryOn("loadschemeshortage", routine, answers))
    End Function

    ' Outstanding bills by salesman and HQ: 1003 is paid, so four bills remain.
    <Test>
    Public Sub SalesmanOutstandingsAnalysis()
        Dim rows = Run("SK_SalesmanOutstandingsAnalysis_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("SALE-1001" & T & "06/05/24" & T & "CITY MEDICALS" & T & "05/06/24").And.Contains("2000.00" & T & "1000.00" & T & "1000.00" & T & T & "KOCHI"))
        Assert.That(rows, Has.None.Contains("SALE-1003"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL :").And.Contains("8040.00" & T & "1000.00" & T & "7040.00"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' A salesman named with an apostrophe (tests/data/extra/quote.sql, no bills) joins the list of every salesman:
    ' the report stays whole.
    <Test>
    Public Sub SalesmanOutstandingsAnalysisApostrophe()
        Dim rows = Cells(RunEntryOn("quote", "SK_SalesmanOutstandingsAnalysis_Main", Period(FY1, FY2), Tick()))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL :").And.Contains("8040.00" & T & "1000.00" & T & "7040.00"))
    End Sub

    ' Due date wise, June 2024: only the bills due in June (1001, 1002) remain.
    <Test>
    Public Sub SalesmanOutstandingsAnalysisDueDate()
        Dim rows = Run("SK_SalesmanOutstandingsAnalysis_Main", Period(FY1, FY2), Pick("DUE DATE WISE"), Period(#6/1/2024#, #6/30/2024#))
        Assert.That(rows, Has.None.Contains("SALE-1004"))
        Assert.That(rows, Has.Some.StartsWith("SALES MAN TOTAL :").And.Contains("3680.00" & T & "1000.00" & T & "2680.00"))
    End Sub

    ' Product rows with one quantity/amount pair per salesman.
    <Test>
    Public Sub SalesManProdCompReport()
        Dim rows = Run("SalesManProdCompReport_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.Contains("PARACETAMOL 500 TAB" & T & "10 X 10" & T & "100+5" & T & "2000.00" & T & "40" & T & "800.00"))
        Assert.That(rows, Has.Some.Contains("TOTAL : 5" & T & T & "212.0" & T & "6180.00" & T & "105.0" & T & "3260.00"))
    End Sub

    ' Sale and transfer: Ravi's transfer 6301 (toutlastday) adds its 3 free to the 5 free of his sales.
    <Test>
    Public Sub SalesManProdCompReportSaleAndTransfer()
        Dim rows = Cells(RunEntryOn("toutlastday", "SalesManProdCompReport_MAIN", Period(FY1, FY2), Tick("TRANSFEROUT")))
        Assert.That(rows, Has.Some.Contains("PARACETAMOL 500 TAB" & T & "10 X 10" & T & "110+8" & T & "2200.00"))
    End Sub

    ' Both combined variants ask period, type and load; the load's bills (1001, 1002) are listed.
    <TestCase("Sk_SalesmanSaleReportCombined_250310")>
    <TestCase("Sk_SalesmanSaleReportCombined_250310_g170318")>
    Public Sub SalesmanSaleReportCombined(ByVal routine As String)
        Dim loads As New List(Of String)
        Dim pickLoad As Action(Of Form) = Sub(f As Form)
                                              Dim g = DirectCast(f, SK_FrmCuspartyForm).MSHFlexGrid1
                                              For r As Integer = 1 To g.Rows - 1 : loads.Add(g.get_TextMatrix(r, 2)) : Next
                                              Tick("7001")(f)
                                          End Sub
        Dim rows = RunWithExtraRows(routine, Period(FY1, FY2), Tick(), pickLoad)
        Assert.That(loads, [Is].EqualTo({"7001"}))
        Assert.That(rows, Has.Some.StartsWith("SALE-1001" & T & "06/05/24" & T & "CITY MEDICALS" & T & "MG ROAD" & T & "KOCHI" & T & "2000.00" & T & "1000.00"))
        Assert.That(rows, Has.Some.StartsWith("BILLS USED:1001 To 1002" & T & T & "SNO: 7001"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Bill returns of bills without the MRP replacement flag (loadreturn.sql: 2 x 20 at MRP 25 on 1001) count at net: 40, and 168 with 1004's.
    <TestCase("Sk_SalesmanSaleReportCombined_250310")>
    <TestCase("Sk_SalesmanSaleReportCombined_250310_g170318")>
    Public Sub SalesmanSaleReportCombinedReturn(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("loadreturn", routine, Period(FY1, FY2), Tick(), Tick("7001")))
        Assert.That(rows, Has.Some.Contains("S:168.00" & T & "B:0.00" & T & "E:0.00" & T & T & "40.00"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Commission 7001 (loadschemeshortage.sql): 2% on ALPHA LABS products; Sunil sold 800 of them on bill 1003.
    <Test>
    Public Sub SalesmanWiseComReportSummary()
        Dim rows = RunWithExtraRows("SK_SalesmanWiseComReportSuMMary_050408_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("RAVI KUMAR" & T))
        Assert.That(rows, Has.Some.EqualTo("SUNIL DAS" & T & "1400.00" & T & "800.00" & T & "16.00"))
    End Sub

    ' On collection with journals (both entries): Ravi's journal of 1000 (commjournal) counts beside his equal cash
    ' receipt of 1000.
    <TestCase("SK_SalesmanWiseComReportSuMMary_050408_MAIN")>
    <TestCase("SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318")>
    Public Sub SalesmanWiseComReportSummaryOnCollectionWithJournal(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("commjournal", routine, Period(FY1, FY2), Tick("ON COLLECTION", "INCLUDE JOURNAL")))
        Assert.That(rows, Has.Some.EqualTo("RAVI KUMAR" & T & "2000.00" & T & "2.00" & T & "40.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL " & T & "3400.00" & T & T & "68.00"))
    End Sub

    ' With sales returns included, Sunil's return of 100 on bill 1003 (loadschemeshortage.sql) comes off his 800 and
    ' its 2% off his commission.
    <Test>
    Public Sub SalesmanWiseComReportSummaryWithReturns()
        Dim rows = RunWithExtraRows("SK_SalesmanWiseComReportSuMMary_050408_MAIN", Period(FY1, FY2), UseLevel())
        Assert.That(rows, Has.Some.EqualTo("SUNIL DAS" & T & "1400.00" & T & "700.00" & T & "14.00"))
    End Sub

    ' Sales per salesman and date with the HQ, with subtotals per salesman.
    <Test>
    Public Sub SalesmanWiseHqtrSummary()
        Dim rows = Run("as_SalesmanWiseHqtrSummary_061211_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("15/05/24" & T & "KOCHI" & T & "1680.00"))
        Assert.That(rows, Has.Some.StartsWith("SM TOTAL : 3" & T & T & "6180.00"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL : 2" & T & T & "9440.00"))
    End Sub

    ' Receipts per salesman with the bill they settle; cash and cheque in their own columns.
    <Test>
    Public Sub SalesManWiseMonthlyCollectionDetail()
        Dim rows = Run("RG_SalesManWiseMonthlyCollection_Detail", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("10/06/24" & T & "CITY MEDICALS" & T & "MRT -1" & T & "1000.00" & T & "Cash"))
        Assert.That(rows, Has.Some.Contains("123456" & T & "20/06/24" & T & "SALE-1003"))
        Assert.That(rows, Has.Some.Contains("GRAND TOTAL : " & T & "2400.00"))
    End Sub

    ' Months as columns, salesmen and their parties as rows.
    <Test>
    Public Sub SalesManWiseMonthlyCollectionSummary()
        Dim rows = Run("RG_SalesManWiseMonthlyCollection_Summary", Period(FY1, FY2), Tick())
        Assert.That(rows(0), [Is].EqualTo("PARTY / SALESMAN" & T & "ADDRESS" & T & "Jun 2024" & T & "NET TOTAL"))
        Assert.That(rows, Has.Some.EqualTo("NEW HEALTH STORES" & T & "TOWN HALL ROAD" & T & "1400.00" & T & "1400.00"))
        Assert.That(rows, Has.Some.EqualTo("GRAND TOTAL : 2" & T & T & "2400.00" & T & "2400.00"))
    End Sub

    ' Credit note 1 (Ravi) and the bill return on 1004 (Sunil), bill-wise.
    <Test>
    Public Sub SalesManWiseSalesReport()
        Dim rows = Run("AS_SalesManWiseSalesReport_030411_Main", Period(FY1, FY2), Tick("CREDIT NOTE"), Tick())
        Assert.That(rows, Has.Some.StartsWith("CDT-1" & T & "12/06/24" & T & "LIFE CARE PHARMACY").And.EndsWith("180.00"))
        Assert.That(rows, Has.Some.StartsWith("SALE-1004" & T & "05/06/24" & T & "SUN AGENCIES").And.EndsWith("128.00"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL : 2").And.EndsWith("308.00"))
    End Sub

    ' A bill series ticked (dupline data) and no party: every party is taken all the same.
    <Test>
    Public Sub SalesManWiseSalesReportBillSeries()
        Dim rows = Cells(RunEntryOn("dupline", "AS_SalesManWiseSalesReport_030411_Main", Period(FY1, FY2), Tick("CREDIT NOTE", "GENERAL"), Tick()))
        Assert.That(rows, Has.Some.StartsWith("CDT-1" & T & "12/06/24" & T & "LIFE CARE PHARMACY").And.EndsWith("180.00"))
    End Sub

    ' One row per sale bill, the tax account (loadschemeshortage.sql) between the discount and cash-discount columns
    ' (the five discount-split headings show only with the three-discount option, as the rows do).
    <Test>
    Public Sub SalesRegister()
        Dim rows = RunWithExtraRows("SalesRegister", Period(FY1, FY2), Tick())
        Assert.That(rows(0), Does.EndWith("SALES" & T & "DISC" & T & "OUTPUT VAT" & T & "CASH DISC" & T & "FREIGHT/OTHER ADJ" & T & "ROUND OFF" & T & "GROSS" & T & "NARRATION"))
        Assert.That(rows, Has.Some.EqualTo("SALE-EVX1002" & T & "15/05/24" & T & "LIFE CARE PHARMACY" & T & "MARINE DRIVE" & T & "KOCHI" & T & T & T & "0.00" & T & "1680.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "1680.00" & T))
        Dim total() As String = rows.Single(Function(r) r.Contains("TOTAL : ")).Split(ControlChars.Tab)
        Assert.That({total(2), total(8), total(14)}, [Is].EqualTo({"TOTAL : 4", "9440.00", "9440.00"}))
    End Sub

    ' With the three-discount option (threediscount.sql) the tax account, cash discount, freight, round-off and gross
    ' stay under their headings, after the five discount-split columns and DISC.
    <Test>
    Public Sub SalesRegisterThreeDiscount()
        Dim rows = Cells(RunEntryOn("threediscount", "SalesRegister", Period(FY1, FY2), Tick()))
        Dim head() As String = rows(0).Split(ControlChars.Tab)
        Dim bill() As String = rows.Single(Function(r) r.StartsWith("SALE-EVX1002" & T)).Split(ControlChars.Tab)
        Dim total() As String = rows.Single(Function(r) r.Contains("TOTAL : ")).Split(ControlChars.Tab)
        Assert.That({bill(Array.IndexOf(head, "OUTPUT VAT")), bill(Array.IndexOf(head, "GROSS"))}, [Is].EqualTo({"0.00", "1680.00"}))
        Assert.That(total(Array.IndexOf(head, "GROSS")), [Is].EqualTo("9440.00"))
    End Sub

    ' Lines are matched to a salesman by the name in saledetail.batchtoprint; the seed's lines carry
    ' none, so with the unknown-executive option they all come under that heading.
    <Test>
    Public Sub SalesReportSalesMan()
        Dim rows = Run("SK_SalesReportSalesMan_MAIN", Period(FY1, FY2), Tick("RAVI KUMAR", "SALES THROUGH UNKNOWN EXE"))
        Assert.That(rows, Has.Some.Contains("Sales Through Unknown Executive"))
        Assert.That(rows, Has.Some.StartsWith("1002" & T & "15/05/24" & T & "COUGH SYRUP 100ML" & T & "30" & T & "1080.00"))
        Assert.That(rows, Has.Some.EqualTo(T & T & "GRAND TOTAL : 10" & T & "310" & T & "9440.00" & T & T & "0.00" & T))
        ' With bill 1005 under RAVI KUMAR (extra/salesmanbatch.sql), the unknown section counts only
        ' the other eight lines, not his figures too.
        rows = Cells(RunEntryOn("salesmanbatch", "SK_SalesReportSalesMan_MAIN", Period(FY1, FY2), Tick("RAVI KUMAR", "SALES THROUGH UNKNOWN EXE")))
        Assert.That(rows, Has.Some.StartsWith(T & T & "TOTAL : 2" & T & "80" & T & "2500.00" & T))
        Assert.That(rows, Has.Some.StartsWith(T & T & "TOTAL : 8" & T & "230" & T & "6940.00" & T))
        Assert.That(rows, Has.None.StartsWith(T & T & "TOTAL : 10" & T))
    End Sub

    ' One company's products: opening, purchase, sale and closing stock with their shares; with both
    ' types ticked the purchase takes the transfers in and the sale the transfers out (loadschemeshortage.sql).
    <Test>
    Public Sub SalesStockCompany()
        Dim rows = Run("SalesStockCompany_Main", Period(FY1, FY2), Tick("ALPHA LABS"), Tick())
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & T & "100" & T & "1500.00" & T & "27.27" & T & "200.00" & T & "3000.00" & T & "42.86" & T & "145.00" & T & "2800.00" & T & "52.83" & T & "155" & T & "2325.00" & T & "28.20"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : " & T & T & "5500.00" & T & T & T & "7000.00" & T & T & T & "5300.00" & T & T & T & "8245.00"))
        Assert.That(rows, Has.None.Contains("COUGH SYRUP"))
        rows = RunWithExtraRows("SalesStockCompany_Main", Period(FY1, FY2), Tick("ALPHA LABS"), Tick("Distribution", "Transferout"))
        Assert.That(rows, Has.Some.StartsWith("AMOXYCILLIN 250 CAP").And.Contains(T & "110.00" & T & "4400.00" & T & "49.44" & T & "57.00" & T & "2750.00" & T))
        Assert.That(rows, Has.Some.StartsWith("Total Purchase During Period : " & T & "8900.00"))
        Assert.That(rows, Has.Some.StartsWith("Total Sales During Period : " & T & "5550.00"))
    End Sub

    ' Products at MRP with quantity, free, amount, cases and weight (the program spells its total "GRNAD").
    <Test>
    Public Sub SaleSummarySalesManHqtrPartyMRPWise()
        Dim rows = Run("AS_SaleSummary_SalesMan_Hqtr_Party_MRPWise_241111_Main", Period(FY1, FY2), Tick("HQtr", "PARTY"), Tick())
        Assert.That(rows, Has.Some.StartsWith("AMOXYCILLIN 250 CAP" & T & "60.00" & T & "50" & T & "2" & T & "2500.00"))
        Assert.That(rows, Has.Some.StartsWith("GRNAD TOTAL : 5" & T & T & "310" & T & "7" & T & "9440.00"))
    End Sub

    ' Overall, per company and per salesman shares of sales, outstanding and credit.
    <Test>
    Public Sub SalesVsCompanyVsSalesMan()
        Dim rows = Run("as_SalesVsCompanyVsSalesMan_111211_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo("Total Outstanding : " & T & "7040.00" & T & T & T & T & T & T))
        Assert.That(rows, Has.Some.EqualTo("BETA PHARMA" & T & T & "3180.00" & T & "33.69" & T & "2580.00" & T & "37" & T & "180.00" & T & "58.44"))
        Assert.That(rows, Has.Some.StartsWith("SUNIL DAS" & T & T & "3260.00" & T & "34.53"))
    End Sub

    ' A day whose only bill (1003) is paid and has no credit: the outstanding and credit shares show 0.
    <Test>
    Public Sub SalesVsCompanyVsSalesManAllPaid()
        Dim rows = Run("as_SalesVsCompanyVsSalesMan_111211_Main", Period(#5/20/2024#, #5/20/2024#), Tick())
        Assert.That(rows, Has.Some.EqualTo("ALPHA LABS" & T & T & "800.00" & T & "57.14" & T & "0.00" & T & "0" & T & "0.00" & T & "0.00"))
    End Sub

    ' Both variants list every sale bill without a lorry receipt.
    <TestCase("SK_SaleWithoutLrnoReport_Main")>
    <TestCase("SK_SaleWithoutLrnoReport_Main_g160318")>
    Public Sub SaleWithoutLrnoReport(ByVal routine As String)
        Dim rows = Run(routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("SALE-1004" & T & "05/06/24" & T & "SUN AGENCIES" & T & "MADURAI" & T & "MADURAI"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL").And.EndsWith("9440.00"))
    End Sub

    ' Company scheme 7001 (loadschemeshortage.sql): target 100 PARACETAMOL; City Medicals bought 100, New Health 40.
    <Test>
    Public Sub SchemeCircularCompParty()
        Dim rows = RunWithExtraRows("MR_SchemeCircularCompParty_main", Period(FY1, FY2), Tick("ALPHA LABS"))
        Assert.That(rows, Has.Some.StartsWith("301" & T & "CITY MEDICALS" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & T & "100" & T & "100" & T & "0" & T & "PARACETAMOL 500 TAB" & T & "10"))
        Assert.That(rows, Has.Some.StartsWith("303" & T & "NEW HEALTH STORES" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & T & "40" & T & "100" & T & "60"))
    End Sub

    ' The company total of scheme 7001: 140 sold against 200 in the scheme, 60 short.
    <Test>
    Public Sub SchemeCircularCompPartyTotal()
        Dim rows = RunWithExtraRows("MR_SchemeCircularCompParty_main", Period(FY1, FY2), Tick("ALPHA LABS"))
        Assert.That(rows, Has.Some.StartsWith(T & "Comp Total:" & T & T & T & "140" & T & "200" & T & "60"))
    End Sub

    ' Bills of the scheme product with the scheme defined (10+1) against the free quantity given.
    <Test>
    Public Sub SchemeDiff()
        Dim rows = Run("NK_SchemeDiff_Main", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.StartsWith("1001" & T & "06/05/24" & T & "CITY MEDICALS" & T & "PARACETAMOL 500 TAB" & T & "10+1" & T & "50 + 5"))
        Assert.That(rows, Has.Some.StartsWith("1003" & T & "20/05/24" & T & "NEW HEALTH STORES" & T & "PARACETAMOL 500 TAB" & T & "10+1" & T & "40 + 0"))
    End Sub

    ' A scheme with no party code (Null, tests/data/extra/nullscheme.sql) covers all parties, as 0 does.
    <Test>
    Public Sub SchemeDiffNullParty()
        Dim rows = Cells(RunEntryOn("nullscheme", "NK_SchemeDiff_Main", Period(FY1, FY2), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("1003" & T & "20/05/24" & T & "NEW HEALTH STORES" & T & "PARACETAMOL 500 TAB"))
    End Sub

    ' Free goods received on purchase 7001 (loadschemeshortage.sql) against free goods given on sale.
    <TestCase("RG_SchemeVerifying")>
    <TestCase("RG_SchemeVerifying_g01082018")>
    Public Sub SchemeVerifying(ByVal routine As String)
        Dim rows = RunWithExtraRows(routine, Period(FY1, FY2))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & T & "P1A" & T & "100+2" & T & "140+5" & T & "3" & T & "20" & T & "60"))
        Assert.That(rows, Has.Some.StartsWith(T & T & T & "G.Total : 1" & T & "3"))
    End Sub

    ' Per product: closing stock, then per month receipts, outward and physical closing.
    <Test>
    Public Sub SDMnthwseSKUwiseClsgVolVal()
        Dim rows = Run("nk_SD_Mnthwse_SKUwise_Clsg_VolVal_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("4" & T & "PARACETAMOL 500 TAB" & T & T & "100" & T & "2500.00"))
    End Sub

    ' Parties by salesman with monthly sale values.
    <Test>
    Public Sub SDRSMonthSR()
        Dim rows = Run("nk_SD_RS_MONTH_SR_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("1" & T & "NEW HEALTH STORES" & T & "MADURAI" & T & "0" & T & "1400.00"))
        Assert.That(rows, Has.Some.Contains("SR: RAVI KUMAR"))
    End Sub

    ' With credit, a month's credit note comes off that month's sale and transfer once (sdrscredit.sql); the first
    ' party gets its quarter and year totals.
    <Test>
    Public Sub SDRSMonthSRCredit()
        Dim rows = Cells(RunEntryOn("sdrscredit", "nk_SD_RS_MONTH_SR_Main", Period(FY1, FY2), Tick("SALE", "TRANSFEROUT", "INCLUDE CREDIT")))
        Assert.That(rows, Has.Some.StartsWith("1" & T & "CITY MEDICALS" & T & "KOCHI" & T & "0" & T & "2000.00" & T & "2500.00" & T & "4500").And.EndsWith(T & "4500"))
        Assert.That(rows, Has.Some.StartsWith("2" & T & "LIFE CARE PHARMACY" & T & "KOCHI" & T & "0" & T & "2660.00"))
    End Sub

    ' Shortage and surplus vouchers (loadschemeshortage.sql), each with its total.
    <Test>
    Public Sub ShortageSurplusBillwise()
        Dim rows = RunWithExtraRows("Sk_ShortageSurplusBillwise_main", Period(FY1, FY2))
        Assert.That(rows, Has.Some.EqualTo("SH7001" & T & "25/06/24" & T & "BREAKAGE" & T & "2" & T & "84.00"))
        Assert.That(rows, Has.Some.EqualTo("SP7001" & T & "26/06/24" & T & "EXCESS FOUND" & T & "1" & T & "48.00"))
    End Sub

    ' Both product-wise variants net shortage against surplus per product.
    <TestCase("Sk_ShortageSurplusProductwise")>
    <TestCase("Sk_ShortageSurplusProductwise_g01082018")>
    Public Sub ShortageSurplusProductwise(ByVal routine As String)
        Dim rows = RunWithExtraRows(routine, Period(FY1, FY2))
        Assert.That(rows, Has.Some.EqualTo("VITAMIN C TAB" & T & "1" & T & "24.00" & T & "2" & T & "48.00" & T & "-1" & T & "-24.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : " & T & "4" & T & "84.00" & T & "2" & T & "48.00" & T & "2" & T & "36.00"))
    End Sub

    ' --- Branches and error paths ---

    ' Cancelling the period of an Args_ entry ends before the report is called.
    <Test>
    Public Sub ArgsPeriodCancelled()
        Dim rows = Run("RG_SalesManWiseMonthlyCollection_Summary", Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Ticking one salesman in the Args_ selection narrows the collection summary to him; his one
    ' party still gets its net total.
    <Test>
    Public Sub CollectionSummaryOneSalesman()
        Dim rows = Run("RG_SalesManWiseMonthlyCollection_Summary", Period(FY1, FY2), Tick("SUNIL DAS"))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS"))
        Assert.That(rows, Has.Some.EqualTo("NEW HEALTH STORES" & T & "TOWN HALL ROAD" & T & "1400.00" & T & "1400.00"))
        Assert.That(rows, Has.Some.EqualTo("GRAND TOTAL : 1" & T & T & "1400.00" & T & "1400.00"))
    End Sub

    ' Cancelling the company list of the stock analysis ends without a report.
    <Test>
    Public Sub SalesStockCompanyCancelled()
        Dim rows = Run("SalesStockCompany_Main", Period(FY1, FY2), Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' SD-RS month-wise SKU value/volume: two heading rows (month, then VOL/VAL) and each product's
    ' months, quarters, halves and year.
    <Test>
    Public Sub SdrsDepotMonthSkuValVol()
        Dim rows = Run("NK_SDRS_DepotMnthSKUwseValVol_Main", Period(FY1, FY2), Tick())
        Assert.That(rows(0), Does.StartWith("SL" & T & "PRODUCT" & T & "SKU" & T & "Apr" & T & "Apr" & T & "May").And.EndsWith("SH" & T & "SH" & T & "FY" & T & "FY"))
        Assert.That(rows(1), Does.StartWith(T & T & T & "VOL" & T & "VAL"))
        Assert.That(rows, Has.Some.StartsWith("4" & T & "PARACETAMOL 500 TAB" & T & T & "0.00" & T & "0.00" & T & "90.00" & T & "1800.00" & T & "50.00" & T & "1000.00" & T & "140.00" & T & "2800.00").And.EndsWith(T & "140.00" & T & "2800.00"))
    End Sub

    ' A sale of May 2023 (lastyearsale.sql) stays out of the May column of this year.
    <Test>
    Public Sub SdrsDepotMonthSkuValVolLastYear()
        Dim rows = Cells(RunEntryOn("lastyearsale", "NK_SDRS_DepotMnthSKUwseValVol_Main", Period(FY1, FY2), Tick()))
        Assert.That(rows, Has.Some.StartsWith("4" & T & "PARACETAMOL 500 TAB" & T & T & "0.00" & T & "0.00" & T & "90.00" & T & "1800.00" & T & "50.00"))
    End Sub
End Class
