' Block R5: product-wise stock, replacement, purchase register, remarks, reconcile and bank reports.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class R5Tests
    Private ReadOnly Year As Action(Of Form) = Period(#4/1/2024#, #3/31/2025#)
    Private Const T As String = vbTab

    ' Ticks the rows named (column 2) in lists 1-4 of the selection dialog and presses OK; no names
    ' keeps the dialog's own ticks. (The harness's Tick also reads list 5, which has no column 2.)
    Private Function Pick(ByVal ParamArray names() As String) As Action(Of Form)
        Return Sub(f As Form)
                   Dim d As SK_FrmCuspartyForm = DirectCast(f, SK_FrmCuspartyForm)
                   For Each grid In {d.MSHFlexGrid1, d.MSHFlexGrid2, d.MSHFlexGrid3, d.MSHFlexGrid4}
                       For r As Integer = 1 To If(grid.get_Cols() > 2, grid.Rows - 1, 0)
                           If names.Contains(grid.get_TextMatrix(r, 2).Trim()) Then grid.set_TextMatrix(r, 1, "1")
                       Next
                   Next
                   d.cmdOK.PerformClick()
               End Sub
    End Function

    ' Opening 100 of each product, then the seeded purchases and sales day by day over the year.
    <Test>
    Public Sub ProductWiseDayWiseStock()
        Dim rows = Cells(RunEntry("MR_ProductWiseStock_Main", Year, Pick(), Pick()))
        Assert.That(rows(0), Does.StartWith("PRODUCT" & T & "01 Apr 24"))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T & "100").And.EndsWith(T & "155"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL:5" & T & "500").And.EndsWith(T & "740"))
    End Sub

    ' Replace-in products of the parties (none ticked = all).
    <Test>
    Public Sub ProductWiseReplaceIn()
        Dim rows = Cells(RunEntryOn("r5", "ProdwiseRInRegister_MAIN", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo(T & "Total : 1" & T & T & T & "360.00"))
    End Sub

    ' Replace-in and replace-out products, each part with its total.
    <Test>
    Public Sub ProductWiseReplaceInOut()
        Dim rows = Cells(RunEntryOn("r5", "ProdwiseRInROutegister_MAIN", Year, Pick("LIFE CARE PHARMACY")))
        Assert.That(rows, Has.Some.EqualTo("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo("4" & T & "VITAMIN C TAB" & T & "10" & T & "0" & T & "240.00"))
        Assert.That(rows, Has.Some.EqualTo(T & "Total : 1" & T & T & T & "240.00"))
    End Sub

    ' The same with a RIM column; the party list holds only parties with replacements.
    <Test>
    Public Sub ProductWiseReplaceInOutRim()
        Dim rows = Cells(RunEntryOn("r5", "ProdwiseRInROutegisterPustakP_main", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.StartsWith("4" & T & "VITAMIN C TAB" & T & "10" & T & "0" & T & "240.00"))
    End Sub

    ' Purchase register (purchase, invoice date preselected): both seeded purchases, 13000 in all.
    <Test>
    Public Sub PurchaseRegisterAccount()
        Dim rows = Cells(RunEntry("PurchaseRegisterAccount_MAIN", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("PUR-AL/101" & T & "01/05/24" & T & "1" & T & "02/05/24" & T & "ALPHA LABS" & T & "KOCHI"))
        Assert.That(rows, Has.Some.StartsWith("PUR-BP/55" & T & "01/06/24" & T & "2"))
        Assert.That(rows, Has.Some.StartsWith(T & "TOTAL : 2").And.EndsWith("13000.00"))
    End Sub

    ' Purchase register grouped by supplier.
    <Test>
    Public Sub PurchaseRegisterSingleCompany()
        Dim rows = Cells(RunEntry("PurchaseRegisterSingleCompany_Main", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo(T & "BETA PHARMA" & New String(CChar(T), 14)))
        Assert.That(rows, Has.Some.StartsWith("PUR-AL/101" & T & "01/05/24" & T & "1" & T & "02/05/24" & T & "0.00" & T & "7000.00"))
        Assert.That(rows, Has.Some.StartsWith(T & "GRAND TOTAL : 2" & T & T & T & "0.00" & T & "13000.00"))
    End Sub

    ' Purchased quantities and values per product of the ticked supplier.
    <Test>
    Public Sub PurchaseProductBySupplier()
        Dim rows = Cells(RunEntry("PurchaseReportProductBySupplier_MAIN", Year, Pick("ALPHA LABS")))
        Assert.That(rows, Has.Some.EqualTo("1" & T & "PARACETAMOL 500 TAB" & T & "200" & T & "0.00" & T & "0.00" & T & "3000.00" & T & "0.00" & T & "0.00" & T & "3000.00"))
        Assert.That(rows, Has.None.Contains("COUGH SYRUP 100ML"))
        Assert.That(rows, Has.Some.EqualTo(T & "GRAND TOTAL : " & T & T & T & T & "7000.00" & T & "0.00" & T & "0.00" & T & "7000.00"))
    End Sub

    ' No supplier ticked: the report says so in a message box and stops.
    <Test>
    Public Sub PurchaseProductNoSupplier()
        Assert.That(Cells(RunEntry("PurchaseReportProductBySupplier_MAIN", Year, Pick())), Has.None.Contains("GRAND TOTAL"))
        Assert.That(Messages, Has.Count.EqualTo(1))
    End Sub

    ' One line a purchased unit of the ticked bill (PUR-2: 150 syrups and 100 vitamin tablets).
    <Test>
    Public Sub PurchaseProductDetailSno()
        Dim rows = Cells(RunEntry("Sk_PurProductDetailSno_100909_main", Year, Pick(), Pick("PUR-2")))
        Assert.That(rows.Where(Function(r) r.StartsWith("P003" & T & "COUGH SYRUP 100ML" & T & "45.00")).Count(), [Is].EqualTo(150))
        Assert.That(rows.Where(Function(r) r.EndsWith(T & "PUR-2")).Count(), [Is].EqualTo(250))
        Assert.That(rows, Has.None.Contains("PUR-1"))
    End Sub

    ' Cash and bank receipts per party with the cheque details.
    <Test>
    Public Sub PartyWiseReconcile()
        Dim rows = Cells(RunEntry("SK_Reconcile_main", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("10/06/24" & T & "CITY MEDICALS" & T & "RECEIPT-1" & T & "1000.00"))
        Assert.That(rows, Has.Some.StartsWith("20/06/24" & T & "STATE BANK" & T & "RECEIPT-2" & T & T & "1400.00").And.EndsWith("123456-DT:20/06/24 -SBI KOCHI"))
        Assert.That(rows, Has.Some.StartsWith(T & "G TOTAL : " & T & T & "2400.00" & T & "2400.00"))
    End Sub

    ' Both remarks reports list the distribution bills (preselected) per party with a party total.
    <TestCase("Sk_RemarksReport_160510_MAIN"), TestCase("Sk_RemarksReport_160510_MAIN_g170318")>
    Public Sub RemarksReport(ByVal routine As String)
        Dim rows = Cells(RunEntry(routine, Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("SALE-1001" & T & "06/05/24" & T & "2000.00"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : 2" & T & T & "4500.00"))
        Assert.That(rows, Has.None.Contains("PUR-1"))
    End Sub

    ' Bill copies of the replacements, status-wise (none ticked = all statuses), from the menu
    ' entry and from the report it wraps (whose arguments Args_ asks the same way).
    <TestCase("NK_ReplaceInOutBillCopy_status_MAIN"), TestCase("NK_ReplaceInOutBillCopy_status_g160318")>
    Public Sub ReplacementBillCopyStatus(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("r5", routine, Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "KOCHI" & T & "COUGH SYRUP 100ML").And.EndsWith("360.00" & T & "EXPIRY"))
        Assert.That(rows, Has.Some.Contains("Grand Total: 1" & New String(CChar(T), 6) & "10" & T & "0" & T & "10"))
    End Sub

    ' A status ticked that no replacement has leaves the expiry replacement out.
    <Test>
    Public Sub ReplacementBillCopyOtherStatus()
        Dim rows = Cells(RunEntryOn("r5", "NK_ReplaceInOutBillCopy_status_g160318", Year, Pick("BREAKAGE")))
        Assert.That(rows, Has.None.Contains("COUGH SYRUP 100ML"))
    End Sub

    ' Bill copies of replacements in and out; both variants take the same path.
    <TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN"), TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318")>
    Public Sub ReplacementBillCopy(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("r5", routine, Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY" & T & "KOCHI" & T & "VITAMIN C TAB").And.EndsWith("240.00"))
        Assert.That(rows, Has.Some.Contains("Grand Total: 2").And.EndsWith("750.00" & T & T & T & "0.00" & T & T & "0.00" & T & "600.00"))
    End Sub

    ' Replacement stock per product: in 10 syrups, out 10 tablets.
    <Test>
    Public Sub ReplacementStockLedger()
        Dim rows = Cells(RunEntryOn("r5", "NK_ReplacementStockLedger_main_g160318", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & T & "1x100" & T & "0" & T & "0.00" & T & "10" & T & "360.00" & T & "0" & T & "0.00" & T & "10" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo("VITAMIN C TAB" & T & "10x15" & T & "0" & T & "0.00" & T & "0" & T & "0.00" & T & "10" & T & "240.00" & T & "-10" & T & "-240.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL-2" & T & T & "0.00" & T & "0.00" & T & "10.00" & T & "360.00" & T & "10.00" & T & "240.00" & T & "0.00" & T & "120.00"))
    End Sub

    <Test>
    Public Sub ReplaceInRegister()
        Dim rows = Cells(RunEntryOn("r5", "ReplInRegister_main", Year, Pick()))
        Assert.That(rows, Has.Some.EqualTo("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "MARINE DRIVE" & T & "KOCHI" & T & "360.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "360.00" & T & "RI-5001" & T & "EXPIRY"))
        Assert.That(rows, Has.Some.StartsWith(T & T & "Total : 1" & T & T & T & "360.00"))
    End Sub

    <Test>
    Public Sub ReplaceOutRegister()
        Dim rows = Cells(RunEntryOn("r5", "ReplOutRegister_MAIN", Year, Pick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY").And.EndsWith("240.00" & T & "AGAINST RI-5001"))
        Assert.That(rows, Has.Some.StartsWith(T & T & "Total : 1" & T & T & T & "240.00"))
    End Sub

    ' Replace in and out bills; the entry without its own questions gets them from Args_.
    <TestCase("ReplInReplOutRegister_MAIN_g160318"), TestCase("ReplInReplOutRegister")>
    Public Sub ReplaceInOutRegister(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("r5", routine, Year, Pick("LIFE CARE PHARMACY")))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "MARINE DRIVE" & T & "KOCHI" & T & "360.00"))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY").And.Contains("240.00" & T & "AGAINST RI-5001"))
    End Sub

    ' Cancelling the period asked by Args_ ends the entry before the report writes its grid.
    <TestCase("NK_ReplaceInOutBillCopy_status_g160318"), TestCase("ReplInReplOutRegister")>
    Public Sub ArgsPeriodCancelled(ByVal routine As String)
        Assert.That(Cells(RunEntryOn("r5", routine, Cancel())), Has.None.Contains("5001"))
    End Sub

    ' Cancelling the party selection of Args_ ends the entry as well.
    <Test>
    Public Sub ArgsSelectionCancelled()
        Assert.That(Cells(RunEntryOn("r5", "ReplInReplOutRegister", Year, Cancel())), Has.None.Contains("5001"))
    End Sub

    ' With no replacement in the period, the status report's party list is empty and it stops.
    <Test>
    Public Sub ReplacementBillCopyNoParties()
        Assert.That(Cells(RunEntry("NK_ReplaceInOutBillCopy_status_MAIN", Year, Pick())), Has.None.Contains("Grand Total"))
    End Sub
End Class
