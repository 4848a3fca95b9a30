' Block R3 (issue 17): report entries run from the MIS Reports menu on the shared seed.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class R3Tests
    Private Shared ReadOnly Year() As Action(Of Form) = {Period(#4/1/2024#, #3/31/2025#)}

    Private Shared Function Row(ByVal ParamArray cells() As String) As String
        Return String.Join(vbTab, cells)
    End Function

    Private Shared Function Run(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Dim rows = Cells(RunEntry(routine, Year.Concat(answers).ToArray()))
        Assert.That(Messages, [Is].Empty)
        Return rows
    End Function

    ' Ledger with product detail: every party's bills with their products, and each party's totals.
    <Test>
    Public Sub LedgerWithProdDetail()
        Dim rows = Run("ledgerpartywise_Main_p", Tick())
        Assert.That(rows, Has.Some.Contains(Row("SALE-1001", "2000", "", "2000.00 Dr.")))
        Assert.That(rows, Has.Some.EndsWith("PARACETAMOL 500 TAB-50,AMOXYCILLIN 250 CAP-20"))
        Assert.That(rows, Has.Some.Contains(Row("TOTAL : ", "", "4500", "1000", "3500.00 Dr.")))
        Assert.That(rows, Has.Some.Contains(Row("TOTAL : ", "", "1680", "180", "1500.00 Dr.")))
    End Sub

    ' Master monthly, state / area wise: the primary sale of each area by month.
    <Test>
    Public Sub MasterMonthlyArea()
        Dim rows = Run("SK_MasterMonthlyReportAREA_Main", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("CENTRAL", "0.00", "3680.00", "2500.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("PRIMARY TOTAL", "0.00", "5080.00", "4360.00")).And.Some.EndsWith("9440.00"))
        Assert.That(rows, Has.Some.StartsWith(Row("NET SALE TOTAL", "0.00", "5080.00", "4180.00")))
    End Sub

    ' Master monthly, headquarters wise: the same figures under each area's headquarters.
    <Test>
    Public Sub MasterMonthlyHQtr()
        Dim rows = Run("SK_MasterMonthlyReportHQR_Main", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("KOCHI", "0.00", "3680.00", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("MADURAI", "0.00", "1400.00", "1860.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("CREDIT NOTE TOTAL", "0.00", "0.00", "180.00")))
    End Sub

    ' Master monthly, party wise: each customer's primary sale by month under its headquarters.
    <Test>
    Public Sub MasterMonthlyParty()
        Dim rows = Run("SK_MasterMonthlyReportParty", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "0.00", "2000.00", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("SUN AGENCIES", "0.00", "0.00", "1860.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("PRIMARY TOTAL", "0.00", "5080.00", "4360.00")))
    End Sub

    ' Company wise monthly comparison: each maker's products, quantity and value by month.
    <Test>
    Public Sub MonthlyCompany()
        Dim rows = Run("SK_MonthlyCompanyReport_MAIN", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("PARACETAMOL 500 TAB", "0", "0.00", "0.00", "90", "1800.00", "1800.00", "50", "1000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "0", "0.00", "0.00", "190", "5080.00", "5080.00", "120", "4360.00")))
    End Sub

    ' Loyalty detail summary (dates passed as text, through Args_): the period, Summary and all
    ' parties reach the report; the seed holds no loyalty points, so it shows its headings only.
    <Test>
    Public Sub LoyaltySummaryOriginal()
        Dim rows = Run("LoyaltyDetailSummary_main_Original", Tick("Summary"))
        Assert.That(rows(0), [Is].EqualTo(Row("INV NO", "INV DATE", "PARTY/PRODUCT", "MOB/TOTAL AMT", "CITY/REWARD PT ", "REWARD AMT")))
    End Sub

    ' Branches: ticked months become the only month columns (the party list does not narrow the report).
    <Test>
    Public Sub MasterMonthlyPartyOneMonth()
        Dim rows = Run("SK_MasterMonthlyReportParty", Tick("May 24"))
        Assert.That(rows(0), [Is].EqualTo(Row("HQtr / PARTY NAME", "May 24", "TOTAL")))
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "2000.00", "2000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("PRIMARY TOTAL", "5080.00", "5080.00")))
    End Sub

    ' Cancelling the selection ends the entry before it writes its report.
    <Test>
    Public Sub MasterMonthlyCancelled()
        Dim rows = Run("SK_MasterMonthlyReportHQR_Main", Cancel())
        Assert.That(rows, Has.None.Contains("KOCHI"))
    End Sub
End Class
