' The salesman sale, collection, outstanding and profit entries, the
' collection sheets and the executive product-group summary, run from the MIS Reports menu on the seed.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SalesmanAndCollectionSheetTests
    Private ReadOnly FY1 As Date = #4/1/2024#, FY2 As Date = #3/31/2025#
    Private Const T As String = vbTab

    Private Function Run(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Cells(RunEntry(routine, answers))
    End Function

    ' Product sale by HQtr / company and by salesman / company: each group's lines and the grand total.
    <Test>
    Public Sub CompLevelProdSale()
        Dim rows = Run("Sk_HQRCompLevelProdSale_280510_MAIN", Period(FY1, FY2), Tick("SALE", "ALPHA LABS", "BETA PHARMA", "GAMMA HEALTH", "LABEL A", "KOCHI", "MADURAI"))
        Assert.That(rows, Has.Some.EqualTo("LABEL A" & T & "PARACETAMOL 500 TAB" & T & "100.00" & T & "5.00" & T & "2000.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : MADURAI / GAMMA HEALTH" & T & T & "15.00" & T & "0.00" & T & "960.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "310.00" & T & "7.00" & T & "9440.00"))
        rows = Run("Sk_SalesmanCompLevelProdSale_280510_MAIN", Period(FY1, FY2), Tick("SALE", "SUNIL DAS", "LABEL A", "BETA PHARMA"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : SUNIL DAS / BETA PHARMA" & T & T & "50.00" & T & "0.00" & T & "1500.00"))
        Assert.That(rows, Has.None.Contains("RAVI KUMAR"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "50.00" & T & "0.00" & T & "1500.00"))
    End Sub

    ' Unpaid bills by salesman: 1003 is paid in full, 1001 half.
    <Test>
    Public Sub OutStandingsSalesManWise()
        Dim rows = Run("SK_OutStandingsSalesManWise_Main", Period(FY1, FY2), Tick("DISTRIBUTION", "RAVI KUMAR", "SUNIL DAS"))
        Assert.That(rows, Has.Some.EqualTo("1001" & T & "06/05/2024" & T & "CITY MEDICALS" & T & "2000.00" & T & "1000.00" & T & "1000.00"))
        Assert.That(rows, Has.None.StartsWith("1003"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & T & "8040.00" & T & "1000.00" & T & "7040.00"))
    End Sub

    ' Profit of one executive's bills: sold at the batch's net rate, so no profit.
    <Test>
    Public Sub ProfitBillWiseSalesExe()
        Dim report = RunEntry("ProfitBillWiseSalesExe_Main", Period(FY1, FY2), Tick("SUNIL DAS"), Tick("Distribution"))
        Dim rows = Cells(report)
        Assert.That(report.Label3.Text, Does.StartWith("Bill Wise Profit Of SUNIL DAS"))
        Assert.That(rows, Has.Some.EqualTo("1004" & T & "05/06/2024" & T & "SUN AGENCIES" & T & "1860.00" & T & "1860.00" & T & "0.00" & T & "0.00"))
        Assert.That(rows.Last(), Does.StartWith("TOTAL" & T & T & T & "3260.00" & T & "3260.00"))
    End Sub

    ' Bill-wise sale by salesman, and by salesman / route (the party's HQtr): the same bills.
    <TestCase("SaleReportBillAllBillBySalesMan_Main", "RAVI KUMAR")>
    <TestCase("SK_SalesmanBIllwise_MAIN", "RAVI KUMAR / KOCHI")>
    Public Sub SalesmanBills(ByVal routine As String, ByVal group As String)
        Dim rows = Run(routine, Period(FY1, FY2), Tick("Distribution", "SALE", "RAVI KUMAR", "SUNIL DAS", "KOCHI", "MADURAI"))
        Assert.That(rows, Has.Some.EqualTo(group & T & T & T & T & T))
        Assert.That(rows, Has.Some.EqualTo("1005" & T & "18/06/2024" & T & "CITY MEDICALS" & T & "2500.00" & T & "0.00" & T & "2500.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : " & group & T & T & T & "6180.00" & T & "0.00" & T & "6180.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & T & "9440.00" & T & "0.00" & T & "9440.00"))
    End Sub

    ' Receipts by salesman: the cash and the cheque receipt.
    <Test>
    Public Sub SalesmanCollection()
        Dim rows = Run("SK_SalesmanCollection_Main", Period(FY1, FY2), Tick("SALESMAN WISE"), Tick("BLANK", "RAVI KUMAR", "SUNIL DAS", "KOCHI", "MADURAI"))
        Assert.That(rows, Has.Some.EqualTo("20/06/2024" & T & "2" & T & "NEW HEALTH STORES" & T & "H" & T & "1400.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & T & T & "2400.00"))
    End Sub

    ' Party-wise collection summary by salesman.
    <Test>
    Public Sub SalesmanwiseCollection()
        Dim rows = Run("Sk_SalesmanwiseCollection_250310_Main", Period(FY1, FY2), Tick("DISTRIBUTION"))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & T & "1.00" & T & "1000.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & "2.00" & T & "2400.00"))
    End Sub

    ' Salesman summary: bills, gross and amount per party.
    <Test>
    Public Sub SalesmanSaleReport()
        Dim rows = Run("Sk_SalesmanSaleReport_250310_Main", Period(FY1, FY2), Tick("DISTRIBUTION"))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & T & "2" & T & "4500.00" & T & "0.00" & T & "4500.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : SUNIL DAS" & T & T & "3260.00" & T & "0.00" & T & "3260.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "9440.00" & T & "0.00" & T & "9440.00"))
    End Sub

    ' Daily sale / collection sheet by salesman: a line per bill day and per receipt day.
    <Test>
    Public Sub CollectionSheet()
        Dim rows = Run("AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main", Period(FY1, FY2), Tick("SALES MAN", "SALE"), Tick("RAVI KUMAR", "SUNIL DAS"))
        Assert.That(rows, Has.Some.EqualTo("06/05/2024" & T & "1" & T & "1001-1001" & T & "2000.00" & T & String.Join(T, Enumerable.Repeat("0.00", 6))))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : SUNIL DAS" & T & T & T & "3260.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "1400.00" & T & "1400.00"))
        Assert.That(rows.Last(), Does.StartWith("GRAND TOTAL" & T & T & T & "9440.00").And.EndsWith("2400.00"))
    End Sub

    ' By bill series (bseries.sql): the cheque of 20 June for bill 1003 of 20 May counts once.
    <Test>
    Public Sub CollectionSheetBillSeries()
        Dim rows = Cells(RunEntryOn("bseries", "AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main", Period(FY1, FY2), Tick("BILL SERIES", "SALE"), Tick("10")))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : 10" & T & T & T & "9440.00" & T & String.Join(T, "0.00", "0.00", "0.00", "1000.00", "1400.00", "2400.00")))
    End Sub

    ' May alone: bill 1003 (20 May) is settled by the cheque of 20 June, after the period; it shows on the bill's day.
    <Test>
    Public Sub CollectionSheetLaterCheque()
        Dim rows = Run("AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main", Period(#5/1/2024#, #5/31/2024#), Tick("SALES MAN", "SALE"), Tick("SUNIL DAS"))
        Assert.That(rows, Has.Some.EqualTo("20/05/2024" & T & "1" & T & "1003-1003" & T & "1400.00" & T & String.Join(T, "0.00", "0.00", "0.00", "0.00", "1400.00", "1400.00")))
    End Sub

    ' Executive x product group sale of the ticked months: June alone leaves bills 1004 and 1005.
    <Test>
    Public Sub ExecutiveGroupSummary()
        Dim rows = Run("as_MonthExecutiveProductGroupWiseSummary_Main", Period(FY1, FY2), Tick("DISTRIBUTION", "TABLETS", "CAPSULES", "SYRUPS"), Tick("Jun 24"))
        Assert.That(rows, Has.Some.EqualTo("SYRUPS" & T & T & "40.00" & T & "0.00" & T & "1860.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : RAVI KUMAR" & T & T & "80.00" & T & "2.00" & T & "2500.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "120.00" & T & "2.00" & T & "4360.00"))
    End Sub

    ' A period ending on an earlier day of the month than it starts still offers its last month.
    <Test>
    Public Sub ExecutiveGroupSummaryLastMonth()
        Dim rows = Run("as_MonthExecutiveProductGroupWiseSummary_Main", Period(#4/15/2024#, #6/10/2024#), Tick("DISTRIBUTION", "TABLETS", "CAPSULES", "SYRUPS"), Tick("Jun 24"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "40.00" & T & "0.00" & T & "1860.00"))
    End Sub

    ' Bill collections (billcollectionload.sql) grouped by salesman / HQtr / collector, in both entries.
    <TestCase("as_BillWiseCollectionReport_230911_Main")>
    <TestCase("as_BillWiseCollectionReport_230911_Main_g170318")>
    Public Sub BillWiseCollection(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("billcollectionload", routine, Period(FY1, FY2), Tick("RAVI KUMAR", "SUNIL DAS", "KOCHI", "MADURAI", "GROUP BY SALESMAN", "GROUP BY HQtr", "GROUP BY HEADQUARTER")))
        Assert.That(rows, Has.Some.EqualTo("1001" & T & "10/06/2024" & T & "CITY MEDICALS" & T & "C" & T & "2000.00" & T & "0.00" & T & "1000.00" & T & "0.00"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : SUNIL DAS / MADURAI" & T))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & T & T & "3400.00" & T & "0.00" & T & "2400.00" & T & "1400.00"))
    End Sub

    ' A period with no bills: the worker says so in a message box and the grid keeps its heading row alone.
    <Test>
    Public Sub NoBillsInPeriod()
        Dim report = RunEntry("SaleReportBillAllBillBySalesMan_Main", Period(#4/1/2024#, #4/30/2024#), Tick("Distribution"))
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(report.MSHFlexGrid1.Rows, [Is].EqualTo(1))
    End Sub

    ' A cancelled period or selection dialog ends each family's entry before its report.
    <TestCase("SK_OutStandingsSalesManWise_Main", 1)>
    <TestCase("Sk_HQRCompLevelProdSale_280510_MAIN", 2)>
    <TestCase("SK_SalesmanCollection_Main", 2)>
    <TestCase("AS_Salesman_BillSeriesWiseCollectionSheet_141211_Main", 2)>
    <TestCase("as_MonthExecutiveProductGroupWiseSummary_Main", 2)>
    Public Sub Cancelled(ByVal routine As String, ByVal dialog As Integer)
        Dim report = RunEntry(routine, If(dialog = 1, New Action(Of Form)() {Cancel()}, New Action(Of Form)() {Period(FY1, FY2), Cancel()}))
        Assert.That(report.Label3.Text, [Is].Empty)
        Assert.That(Cells(report), Has.None.Contains("TOTAL"))
    End Sub
    ' Salesman by product (special report): the selection window, then every listed bill (none ticked = all).
    <Test>
    Public Sub ProductWiseSalesmanSale()
        Dim rows = Run("Sk_ProductWiseSalesmanSale_250310_MAIN_g10012019", Period(FY1, FY2), Tick("RAVI KUMAR", "SUNIL DAS"), Tick())
        Assert.That(rows, Has.Some.EqualTo("LABEL A" & T & "AMOXYCILLIN 250 CAP" & T & "50.00" & T & "2.00" & T & "2500.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : SUNIL DAS" & T & T & "105.00" & T & "0.00" & T & "3260.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "310.00" & T & "7.00" & T & "9440.00"))
    End Sub

    ' Salesman / HQtr / party / product, party wise (ticked at the start): every party of the list (none ticked = all).
    <Test>
    Public Sub SalemanPartyProdReport()
        Dim rows = Run("SK_SalemanPartyProdReport_250310_Main", Period(FY1, FY2), Tick("RAVI KUMAR", "SUNIL DAS", "KOCHI", "MADURAI"), Tick())
        Assert.That(rows, Has.Some.EqualTo("TOTAL : CITY MEDICALS" & T & T & "150.00" & T & "7.00" & T & "4500.00"))
        Assert.That(rows, Has.Some.EqualTo("LABEL A" & T & "ANTACID GEL 200ML" & T & "15.00" & T & "0.00" & T & "960.00"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "310.00" & T & "7.00" & T & "9440.00"))
    End Sub

    ' The g170318 summary reports only with LOAD WISE SELECTION ticked; the load window (billcollectionload.sql: load 45001,
    ' none ticked = all) leaves MOHAN LAL's bill 45001 alone.
    <Test>
    Public Sub SalesmanSaleReportLoadWise()
        Dim rows = Cells(RunEntryOn("billcollectionload", "Sk_SalesmanSaleReport_250310_Main_g170318", Period(FY1, FY2), Tick("DISTRIBUTION", "LOAD WISE SELECTION"), Tick()))
        Assert.That(rows, Has.Some.EqualTo("LIFE CARE PHARMACY" & T & "1" & T & "200.00" & T & "0.00" & T & "200.00"))
        Assert.That(rows, Has.None.Contains("RAVI KUMAR"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "200.00" & T & "0.00" & T & "200.00"))
    End Sub

    ' Without LOAD WISE SELECTION the g170318 entry ends after its selection window with no report.
    <Test>
    Public Sub SalesmanSaleReportNotLoadWise()
        Dim report = RunEntry("Sk_SalesmanSaleReport_250310_Main_g170318", Period(FY1, FY2), Tick("DISTRIBUTION"))
        Assert.That(report.Label3.Text, [Is].Empty)
        Assert.That(Cells(report), Has.None.Contains("TOTAL"))
    End Sub

    ' Level wise salesman / party / product, sale and transfer-out: the salesmen, then parties, HQtrs and bill
    ' series 1 (billcollectionload.sql) untouched = all.
    <Test>
    Public Sub SalesmanLevelProdSaleParty()
        Dim rows = Cells(RunEntryOn("billcollectionload", "Sk_SalesmanLevelProdSaleParty_280510_Main", Period(FY1, FY2), Tick("RAVI KUMAR", "SUNIL DAS", "TRANSFEROUT"), Tick()))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : RAVI KUMAR / LIFE CARE PHARMACY" & T & T & "55.00" & T & "0.00" & T & "1680.00"))
        Assert.That(rows, Has.None.Contains("MOHAN LAL"))
        Assert.That(rows.Last(), [Is].EqualTo("GRAND TOTAL" & T & T & "310.00" & T & "7.00" & T & "9440.00"))
    End Sub

    ' Road challan of MOHAN LAL (billcollectionload.sql; only salesmen in service are listed): load 45001 issued 30
    ' PARACETAMOL, his bill sold 10 (200), 20 come back.
    <Test>
    Public Sub ProductLedgerBySalesManTime()
        Dim report = RunEntryOn("billcollectionload", "ProductLedgerBySalesMan_Time_Main", Period(FY1, FY2), Tick("MOHAN LAL"), Tick())
        Dim rows = Cells(report)
        Assert.That(report.Label3.Text, Does.StartWith("Road Challan Salesman Wise Special Report"))
        Assert.That(rows, Has.Some.EqualTo("BILLS USED : 45001" & T & T & T & T & T & T & T & T))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T & "200.00" & T & "0-30" & T & "0-20" & T & "0-10"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : " & T & "200.00"))
    End Sub
End Class
