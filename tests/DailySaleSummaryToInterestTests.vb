' The entries from the daily sale summary to the due date interest reports, each run from the MIS Reports menu on the seed data, dialogs answered in turn.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class DailySaleSummaryToInterestTests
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

    ' Free quantity shown: a product whose lines have no free quantity entered (Null) keeps its sale and counts in the total.
    <Test>
    Public Sub DailySalesummaryNullFree()
        Dim rows = Cells(RunEntryOn("nullfree", "RG_DailySalesummary_g030119", Year(), UseLevel()))
        Assert.That(rows, Has.Some.StartsWith(Row("0003", "3", "COUGH SYRUP 100ML", "55.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "Total : 5", "317.00")))
    End Sub

    <Test>
    Public Sub DailySaleTransferReport()
        Dim rows = Cells(RunEntry("SK_DailySaleTransferReport_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1001", "CITY MEDICALS", "KOCHI", "CREDIT", "20", "1000.00", "0", "0.00", "50", "1000.00", "70", "2000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "", "", "50", "2500.00", "70", "2940.00", "190", "4000.00", "310", "9440.00")))
    End Sub

    ' Three bills on one day (billgap.sql, 15 July 2024, each 10 at 200): each bill's total columns show its own 10 and 200.
    <Test>
    Public Sub DailySaleTransferReportSameDay()
        Dim rows = Cells(RunEntryOn("billgap", "SK_DailySaleTransferReport_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-5004", "CITY MEDICALS", "KOCHI", "CREDIT", "0", "0.00", "0", "0.00", "10", "200.00", "10", "200.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : 3", "", "", "", "0", "0.00", "0", "0.00", "30", "600.00", "30", "600.00")))
    End Sub

    <Test>
    Public Sub DailyStatusReport()
        Dim rows = Cells(RunEntry("SK_DailyStatusReport_Main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1002", "LIFE CARE PHARMACY", "1680.00", "0.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "", "9440.00", "0.00")))
    End Sub

    ' CITY MEDICALS closes the party summary of 10 June and opens that of 18 June: both days show it.
    <Test>
    Public Sub DailyStatusReportPartySummary()
        Dim rows = Cells(RunEntry("SK_DailyStatusReport_Main", Year(), Tick("PARTY SUMMARY")))
        Assert.That(rows, Has.Some.StartsWith(Row("PARTY SUMMARY", "CITY MEDICALS", "2500.00", "0.00")))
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

    ' A run of the daily sales tracker leaves its record on the display stack as the new top.
    <Test>
    Public Sub GodownTransactionProductWiseHistory()
        RunEntry("Sk_GodownTransactionProductWise_MAIN_g300418", Year(), Tick("MAIN"))
        Assert.That(Module1.DispStack, [Is].EqualTo(1))
        Assert.That(Module1.DispRecord(1, 0), [Is].EqualTo("DAILY SALES TRACKER"))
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

    ' CITY MEDICALS' journal J7101 credits 1000, as its receipt 1 does (commjournal): both count.
    <Test>
    Public Sub HeadQtrOutstandingsEqualSources()
        Dim rows = Cells(RunEntryOn("commjournal", "SK_HeadQtrOutstandings_NOV2009_main", Year(), Tick("SUMMARY")))
        Assert.That(rows, Has.Some.StartsWith(Row("KOCHI", "0.00 DR", "8580.00", "9180.00")))
    End Sub

    <Test>
    Public Sub HQRLevelPartySale()
        Dim rows = Cells(RunEntry("Sk_HQRLevelPartySale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("CITY MEDICALS", "4500.00", "0.00", "0.00", "4500.00", "0.00", "2", "2")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "9440.00")))
    End Sub

    ' Two identical lines of one bill (dupline.sql: 2 x 200 on bill 35001) both count.
    <Test>
    Public Sub HQRLevelPartySaleIdenticalLines()
        Dim rows = Cells(RunEntryOn("dupline", "Sk_HQRLevelPartySale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "9840.00")))
    End Sub

    <Test>
    Public Sub HQRLevelProdSale()
        Dim rows = Cells(RunEntry("Sk_HQRLevelProdSale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("AMOXYCILLIN 250 CAP", "60.00", "50+2", "2500.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "", "9440.00")))
    End Sub

    ' Bill 35001 (dupline.sql) holds the same line twice: both lines count, 9440 + 2 x 200.
    <Test>
    Public Sub HQRLevelProdSaleIdenticalLines()
        Dim rows = Cells(RunEntryOn("dupline", "Sk_HQRLevelProdSale_280510_main", Year(), Tick("SALE")))
        Assert.That(rows, Has.Some.StartsWith(Row("G TOTAL : ", "", "", "9840.00")))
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
        Assert.That(rows, Has.Some.StartsWith(Row("SALE-1003", "20/05/24", "NEW HEALTH STORES", "1400.00", "19/06/24", "1400.00", "20/06/24", "CHEQUE", "MRT-2", "CHEQUE RECEIVED")))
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

    ' R2 MEDICOS (tests/data/extra/interestorderemi.sql) is charged 18%: its bill 2001 of 1000, due 01/07/24, is paid 400 on 01/10/24,
    ' 92 days late (45.37 interest); the 600 left runs to 31/03/25, 273 days past due, for 98.93 in all.
    <Test>
    Public Sub InterestDueDate()
        For Each routine As String In {"NK_interest_DueDate_Main", "NK_interest_DueDate_Main_Original"}
            Dim rows = Cells(RunEntryOn("interestorderemi", routine, Year(), Ok()))
            Assert.That(rows, Has.Some.Matches("^\t\t\t\t400.00\t600.00\tMRT-2001\t01/10/(20)?24\t92\t18%\t45.37$"), routine)
            Assert.That(rows, Has.Some.Contains(Row("1", "1000.00", "400.00", "600.00", "", "", "", "", "98.93")), routine)
        Next
    End Sub

    ' Parties with no interest rate (the seed's other parties) get no name block: only R2 MEDICOS is listed.
    <Test>
    Public Sub InterestDueDateNoRateParty()
        For Each routine As String In {"NK_interest_DueDate_Main", "NK_interest_DueDate_Main_Original"}
            Dim rows = Cells(RunEntryOn("interestorderemi", routine, Year(), Ok()))
            Assert.That(rows, Has.Some.Contains("R2 MEDICOS").And.None.Contains("CITY MEDICALS"), routine)
        Next
    End Sub

    ' The summary layout of the same bill: nothing is entered as paid on it, so the PAID totals read 0.00, not the balance.
    <Test>
    Public Sub InterestDueDateSummary()
        For Each routine As String In {"NK_interest_DueDate_Main", "NK_interest_DueDate_Main_Original"}
            Dim rows = Cells(RunEntryOn("interestorderemi", routine, Year(), Pick("SUMMARY")))
            Assert.That(rows, Has.Some.Contains(Row("1000.00", "0.00", "600.00", "", "98.93", "698.93")), routine)
        Next
    End Sub

    ' A bill paid 400 before its due date (tests/data/extra/interestearly.sql): the 600 left earns 18% for 273 days.
    <Test>
    Public Sub InterestDueDatePaidEarly()
        Dim rows = Cells(RunEntryOn("interestearly", "NK_interest_DueDate_Main", Year(), Pick("SUMMARY")))
        Assert.That(rows, Has.Some.EqualTo(Row("2201", "01/06/24", "01/07/24", "1000.00", "400.00", "600.00", "18%", "80.78", "680.78")))
    End Sub

    ' Compound interest: the 45.37 of the first 92 days joins the 600 left, which earns 57.61 to 31/03/25, 102.98 in all;
    ' the bill's due is 702.98, its interest counted once.
    <Test>
    Public Sub InterestDueDateCompound()
        For Each routine As String In {"NK_interest_DueDate_Main", "NK_interest_DueDate_Main_Original"}
            Dim rows = Cells(RunEntryOn("interestorderemi", routine, Year(), Pick("SUMMARY", "COMPOUND INTEREST")))
            Assert.That(rows, Has.Some.Contains(Row("1000.00", "0.00", "600.00", "", "102.98", "702.98")), routine)
        Next
    End Sub

    ' OB MEDICOS (tests/data/extra/interestopening.sql): its opening balance with a due date is listed, and its
    ' bill paid in two parts counts 31 + 61 + 181 = 273 days past due.
    <Test>
    Public Sub InterestDueDateOpeningAndParts()
        Dim rows = Cells(RunEntryOn("interestopening", "NK_interest_DueDate_Main_Original", Year(), Ok()))
        Assert.That(rows, Has.Some.StartsWith(Row("O-DIST-OB1", "01/03/24", "01/04/24", "1000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "Intrest Amt On 31/03/25", "", "500.00", "500.00", "", "", "273")))
    End Sub

    ' EARLY MEDICOS (tests/data/extra/interestearly.sql) pays 400 of its bill before the due date: the 600 left still earns
    ' 273 days of interest to 31/03/25, 80.78.
    <Test>
    Public Sub InterestDueDatePaidBeforeDue()
        Dim rows = Cells(RunEntryOn("interestearly", "NK_interest_DueDate_Main", Year(), Ok()))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "Intrest Amt On 31/03/25", "", "400.00", "600.00", "", "", "273", "", "80.78")))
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

    ' A cancelled period ends the godown entry before its warehouse list: no report even if a warehouse were ticked.
    <Test>
    Public Sub GodownPeriodCancelled()
        Assert.That(Blank(RunEntry("Sk_GodownTransactionProductWise_MAIN_g300418", Cancel(), Tick("MAIN"))))
    End Sub

    ' ---- Reports on the rows of tests/data/extra/interestorderemi.sql ----

    ' Order 2000 reaches sale 2002 through quotation Q2000 (sale.lrno). The order's three lines each meet the
    ' bill's two lines in the code's joins, so each product column holds the bill's 70 and QTY the ordered sum.
    <Test>
    Public Sub GPDetail()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_GPDetail_Main", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("05/07/24", "2002", "LIFE CARE PHARMACY", "KOCHI", "Q2000", "02/07/24", "ORD-2000", "31/07/24", "120", "", "", "70", "MAIN")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "", "TOTAL", "", "", "", "", "", "", "70", "70", "70")))
        rows = Cells(RunEntryOn("interestorderemi", "MR_GPDetail_g26042018", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("05/07/24", "2002", "LIFE CARE PHARMACY", "KOCHI", "ORD-2000", "31/07/24", "120", "", "", "70.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "TOTAL", "", "", "", "", "70.00", "70.00", "70.00")))
    End Sub

    ' Transacted products only: PARACETAMOL is both billed (sale 2100) and packed (pack 2100), and gets one
    ' column holding both the bill's 10 and the pack's 20.
    <Test>
    Public Sub GPDetailTransactedOneColumnAProduct()
        Dim rows = Cells(RunEntryOn("gpunion", "MR_GPDetail_Main", Year(), Tick(), Tick("Transacted")))
        Assert.That(rows(0), Does.EndWith(Row("QTY", "PARACETAMOL 500 TAB", "GODOWN")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "TOTAL", "", "", "", "", "", "", "30", "")))
        rows = Cells(RunEntryOn("gpunion", "MR_GPDetail_g26042018", Year(), Tick(), Tick("Transacted")))
        Assert.That(rows(0), Does.EndWith(Row("QTY", "PARACETAMOL 500 TAB")))
        Assert.That(rows, Has.Some.EqualTo(Row("", "", "TOTAL", "", "", "", "", "30.00")))
    End Sub

    ' The original report follows the order to pack 2000 (products of group PHYSICAL).
    <Test>
    Public Sub GPDetailOriginal()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_GPDetail_Main_Original", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("06/07/24", "2000", "LIFE CARE PHARMACY", "KOCHI", "ORD-2000", "31/07/24", "120", "120.00")))
    End Sub

    ' EMI 2000: the instalments of Jul and Aug 24 are due (Jun's is adjusted); the listing shows the EMI itself.
    ' (emi.* gives 7 columns here: the listing's month and percent touch-ups of columns 8 and 9 find none.)
    <Test>
    Public Sub EmiDueListAndList()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_EmiDueList", Year(), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith(Row("2000", "CITY MEDICALS", "1001", "9400002000", "2000.00", "2000.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "G Total : ", "", "", "2000.00", "2000.00")))
        rows = Cells(RunEntryOn("interestorderemi", "MR_EmiList", Year()))
        Assert.That(rows, Has.Some.EqualTo(Row("06/05/2024", "2000", "1001", "3000", "9400002000", "CITY MEDICALS", "301")))
    End Sub

    ' LIFE CARE PHARMACY has two EMIs due in July: its June dues (2 instalments, 1000) show once and count once.
    <Test>
    Public Sub EmiDueListPrevDuesOnce()
        For Each district As String In {"", "KOCHI"}
            Dim rows = Cells(RunEntryOn("emiprev", "MR_EmiDueList", Period(#7/1/2024#, #8/31/2024#), Tick(district), Tick()))
            Assert.That(rows, Has.Exactly(1).EndsWith(Row("", "2", "1000.00")), district)
            Assert.That(rows, Has.Some.Matches("G Total.*\t1000\.00$"), district)
        Next
    End Sub

    <Test>
    Public Sub CommitmentHQtrWise()
        Dim rows = Cells(RunEntryOn("interestorderemi", "K_Disp_ReportCommTT30_Main", Year(), Tick("District Wise"), Tick()))
        Assert.That(rows, Has.Some.StartsWith("KOCHI"))
        Assert.That(rows, Has.Some.EqualTo(Row("2000", "25/06/24", "10/07/24", "1500.00", "1005", "18/06/24", "2500.00", "0.00", "2500.00", "RAVI KUMAR")))
        Assert.That(rows, Has.Some.StartsWith(Row("GRAND TOTAL : ", "", "", "1500.00", "", "", "2500.00", "0.00", "2500.00")))
    End Sub

    <Test>
    Public Sub ExpenseReportMonthly()
        Dim rows = Cells(RunEntryOn("interestorderemi", "SK_ExpenseReport_NOV2009_Main", Year(), Tick("EXPENSES")))
        Assert.That(rows, Has.Some.EqualTo(Row("TRAVEL EXPENSE", "0.00", "0.00", "300.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "300.00", "25.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("TOTAL : ", "0.00", "0.00", "300.00", "5000.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "0.00", "5300.00", "441.67")))
    End Sub

    ' A period from 28 April to 25 July keeps July, whose rent (20 July) counts.
    <Test>
    Public Sub ExpenseReportMonthlyLastMonth()
        Dim rows = Cells(RunEntryOn("interestorderemi", "SK_ExpenseReport_NOV2009_Main", Period(#4/28/2024#, #7/25/2024#), Tick("EXPENSES")))
        Assert.That(rows, Has.Some.StartsWith(Row("TOTAL : ", "0.00", "0.00", "300.00", "5000.00", "5300.00")))
    End Sub

    ' Only the voucher paid through a salesman (RAVI KUMAR, sale type RETAIL, KERALA) counts.
    <Test>
    Public Sub ExpenseSaleTypeStateSalesman()
        Dim rows = Cells(RunEntryOn("interestorderemi", "as_ExpenseReport_SaleType_State_SalesManWise_main", Year(), Tick(), Tick()))
        Assert.That(rows, [Is].SupersetOf({Row("RETAIL", "", ""), Row("KERALA", "", ""), Row("RAVI KUMAR", "", ""), Row("Jun 24", "300.00", "300.00")}))
        Assert.That(rows, Has.None.Contains("OFFICE RENT"))
    End Sub

    ' A salesman whose name holds an apostrophe (quotesalesmanexpense.sql) is listed with his expense.
    <Test>
    Public Sub ExpenseSaleTypeStateSalesmanQuote()
        Dim rows = Cells(RunEntryOn("quotesalesmanexpense", "as_ExpenseReport_SaleType_State_SalesManWise_main", Year(), Tick(), Tick()))
        Assert.That(rows, [Is].SupersetOf({Row("JOHN D'SOUZA", "", ""), Row("Jun 24", "300.00", "300.00")}))
    End Sub

    <Test>
    Public Sub ImportantDateAndMeeting()
        Dim rows = Cells(RunEntryOn("interestorderemi", "As_ImportantDateAndMeetingReport_240511_Main", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("12/06/24", "CITY MEDICALS", "MG ROAD", "KOCHI", "0484-200301,", "ORDER REVIEW", "Continue")))
        Assert.That(rows, Has.Some.EqualTo(Row("01/07/24", "NEW HEALTH STORES", "TOWN HALL ROAD", "MADURAI", "0452-200303,", "PAYMENT FOLLOW UP", "Dis-Continue")))
        Assert.That(rows, Has.Some.StartsWith(Row("", "GROUP TOTAL : 2")))
    End Sub

    ' IN QTY counts purchases from the last dispatch up to each dispatch date (earlier ones are in OP BAL):
    ' purchase 2001 arrives on the day of sale 2002, and purchase 2000 on the first day for a product with no dispatch.
    <Test>
    Public Sub ExtractRegister()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_ExtractRegister_Main", Year(), Tick(), Tick(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("05/07/24", "105", "100", "Q2000", "02/07/24", "ORD-2000", "31/07/24", "2002", "50", "155", "MAIN")))
        Assert.That(rows, Has.Some.StartsWith(Row("01/04/24", "100", "40", "", "", "", "", "", "0", "140")))
        Assert.That(rows, Has.Some.StartsWith(Row("Total", "", "100", "", "", "", "", "", "150")))
    End Sub

    ' Tax plan GST12 (CGST 6% + SGST 6%) on purchase 2002 and sale 2003: 12% of the 10 sold at purchase rate 50
    ' is the input tax (60), 76.80 the output tax, 16.80 to pay; with Show Detail, the bill-wise lines come first.
    <Test>
    Public Sub GstInputOutputTaxed()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_GstInputOutput_g23022019", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("GST12", "500.00", "60.00", "560.00", "505.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GST12", "640.00", "76.80", "716.80", "646.40")))
        Assert.That(rows, Has.Some.StartsWith(Row("DIFF. AMT TO PAY", "", "16.80")))
        rows = Cells(RunEntryOn("interestorderemi", "MR_GstInputOutput_g23022019", Year(), Tick("Show Detail")))
        Assert.That(rows, Has.Some.StartsWith(Row("2003", "10/08/24", "ANTACID GEL 200ML", "10", "64", "12", "76.8", "2002", "01/08/24", "50", "12")))
        Assert.That(rows, Has.Some.StartsWith(Row("DIFF. AMT TO PAY", "", "16.80")))
    End Sub

    ' A period holding only sale 2003: its line shows the 60.00 input tax of its 10 units, and the one head of each
    ' section is still written and totalled.
    <Test>
    Public Sub GstInputOutputOneLine()
        Dim rows = Cells(RunEntryOn("interestorderemi", "MR_GstInputOutput_g23022019", Period(#8/10/2024#, #8/10/2024#), Tick("Show Detail")))
        Assert.That(rows, Has.Some.EqualTo(Row("2003", "10/08/24", "ANTACID GEL 200ML", "10", "64", "12", "76.8", "2002", "01/08/24", "50", "12", "60.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GST12", "500.00", "60.00", "560.00", "505.00")))
        Assert.That(rows, Has.Some.StartsWith(Row("GST12", "640.00", "76.80", "716.80", "646.40")))
        Assert.That(rows, Has.Some.StartsWith(Row("DIFF. AMT TO PAY", "", "16.80")))
    End Sub

    ' Purchase 2002 carries excise 1 a unit (tests/data/extra/gstexcise.sql): it adds 10 to the input tax base (61.20),
    ' not to the sale's, whose tax stays 76.80.
    <Test>
    Public Sub GstInputOutputExcise()
        Dim rows = Cells(RunEntryOn("gstexcise", "MR_GstInputOutput_g23022019", Year(), Tick()))
        Assert.That(rows, Has.Some.EqualTo(Row("GST12", "500.00", "61.20", "561.20", "505.00")))
        Assert.That(rows, Has.Some.EqualTo(Row("GST12", "640.00", "76.80", "716.80", "646.40")))
    End Sub
End Class
