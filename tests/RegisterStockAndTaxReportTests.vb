' Form11Registers' registers, the godown, stock
' ledger and transfer reports, the sales registers and HSN/GST/extract reports, and the other
' reports, run from the MIS Reports menu on the seed (plus tests/data/extra/godowntransfergst.sql).
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class RegisterStockAndTaxReportTests
    Private ReadOnly Year As Action(Of Form) = Period(#4/1/2024#, #3/31/2025#)
    Private Const T As String = vbTab

    Private Function Run(ByVal data As String, ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Cells(RunEntryOn(data, routine, answers))
    End Function

    Private Shared Function Row(ByVal ParamArray cells() As String) As String
        Return String.Join(T, cells)
    End Function

    ' ---- The registers Form11Registers offers ----

    ' SALE MONTHLY (ticked at the start): bills and net amount month by month.
    <Test>
    Public Sub Form11SaleRegister()
        Dim rows = Run(Nothing, "Form11Registers", Pick(), Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("May 2024", "3", "5080.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Jun 2024", "2", "4360.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "9440.00")))
    End Sub

    ' PURCHASE MONTHLY (purchases ticked at the start): bills and net amount month by month.
    <Test>
    Public Sub Form11PurchaseRegister()
        Dim rows = Run(Nothing, "Form11Registers", Pick("PURCHASE MONTHLY"), Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("May 2024", "1", "7000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Jun 2024", "1", "6000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "13000.00")))
    End Sub

    ' CREDIT NOTE BILL: the credit note of June (posted, any adjustment).
    <Test>
    Public Sub Form11CreditNoteRegister()
        Dim rows = Run(Nothing, "Form11Registers", Pick("CREDIT NOTE BILL"), Year, Pick(), Pick("POSTED"))
        Assert.That(rows, Has.Some.EqualTo(Row("Jun 2024", "1", "180.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "180.00")))
    End Sub

    ' MONEY RECEIPT, bill wise and daily: a cheque without bank or payee (mrnull.sql) takes none
    ' from the receipt before it.
    <Test>
    Public Sub Form11MoneyReceiptBlankFields()
        Dim rows = Run("mrnull", "Form11Registers", Pick("MONEY RECEIPT"), Year, Pick("BILL WISE", "DAILY"))
        Assert.That(rows, Has.Some.EndsWith("NO-777,DT-25/06/24,,"))
    End Sub

    ' DEBIT REG(P DIFF) with a company named O'BRIEN PHARMA (obrien.sql): its debit note is listed.
    <Test>
    Public Sub Form11PartyProdDebitRegisterApostrophe()
        Dim rows = Run("obrien", "Form11Registers", Pick("DEBIT REG(P DIFF)"), Year, Pick())
        Assert.That(rows, Has.Some.StartsWith("O'BRIEN PHARMA"))
        Assert.That(rows, Has.Some.Contains("DDT-2703"))
    End Sub

    ' DAILY: the cash book; the cash receipt of 10 June and the cash payment voucher of 15 June
    ' (paymentpricecredit.sql) with the running balance.
    <Test>
    Public Sub Form11CashDaybook()
        Dim rows = Run("paymentpricecredit", "Form11Registers", Pick("DAILY"), Year)
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "OPENING BALANCE", "", "", "", "0.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("10/06/2024", "MRT-1", "CITY MEDICALS", "CASH RECEIVED", "1000.00", "0.00", "1000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("15/06/2024", "VHR-2701", "ALPHA LABS", "FREIGHT PAID", "0.00", "400.00", "600.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL", "", "", "", "1000.00", "400.00", "600.00")))
    End Sub

    ' COMPANY WISE SALE with the sales returns: the bills grouped by maker, with company and grand
    ' totals; bill 1004's return of 2 ANTACID GEL (128) comes off GAMMA HEALTH.
    <Test>
    Public Sub Form11CompanyWiseSaleRegister()
        Dim rows = Run(Nothing, "Form11Registers", Pick("COMPANY WISE SALE"), Year, Pick("DISTRIBUTION", "INCLUDE SALES RETURN"))
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/2024", "1001", "CITY MEDICALS", "70.00", "5.00", "2000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : GAMMA HEALTH", "", "", "13.00", "0.00", "832.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL", "", "", "308.00", "7.00", "9312.00")))
    End Sub

    ' DATE WISE STOCK SUMMARY: purchases and sales (free included) per day and product.
    <Test>
    Public Sub Form11StockDetailProductDateWise()
        Dim rows = Run(Nothing, "Form11Registers", Pick("DATE WISE STOCK SUMMARY"), Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/2024", "PARACETAMOL 500 TAB", "0.00", "55.00", "0.00", "-55.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "550.00", "317.00", "0.00", "233.00")))
    End Sub

    ' MONTHLY SUMMARY for June: PARACETAMOL sold 50 in June and 140 up to its end (90 in May).
    <Test>
    Public Sub Form11MonthlySummaryCumulative()
        Dim rows = Run(Nothing, "Form11Registers", Pick("MONTHLY SUMMARY"), Period(#6/1/2024#, #6/30/2024#), Tick())
        Assert.That(rows, Has.Some.Contains("PARACETAMOL 500 TAB").And.EndsWith(T & "50.00" & T & "140.00"))
    End Sub

    ' SALE OUTSTANDING DUE DATE WISE: each unpaid bill under its due date with what is still owed;
    ' bill 1001 (2000, 1000 paid) owes 1000.
    <Test>
    Public Sub Form11SalesOutstandingDueDate()
        Dim rows = Run(Nothing, "Form11Registers", Pick("SALE OUTSTANDING DUE DATE WISE"), Year, Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1001", "06/05/24", "1000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "G TOTAL : 4", "1000.00", "1680.00", "1860.00", "2500.00")))
    End Sub

    ' PARTY WISE CS POINT as a party summary (cspoint.sql): CITY MEDICALS' two products give 4 + 9 points.
    <Test>
    Public Sub Form11PartyWiseCsPointSummary()
        Dim rows = Run("cspoint", "Form11Registers", Pick("PARTY WISE CS POINT"), Year, UseLevel())
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "13.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("LIFE CARE PHARMACY", "15.00")))
    End Sub

    ' PARTY WISE CS POINT by product: LIFE CARE PHARMACY's one product, the last of CITY MEDICALS too,
    ' is listed once, under it.
    <Test>
    Public Sub Form11PartyWiseCsPointProducts()
        Dim rows = Run("cspoint", "Form11Registers", Pick("PARTY WISE CS POINT"), Year, Tick())
        Assert.That(rows(rows.IndexOf(Row("LIFE CARE PHARMACY", "")) + 1), [Is].EqualTo(Row("POINT TAB B", "15.00")))
        Assert.That(rows.Where(Function(r) r = Row("POINT TAB B", "15.00")).Count(), [Is].EqualTo(1))
    End Sub

    ' The register picker cancelled: no report.
    <Test>
    Public Sub Form11Cancelled()
        Dim rows = Run(Nothing, "Form11Registers", Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' ---- Godown, stock ledger, transfer and replacement ----

    ' Batch-wise stock of every godown: PARACETAMOL 100 + 200 - 145 = 155.
    <Test>
    Public Sub GodownWiseStock()
        Dim rows = Run(Nothing, "RG_GodownWiseStock", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("MAIN", "ALPHA LABS", "PARACETAMOL 500 TAB", "P1A", "155.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "", "", "740.00")))
    End Sub

    ' Both ledger variants: opening, every movement with the running balance, and the closing.
    ' PARACETAMOL in MAIN: 100 + 200 bought - 145 sold - 20 to BRANCH + 5 back - 3 replaced + 5
    ' processed = 142; SURGICAL GLOVES: 50 - 12 sold + 5 surplus - 4 short + 2 replaced in - 6
    ' packed - 3 processed = 32.
    <TestCase("StockLedgerProductGodown_Main")>
    <TestCase("StockLedgerProductGodown_Main_g170318")>
    Public Sub StockLedgerProductGodown(ByVal routine As String)
        Dim rows = Run("godowntransfergst", routine, Year, Pick("PARACETAMOL 500 TAB", "SURGICAL GLOVES", "MAIN"))
        Assert.That(rows, Has.Some.EqualTo(Row("02/05/2024", "PURCHASE", "AL/101", "ALPHA LABS", "200.00", "0.00", "300.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("22/06/2024", "STOCK TRANSFER", "36001", "", "0.00", "20.00", "135.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("CLOSING", "", "", "", "210.00", "168.00", "142.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("25/06/2024", "SALE", "36001", "LIFE CARE PHARMACY", "0.00", "12.00", "38.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("CLOSING", "", "", "", "7.00", "25.00", "32.00")))
    End Sub

    ' No godown ticked: the ledger ends without a report.
    <Test>
    Public Sub StockLedgerNoGodown()
        Dim rows = Run(Nothing, "StockLedgerProductGodown_Main", Year, Pick("PARACETAMOL 500 TAB"))
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    <Test>
    Public Sub StockTransferReport()
        Dim rows = Run("godowntransfergst", "StockTransferReport_MAIN", Year)
        Assert.That(rows, Has.Some.EqualTo(Row("22/06/2024", "36001", "MAIN", "BRANCH", "PARACETAMOL 500 TAB", "P1A", "20.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("06/07/2024", "36002", "BRANCH", "MAIN", "PARACETAMOL 500 TAB", "P1A", "5.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "", "", "", "", "25.00")))
    End Sub

    <Test>
    Public Sub ProdwiseReplaceOutRegister()
        Dim rows = Run("godowntransfergst", "ProdwiseROutRegister_main", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("1", "PARACETAMOL 500 TAB", "3", "0", "60.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "Total : 1", "", "", "60.00")))
    End Sub

    <Test>
    Public Sub ReplacementStockLedger()
        Dim rows = Run("godowntransfergst", "NK_ReplacementStockLedger_main", Year, Pick())
        Assert.That(rows, Has.Some.StartsWith(Row("PARACETAMOL 500 TAB", "10x10", "0", "0.00", "0", "0.00", "3", "60.00", "-3", "-60.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL-2", "", "0.00")))
    End Sub

    ' All SOPC, company-wise: stock, sales and collections per maker.
    <Test>
    Public Sub StockReportDetail()
        Dim rows = Run(Nothing, "SK_StockReportDetail_Main", Year, Pick())
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL SALES", "9440.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GAMMA HEALTH", "100.0", "5000.00")))
    End Sub

    ' The period cancelled: no report.
    <Test>
    Public Sub GodownPeriodCancelled()
        Dim rows = Run(Nothing, "StockTransferReport_MAIN", Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' ---- Sales registers, HSN/GST and extract ----

    ' Sale HSN summary: the seed's bill lines carry tax plan "0", which no tax plan names, so the
    ' report says no transaction exists and writes no rows.
    <Test>
    Public Sub CommodityWiseSaleNoTransaction()
        Dim report = RunEntry("RG_CommodityWiseSale_Main", Year, Pick())
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(Cells(report).All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' Products of group PHYSICAL: SURGICAL GLOVES 50 opening, 7 received (5 surplus, 2 replaced
    ' in), 25 issued (10 sold and 2 replaced, 4 short, 6 packed, 3 processed).
    <Test>
    Public Sub ExtractRegisterOriginal()
        Dim rows = Run("godowntransfergst", "MR_ExtractRegister_Main_Original", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("SURGICAL GLOVES", "50.00", "7.00", "25.00", "32.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL", "50.00", "7.00", "25.00", "32.00")))
    End Sub

    ' Both GST entries reach the sale-based tax report; the seed has no GST tax plans.
    <TestCase("MR_GstInputOutput_Main")>
    <TestCase("MR_GstInputOutput_Main_SingleYear")>
    Public Sub GstInputOutput(ByVal routine As String)
        Dim rows = Run(Nothing, routine, Year, Pick())
        Assert.That(rows(0), [Is].EqualTo(Row("GST A/C", "PURCHASE AMT", "GST TAX", "PUR AMT+TAX", "PROFIT1% WITHOUT GST")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "PURCHASE ON SALE BASIS", "", "", "")))
    End Sub

    ' Every sale line with its HSN column, bill by bill; quantity, free and amount totalled.
    <Test>
    Public Sub HSNBillCopyDateWise()
        Dim rows = Run(Nothing, "RG_HSNBillCopyDateWise_Main", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/2024", "SALE", "1001", "CITY MEDICALS", "", "PARACETAMOL 500 TAB", "50.00", "5.00", "1000.00", "0", "0.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("Total", "", "", "", "", "", "310.00", "7.00", "9440.00", "", "0.00")))
    End Sub

    ' The open year's file alone (no other company ticked), registered and unregistered parties.
    <Test>
    Public Sub SalesRegisterParty()
        Dim rows = Run("godowntransfergst", "MR_SalesRegisterParty_main", Year, Pick(), Pick("Registered", "Un Registered"))
        Assert.That(rows, Has.Some.StartsWith(Row("LIFE CARE PHARMACY", "MARINE DRIVE", "KOCHI", "KOCHI", "", "0.00", "", "1980.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL", "", "", "", "", "0.00", "", "9740.00")))
    End Sub

    ' With no company file listed the comparative register says there is no data.
    <Test>
    Public Sub SalesRegisterRNoData()
        Dim report = RunEntry("MR_SalesRegisterR_Main", Year)
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(Cells(report).All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub

    ' Bill series 1 ticked, then the tax plans (godowntransfergst.sql: CGST 6%, SGST 6%; none ticked = all): the
    ' series' bills party by party.
    <Test>
    Public Sub SalesRegisterPartyDetail()
        Dim rows = Run("godowntransfergst", "SalesRegisterPartyDetail_Main", Year, Pick("1"), Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("15/05/2024", "1002", "1680.00", "0.00", "1680.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : CITY MEDICALS", "", "4500.00", "0.00", "4500.00")))
        Assert.That(rows.Last(), [Is].EqualTo(Row("GRAND TOTAL", "", "9440.00", "0.00", "9440.00")))
    End Sub

    ' ---- Other reports ----

    ' Master ledger 36001: its two parties' unpaid bills, all older than 90 days on 31/03/25.
    <Test>
    Public Sub AgeOutMasterParty()
        Dim rows = Run("godowntransfergst", "NK_AgeOutMASTERParty_MAIN", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("36001", "CITY MEDICALS", "KOCHI", "3500.00", "0.00", "0.00", "0.00", "3500.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL", "", "", "5480.00", "0.00", "0.00", "0.00", "5480.00")))
    End Sub

    <Test>
    Public Sub CompanyProfitReport()
        Dim rows = Run(Nothing, "SK_CompanyProfitReport_MAIN", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/2024", "PARACETAMOL 500 TAB", "50.00", "1000.00", "750.00", "250.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : BETA PHARMA", "", "105.00", "3180.00", "2440.00", "740.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL", "", "310.00", "9440.00", "7290.00", "2150.00")))
    End Sub

    ' Batch purchase rates that differ: the seed has one rate a batch, so only the heading.
    <Test>
    Public Sub MainWithDetailCompare()
        Dim report = RunEntry("Sk_MainWithDetailCompare_main_g170318", Year, Pick())
        Assert.That(report.Label3.Text, [Is].EqualTo("BATCH WISE PURCHASE RATE DIFFERENCE"))
        Assert.That(Cells(report)(0), [Is].EqualTo(Row("INV NO", "INV DATE", "PRODUCT NAME", "BATCH NO", "PUR RATE(P)")))
    End Sub

    ' The open year (company list) month by month per state: sale, collection and credit.
    <Test>
    Public Sub MultiYearSaleStateMonthly()
        Dim rows = Run("godowntransfergst", "SK_MultiYearSaleStateMonthly_090210_Main", Pick(), Year, Pick())
        Assert.That(rows, Has.Some.StartsWith(Row("KERALA", "2024-25", "SALE", "0.00", "3680.00", "2800.00")).And.EndsWith("6480.00"))
        Assert.That(rows, Has.Some.StartsWith(Row("TAMIL NADU", "2024-25", "COLLECTION", "0.00", "0.00", "1400.00")).And.EndsWith("1400.00"))
    End Sub

    ' Sales and transfers (hqrparty.sql: transfer 29001): each party's bills, one column a company, and
    ' its total as the summary's row.
    <Test>
    Public Sub SaleReportCompHqrPartyDetail()
        Dim rows = Run("hqrparty", "SK_SaleReportCompHqrPartyDetail_MAIN", Year, Pick("SALE", "TRANSFEROUT"))
        Dim i As Integer = rows.IndexOf(Row("CITY MEDICALS", "", "", "", "", "", ""))
        Assert.That(rows.Skip(i).Take(4), [Is].EqualTo({Row("CITY MEDICALS", "", "", "", "", "", ""), Row("1001", "06/05/2024", "SALE", "2000.00", "0.00", "0.00", "2000.00"),
            Row("1005", "18/06/2024", "SALE", "2500.00", "0.00", "0.00", "2500.00"), Row("PARTY TOTAL : ", "", "", "4500.00", "0.00", "0.00", "4500.00")}))
        Assert.That(rows, Has.Some.EqualTo(Row("29001", "22/06/2024", "TRANSFEROUT", "0.00", "360.00", "0.00", "360.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("G TOTAL : ", "", "", "5300.00", "3540.00", "960.00", "9800.00")))
    End Sub

    <Test>
    Public Sub SdRsMonthwiseSrRsVol()
        Dim rows = Run(Nothing, "nk_SD_RS_MONTHWISE_SRRSVOL_Main", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("Jun 2024", "80.00", "5.00", "75.00", "2320.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL", "310.00", "5.00", "305.00", "9260.00")))
    End Sub

    ' With the sales returns: the credit notes and bill returns come off; the price-difference note
    ' on PARACETAMOL (paymentpricecredit.sql) takes 20 off its amount and nothing off its quantity.
    <Test>
    Public Sub SPProductwise()
        Dim rows = Run("paymentpricecredit", "MR_SPProdcutwise_Main", Year, Pick("Incl. Free In Net Wt.", "Inc. Sales Return(F5)"))
        Assert.That(rows, Has.Some.EqualTo(Row("PARACETAMOL 500 TAB", "100.00", "5.00", "10.50", "1980.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GRAND TOTAL", "303.00", "7.00", "35.45", "9112.00")))
    End Sub

    <Test>
    Public Sub StatReportDatewise()
        Dim rows = Run(Nothing, "SK_StatReportDatewise_main_g210318", Year)
        Assert.That(rows, Has.Some.EqualTo(Row("SALE", "5", "18/06/24", "5")))
        Assert.That(rows, Has.Some.EqualTo(Row("CREDIT", "1", "12/06/24", "1")))
    End Sub

    <Test>
    Public Sub SupplierProductByPurchaseMulti()
        Dim rows = Run(Nothing, "SupplierProductByPurchaseMULTI_Main", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("ALPHA LABS", "PARACETAMOL 500 TAB", "200.00", "0.00", "3000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL", "", "550.00", "0.00", "13000.00")))
    End Sub

    ' A cancelled selection ends these reports with no grid written.
    <TestCase("SK_CompanyProfitReport_MAIN")>
    <TestCase("RG_HSNBillCopyDateWise_Main")>
    Public Sub SelectionCancelled(ByVal routine As String)
        Dim rows = Run(Nothing, routine, Year, Cancel())
        Assert.That(rows.All(Function(r) r.Trim(ControlChars.Tab) = ""))
    End Sub
    ' ---- taxed data (godowntransfergst.sql: GLUCOSE POWDER, HSN 1702, GST 12% = CGST 6% + SGST 6%) ----

    ' Sale HSN summary: bill 36002's 10 at 30 with its CGST and SGST columns.
    <Test>
    Public Sub CommodityWiseSaleTaxed()
        Dim rows = Run("godowntransfergst", "RG_CommodityWiseSale_Main", Year, Pick("SALE"))
        Assert.That(rows(0), Does.Contain(Row("CGST 6%", "Net Sale", "On Amt.", "SGST 6%")))
        Assert.That(rows, Has.Some.EqualTo(Row("1702", "10", "0", "0", "300.00", "0", "300.00", "0", "300.00", "300.00", "18.00", "300.00", "300.00", "18.00", "300.00", "36.00", "300.00", "18.00", "18.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("Total", "10", "0", "0", "300.00")).And.EndsWith(Row("36.00", "300.00", "18.00", "18.00", "0.00")))
    End Sub

    ' Purchase tax of what was sold (10 at the purchase rate 22) against the sale tax; the difference is due.
    <TestCase("MR_GstInputOutput_Main")>
    <TestCase("MR_GstInputOutput_Main_SingleYear")>
    Public Sub GstInputOutputTaxed(ByVal routine As String)
        Dim rows = Run("godowntransfergst", routine, Year, Pick(), Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("GST 12%", "220.00", "26.40", "246.40", "222.20")))
        Assert.That(rows, Has.Some.EqualTo(Row("GST 12%", "300.00", "36.00", "336.00", "303.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("DIFF. AMT TO PAY", "", "9.60", "", "")))
    End Sub

    ' Purchase 36002 bought batch GP1 at 22, the stock holds it at 20.
    <Test>
    Public Sub MainWithDetailCompareRateDiff()
        Dim rows = Run("godowntransfergst", "Sk_MainWithDetailCompare_main_g170318", Year, Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("GH/36002", "23/06/24", "GLUCOSE POWDER", "GP1", "22.00", "20.00")))
        Assert.That(rows, Has.None.StartsWith("AL/101").And.None.StartsWith("BP/55"))
    End Sub

    ' MISMATCH NO-ITEM: a bill whose item count matches its lines is not listed; money receipt 1 counts 1 item for 2 lines.
    <Test>
    Public Sub MainWithDetailCompareItemCount()
        Dim rows = Run(Nothing, "Sk_MainWithDetailCompare_main_g170318", Year, Pick("MISMATCH NO-ITEM"))
        Assert.That(rows, Has.None.StartsWith("SALE-1001"))
        Assert.That(rows, Has.Some.EqualTo(Row("MRN-1", "10/06/2024", "1", "2")))
    End Sub

    ' The company file ticked (godowntransfergst.sql lists this year's own file): the register reads it as
    ' <folder>\pms17.mdb, so the test first puts a copy of the year's file there.
    <Test>
    Public Sub SalesRegisterR()
        Dim copyThenPeriod As Action(Of Form) =
            Sub(f As Form)
                Dim dir = IO.Path.Combine(Environment.GetEnvironmentVariable("ADODB_DRIVES"), "D", "Sample", "PMSWNET")
                IO.File.Copy(IO.Path.Combine(dir, "pms17.accdb"), IO.Path.Combine(dir, "pms17.mdb"))
                Year(f)
            End Sub
        Dim rows = Run("godowntransfergst", "MR_SalesRegisterR_Main", copyThenPeriod, Pick("EVNEVEX TEST DISTRIBUTORS"), Pick(), Pick())
        Assert.That(rows, Has.Some.EqualTo(Row("20/05/2024", "1003", "NEW HEALTH STORES", "SALE", "1400.00", "0.00", "1400.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL", "", "", "", "9440.00", "0.00", "9440.00")))
    End Sub
End Class
