' The commission entries and the scheme circular and scheme ledger entries, run from the
' MIS Reports menu on the seed plus tests/data/extra/commissionscheme.sql (commissions 12001/12002, company schemes 12001/12002).
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class CommissionAndSchemeTests
    Private ReadOnly FY1 As Date = #4/1/2024#, FY2 As Date = #3/31/2025#, S1 As Date = #5/1/2024#, S2 As Date = #6/30/2024#
    Private Const T As String = vbTab

    ' Ticks exactly the named rows in every list shown (the options a list starts with ticked are
    ' unticked), then OK.
    Private Function Pick(ByVal ParamArray names() As String) As Action(Of Form)
        Return Sub(f As Form)
                   For Each g In f.Controls.OfType(Of AxMSHierarchicalFlexGridLib.AxMSHFlexGrid)().Where(Function(x) x.Visible)
                       For r As Integer = 1 To g.Rows - 1
                           g.set_TextMatrix(r, 1, If(names.Contains(g.get_TextMatrix(r, 2).Trim()), "1", "0"))
                       Next
                   Next
                   DirectCast(f, SK_FrmCuspartyForm).cmdOK.PerformClick()
               End Sub
    End Function

    Private Function Run(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Cells(RunEntryOn("commissionscheme", routine, answers))
    End Function

    ' Company-wise salesman commission: ALPHA 2%, BETA 3%, GAMMA none; the Ref By notice comes
    ' in the versions that set up Ref By.
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN", True)>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020", True)>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_g21092020", True)>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_WorkingCopyChangedForMultiYear_17092020", True)>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_U16_12092020", False)>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_OriginalRunningWorksBeforeMOdifiedbyU16_11092020", False)>
    Public Sub CommissionCompanyWise(ByVal routine As String, ByVal refByNotice As Boolean)
        Dim answers As New List(Of Action(Of Form)) From {Period(FY1, FY2), Pick("SALE", "COMPANY WISE", "SALESMAN COMMISSION", "ON SALE")}
        If refByNotice Then answers.Add(Press(1))
        answers.Add(Tick())
        answers.Add(Tick())
        Dim rows = Run(routine, answers.ToArray())
        Assert.That(rows(0), [Is].EqualTo("BILL NO" & T & "DATE" & T & "PARTY" & T & "ALPHA" & T & "BETA" & T & "GAMMA" & T & "TOTAL" & T & "COMMISSION" & T & "TDS" & T & "NET COMM."))
        Assert.That(rows, Has.Some.EqualTo("1003" & T & "20/05/2024" & T & "NEW HEALTH STORES" & T & "800.00" & T & "600.00" & T & "0.00" & T & "1400.00" & T & "34.00" & T & "0.00" & T & "34.00"))
        Assert.That(rows, Has.Some.StartsWith("RAVI KUMAR Total :").And.EndsWith("4500.00" & T & "1680.00" & T & "0.00" & T & "6180.00" & T & "140.40" & T & "0.00" & T & "140.40"))
        Assert.That(rows, Has.Some.StartsWith("Grand Total :").And.EndsWith("9440.00" & T & "201.40" & T & "0.00" & T & "201.40"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' The run's record in the display stack keeps the group list in column 18 (the flag is in 19).
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020")>
    <TestCase("SK_SalesCoMMissionCompGroupWise_MAIN_WorkingCopyChangedForMultiYear_17092020")>
    Public Sub CommissionRecordKeepsGroups(ByVal routine As String)
        Run(routine, Period(FY1, FY2), Pick("SALE", "COMPANY WISE", "SALESMAN COMMISSION", "ON SALE"), Press(1), Tick(), Tick())
        Assert.That(Module1.DispRecord(Module1.DispStack, 18), [Is].EqualTo("30,1"))
    End Sub

    ' Group-wise on collection: only the paid part of each bill counts (1001 half, 1003 all);
    ' TABLETS 1%, SYRUPS 2%, CAPSULES no rate for salesmen.
    <Test>
    Public Sub CommissionGroupWiseOnCollection()
        Dim rows = Run("SK_SalesCoMMissionCompGroupWise_MAIN", Period(FY1, FY2), Pick("SALE", "GROUP WISE", "SALESMAN COMMISSION", "ON COLLECTION"), Tick(), Tick())
        Assert.That(rows(0), [Is].EqualTo("BILL NO" & T & "DATE" & T & "PARTY" & T & "CAPSULES" & T & "SYRUPS" & T & "TABLETS" & T & "TOTAL" & T & "COMMISSION" & T & "TDS" & T & "NET COMM."))
        Assert.That(rows, Has.Some.EqualTo("1001" & T & "06/05/2024" & T & "CITY MEDICALS" & T & "500.00" & T & "0.00" & T & "500.00" & T & "1000.00" & T & "5.00" & T & "0.00" & T & "5.00"))
        Assert.That(rows, Has.Some.StartsWith("Grand Total :").And.EndsWith("2400.00" & T & "19.00" & T & "0.00" & T & "19.00"))
    End Sub

    ' Cancelling the report type dialog ends the run: no report.
    <Test>
    Public Sub CommissionCancelled()
        Dim rows = Run("SK_SalesCoMMissionCompGroupWise_MAIN", Period(FY1, FY2), Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Product-wise commission (joined to the pre-12-10-2020 worker): per salesman and product.
    <Test>
    Public Sub CommissionProductWise()
        Dim rows = Run("SK_SalesCoMMissionPartyWise_Main", Period(FY1, FY2), Pick("SALE", "SALESMAN COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & T & "BETA PHARMA" & T & "30.00" & T & "1080.00" & T & "3.00" & T & "32.40"))
        Assert.That(rows, Has.Some.EqualTo("ANTACID GEL 200ML" & T & "GAMMA HEALTH" & T & "15.00" & T & "960.00" & T & "2.00" & T & "19.20"))
        Assert.That(rows, Has.Some.StartsWith("SUNIL DAS"))
    End Sub

    ' Product-wise commission with a company, a group and a default rate (whose row has no group):
    ' each sale counts once, a sale of the group at the group's rate alone.
    <TestCase("SALESMAN COMMISSION")>
    <TestCase("PARTY COMMISSION")>
    Public Sub CommissionProductWiseGroupRate(ByVal head As String)
        Dim rows = Cells(RunEntryOn("groupdefaultcommission", "SK_SalesCoMMissionPartyWise_Main", Period(FY1, FY2), Pick("SALE", head), Tick(), Tick()))
        Assert.That(rows.Where(Function(r) r.StartsWith("COUGH SYRUP 100ML")), Has.All.Contains(T & "3.00" & T))
        Assert.That(rows, Has.Some.EqualTo("GRAND TOTAL : " & T & T & "260.00" & T & "8440.00" & T & T & "186.20"))
    End Sub

    ' Bill-wise party commission (both versions joined to the pre-10-10-2020 worker).
    <TestCase("SK_SalesmanBillWiseComReport_050408PARTY_main")>
    <TestCase("SK_SalesmanBillWiseComReport_050408PARTY_main_g160318")>
    Public Sub CommissionBillWise(ByVal routine As String)
        Dim rows = Run(routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo("SALE-1002" & T & "15/05/24" & T & "LIFE CARE PHARMACY" & T & "1680.00" & T & T & "3.00" & T & "1680.00" & T & "50.40"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL :").And.EndsWith("9440.00" & T & "220.60"))
    End Sub

    ' Salesman summary (g140318, joined to the non-g worker).
    <Test>
    Public Sub CommissionSummary()
        Dim rows = Run("SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo("RAVI KUMAR" & T & "6180.00" & T & "6180.00" & T & "140.40"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL :").And.EndsWith("12700.00" & T & "9440.00" & T & "220.60"))
    End Sub

    ' Salesman summary with a company, a group and a default rate (whose row has no group): a sale of the
    ' group counts at the group's rate alone, not again at the default rate.
    <Test>
    Public Sub CommissionSummaryGroupRate()
        Dim rows = Cells(RunEntryOn("groupdefaultcommission", "SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318", Period(FY1, FY2), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo("RAVI KUMAR" & T & "7860.00" & T & "6180.00" & T & "128.40"))
        Assert.That(rows, Has.Some.StartsWith("GRAND TOTAL :").And.EndsWith("9440.00" & T & "206.20"))
    End Sub

    ' Scheme circular, company then party: City Medicals reached the PARACETAMOL target of 100 and
    ' earns 10 AMOXYCILLIN; BETA's SYRUPS line counts BETA's syrups only.
    <TestCase("MR_SchemeCircular_main", "")>
    <TestCase("MR_SchemeCircular_main_g06072019", "Detail")>
    <TestCase("MR_SchemeCircular_main_g06072019", "Summary")>
    Public Sub SchemeCircular(ByVal routine As String, ByVal layout As String)
        Dim rows = Run(routine, Period(FY1, FY2), Pick(layout))
        Dim d As String = If(layout = "Summary", "", T & T)
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & d & T & "100" & T & "100" & T & "0" & T & "AMOXYCILLIN 250 CAP" & T & "10" & T & T & T & "TARGET 100"))
        Assert.That(rows, Has.Some.StartsWith("SUN AGENCIES" & T & "SYRUPS" & T & d & T & "25" & T & "50" & T & "25"))
        Assert.That(rows, Has.None.StartsWith("GAMMA HEALTH"))
        Assert.That(rows, Has.Some.StartsWith("Grand Total :" & T & T & d & T & "195"))
        Assert.That(rows.Any(Function(r) r.StartsWith("1001" & T) Or r.Contains(T & "1001" & T)), [Is].EqualTo(layout <> "Summary"))
    End Sub

    ' Company/party, for ALPHA's TABLETS within the scheme period: Summary one row a party and
    ' scheme line under the company; Detail the code-first layout.
    <TestCase("Summary")>
    <TestCase("Detail")>
    Public Sub SchemeCircularCompParty(ByVal layout As String)
        Dim rows = Run("MR_SchemeCircularCompParty_main_g06072019", Period(S1, S2), Pick("ALPHA LABS", "TABLETS", layout))
        Dim code = Function(c As String) If(layout = "Summary", "", c & T)
        Assert.That(rows, Has.Some.StartsWith(code("301") & "CITY MEDICALS" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & T & "100" & T & "100" & T & "0" & T & "AMOXYCILLIN 250 CAP" & T & "10"))
        Assert.That(rows, Has.Some.StartsWith(code("303") & "NEW HEALTH STORES" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & T & "40" & T & "100" & T & "60"))
        Assert.That(rows.Contains("ALPHA LABS" & String.Concat(Enumerable.Repeat(T, 10))), [Is].EqualTo(layout = "Summary"))
    End Sub

    ' With no company scheme in the period the code says so ("No Scheme Defined") and ends.
    <Test>
    Public Sub SchemeCircularNoScheme()
        Dim rows = Cells(RunEntry("MR_SchemeCircularCompParty_main_g06072019", Period(S1, S2), Tick()))
        Assert.That(Messages, [Is].EqualTo({"EvneVex: OK"}))
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' Party then company: every party, company and group (nothing ticked).
    <Test>
    Public Sub SchemeCircularPartyComp()
        Dim rows = Run("MR_SchemeCircularPartyComp_main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo("ALPHA LABS" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & T & "1003" & T & "20/05/2024" & T & "40" & String.Concat(Enumerable.Repeat(T, 7))))
        Assert.That(rows, Has.Some.StartsWith("BETA PHARMA" & T & "SYRUPS" & T & T & T & T & "25" & T & "50" & T & "25"))
        Assert.That(rows, Has.Some.StartsWith("Grand Total :" & T & T & T & T & T & "195"))
    End Sub

    ' Party then company, g06072019: Summary and Detail of the TABLETS line.
    <TestCase("Summary")>
    <TestCase("Detail")>
    Public Sub SchemeCircularPartyCompG(ByVal layout As String)
        Dim rows = Run("MR_SchemeCircularPartyComp_main_g06072019", Period(S1, S2), Pick("TABLETS", layout))
        Dim d As String = If(layout = "Summary", "", T & T)
        Assert.That(rows, Has.Some.StartsWith("ALPHA LABS" & T & "TABLETS" & T & "PARACETAMOL 500 TAB" & d & T & "40" & T & "100" & T & "60"))
        Assert.That(rows, Has.Some.StartsWith("Grand Total :" & T & T & d & T & "140"))
    End Sub

    ' Scheme ledger bill wise: every bill of the chosen companies with all scheme columns.
    <Test>
    Public Sub SchemeLedger()
        Dim rows = Run("SK_SchemeLedger_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("SALE" & T & "06/05/2024" & T & "1001" & T & "CITY MEDICALS" & T & "2000.00" & T & "5" & T & "0"))
        Assert.That(rows, Has.Some.StartsWith(T & T & T & "TOTAL : 5" & T & "9440.00" & T & "7" & T & "0"))
    End Sub

    ' Only the ticked scheme column is shown.
    <Test>
    Public Sub SchemeLedgerOneColumn()
        Dim rows = Run("SK_SchemeLedger_MAIN", Period(FY1, FY2), Tick("FREE"))
        Assert.That(rows(0), [Is].EqualTo("TYPE" & T & "DATE" & T & "BILL NO" & T & "PARTY" & T & "FREE"))
    End Sub

    ' Cancelling the period ends the scheme ledger before any dialog or report.
    <Test>
    Public Sub SchemeLedgerCancelled()
        Dim rows = Run("SK_SchemeLedger_MAIN", Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub
End Class
