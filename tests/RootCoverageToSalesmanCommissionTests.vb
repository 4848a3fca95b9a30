<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class RootCoverageToSalesmanCommissionTests
    Private Shared ReadOnly FY1 As Date = #4/1/2024#, FY2 As Date = #3/31/2025#
    Private Shared ReadOnly T As String = vbTab

    Private Shared Function Run(ByVal data As String, ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As List(Of String)
        Dim rows = Cells(RunEntryOn(data, routine, answers))
        Assert.That(Messages, [Is].Empty)
        Return rows
    End Function

    ' The cheque from NEW HEALTH STORES, cleared in the period, shows with its bank side and amount.
    <Test>
    Public Sub ClearDate()
        Dim rows = Run(Nothing, "K_Report_AllClear_Main", Period(FY1, FY2), Tick("NEW HEALTH STORES"))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "MONEY RECEIPT", "2", "20/06/24", "123456", "22/06/24", "STATE BANK", "1400.00", "SBI KOCHI", "20/06/24", "CHEQUE RECEIVED")))
    End Sub

    <TestCase("as_RootCoverageReport_291111_Main")>
    <TestCase("as_RootCoverageReport_291111_Main_g170318")>
    Public Sub RootCoverage(ByVal routine As String)
        Dim rows = Run(Nothing, routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "KOCHI", "2", "2", "3", "1.50", "6180.00", "2060.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "4", "4", "5", "1.25", "9440.00", "1888.00")))
    End Sub

    ' Sale and transfer together: FAR MEDICALS has no HQ; its transfer (blankhq.sql) makes one BLANK row.
    <TestCase("as_RootCoverageReport_291111_Main")>
    <TestCase("as_RootCoverageReport_291111_Main_g170318")>
    Public Sub RootCoverageBlankHq(ByVal routine As String)
        Dim rows = Run("blankhq", routine, Period(FY1, FY2), Tick("SALE", "TOUT"))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "BLANK", "1", "1", "1", "1.00", "200.00", "200.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "5", "5", "6", "1.20", "9640.00", "1606.67")))
    End Sub

    <TestCase("RG_RplInOutRegister_Detail")>
    <TestCase("RG_RplInOutRegister_Detail_g01082018")>
    <TestCase("RG_RplInOutRegister_Detail_g160318")>
    Public Sub RplInOutRegisterDetail(ByVal routine As String)
        Dim rows = Run("replacementcommission", routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "6001", "10/05/2024", "PARACETAMOL 500 TAB", "P1A", "10", "4", "80.00", "BROKEN STRIPS")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "6001", "25/05/2024", "PARACETAMOL 500 TAB", "P1A", "", "3", "60.00", "RETURNED")))
        Assert.That(rows, Has.Some.Contains("Total Balance Qty. : 1"))
        Assert.That(rows, Has.Some.Contains("Total Balance Amt. : 20.00"))
    End Sub

    ' A replacement out numbered with a letter (rplletterno.sql) lists the replacement in against it.
    <Test>
    Public Sub RplInOutRegisterDetailLetterNo()
        Dim rows = Run("rplletterno", "RG_RplInOutRegister_Detail_g160318", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "R6101", "20/05/2024", "PARACETAMOL 500 TAB", "P1A", "", "2", "40.00", "BACK")))
    End Sub

    ' The same, in the sibling detail entries.
    <TestCase("RG_RplInOutRegister_Detail")>
    <TestCase("RG_RplInOutRegister_Detail_g01082018")>
    Public Sub RplInOutRegisterDetailLetterNoSibling(ByVal routine As String)
        Dim rows = Run("rplletterno", routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "R6101", "20/05/2024", "PARACETAMOL 500 TAB", "P1A", "", "2", "40.00", "BACK")))
    End Sub

    ' A replacement out numbered with a letter (rplletterno.sql) lists the replacement in against it in the summary.
    <Test>
    Public Sub RplInOutRegisterSummaryLetterNo()
        Dim rows = Run("rplletterno", "RG_RplInOutRegister_Summary_g01082018", Period(FY1, FY2))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "R6101", "20/05/2024", "PARACETAMOL 500 TAB", "P1A", "", "2", "40.00")))
    End Sub

    <TestCase("RG_RplInOutRegister_Summary")>
    <TestCase("RG_RplInOutRegister_Summary_g01082018")>
    Public Sub RplInOutRegisterSummary(ByVal routine As String)
        Dim rows = Run("replacementcommission", routine, Period(FY1, FY2))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "6001", "10/05/2024", "PARACETAMOL 500 TAB", "P1A", "10", "4", "80.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "", "", "Total : 1", "", "", "3", "60.00")))
        Assert.That(rows, Has.Some.Contains("Balance Amt. : 20.00"))
    End Sub

    <Test>
    Public Sub RplInOutPartyWise()
        Dim rows = Run("replacementcommission", "Sk_RplInOutReport_071009_main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "6001", "10/05/24", "PARACETAMOL 500 TAB", "10.0", "200.00")))
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "6001", "25/05/24", "PARACETAMOL 500 TAB", "3.0", "60.00")))
        Assert.That(rows, Has.Some.StartsWith("TOTAL QTY OUT" & T & "10.0"))
    End Sub

    ' A product with no second pack (rplnopack.sql) adds nothing to the packs returned, not the pack before it.
    <Test>
    Public Sub RplInOutPartyWiseNoPack()
        Dim rows = Run("rplnopack", "Sk_RplInOutReport_071009_main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith("TOTAL QTY IN" & T & "5.0 (30.0)"))
    End Sub

    <Test>
    Public Sub RsOsValDaywise()
        Dim rows = Run(Nothing, "NK_RS_OS_Val_Report_Daywise_MAIN", Period(FY1, FY2), Tick())
        Dim head = rows(0).Split(CChar(T)), days = rows(1).Split(CChar(T))
        Dim city = rows.Single(Function(r) r.StartsWith("1" & T & "CITY MEDICALS" & T & "KOCHI")).Split(CChar(T))
        Dim may6 = Enumerable.Range(0, head.Length).First(Function(c) head(c) = "May" AndAlso days(c) = "6")
        Dim jun18 = Enumerable.Range(0, head.Length).First(Function(c) head(c) = "Jun" AndAlso days(c) = "18")
        Assert.That({city(may6), city(jun18)}, [Is].EqualTo({"2000.00", "2500.00"}))
        ' each month's TOTAL column repeats the month's sum
        Assert.That(city.Count(Function(v) v = "2000.00") + city.Count(Function(v) v = "2500.00"), [Is].EqualTo(4))
    End Sub

    <Test>
    Public Sub RsWiseMonthwiseVolVal()
        Dim rows = Run(Nothing, "nk_RsWiseMnthwisePBbillVolVal_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "1", "CITY MEDICALS", "KOCHI", "50.00", "2500.00", "0.00", "0.00", "0.00", "0.00", "100.00", "2000.00", "0.00", "0.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "", "TOTAL:-", "", "50.00", "2500.00", "15.00", "960.00", "50.00", "1800.00", "140.00", "2800.00", "50.00", "1200.00")))
    End Sub

    ' Sale and transfer together: Ravi's transfer 6201 (saletout) equals his sale line on 1002 and both count,
    ' less the credit note of 5 (180).
    <Test>
    Public Sub RsWiseMonthwiseVolValSaleAndTransfer()
        Dim rows = Run("saletout", "nk_RsWiseMnthwisePBbillVolVal_Main", Period(FY1, FY2), Tick("TRANSFEROUT"))
        Assert.That(rows, Has.Some.Matches("^\d+\tLIFE CARE PHARMACY\tKOCHI\t([^\t]*\t){4}55.00\t1980.00\t"))
    End Sub

    ' The second heading row names each product's VOL and VAL column; the first party comes below it.
    <Test>
    Public Sub RsWiseMonthwiseVolValLabels()
        Dim rows = Run(Nothing, "nk_RsWiseMnthwisePBbillVolVal_Main", Period(FY1, FY2), Tick())
        Assert.That(rows(1), [Is].EqualTo(String.Join(T, "", "", "", "VOL", "VAL", "VOL", "VAL", "VOL", "VAL", "VOL", "VAL", "VOL", "VAL")))
        Assert.That(rows(2), Does.StartWith("1" & T & "CITY MEDICALS" & T))
    End Sub

    ' Each month's dues are summed over the bill's lines of the company (the given SQL joins the lines).
    <Test>
    Public Sub SaleOutstandingCompanyMonth()
        Dim rows = Run(Nothing, "NK_SALEOUTSTANDING_COMPANY_MONTH_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "CITY MEDICALS", "2000", "5000", "7000.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "C Total : ", "3360", "1860", "5220.00")))
    End Sub

    ' A ticked brand groups the parties under it; with none ticked, all brands give one grand total.
    <TestCase("PHARMA", "BRAND TOTAL : 4")>
    <TestCase("", "GRAND TOTAL : 4")>
    Public Sub SaleReportPartyBrandWise(ByVal brand As String, ByVal total As String)
        Dim rows = Run(Nothing, "AS_SaleReport_Party_BrandWise_231111_Main", Period(FY1, FY2), Tick(), Tick(brand))
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "CITY MEDICALS", "KOCHI", "4500.00")))
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, total, "", "9440.00")))
        Assert.That(rows.Contains("PHARMA" & New String(CChar(T), 6)), [Is].EqualTo(brand <> ""))
    End Sub

    ' Other discounts come off the net amount: LIFE CARE PHARMACY's second bill carries 50.
    <Test>
    Public Sub SaleReportPartyBrandWiseOtherDiscount()
        Dim rows = Run("samesum", "AS_SaleReport_Party_BrandWise_231111_Main", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "LIFE CARE PHARMACY", "KOCHI", "3360.00", "0.00", "0.00", "50.00", "3310.00")))
    End Sub

    <Test>
    Public Sub SaleReportCompHqrParty()
        Dim rows = Run(Nothing, "SK_SaleReportCompHqrPartySuMMary_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "SUN AGENCIES", "0.00", "900.00", "960.00", "1860.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL : ", "5300.00", "3180.00", "960.00", "9440.00")))
    End Sub

    ' A line with no discount recorded (nulldischq.sql) gives NEW HEALTH STORES no GAMMA HEALTH amount; the
    ' party's BETA PHARMA amount before it is not added there again.
    <Test>
    Public Sub SaleReportCompHqrPartyNullDiscount()
        Dim rows = Run("nulldischq", "SK_SaleReportCompHqrPartySuMMary_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "NEW HEALTH STORES", "800.00", "600.00", "0.00", "1400.00")))
    End Sub

    <TestCase("as_SaleReportHqtr_ProductGroupWise_191111_Main")>
    <TestCase("as_SaleReportHqtr_ProductGroupWise_191111_Main_g170318")>
    Public Sub SaleReportHqtrProductGroup(ByVal routine As String)
        Dim rows = Run(Nothing, routine, Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "LIFE CARE PHARMACY", "KOCHI", "", "", "", "1080.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "2500.00", "0.00", "0.00", "2940.00", "0.00", "0.00", "4000.00", "0.00", "0.00", "9440.00", "0.00", "0.00")))
    End Sub

    <Test>
    Public Sub SaleReportInMonthBasis()
        Dim rows = Run(Nothing, "as_SaleReportInMonthBasis_301111_Main", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "May 2024", "195", "21.00", "2.25", "5080.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "TOTAL: 2", "317", "36.70", "3.95", "9440.00")))
    End Sub

    <Test>
    Public Sub SalesmanHqtrCompanySummary()
        Dim rows = Run(Nothing, "as_SalesmanHqtrCompanySummary_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "05/06/24", "MADURAI", "0.00", "900.00", "960.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL", "", "5300.00", "3180.00", "960.00")))
    End Sub

    ' Two salesmen of one name selling to one HQ on one day: both bills count.
    <Test>
    Public Sub SalesmanHqtrCompanySummarySameName()
        Dim rows = Run("samesmname", "as_SalesmanHqtrCompanySummary_Main", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "05/06/24", "MADURAI", "0.00", "900.00", "1280.00")))
    End Sub

    <Test>
    Public Sub SalesmanLedger()
        Dim rows = Run(Nothing, "NK_SALESMANLEDGER_MAIN", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "10/06/24", "CASH", "MRT-1", "1000.00", "0.00", "2680.00", "CASH RECEIVED")))
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "", "TOTAL : ", "", "1000.00", "6360.00", "5360.00")))
    End Sub

    <Test>
    Public Sub SalesmanLevelPartySale()
        Dim rows = Run("replacementcommission", "Sk_SalesmanLevelPartySale_280510_main", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "CITY MEDICALS", "4500.00", "0.00", "0.00", "4500.00", "0.00", "2", "2")))
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "GRAND TOTAL : ", "9440.00")))
    End Sub

    ' Two identical lines of one bill (dupline.sql: 2 x 200 on bill 35001) both count.
    <Test>
    Public Sub SalesmanLevelPartySaleIdenticalLines()
        Dim rows = Run("dupline", "Sk_SalesmanLevelPartySale_280510_main", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.StartsWith(String.Join(T, "GRAND TOTAL : ", "9840.00")))
    End Sub

    <TestCase("Sk_SalesmanLevelProdSale_280510_Main")>
    <TestCase("Sk_SalesmanLevelProdSale_280510_Main_g210318")>
    Public Sub SalesmanLevelProdSale(ByVal routine As String)
        Dim rows = Run("replacementcommission", routine, Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "PARACETAMOL 500 TAB", "25.00", "100+5", "2000.00", "0.00", "0.00", "2000.00", "0.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "", "", "9440.00", "0.00", "0.00", "9440.00", "0.00")))
    End Sub

    ' Bill 35001 (dupline.sql) holds the same line twice: both lines count, 9440 + 2 x 200.
    <TestCase("Sk_SalesmanLevelProdSale_280510_Main")>
    <TestCase("Sk_SalesmanLevelProdSale_280510_Main_g210318")>
    Public Sub SalesmanLevelProdSaleSameLineTwice(ByVal routine As String)
        Dim rows = Run("dupline", routine, Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "", "", "9840.00", "0.00", "0.00", "9840.00", "0.00")))
    End Sub

    ' The salesman commission (5% on ALPHA LABS, tests/data/extra/replacementcommission.sql) by product, for the whole level.
    <TestCase("SK_SalesCoMMissionPartyWise_Main_g160318")>
    <TestCase("SK_SalesCoMMissionPartyWise_Main_Original12102020")>
    Public Sub SalesCommissionProductWise(ByVal routine As String)
        Dim rows = Run("replacementcommission", routine, Period(FY1, FY2), Tick(), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "AMOXYCILLIN 250 CAP", "ALPHA LABS", "50.00", "2500.00", "5.00", "125.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "", "140.00", "4300.00", "", "215.00")))
    End Sub

    ' Party commission on sale and transfer together still takes the account-group rules (5% on ALPHA LABS).
    <Test>
    Public Sub SalesCommissionProductWiseSaleAndTransferGroupRule()
        Dim rows = Run("replacementcommission", "SK_SalesCoMMissionPartyWise_Main_g160318", Period(FY1, FY2), Pick("SALE", "TRANSFEROUT", "PARTY COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL ", "", "140.00", "4300.00", "", "215.00")))
    End Sub

    ' Salesman taken from the bill lines (toutlinecomm.sql): the transfer to CITY MEDICALS shows with its commission.
    <Test>
    Public Sub SalesCommissionProductWiseTransferLineSalesman()
        Dim rows = Run("toutlinecomm", "SK_SalesCoMMissionPartyWise_Main_g160318", Period(FY1, FY2), Pick("TRANSFEROUT", "PARTY COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "PARACETAMOL 500 TAB", "ALPHA LABS", "50.00", "1000.00", "5.00", "50.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL ", "", "50.00", "1000.00", "", "50.00")))
    End Sub

    ' The same with the pre-12-10-2020 worker (NK_SalesCoMMissionPartyWise_Original12102020).
    <Test>
    Public Sub SalesCommissionProductWiseTransferLineSalesmanOriginal()
        Dim rows = Run("toutlinecomm", "SK_SalesCoMMissionPartyWise_Main_Original12102020", Period(FY1, FY2), Pick("TRANSFEROUT", "PARTY COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "PARACETAMOL 500 TAB", "ALPHA LABS", "50.00", "1000.00", "5.00", "50.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL : ", "", "50.00", "1000.00", "", "50.00")))
    End Sub

    ' Started with the arguments its sibling asks for (Args_NK_SalesCoMMissionPartyWise_201114).
    <Test>
    Public Sub SalesCommissionPartyWise201114()
        Dim rows = Run("replacementcommission", "NK_SalesCoMMissionPartyWise_201114", Period(FY1, FY2), Tick("PARTY COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "NEW HEALTH STORES", "", "", "", "", "")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL ", "", "140.00", "4300.00", "", "215.00")))
    End Sub

    ' Transfers with the salesman taken from the bill lines (toutlinecomm.sql): RAVI KUMAR's transfer earns its 5%.
    <Test>
    Public Sub SalesCommissionPartyWise201114TransferByLine()
        Dim rows = Run("toutlinecomm", "NK_SalesCoMMissionPartyWise_201114", Period(FY1, FY2), Pick("TRANSFEROUT", "SALESMAN COMMISSION"), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "PARACETAMOL 500 TAB", "ALPHA LABS", "50.00", "1000.00", "5.00", "50.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL ", "", "50.00", "1000.00", "", "50.00")))
    End Sub

    ' A group rate (SYRUPS 3%) beside the default rate (1%) (groupdefaultcommission.sql): a syrup sale counts once, at 3%.
    <Test>
    Public Sub SalesCommissionPartyWise201114GroupRate()
        Dim rows = Run("groupdefaultcommission", "NK_SalesCoMMissionPartyWise_201114", Period(FY1, FY2), Pick("SALE", "SALESMAN COMMISSION"), Tick(), Tick())
        Assert.That(rows.Where(Function(r) r.StartsWith("COUGH SYRUP 100ML")), Has.All.Contains(T & "3.00" & T))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "G TOTAL ", "", "260.00", "8440.00", "", "186.20")))
    End Sub

    <Test>
    Public Sub SalesmanBillWiseCommission()
        Dim rows = Run("replacementcommission", "SK_SalesmanBillWiseComReport_050408_MAIN_Original_06102020", Period(FY1, FY2), Tick(), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "SALE-1001", "06/05/24", "2000.00", "1000.00", "2000.00", "100.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL : ", "", "5900.00", "2400.00", "5300.00", "265.00")))
    End Sub

    ' Sale and transfer with the salesman taken from the bill lines (toutlinecomm.sql): the transfer bill counts too.
    <Test>
    Public Sub SalesmanBillWiseCommissionSaleAndTransferLineSalesman()
        Dim rows = Run("toutlinecomm", "SK_SalesmanBillWiseComReport_050408_MAIN_Original_06102020", Period(FY1, FY2), Tick("TRANSFEROUT"), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "TOUT-6101", "12/05/24", "1000.00", "", "1000.00", "50.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL : ", "", "6900.00", "2400.00", "6300.00", "315.00")))
    End Sub

    ' Started with the arguments its sibling asks for (Args_SK_SalesmanBillWiseComReport_050408PARTY_Original10102020).
    <Test>
    Public Sub SalesmanCommissionPartyWise()
        Dim rows = Run("replacementcommission", "SK_SalesmanBillWiseComReport_050408PARTY_Original10102020", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "SALE-1003", "20/05/24", "NEW HEALTH STORES", "1400.00", "1400.00", "5.00", "800.00", "40.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL : ", "", "", "5900.00", "2400.00", "", "5300.00", "265.00")))
    End Sub

    ' Sale and transfer: the transfer bill shows with its party, and each bill's gross counts once however many
    ' products it holds (1001 has two ALPHA LABS lines).
    <Test>
    Public Sub SalesmanCommissionPartyWiseSaleAndTransfer()
        Dim rows = Run("toutcomm", "SK_SalesmanBillWiseComReport_050408PARTY_Original10102020", Period(FY1, FY2), Tick("TRANSFEROUT"))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "TOUT-6101", "12/05/24", "CITY MEDICALS", "1000.00", "", "5.00", "1000.00", "50.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "SALE-1001", "06/05/24", "CITY MEDICALS", "2000.00", "1000.00", "5.00", "2000.00", "100.00")))
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "GRAND TOTAL : ", "", "", "6900.00", "2400.00", "", "6300.00", "315.00")))
    End Sub

    ' A TABLETS group rule (2%) beside the default rule (1%): TABLETS lines take the group rate alone.
    <Test>
    Public Sub SalesmanCommissionPartyWiseGroupRule()
        Dim rows = Run("defaultandgroupcommission", "SK_SalesmanBillWiseComReport_050408PARTY_Original10102020", Period(FY1, FY2), Tick())
        Assert.That(rows, Has.Some.EqualTo(String.Join(T, "SALE-1001", "06/05/24", "CITY MEDICALS", "2000.00", "1000.00", "1.00", "1000.00", "10.00")))
        Assert.That(rows, Has.Some.EndsWith(String.Join(T, "", "9440.00", "134.40")))
    End Sub

    ' A cancelled selection in an Args_ function leaves the report unrun.
    <Test>
    Public Sub SalesmanCommissionPartyWiseCancelled()
        Dim report = RunEntryOn("replacementcommission", "SK_SalesmanBillWiseComReport_050408PARTY_Original10102020", Period(FY1, FY2), Cancel())
        Assert.That(Cells(report), Has.None.Contains("SALE-"))
    End Sub

    ' Branches these reports rest on.

    ' Cancelling the selection after the period ends the entry with its grid still cleared.
    <Test>
    Public Sub ClearDateSelectionCancelled()
        Dim report = RunEntry("K_Report_AllClear_Main", Period(FY1, FY2), Cancel())
        Assert.That(report.MSHFlexGrid1.Rows, [Is].EqualTo(0))
    End Sub

    ' A standard entry with no selection of its own stops at a cancelled period.
    <Test>
    Public Sub RplInOutSummaryPeriodCancelled()
        Dim report = RunEntryOn("replacementcommission", "RG_RplInOutRegister_Summary", Cancel())
        Assert.That(report.MSHFlexGrid1.Rows, [Is].EqualTo(0))
    End Sub

    ' Only the ticked party is reported: LIFE CARE PHARMACY has no replacements, so only zero totals show,
    ' and the run is written to the user log under the report's title.
    <Test>
    Public Sub RplInOutDetailOneParty()
        Dim rows = Run("replacementcommission", "RG_RplInOutRegister_Detail", Period(FY1, FY2), Tick("LIFE CARE PHARMACY"))
        Assert.That(rows, Has.None.Contains("CITY MEDICALS"))
        Assert.That(rows, Has.Some.Contains("Total Balance Qty. : 0"))
        Dim cn As New ADODB.Connection
        cn.Open(Module1.ADOStrcnn)
        Dim rs As New ADODB.Recordset
        rs.Open("select details from userlog", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Assert.That(rs.RecordCount, [Is].EqualTo(1))
        Assert.That(CStr(rs.Fields("details").Value), Does.StartWith("Rpl In Out Register Detail From 01/04/2024"))
        cn.Close()
    End Sub
End Class
