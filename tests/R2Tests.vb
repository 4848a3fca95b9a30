' Block R2 (issue 16): each entry run from the MIS Reports menu on the seed data, dialogs answered in turn.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class R2Tests
    Private Shared Function Year() As Action(Of Form)
        Return Period(#4/1/2024#, #3/31/2025#)
    End Function

    ' OK on the selection dialog as it opens (its default ticks kept).
    Private Shared Function Ok() As Action(Of Form)
        Return Sub(f As Form) DirectCast(f, SK_FrmCuspartyForm).cmdOK.PerformClick()
    End Function

    ' No cell of the report window holds text.
    Private Shared Function Blank(ByVal report As Extra1New) As Boolean
        Return String.Concat(Cells(report)).Replace(vbTab, "") = ""
    End Function

    Private Shared Function Row(ByVal ParamArray cells() As String) As String
        Return String.Join(vbTab, cells)
    End Function

    ' Nothing ticked in the product list: every product sold in the period, closing stock and month-to-date sale.
    <Test>
    Public Sub DailySalesummary()
        Dim rows = Cells(RunEntry("RG_DailySalesummary_g030119", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("0004", "1", "PARACETAMOL 500 TAB", "140.00", "15.00", "2100.00", "20.00", "2800.00", "700.00", "155.00", "140.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "Total : 5", "310.00", "", "7290.00", "", "9440.00", "2150.00", "740.00", "310.00")))
    End Sub

    <Test>
    Public Sub DailySaleTransferReport()
        Dim rows = Cells(RunEntry("SK_DailySaleTransferReport_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1001", "CITY MEDICALS", "KOCHI", "CREDIT", "20", "1000.00", "0", "0.00", "50", "1000.00", "70", "2000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "", "", "50", "2500.00", "70", "2940.00", "190", "4000.00", "310", "9440.00")))
    End Sub

    <Test>
    Public Sub DailyStatusReport()
        Dim rows = Cells(RunEntry("SK_DailyStatusReport_Main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1002", "LIFE CARE PHARMACY", "1680.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "", "9440.00", "0.00")))
    End Sub

    ' One supplier ticked: only its products, with free quantity and its value.
    <Test>
    Public Sub FreeRplDiscountReport()
        Dim rows = Cells(RunEntry("FreeRplDiscountReport_MAIN", Year(), Tick("ALPHA LABS")))
        Assert.That(rows, Has.Some.StartsWith(Row("1", "PARACETAMOL 500 TAB", "140", "2800.00", "5", "100.00")))
        Assert.That(rows, Has.None.Contains("VITAMIN C TAB"))
        Assert.That(rows, Has.Some.StartsWith(Row("", "TOTAL : 2", "190", "5300.00", "7.0", "200.00")))
    End Sub

    ' Both entries end in the same godown ledger.
    <Test>
    Public Sub GodownTransactionProductWise()
        For Each routine As String In {"Sk_GodownTransactionProductWise_MAIN", "Sk_GodownTransactionProductWise_MAIN_g300418"}
            Dim rows = Cells(RunEntry(routine, Year(), Tick("MAIN")))
            Assert.That(rows, Has.Some.EqualTo(Row("02/05/24", "PUR-1", "", "200", "0", "0", "200", "0", "0", "0", "0", "300", "3-0", "15", "3000")), routine)
            Assert.That(rows, Has.Some.StartsWith(Row("", "T.Balance", "1600", "", "", "", "557", "", "", "", "317", "1840")), routine)
        Next
    End Sub

    <Test>
    Public Sub GroupProductDetailReport()
        Dim rows = Cells(RunEntry("Sk_GroupProductDetailReport_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.EqualTo(Row("CAPSULES", "100", "100", "0", "52", "0", "148")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : ", "500", "550", "5", "317", "0", "738")))
    End Sub

    <Test>
    Public Sub HeadQtrOutstandings()
        Dim rows = Cells(RunEntry("SK_HeadQtrOutstandings_NOV2009_main", Year(), Tick("SUMMARY")))
        Assert.That(rows, Has.Some.StartsWith(Row("KOCHI", "0.00 DR", "8580.00", "8180.00", "400.00 DR")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL", "0.00 DR", "11840.00", "15580.00", "3740.00 CR")))
    End Sub

    <Test>
    Public Sub HQRLevelPartySale()
        Dim rows = Cells(RunEntry("Sk_HQRLevelPartySale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "4500.00", "0.00", "0.00", "4500.00", "0.00", "2", "2")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "9440.00")))
    End Sub

    <Test>
    Public Sub HQRLevelProdSale()
        Dim rows = Cells(RunEntry("Sk_HQRLevelProdSale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("AMOXYCILLIN 250 CAP", "60.00", "50+2", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "", "9440.00")))
    End Sub

    ' Parties counted per HQ (Val(partydistrict) = '1') and the HQ's share of the quantity sold.
    <Test>
    Public Sub HQRMBODetailReport()
        Dim rows = Cells(RunEntry("Sk_HQRMBODetailReport_MAIN", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.EqualTo(Row("KOCHI", "7", "2", "205", "66.13")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : ", "11", "4", "310")))
    End Sub

    ' Bills of each salesman with the receipts adjusted against them.
    <Test>
    Public Sub HQRWiseSalesmanPayment()
        Dim rows = Cells(RunEntry("Sk_HQRWiseSalesmanPayment_250310_Main", Year(), Ok(), Ok()))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "", "", "", "1400.00", "20/06/24", "CHEQUE", "MRT-2", "CHEQUE RECEIVED")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "", "", "9440.00", "", "2400.00")))
    End Sub

    <Test>
    Public Sub IncomeReportArea()
        Dim rows = Cells(RunEntry("NK_IncomeReportAREA_MAIN", Year(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("20/06/24", "NEW HEALTH STORES", "MRT -2", "1400.00", "Chq.", "123456")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "Grand Total", "", "2400.00")))
    End Sub

    ' Started through Args_MR_GstInputOutput_g23022019: the period and the Show Detail list reach the report.
    <Test>
    Public Sub GstInputOutput()
        Dim report = RunEntry("MR_GstInputOutput_g23022019", Year(), Ok())
        Assert.That(Cells(report), Has.Some.StartsWith(Row("", "PURCHASE ON SALE BASIS")))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' R2 MEDICOS (tests/data/extra/r2.sql) is charged 18%: its bill 2001 of 1000 is 273 days past due on 31/03/25.
    <Test>
    Public Sub InterestDueDate()
        For Each routine As String In {"NK_interest_DueDate_Main", "NK_interest_DueDate_Main_Original"}
            Dim rows = Cells(RunEntryOn("r2", routine, Year(), Ok()))
            Assert.That(rows, Has.Some.EqualTo(Row("2001", "01/06/24", "01/07/24", "1000.00", "0.00", "1000.00", "", "", "273", "18%", "134.63")), routine)
            Assert.That(rows, Has.Some.Contains("1" & vbTab & "1000.00" & vbTab & "0.00" & vbTab & "1000.00" & vbTab & vbTab & vbTab & vbTab & vbTab & "134.63"), routine)
        Next
    End Sub

    ' ---- branches these entries rest on ----

    ' A cancelled period in an Args_ function ends the entry before the report is called.
    <Test>
    Public Sub ArgsPeriodCancelled()
        For Each routine As String In {"MR_GPDetail_g26042018", "MR_GstInputOutput_g23022019"}
            Assert.That(Blank(RunEntry(routine, Cancel())), routine)
        Next
    End Sub

    ' A cancelled selection ends the entry with no grid written.
    <Test>
    Public Sub SelectionCancelled()
        Assert.That(Blank(RunEntry("RG_DailySalesummary_g030119", Year(), Cancel())))
        Assert.That(Blank(RunEntry("MR_GstInputOutput_g23022019", Year(), Cancel())))
    End Sub
End Class
