' The entries from the purchase interest report to the multi-year collection reports, run from the MIS Reports menu on the shared seed.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class InterestPurchaseToMultiYearCollectionTests
    Private Shared ReadOnly Year() As Action(Of Form) = {Period(#4/1/2024#, #3/31/2025#)}

    Private Shared Function Row(ByVal ParamArray cells() As String) As String
        Return String.Join(vbTab, cells)
    End Function

    Private Shared Function Run(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Return RunOn(Nothing, routine, answers)
    End Function

    ' The same on the seed plus tests/data/extra/<data>.sql (or the seed alone when data is Nothing).
    Private Shared Function RunOn(ByVal data As String, ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Dim rows = Cells(RunEntryOn(data, routine, Year.Concat(answers).ToArray()))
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

    ' Ledger of a party whose only sale falls on the day after the year start: the opening balance at the year start
    ' leaves that sale out, so its row carries the balance 700 once.
    <Test>
    Public Sub LedgerOpeningLeavesNextDayOut()
        Dim rows = RunOn("nextday", "ledgerpartywise_Main_p", Tick("EARLY MEDICALS"))
        Assert.That(rows, Has.Some.Contains(Row("SALE-1007", "700", "", "700.00 Dr.")))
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

    ' Loyalty detail (dates passed as text), schemes that run 1 to 20 June: only their June bills earn,
    ' and a bill over the INVOICE BILL slab earns though no single product is over it.
    <Test>
    Public Sub LoyaltyDetailOriginalSchemeWindow()
        Dim rows = RunOn("loyaltywindow", "LoyaltyDetailSummary_main_Original", Tick("Detail"))
        Assert.That(rows, Has.Some.EqualTo(Row("1005", "18/06/24", "TABLETS", "1000.00", "2.00", "4.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("1004", "05/06/24", "COUGH SYRUP 100ML", "1860.00", "1.00", "1.00")))
        Assert.That(rows, Has.None.StartsWith("1001"))
    End Sub

    ' Branches: ticked months become the only month columns (the party list does not narrow the report).
    <Test>
    Public Sub MasterMonthlyPartyOneMonth()
        Dim rows = Run("SK_MasterMonthlyReportParty", Tick("May 24"))
        Assert.That(rows(0), [Is].EqualTo(Row("HQtr / PARTY NAME", "May 24", "TOTAL")))
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "2000.00", "2000.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("PRIMARY TOTAL", "5080.00", "5080.00")))
    End Sub

    ' Secondary sale, party wise: sales add to it and credit notes come off it.
    <Test>
    Public Sub MasterMonthlyPartySecSale()
        Dim rows = Run("SK_MasterMonthlyReportParty", Tick("SEC"))
        Assert.That(rows, Has.Some.StartsWith(Row("SEC SALE TOTAL", "0.00", "5080.00", "4180.00")))
    End Sub

    ' A period from the 20th to the 10th of two months later offers all three months.
    <Test>
    Public Sub MasterMonthlyPartyLastMonth()
        Dim rows = Cells(RunEntryOn(Nothing, "SK_MasterMonthlyReportParty", Period(#4/20/2024#, #6/10/2024#), Tick()))
        Assert.That(rows(0), [Is].EqualTo(Row("HQtr / PARTY NAME", "Apr 24", "May 24", "Jun 24", "TOTAL")))
    End Sub

    ' Master monthly, headquarters wise: two bills of equal amount in one month both count.
    <Test>
    Public Sub MasterMonthlyHQtrEqualBills()
        Dim rows = RunOn("samesum", "SK_MasterMonthlyReportHQR_Main", Tick("PRIMARY"))
        Assert.That(rows, Has.Some.StartsWith(Row("KOCHI", "0.00", "5360.00")))
    End Sub

    ' Cancelling the selection ends the entry before it writes its report.
    <Test>
    Public Sub MasterMonthlyCancelled()
        Dim rows = Run("SK_MasterMonthlyReportHQR_Main", Cancel())
        Assert.That(rows, Has.None.Contains("KOCHI"))
    End Sub

    ' Due date interest on purchases: DELTA DRUGS (12%) owes 1600 from 09/06/24, simple interest to 31/03/25.
    <Test>
    Public Sub InterestPurchase()
        Dim rows = RunOn("labourlorryloyalty", "NK_interest_PURCHASE_Main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("3000", "10/05/24", "09/06/24", "1600.00", "0.00", "1600.00", "12%", "155.18", "1755.18")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "GRAND TOTAL : 1", "1600.00", "0.00", "1600.00", "", "155.18", "1755.18")))
    End Sub

    ' Payments after the due date, taken in date order: 1600 for 20 days, 1200 for 11 and 600 for 264 to 31/03/25.
    <Test>
    Public Sub InterestPurchasePaid()
        Dim rows = RunOn("purinterest", "NK_interest_PURCHASE_Main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("3000", "10/05/24", "09/06/24", "1600.00", "1000.00", "600.00", "12%", "67.00", "667.00")))
    End Sub

    ' Invoice print report: the sale bills not yet printed.
    <Test>
    Public Sub InvoicePrintNotPrinted()
        Dim rows = Run("as_invoiceprintreport_200911_MAIN", Tick("NOT PRINTED", "SALE"))
        Assert.That(rows, Has.Some.EqualTo(Row("SALE-1004", "05/06/24", "SUN AGENCIES", "1860.00", "0")))
        Assert.That(rows, Has.Some.StartsWith("Total: 5"))
    End Sub

    ' Label wise sale: every bill line of the products under LABEL A, with the label's total.
    <Test>
    Public Sub LabelWiseSale()
        Dim rows = Run("NK_LableWiseSale_Main", Tick(), UseLevel())
        Assert.That(rows, Has.Some.EqualTo(Row("1-1004", "05/06/24", "ANTACID GEL 200ML", "G5A", "80.00", "64.00", "15.00", "0.00", "960.00", "SUN AGENCIES")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "GRAND TOTAL : ", "", "", "", "", "", "9440.00")))
    End Sub

    ' Label wise sale of both invoice types: a bill that holds the same line twice lists both lines.
    <Test>
    Public Sub LabelWiseSaleBothTypes()
        Dim rows = RunOn("labelunion", "NK_LableWiseSale_Main", Tick("SALE", "TRANSFEROUT"), UseLevel())
        Assert.That(rows.FindAll(Function(r) r = Row("1-8301", "26/06/24", "PARACETAMOL 500 TAB", "P1A", "25.00", "20.00", "10.00", "0.00", "200.00", "CITY MEDICALS")).Count, [Is].EqualTo(2))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "GRAND TOTAL : ", "", "", "", "", "", "9840.00")))
    End Sub

    ' Labour ledger: the unloading charges of each labourer on the purchases.
    ' SNO is Val(sno) in a UNION with a text column; the stand-in gives it as the text 1.0.
    <Test>
    Public Sub LabourLedger()
        Dim rows = RunOn("labourlorryloyalty", "MR_Labourledger_Main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("1.0", "02/05/2024", "PUR", "MURUGAN", "PARACETAMOL 500 TAB", "P1A", "200", "0.5", "100")))
        Assert.That(rows, Has.Some.EqualTo(Row("2.0", "03/06/2024", "PUR", "RAJU", "COUGH SYRUP 100ML", "C3A", "150", "1", "150")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "", "Total:", "", "", "450.00", "", "300.00")))
    End Sub

    ' Labour ledger grouped by name: each labourer's heading, rows and total.
    <Test>
    Public Sub LabourLedgerByName()
        Dim rows = RunOn("labourlorryloyalty", "MR_Labourledger_Main", UseLevel())
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "", "MURUGAN", "", "", "", "")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "", "Total:", "", "300.00", "", "150.00")))
    End Sub

    ' LC number report (both versions): packing slips without an LC number by default.
    <Test>
    Public Sub LCNumber()
        For Each routine In {"MR_LCNum_Main", "MR_LCNum_Main_G140318"}
            Dim rows = RunOn("labourlorryloyalty", routine, Tick())
            Assert.That(rows, Has.Some.EqualTo(Row("3001", "08/05/2024", "ROAD", "CITY MEDICALS", "MG ROAD", "2000.00")), routine)
            Assert.That(rows, Has.None.Contains("LR-77"), routine)
        Next
    End Sub

    ' LC register: the order quoted as Q-1 and billed on sale 3001, product by product.
    <Test>
    Public Sub LCRegister()
        Dim rows = RunOn("labourlorryloyalty", "MR_LCRegister_Main", Tick(), Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("25/06/24", "3001", "CITY MEDICALS", "KOCHI", "Q-1", "04/05/24", "ORD-1")).And.Some.EndsWith(Row("100", "", "60", "MAIN")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "TOTAL", "", "", "", "", "", "", "60", "60", "")))
    End Sub

    ' Lorry ledger: each stock transfer by lorry with its fare.
    <Test>
    Public Sub LorryLedger()
        Dim rows = RunOn("labourlorryloyalty", "MR_Lorryledger_Main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("3001", "12/05/2024", "KL-07-1234", "ANIL", "2.00", "70", "140.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "Total:", "", "", "110.00", "230.00")))
    End Sub

    ' The BLANK lorry number picked (blanklrno.sql): the transfers with a null or empty number, and only those.
    <Test>
    Public Sub LorryLedgerBlank()
        Dim rows = RunOn("blanklrno", "MR_Lorryledger_Main", Tick("BLANK"))
        Assert.That(rows, Has.Some.StartsWith("3201").And.Some.StartsWith("3202").And.None.StartsWith("3203"))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "Total:", "", "", "9.00", "18.00")))
    End Sub

    ' Loyalty detail (through Args_): each customer's TABLETS bills with their reward points.
    <Test>
    Public Sub LoyaltyDetail()
        Dim rows = RunOn("labourlorryloyalty", "LoyaltyDetailDetail", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "CITY MEDICALS", "0484-200301", "KOCHI", "")))
        Assert.That(rows, Has.Some.EqualTo(Row("3001", "25/06/24", "TABLETS", "1200.00", "2.00", "4.00")))
        Assert.That(rows, Has.Some.EqualTo(Row(" ", "", "TOTAL:", "3200.00", "6.00", "12.00")))
    End Sub

    ' Loyalty detail, schemes that run 1 to 20 June inside the year asked: only their June bills earn.
    <Test>
    Public Sub LoyaltyDetailSchemeWindow()
        Dim rows = RunOn("loyaltywindow", "LoyaltyDetailDetail", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("1005", "18/06/24", "TABLETS", "1000.00", "2.00", "4.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("1004", "05/06/24", "COUGH SYRUP 100ML", "1860.00", "1.00", "1.00")))
        Assert.That(rows, Has.None.StartsWith("1001").And.None.StartsWith("1003"))
    End Sub

    ' Loyalty summary (through Args_): one row a customer with points and their worth; a partly
    ' filled slab earns no point (1400 at 500 a point is 2 points).
    <Test>
    Public Sub LoyaltySummary()
        Dim rows = RunOn("labourlorryloyalty", "LoyaltyDetailSummary", Tick())
        Assert.That(rows(1), [Is].EqualTo(Row("CITY MEDICALS", "0484-200301", "3200.00", "6.00", "12.00", "KOCHI")))
        Assert.That(rows, Has.Some.EqualTo(Row("NEW HEALTH STORES", "0452-200303", "1400.00", "2.00", "4.00", "MADURAI")))
    End Sub

    ' Loyalty summary, schemes that run 1 to 20 June inside the year asked: only their June bills earn.
    <Test>
    Public Sub LoyaltySummarySchemeWindow()
        Dim rows = RunOn("loyaltywindow", "LoyaltyDetailSummary", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "0484-200301", "3500.00", "3.00", "5.00", "KOCHI")))
        Assert.That(rows, Has.None.StartsWith("NEW HEALTH STORES"))
    End Sub

    ' Data difference check: a purchase line whose rate differs from its batch's stock rate.
    <Test>
    Public Sub MainWithDetailCompare()
        Dim rows = RunOn("labourlorryloyalty", "Sk_MainWithDetailCompare_main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("DD/9", "10/05/24", "PARACETAMOL 500 TAB", "P1A", "16.00", "15.00")))
    End Sub

    ' Manual receipt issue report by issue date: the receipts written on each salesman's books
    ' under his name, a total for a salesman with more than one, and the grand total.
    <Test>
    Public Sub ManualReceiptIssue()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "As_ManualReceiptIssueDetailReport_240511_Main", Year(0), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("RAVI KUMAR", "")).And.Some.StartsWith(Row("MR2", "3001", "12/06/24", "500.00", "LIFE CARE PHARMACY")))
        Assert.That(rows, Has.Some.StartsWith(Row("SMan TOTA.2", "", "", "1500.00")).And.Some.StartsWith(Row("GRAND TOTA.:2", "", "", "2900.00")))
    End Sub

    ' Manual receipt issue, ALL: every number of each salesman's book under his name. The worker
    ' reads the period's month-first text with CDate, so the period ends on a day that fits both ways.
    <Test>
    Public Sub ManualReceiptIssueAll()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "As_ManualReceiptIssueDetailReport_240511_Main", Period(#5/1/2024#, #5/12/2024#), Tick("ALL")))
        Assert.That(rows, Has.Some.StartsWith("RAVI KUMAR").And.Some.StartsWith(Row("MR50", "", "", "0.00")))
        Assert.That(rows, Has.Some.StartsWith("SMan TOTAL: 50").And.Some.StartsWith("GRAND TOTAL: 2"))
    End Sub

    ' Manual receipt issue, ALL: a book number with no receipt on it (no mode of payment) shows no CASH and no cheque details.
    <Test>
    Public Sub ManualReceiptIssueAllNotReceived()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "As_ManualReceiptIssueDetailReport_240511_Main", Period(#5/1/2024#, #5/12/2024#), Tick("ALL")))
        Assert.That(rows, Has.Some.EqualTo(Row("MR50", "", "", "0.00", "", "", "", "")))
        Assert.That(rows, Has.Some.StartsWith(Row("MR1", "1", "10/06/24", "1000.00", "CITY MEDICALS", "CASH RECEIVED", "CASH")))
    End Sub

    ' Manual receipt issue, NOT RECEIVED: each salesman's book numbers with no receipt written on them.
    <Test>
    Public Sub ManualReceiptIssueNotReceived()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "As_ManualReceiptIssueDetailReport_240511_Main", Period(#5/1/2024#, #5/12/2024#), Tick("NOT RECEIVED")))
        Assert.That(rows, Has.Some.StartsWith("RAVI KUMAR").And.Some.StartsWith("MR3"))
        Assert.That(rows, Has.Some.StartsWith("SMan TOTAL: 48").And.Some.StartsWith("SMan TOTAL: 49").And.Some.StartsWith("GRAND TOTAL: 2"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Manual receipt issue: the run's record keeps the connection string in column 2 and the period from column 3 on.
    <Test>
    Public Sub ManualReceiptIssueRecord()
        RunEntryOn("labourlorryloyalty", "As_ManualReceiptIssueDetailReport_240511_Main", Year(0), Tick())
        Assert.That(Module1.DispRecord(Module1.DispStack, 2), [Is].EqualTo(Module1.ADOStrcnn))
        Assert.That(Module1.DispRecord(Module1.DispStack, 3), [Is].EqualTo("04/01/2024"))
    End Sub

    ' Master monthly party (2019 version): each customer's primary sale by month under its headquarters.
    <Test>
    Public Sub MasterMonthlyPartyG13022019()
        Dim rows = Run("SK_MasterMonthlyReportParty_g13022019", Tick())
        Assert.That(rows(0), Does.StartWith(Row("HQtr / PARTY NAME", "Apr 24", "May 24")).And.EndWith(Row("Mar 25", "TOTAL")))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "0.00", "2000.00", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("SUN AGENCIES", "0.00", "0.00", "1860.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("PRIMARY TOTAL", "0.00", "5080.00", "4360.00")))
    End Sub

    ' Money receipt register (2018 version, through Args_): receipts by month, headed by the period asked.
    <Test>
    Public Sub MoneyReceiptRegister()
        Dim report = RunEntryOn(Nothing, "Sk_MoneyReceiptRegister_NOV2009_g311218", Year.Concat({Tick()}).ToArray())
        Assert.That(report.Label3.Text, [Is].EqualTo("Money Receipt Register From 01/04/2024 To 31/03/2025"))
        Assert.That(Cells(report), Has.Some.EqualTo(Row("JUN 24", "2400.00", "2400.00")))
    End Sub

    ' Bill wise, daily: a cheque without bank or payee, and lines with the other side blank
    ' (mrnull.sql), take nothing from the lines and receipt before them.
    <Test>
    Public Sub MoneyReceiptRegisterBlankFields()
        Dim rows = RunOn("mrnull", "Sk_MoneyReceiptRegister_NOV2009_g311218", Pick("BILL WISE", "DAILY"))
        Assert.That(rows, Has.Some.EndsWith("NO-777,DT-25/06/24,,"))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL", "", "2900.00", "2900.00")))
    End Sub

    ' Executive expense summary (through Args_): each salesman's debit vouchers by month.
    <Test>
    Public Sub ExecutiveExpenseSummary()
        Dim rows = RunOn("labourlorryloyalty", "as_Report2_SummaryEXP", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("May 24", "750.00")).And.Some.EqualTo(Row("Jun 24", "400.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GROSS : 2", "1150.00")))
    End Sub

    ' Monthly party / product sale: quantity and amount by month under each customer.
    <Test>
    Public Sub MonthlyPartyProduct()
        Dim rows = Run("SK_MonthlyPartyReportnew_Main", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("AMOXYCILLIN 250 CAP", "CAPSULES", "ALPHA LABS", "0", "0", "20", "1000.00", "30", "1500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL", "", "", "0", "0.00", "190", "5080.00", "120", "4360.00")).And.Some.Contains(Row("310", "9440.00")))
    End Sub

    ' Monthly sale report: each product's quantity (with free) and amount by month.
    <Test>
    Public Sub MonthlySale()
        Dim rows = Run("SK_MonthlyReport_Main", Tick(), Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("PARACETAMOL 500 TAB", "0", "0.00", "95", "1900.00", "50", "1000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : ", "0", "0.00", "195", "5180.00", "122", "4460.00")).And.Some.EndsWith(Row("317", "9640.00")))
    End Sub

    ' Most fast moving products: by number of bills, with quantity and value.
    <Test>
    Public Sub FastMoving()
        Dim rows = Run("NK_MOST_FASTMOVINGREPORT_Main", Tick(), Tick())
        Assert.That(rows(1), [Is].EqualTo(Row("PARACETAMOL 500 TAB", "10x10", "03", "140", "2800.00", "0.00", "2800.00", "ALPHA LABS", "TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : 5", "", "", "", "9440.00", "0.00", "9440.00")))
    End Sub

    ' Sale and transfer: LIFE CARE's transfer of 30 COUGH SYRUP for 1080 (saletout) equals its sale line on 1002; both count.
    <Test>
    Public Sub FastMovingSaleAndTransfer()
        Dim rows = RunOn("saletout", "NK_MOST_FASTMOVINGREPORT_Main", Tick("SALE", "TRANSFEROUT"), Tick("LIFE CARE PHARMACY"))
        Assert.That(rows, Has.Some.Matches("^COUGH SYRUP 100ML\t.*\t02\t60\t2160\.00\t"))
    End Sub

    ' For May 2024 only May's bills count: CITY MEDICALS's June bill 1005 stays out, so PARACETAMOL has bills 1001 and 1003.
    <Test>
    Public Sub FastMovingPeriod()
        Dim rows = Cells(RunEntry("NK_MOST_FASTMOVINGREPORT_Main", Period(#5/1/2024#, #5/31/2024#), Tick(), Tick()))
        Assert.That(rows(1), [Is].EqualTo(Row("PARACETAMOL 500 TAB", "10x10", "02", "90", "1800.00", "0.00", "1800.00", "ALPHA LABS", "TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : 4", "", "", "", "5080.00", "0.00", "5080.00")))
    End Sub

    ' Salesman manual receipt books: each book issued, with the receipts written on it.
    <Test>
    Public Sub ManualReceiptBills()
        Dim rows = RunOn("labourlorryloyalty", "SK_MReceiptDetail_100710_Main", Tick())
        Assert.That(rows, Has.Some.StartsWith(Row("RAVI KUMAR", "02/05/24", "MR1 - MR50", "50", "2", "48", "1500.00")))
        Assert.That(rows, Has.Some.StartsWith("G TOTAL : 2"))
        ' The receipt-number column lists the receipts written on the book.
        Assert.That(rows, Has.Some.EqualTo(Row("RAVI KUMAR", "02/05/24", "MR1 - MR50", "50", "2", "48", "1500.00", "MR1,MR2,")))
    End Sub

    ' Multi-year collection by headquarters (through Args_): the open file listed as a year.
    <Test>
    Public Sub MultiYearCollectionHQtr()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "SK_MultipleYearCollectionHqr_090210_Main", Tick(), Year(0), Tick()))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("KOCHI", "1500.00")).And.Some.EqualTo(Row("MADURAI", "1400.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : ", "2900.00")))
    End Sub

    ' A period from January (tests/data/extra/febreceipt.sql) lies in the calendar year after the year's start: only
    ' the receipt of 14/02/25 is in it, none of June 2024.
    <Test>
    Public Sub MultiYearCollectionHQtrFromJanuary()
        Dim rows = Cells(RunEntryOn("febreceipt", "SK_MultipleYearCollectionHqr_090210_Main", Tick(), Period(#1/1/2025#, #3/31/2025#), Tick()))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("KOCHI", "300.00")).And.None.Contains("MADURAI"))
    End Sub

    ' An HQtr whose name has an apostrophe (tests/data/extra/quotehqtr.sql) is reported like any other: ST. MARY'S collected 500.
    <Test>
    Public Sub MultiYearCollectionHQtrNameWithApostrophe()
        Dim rows = Cells(RunEntryOn("quotehqtr", "SK_MultipleYearCollectionHqr_090210_Main", Tick(), Year(0), Tick("ST. MARY'S")))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("ST. MARY'S", "500.00")))
    End Sub

    ' Monthly break-up from 15/04/24 to 10/02/25: February, ending before its 15th, keeps its column and receipt.
    <Test>
    Public Sub MultiYearCollectionHQtrMonthly()
        Dim rows = Cells(RunEntryOn("febreceipt", "SK_MultipleYearCollectionHqr_090210_Main", Tick(), Period(#4/15/2024#, #2/10/2025#), Pick("MONTHLY BREAK UP")))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("CITY MEDICALS", "0.00", "0.00", "1000.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "300.00", "1300.00")))
    End Sub

    ' Monthly break-up grouped by area: the last area (SOUTH, two parties) gets its AREA TOTAL row.
    <Test>
    Public Sub MultiYearCollectionAreaMonthly()
        Dim rows = Cells(RunEntryOn("febreceipt", "SK_MultipleYearCollectionHqr_090210_Main", Tick(), Year(0), Pick("GROUP BY AREA", "MONTHLY BREAK UP"), Tick()))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("AREA TOTAL", "0.00", "0.00", "1400.00", "200.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "1600.00")))
    End Sub

    ' Branches: a labour ledger with no labour rows says so and shows nothing.
    <Test>
    Public Sub LabourLedgerNoLabour()
        Dim rows = Cells(RunEntry("MR_Labourledger_Main", Year(0), Tick()))
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(rows, Has.None.Contains("Total:"))
    End Sub

    ' Both LC choices ticked: every packing slip with its LC number.
    <Test>
    Public Sub LCNumberBoth()
        Dim rows = RunOn("labourlorryloyalty", "MR_LCNum_Main_G140318", Tick("With LC No"))
        Assert.That(rows, Has.Some.StartsWith(Row("3002", "07/06/2024", "VRL", "SUN AGENCIES", "WEST MASI STREET", "1860.00", "LR-77")))
        Assert.That(rows, Has.Some.StartsWith(Row("3001", "08/05/2024")))
    End Sub

    ' Only "With LC No" ticked: the packing slip that has an LC number.
    <Test>
    Public Sub LCNumberWithLC()
        Dim rows = RunOn("labourlorryloyalty", "MR_LCNum_Main", Pick("With LC No"))
        Assert.That(rows, Has.Some.StartsWith(Row("3002", "07/06/2024", "VRL", "SUN AGENCIES", "WEST MASI STREET", "1860.00", "LR-77")))
        Assert.That(rows, Has.None.StartsWith(Row("3001", "08/05/2024")))
    End Sub

    ' A packing slip whose LC number was never set (tests/data/extra/nulllrno.sql) counts as one without.
    <Test>
    Public Sub LCNumberNullLC()
        Dim rows = RunOn("nulllrno", "MR_LCNum_Main", Tick())
        Assert.That(rows, Has.Some.EqualTo(Row("3101", "10/05/2024", "ROAD", "LIFE CARE PHARMACY", "MARINE DRIVE", "1500.00")))
    End Sub

    ' A lorry ledger period ending after the 12th: only the transfers inside it.
    <Test>
    Public Sub LorryLedgerShortPeriod()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "MR_Lorryledger_Main", Period(#6/1/2024#, #6/15/2024#), Tick()))
        Assert.That(Messages, [Is].Empty)
        Assert.That(rows, Has.Some.EqualTo(Row("3002", "15/06/2024", "KL-07-1234", "ANIL", "2.00", "30", "60.00")))
        Assert.That(rows, Has.None.StartsWith("3001").And.None.StartsWith("3003"))
    End Sub

    ' A period cancelled in an Args_ dialog runs nothing.
    <Test>
    Public Sub LoyaltyCancelled()
        Dim rows = Cells(RunEntryOn("labourlorryloyalty", "LoyaltyDetailSummary", Cancel()))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS"))
    End Sub
End Class
