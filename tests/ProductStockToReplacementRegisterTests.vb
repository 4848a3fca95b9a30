' Product-wise stock, replacement, purchase register, remarks, reconcile and bank reports.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ProductStockToReplacementRegisterTests
    Private ReadOnly Year As Action(Of Form) = Period(#4/1/2024#, #3/31/2025#)
    Private Const T As String = vbTab

    ' Opening 100 of each product, then the seeded purchases and sales day by day over the year.
    <Test>
    Public Sub ProductWiseDayWiseStock()
        Dim rows = Cells(RunEntry("MR_ProductWiseStock_Main", Year, Tick(), Tick()))
        Assert.That(rows(0), Does.StartWith("PRODUCT" & T & "01 Apr 24"))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T & "100").And.EndsWith(T & "155"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL:5" & T & "500").And.EndsWith(T & "740"))
    End Sub

    ' Shown in cases (Check1): PARACETAMOL's running stock in units, 155 at the year end, shows as 1.550 cases of 100.
    <Test>
    Public Sub ProductWiseDayWiseStockInCases()
        Dim rows = Cells(RunEntry("MR_ProductWiseStock_Main", Year, Tick(), UseLevel()))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T).And.EndsWith(T & "1.550"))
    End Sub

    ' Replace-in products of the parties (none ticked = all).
    <Test>
    Public Sub ProductWiseReplaceIn()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "ProdwiseRInRegister_MAIN", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo(T & "Total : 1" & T & T & T & "360.00"))
    End Sub

    ' Replace-in and replace-out products, each part with its total.
    <Test>
    Public Sub ProductWiseReplaceInOut()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "ProdwiseRInROutegister_MAIN", Year, Tick("LIFE CARE PHARMACY")))
        Assert.That(rows, Has.Some.EqualTo("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo("4" & T & "VITAMIN C TAB" & T & "10" & T & "0" & T & "240.00"))
        Assert.That(rows, Has.Some.EqualTo(T & "Total : 1" & T & T & T & "240.00"))
    End Sub

    ' The same with a RIM column; the party list holds only parties with replacements.
    <Test>
    Public Sub ProductWiseReplaceInOutRim()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "ProdwiseRInROutegisterPustakP_main", Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("3" & T & "COUGH SYRUP 100ML" & T & "10" & T & "0" & T & "360.00"))
        Assert.That(rows, Has.Some.StartsWith("4" & T & "VITAMIN C TAB" & T & "10" & T & "0" & T & "240.00"))
    End Sub

    ' Purchase register (purchase, invoice date preselected): both seeded purchases, 13000 in all.
    <Test>
    Public Sub PurchaseRegisterAccount()
        Dim rows = Cells(RunEntry("PurchaseRegisterAccount_MAIN", Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("PUR-AL/101" & T & "01/05/24" & T & "1" & T & "02/05/24" & T & "ALPHA LABS" & T & "KOCHI"))
        Assert.That(rows, Has.Some.StartsWith("PUR-BP/55" & T & "01/06/24" & T & "2"))
        Assert.That(rows, Has.Some.StartsWith(T & "TOTAL : 2").And.EndsWith("13000.00"))
    End Sub

    ' Purchase register grouped by supplier.
    <Test>
    Public Sub PurchaseRegisterSingleCompany()
        Dim rows = Cells(RunEntry("PurchaseRegisterSingleCompany_Main", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo(T & "BETA PHARMA" & New String(CChar(T), 14)))
        Assert.That(rows, Has.Some.StartsWith("PUR-AL/101" & T & "01/05/24" & T & "1" & T & "02/05/24" & T & "0.00" & T & "7000.00"))
        Assert.That(rows, Has.Some.StartsWith(T & "GRAND TOTAL : 2" & T & T & T & "0.00" & T & "13000.00"))
    End Sub

    ' The seeded bills have no discount and their suppliers no TIN (Null): TOTAL is the purchase less 0.00, and no empty TIN row shows.
    <Test>
    Public Sub PurchaseRegisterSingleCompanyNoDiscount()
        Dim rows = Cells(RunEntry("PurchaseRegisterSingleCompany_Main", Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("PUR-AL/101" & T & "01/05/24" & T & "1" & T & "02/05/24" & T & "0.00" & T & "7000.00" & T & "0.00" & T & "7000.00"))
        Assert.That(rows, Has.Some.StartsWith(T & "GRAND TOTAL : 2" & T & T & T & "0.00" & T & "13000.00" & T & "0.00" & T & "13000.00"))
        Assert.That(rows, Has.None.StartsWith("TIN-"))
    End Sub

    ' GH/7 (prscnullfree.sql): the second line has no free quantity (Null), so FREEVAL is the first line's 10 at 15.
    <Test>
    Public Sub PurchaseRegisterSingleCompanyNullFree()
        Dim rows = Cells(RunEntryOn("prscnullfree", "PurchaseRegisterSingleCompany_Main", Year, Tick("GAMMA HEALTH")))
        Assert.That(rows, Has.Some.StartsWith("PUR-GH/7" & T & "01/08/24" & T & "31" & T & "02/08/24" & T & "0.00" & T & "2000.00" & T & "0.00" & T & "2000.00" & T & "0.00" & T & "150.00" & T))
    End Sub

    ' GH/8 (prsctaxdisc.sql) under VAT 5%: the second line has no discount and neither line excise (Null), so the
    ' VAT columns hold PUR AMT 2000, NET PUR 1900, ON AMT 900 + 1000 and the tax on it, 95.
    <Test>
    Public Sub PurchaseRegisterSingleCompanyTaxNullDiscount()
        Dim rows = Cells(RunEntryOn("prsctaxdisc", "PurchaseRegisterSingleCompany_Main", Year, Tick("GAMMA HEALTH")))
        Assert.That(rows, Has.Some.StartsWith("PUR-GH/8" & T & "01/08/24" & T & "32").And.Contains(T & "2000.00" & T & "1900.00" & T & "1900.00" & T & "95.00" & T & "1995.00" & T))
    End Sub

    ' Purchased quantities and values per product of the ticked suppliers; GAMMA HEALTH (replacementpurchaseorder.sql) is the list's last.
    <Test>
    Public Sub PurchaseProductBySupplier()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "PurchaseReportProductBySupplier_MAIN", Year, Tick("ALPHA LABS", "GAMMA HEALTH")))
        Assert.That(rows, Has.Some.EqualTo("1" & T & "PARACETAMOL 500 TAB" & T & "200" & T & "0.00" & T & "0.00" & T & "3000.00" & T & "0.00" & T & "0.00" & T & "3000.00"))
        Assert.That(rows, Has.Some.EqualTo("5" & T & "ANTACID GEL 200ML" & T & "40" & T & "0.00" & T & "0.00" & T & "2000.00" & T & "0.00" & T & "240.00" & T & "2240.00"))
        Assert.That(rows, Has.None.Contains("COUGH SYRUP 100ML"))
        Assert.That(rows, Has.Some.EqualTo(T & "GRAND TOTAL : " & T & T & T & T & "9000.00" & T & "0.00" & T & "240.00" & T & "9240.00"))
    End Sub

    ' No supplier ticked: the report says so in a message box and stops.
    <Test>
    Public Sub PurchaseProductNoSupplier()
        Assert.That(Cells(RunEntry("PurchaseReportProductBySupplier_MAIN", Year, Tick())), Has.None.Contains("GRAND TOTAL"))
        Assert.That(Messages, Has.Count.EqualTo(1))
    End Sub

    ' One line a purchased unit of the ticked bill (PUR-2: 150 syrups and 100 vitamin tablets).
    <Test>
    Public Sub PurchaseProductDetailSno()
        Dim rows = Cells(RunEntry("Sk_PurProductDetailSno_100909_main", Year, Tick(), Tick("PUR-2")))
        Assert.That(rows.Where(Function(r) r.StartsWith("P003" & T & "COUGH SYRUP 100ML" & T & "45.00")).Count(), [Is].EqualTo(150))
        Assert.That(rows.Where(Function(r) r.EndsWith(T & "PUR-2")).Count(), [Is].EqualTo(250))
        Assert.That(rows, Has.None.Contains("PUR-1"))
    End Sub

    ' Cash and bank receipts per party with the cheque details; a cheque stands at its clearing date.
    <Test>
    Public Sub PartyWiseReconcile()
        Dim rows = Cells(RunEntry("SK_Reconcile_main", Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("10/06/24" & T & "CITY MEDICALS" & T & "RECEIPT-1" & T & "1000.00"))
        Assert.That(rows, Has.Some.StartsWith("22/06/24" & T & "STATE BANK" & T & "RECEIPT-2" & T & T & "1400.00").And.EndsWith("123456-DT:20/06/24 -SBI KOCHI"))
        Assert.That(rows, Has.Some.StartsWith(T & "G TOTAL : " & T & T & "2400.00" & T & "2400.00"))
    End Sub

    ' Both remarks reports list the distribution bills (preselected) per party with a party total.
    <TestCase("Sk_RemarksReport_160510_MAIN"), TestCase("Sk_RemarksReport_160510_MAIN_g170318")>
    Public Sub RemarksReport(ByVal routine As String)
        Dim rows = Cells(RunEntry(routine, Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("SALE-1001" & T & "06/05/24" & T & "2000.00"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL : 2" & T & T & "4500.00"))
        Assert.That(rows, Has.None.Contains("PUR-1"))
    End Sub

    ' Bill copies of the replacements, status-wise (none ticked = all statuses), from the menu
    ' entry and from the report it wraps (whose arguments Args_ asks the same way).
    <TestCase("NK_ReplaceInOutBillCopy_status_MAIN"), TestCase("NK_ReplaceInOutBillCopy_status_g160318")>
    Public Sub ReplacementBillCopyStatus(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", routine, Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "KOCHI" & T & "COUGH SYRUP 100ML").And.EndsWith("360.00" & T & "EXPIRY"))
        Assert.That(rows, Has.Some.Contains("Grand Total: 1" & New String(CChar(T), 6) & "10" & T & "0" & T & "10"))
    End Sub

    ' A status ticked that no replacement has leaves the expiry replacement out.
    <Test>
    Public Sub ReplacementBillCopyOtherStatus()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "NK_ReplaceInOutBillCopy_status_g160318", Year, Tick("BREAKAGE")))
        Assert.That(rows, Has.None.Contains("COUGH SYRUP 100ML"))
    End Sub

    ' Bill copies of replacements in and out; both variants take the same path.
    <TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN"), TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318")>
    Public Sub ReplacementBillCopy(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", routine, Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY" & T & "KOCHI" & T & "VITAMIN C TAB").And.EndsWith("240.00"))
        Assert.That(rows, Has.Some.Contains("Grand Total: 2").And.EndsWith("750.00" & T & T & T & "0.00" & T & T & "0.00" & T & "600.00"))
    End Sub

    ' Grouped by party (Check1): the two identical lines of bill 4502 (rplunion.sql) are two rows, 540 in all
    ' with 4503, and the only party, with two bills of one type and one status, gets no party total.
    <TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN"), TestCase("AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318")>
    <TestCase("NK_ReplaceInOutBillCopy_status_MAIN"), TestCase("NK_ReplaceInOutBillCopy_status_g160318")>
    Public Sub ReplacementBillCopyDuplicateLines(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("rplunion", routine, Period(#5/1/2025#, #5/31/2025#), UseLevel()))
        Assert.That(rows, Has.Some.Contains("Grand Total: 2").And.Contains(T & "540.00"))
        Assert.That(rows, Has.None.Contains("Party Total"))
    End Sub

    ' Replacement stock per product: in 10 syrups, out 10 tablets.
    <Test>
    Public Sub ReplacementStockLedger()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "NK_ReplacementStockLedger_main_g160318", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("COUGH SYRUP 100ML" & T & "1x100" & T & "0" & T & "0.00" & T & "10" & T & "360.00" & T & "0" & T & "0.00" & T & "10" & T & "360.00"))
        Assert.That(rows, Has.Some.EqualTo("VITAMIN C TAB" & T & "10x15" & T & "0" & T & "0.00" & T & "0" & T & "0.00" & T & "10" & T & "240.00" & T & "-10" & T & "-240.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL-2" & T & T & "0.00" & T & "0.00" & T & "10.00" & T & "360.00" & T & "10.00" & T & "240.00" & T & "0.00" & T & "120.00"))
    End Sub

    <Test>
    Public Sub ReplaceInRegister()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "ReplInRegister_main", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "MARINE DRIVE" & T & "KOCHI" & T & "360.00" & T & "0.00" & T & "0.00" & T & "0.00" & T & "360.00" & T & "RI-5001" & T & "EXPIRY"))
        Assert.That(rows, Has.Some.StartsWith(T & T & "Total : 1" & T & T & T & "360.00"))
    End Sub

    <Test>
    Public Sub ReplaceOutRegister()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "ReplOutRegister_MAIN", Year, Tick()))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY").And.EndsWith("240.00" & T & "AGAINST RI-5001"))
        Assert.That(rows, Has.Some.StartsWith(T & T & "Total : 1" & T & T & T & "240.00"))
    End Sub

    ' Replace in and out bills; the entry without its own questions gets them from Args_.
    <TestCase("ReplInReplOutRegister_MAIN_g160318"), TestCase("ReplInReplOutRegister")>
    Public Sub ReplaceInOutRegister(ByVal routine As String)
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", routine, Year, Tick("LIFE CARE PHARMACY")))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "25/05/24" & T & "LIFE CARE PHARMACY" & T & "MARINE DRIVE" & T & "KOCHI" & T & "360.00"))
        Assert.That(rows, Has.Some.StartsWith("5001" & T & "08/06/24" & T & "LIFE CARE PHARMACY").And.Contains("240.00" & T & T & "AGAINST RI-5001"))
    End Sub

    ' Cancelling the period asked by Args_ ends the entry before the report writes its grid.
    <TestCase("NK_ReplaceInOutBillCopy_status_g160318"), TestCase("ReplInReplOutRegister")>
    Public Sub ArgsPeriodCancelled(ByVal routine As String)
        Assert.That(Cells(RunEntryOn("replacementpurchaseorder", routine, Cancel())), Has.None.Contains("5001"))
    End Sub

    ' Cancelling the party selection of Args_ ends the entry as well.
    <Test>
    Public Sub ArgsSelectionCancelled()
        Assert.That(Cells(RunEntryOn("replacementpurchaseorder", "ReplInReplOutRegister", Year, Cancel())), Has.None.Contains("5001"))
    End Sub

    ' With no replacement in the period, the status report's party list is empty and it stops.
    <Test>
    Public Sub ReplacementBillCopyNoParties()
        Assert.That(Cells(RunEntry("NK_ReplaceInOutBillCopy_status_MAIN", Year, Tick())), Has.None.Contains("Grand Total"))
    End Sub

    ' In list n (1-4) of the selection dialog, ticks only the given rows, then OK.
    Private Function Choose(ByVal list As Integer, ByVal ParamArray rows() As Integer) As Action(Of Form)
        Return Sub(f As Form)
                   Dim d As SK_FrmCuspartyForm = DirectCast(f, SK_FrmCuspartyForm)
                   Dim grid = {d.MSHFlexGrid1, d.MSHFlexGrid2, d.MSHFlexGrid3, d.MSHFlexGrid4}(list - 1)
                   For r As Integer = 1 To grid.Rows - 1
                       grid.set_TextMatrix(r, 1, If(rows.Contains(r), "1", "0"))
                   Next
                   d.cmdOK.PerformClick()
               End Sub
    End Function

    ' The original day-wise stock: its stock query nests a dozen SELECT * FROM (... UNION ALL ...) tables.
    <Test>
    Public Sub ProductWiseDayWiseStockOriginal()
        Dim rows = Cells(RunEntry("MR_ProductWiseStock_Main_Original", Year, Tick(), Tick()))
        Assert.That(rows(0), Does.StartWith("PRODUCT" & T & "01 Apr 24"))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T & "100").And.EndsWith(T & "155"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL:5" & T & "500.00").And.EndsWith(T & "740.00"))
    End Sub

    ' The same with All instead of Transacted: every product of the groups is listed.
    <Test>
    Public Sub ProductWiseDayWiseStockOriginalAll()
        Dim rows = Cells(RunEntry("MR_ProductWiseStock_Main_Original", Year, Tick(), Pick("All")))
        Assert.That(rows, Has.Some.StartsWith("PARACETAMOL 500 TAB" & T & "100").And.EndsWith(T & "155"))
    End Sub

    ' Its history record keeps each choice in its own slot, in the report call's order: the groups, the product
    ' names and the cases flag.
    <Test>
    Public Sub ProductWiseDayWiseStockOriginalHistory()
        RunEntry("MR_ProductWiseStock_Main_Original", Year, Tick(), Tick())
        Assert.That(Module1.DispRecord(Module1.DispStack, 9), [Is].EqualTo("2,3,1"))
        Assert.That(Module1.DispRecord(Module1.DispStack, 12), Does.Contain("'PARACETAMOL 500 TAB'"))
        Assert.That(Module1.DispRecord(Module1.DispStack, 14), [Is].EqualTo(False))
    End Sub

    ' Purchase orders bill-wise (preselected): orders 5001 and 5002.
    <Test>
    Public Sub PurchaseOrderBillWise()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "As_PurchaseOrderReport_200511_MAIN", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("5001" & T & "25/04/24" & T & "ALPHA LABS" & T & "2" & T & "6500.00" & T & "APRIL ORDER" & T & T))
        Assert.That(rows, Has.Some.EqualTo(T & "G.TOTAL : 2" & T & T & "3" & T & "9300.00" & T & T & T))
    End Sub

    ' PRODUCT WISE instead: ordered quantities, free and amounts per product.
    <Test>
    Public Sub PurchaseOrderProductWise()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "As_PurchaseOrderReport_200511_MAIN", Year, Choose(1, 2)))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & T & "300" & T & "10" & T & "4500.00"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : 3" & T & "450" & T & "10" & T & "9300.00"))
    End Sub

    ' Not grouped by company: one product ordered from two makers is one row.
    <Test>
    Public Sub PurchaseOrderProductWiseTwoMakers()
        Dim rows = Cells(RunEntryOn("orderboth", "As_PurchaseOrderReport_200511_MAIN", Year, Choose(1, 2)))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & T & "200" & T & "0" & T & "3000.00"))
    End Sub

    ' The same with BATCHWISE ticked: one row for the product and batch.
    <Test>
    Public Sub PurchaseOrderBatchWiseTwoMakers()
        Dim rows = Cells(RunEntryOn("orderboth", "As_PurchaseOrderReport_200511_MAIN", Year,
                                    Sub(f As Form)
                                        DirectCast(f, SK_FrmCuspartyForm).MSHFlexGrid4.set_TextMatrix(2, 1, "1")
                                        Choose(1, 2)(f)
                                    End Sub))
        Assert.That(rows, Has.Some.EqualTo("PARACETAMOL 500 TAB" & T & "P1A" & T & "200" & T & "0" & T & "3000.00"))
    End Sub

    ' Pending purchase orders: ordered less purchased from the same maker in the year.
    <Test>
    Public Sub PurchasePendingOrder()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "As_PurchasePendingOrderReport_220511_main", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("ALPHA LABS" & T & "P001" & T & "1" & T & "PARACETAMOL 500 TAB" & T & "10 X 10" & T & "310" & T & "200" & T & "110" & T & "4500.00" & T & "3000.00" & T & "1500.00"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : 3" & New String(CChar(T), 5) & "460" & T & "450" & T & "10" & T & "9300.00" & T & "11200.00" & T & "-1900.00"))
    End Sub

    ' An order line and a purchase line with no free quantity entered (Null, nullfreeorder.sql): 50 ordered, 40 received, 10 pending.
    <Test>
    Public Sub PurchasePendingOrderNullFree()
        Dim rows = Cells(RunEntryOn("nullfreeorder", "As_PurchasePendingOrderReport_220511_main", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("GAMMA HEALTH" & T & "P005" & T & "5" & T & "ANTACID GEL 200ML" & T & "1 X 200" & T & "50" & T & "40" & T & "10" & T & "2000.00" & T & "1600.00" & T & "400.00"))
    End Sub

    ' The same batch-wise (AS_CompanyWise_PendingPurchaseOrder_withbat).
    <Test>
    Public Sub PurchasePendingOrderBatchWiseNullFree()
        Dim rows = Cells(RunEntryOn("nullfreeorder", "As_PurchasePendingOrderReport_220511_main", Year,
                                    Sub(f As Form)
                                        DirectCast(f, SK_FrmCuspartyForm).MSHFlexGrid4.set_TextMatrix(2, 1, "1")
                                        Tick()(f)
                                    End Sub))
        Assert.That(rows, Has.Some.Contains("ANTACID GEL 200ML" & T & "G5A").And.Contains(T & "50" & T & "40" & T & "10" & T))
    End Sub

    ' "Show SuMMary Only" ticked: one line a maker.
    <Test>
    Public Sub PurchasePendingOrderSummary()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "As_PurchasePendingOrderReport_220511_main", Year, UseLevel()))
        Assert.That(rows, Has.Some.EqualTo("ALPHA LABS" & T & "KOCHI" & T & "6500.00" & T & "7000.00" & T & "-500.00"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : 2" & T & T & "9300.00" & T & "13000.00" & T & "-3700.00"))
    End Sub

    ' Supplier-wise purchase register of the open year's file, with a column per GST tax account.
    <Test>
    Public Sub PurchaseRegisterParty()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "MR_PurchaseRegisterParty_main", Year, Tick(), Tick()))
        Assert.That(rows(0), Does.Contain("GST 12% INPUT" & T & "Net Pur +GST 12% INPUT"))
        Assert.That(rows, Has.Some.StartsWith("GAMMA HEALTH, KOCHI" & T & "KAKKANAD" & T & T & "KOCHI" & T & T & T & T & "2240.00").And.EndsWith("2000.00" & T & "240.00" & T & "2240.00" & T & "1" & T))
        Assert.That(rows, Has.Some.StartsWith("TOTAL").And.Contains("15000.00" & T & "2000.00" & T & "240.00" & T & "2240.00"))
    End Sub

    ' A tax plan line whose account was never set (tests/data/extra/purchasecess.sql) goes to no tax account's column:
    ' GST 12% INPUT holds the bill's 2000 and 240 once.
    <Test>
    Public Sub PurchaseRegisterPartyTaxLineWithoutAccount()
        Dim rows = Cells(RunEntryOn("purchasecess", "MR_PurchaseRegisterParty_main", Year, Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("GAMMA HEALTH, KOCHI").And.Contains("2000.00" & T & "2000.00" & T & "2000.00" & T & "240.00" & T & "2240.00"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL").And.Contains("2000.00" & T & "2000.00" & T & "2000.00" & T & "240.00" & T & "2240.00"))
    End Sub

    ' A line with no original MRP (tests/data/extra/mrptax.sql) is taxed on its MRP: 40 at 80 give 3200.00 on which 12% is 384.00.
    <Test>
    Public Sub PurchaseRegisterPartyMrpTaxWithoutOriginalMrp()
        Dim rows = Cells(RunEntryOn("mrptax", "MR_PurchaseRegisterParty_main", Year, Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("GAMMA HEALTH, KOCHI").And.Contains("2000.00" & T & "3200.00" & T & "384.00" & T & "2384.00"))
    End Sub

    ' The same year's file ticked as another company: a second section with the same rows.
    <Test>
    Public Sub PurchaseRegisterPartyTwoCompanies()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "MR_PurchaseRegisterParty_main", Year, Tick("EVNEVEX TEST DISTRIBUTORS"), Tick()))
        Assert.That(rows.Where(Function(r) r.StartsWith("EVNEVEX TEST DISTRIBUTORS")).Count(), [Is].EqualTo(2))
        Assert.That(rows.Where(Function(r) r.StartsWith("GAMMA HEALTH, KOCHI")).Count(), [Is].EqualTo(2))
    End Sub

    ' Multi-head purchase register: the purchases taxed under the (all) GST accounts.
    <Test>
    Public Sub PurchaseRegisterMultiHead()
        Dim rows = Cells(RunEntryOn("replacementpurchaseorder", "MR_PurchaseRegisterR_MAIN", Year, Tick(), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("GH/5001" & T & "04/07/24" & T & "PUR-5001" & T & "05/07/24" & T & "GAMMA HEALTH" & T & "KAKKANAD" & T & "KOCHI" & T & "CREDIT"))
        Assert.That(rows, Has.Some.StartsWith(T & "G TOTAL : 1").And.Contains("2240.00"))
        Assert.That(rows, Has.None.Contains("AL/101"))
    End Sub

    ' With no company file listed, the multi-head register's first list is empty and it ends.
    <Test>
    Public Sub PurchaseRegisterMultiHeadNoCompanyFile()
        Assert.That(Cells(RunEntry("MR_PurchaseRegisterR_MAIN", Year, Tick())), [Is].Empty)
    End Sub

    ' Bank receipts having a clearing date: the cheque receipt (its date compared as Format(mdate, 'dd/MM/yy')).
    <Test>
    Public Sub BankClearDate()
        Dim rows = Cells(RunEntry("K_Report_All_Main", Year, Tick()))
        Assert.That(rows, Has.Some.EqualTo("MONEY RECEIPT" & T & "2" & T & "20/06/24" & T & "123456" & T & "22/06/24" & T & "NEW HEALTH STORES" & T & "1400.00" & T & "SBI KOCHI" & T & "20/06/24"))
    End Sub

    ' A period before the cheque (April-May) leaves it out.
    <Test>
    Public Sub BankClearDateOtherPeriod()
        Dim rows = Cells(RunEntry("K_Report_All_Main", Period(#4/1/2024#, #5/31/2024#), Tick()))
        Assert.That(rows, Has.None.Contains("NEW HEALTH STORES"))
    End Sub
End Class
