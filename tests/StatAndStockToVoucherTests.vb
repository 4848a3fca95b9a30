<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class StatAndStockToVoucherTests
    ' Record statistics: entries of each kind in the period, with the last date; IN (SELECT ...) inside a union.
    <Test>
    Public Sub StatReportDatewise()
        Dim rows = Cells(RunEntry("SK_StatReportDatewise_main", Period(#5/1/2024#, #6/30/2024#)))
        Assert.That(rows, Has.Some.EqualTo("SALE" & vbTab & "5" & vbTab & "18/06/24" & vbTab & "5"))
        Assert.That(rows, Has.Some.EqualTo("MONEY" & vbTab & "2" & vbTab & "20/06/24" & vbTab & "2"))
        Assert.That(rows, Has.Some.EqualTo("CREDIT" & vbTab & "1" & vbTab & "12/06/24" & vbTab & "1"))
    End Sub

    ' Cheque detail: the seeded cheque receipt with its bank and clearing date.
    <Test>
    Public Sub VoucherReportCheque()
        Dim rows = Cells(RunEntry("SK_VoucherReportCheque_MAIN", Period(#5/1/2024#, #6/30/2024#), Tick("ALL", "MDATE")))
        Assert.That(rows, Has.Some.StartsWith("RECEIPT-2" & vbTab & "20/06/24" & vbTab & "123456" & vbTab & "20/06/24" & vbTab & "0.00" & vbTab & "1400.00" & vbTab & "NEW HEALTH STORES"))
    End Sub
    ' Salesman-wise net sale: RAVI KUMAR's products in May-June with the credit note's return on the syrup.
    <Test>
    Public Sub SmHqtrPartyWiseProfitAnalysis()
        Dim rows = Cells(RunEntry("AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main", Period(#5/1/2024#, #6/30/2024#), Tick("SALESMAN", "SALE"), Tick("RAVI KUMAR")))
        Assert.That(rows, Has.Some.StartsWith("AMOXYCILLIN 250 CAP" & vbTab & "50" & vbTab & "2" & vbTab & "60.00" & vbTab & "2500.00"))
        Assert.That(rows, Has.Some.StartsWith("COUGH SYRUP 100ML" & vbTab & "30" & vbTab & "0" & vbTab & "45.00" & vbTab & "1080.00"))
        Assert.That(rows, Has.Some.StartsWith("Total: 4" & vbTab & "205" & vbTab & "7" & vbTab & "" & vbTab & "6180.00"))
    End Sub

    ' Salesman-wise net sale in July (smprofitloss.sql): RAVI KUMAR's profit of 50 and loss of 40 give 10 on the
    ' whole 450 sold; SUNIL DAS's free goods give no discount percentage.
    <Test>
    Public Sub SmHqtrPartyWiseProfitAnalysisLossAndFree()
        Dim rows = Cells(RunEntryOn("smprofitloss", "AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main", Period(#7/1/2024#, #7/31/2024#), Tick("SALESMAN", "SALE"), Tick("RAVI KUMAR", "SUNIL DAS")))
        ' One total row a salesman: RAVI KUMAR's, then SUNIL DAS's.
        Dim totals = rows.FindAll(Function(r) r.StartsWith("Total: 2" & vbTab)).Select(Function(r) Split(r, vbTab)).ToList()
        Assert.That(totals, Has.Count.EqualTo(2))
        Assert.That(totals(0)(14) & vbTab & totals(0)(15), [Is].EqualTo("10.00" & vbTab & "2.22"))
        Assert.That(totals(1)(6) & vbTab & totals(1)(8), [Is].EqualTo(vbTab))
    End Sub

    ' Multi-year state collection (the current year): KERALA's receipts month by month.
    <Test>
    Public Sub StateCollMonthlyMYear()
        Dim rows = Cells(RunEntry("SK_StateCollMonthlyMYear_090210", Period(#5/1/2024#, #6/30/2024#), Tick("KERALA")))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & vbTab & "0.00" & vbTab & "1000.00" & vbTab & "1000.00"))
        Assert.That(rows, Has.Some.EqualTo("G TOTAL : " & vbTab & "0.00" & vbTab & "1000.00" & vbTab & "1000.00"))
        Assert.That(rows, Has.None.Contains("NEW HEALTH STORES"))
    End Sub

    ' Group summary of godown MAIN: the purchase rate the list ticks first values the tablets.
    <Test>
    Public Sub StockRecGodownGroup()
        Dim rows = Cells(RunEntry("StockRecGodownGroup_Main", Period(#5/1/2024#, #6/30/2024#), Tick("MAIN"), Tick("TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 1" & vbTab & "PARACETAMOL 500 TAB" & vbTab & "10X10" & vbTab & "100" & vbTab & "1500.00" & vbTab & "200" & vbTab & "3000.00" & vbTab & "145" & vbTab & "2800.00" & vbTab & "155" & vbTab & "2325.00"))
        Assert.That(rows, Has.Some.StartsWith("" & vbTab & "TOTAL : 2" & vbTab & "" & vbTab & "" & vbTab & "3300.00" & vbTab & "" & vbTab & "4800.00" & vbTab & "" & vbTab & "4000.00" & vbTab & "" & vbTab & "5025.00"))
    End Sub

    ' The 2018 summary has no rate ticked first: Sale Rate values the opening and closing stock.
    <Test>
    Public Sub StockRecGodownGroupG170318()
        Dim rows = Cells(RunEntry("StockRecGodownGroup_Main_g170318", Period(#5/1/2024#, #6/30/2024#), Tick("MAIN"), Tick("Sale Rate", "TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 1" & vbTab & "PARACETAMOL 500 TAB" & vbTab & "10X10" & vbTab & "100" & vbTab & "2000.00" & vbTab & "200" & vbTab & "3000.00" & vbTab & "145" & vbTab & "2800.00" & vbTab & "155" & vbTab & "3100.00"))
        Assert.That(rows, Has.Some.StartsWith("" & vbTab & "Total-2" & vbTab & "" & vbTab & "" & vbTab & "4400.00" & vbTab & "" & vbTab & "4800.00" & vbTab & "" & vbTab & "4000.00" & vbTab & "" & vbTab & "6700.00"))
    End Sub

    ' A July purchase with no free quantity entered (Null, nullfreepurchase.sql) still counts as received and in the closing.
    <Test>
    Public Sub StockRecGodownGroupNullFree()
        Dim rows = Cells(RunEntryOn("nullfreepurchase", "StockRecGodownGroup_Main", Period(#7/1/2024#, #7/31/2024#), Tick("MAIN"), Tick("TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10X15" & vbTab & "150" & vbTab & "2700.00" & vbTab & "50" & vbTab & "900.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "200" & vbTab & "3600.00"))
    End Sub

    ' The same purchase in August's opening stock: VITAMIN C TAB opens at July's closing of 200.
    <Test>
    Public Sub StockRecGodownGroupNullFreeOpening()
        Dim rows = Cells(RunEntryOn("nullfreepurchase", "StockRecGodownGroup_Main", Period(#8/1/2024#, #8/31/2024#), Tick("MAIN"), Tick("TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10X15" & vbTab & "200" & vbTab & "3600.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "200" & vbTab & "3600.00"))
    End Sub

    ' The same in the 2018 summary.
    <Test>
    Public Sub StockRecGodownGroupG170318NullFree()
        Dim rows = Cells(RunEntryOn("nullfreepurchase", "StockRecGodownGroup_Main_g170318", Period(#7/1/2024#, #7/31/2024#), Tick("MAIN"), Tick("Sale Rate", "TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10X15" & vbTab & "150" & vbTab & "3600.00" & vbTab & "50" & vbTab & "900.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "200" & vbTab & "4800.00"))
    End Sub

    ' The same purchase in August's opening stock of the 2018 summary.
    <Test>
    Public Sub StockRecGodownGroupG170318NullFreeOpening()
        Dim rows = Cells(RunEntryOn("nullfreepurchase", "StockRecGodownGroup_Main_g170318", Period(#8/1/2024#, #8/31/2024#), Tick("MAIN"), Tick("Sale Rate", "TABLETS")))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10X15" & vbTab & "200" & vbTab & "4800.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "200" & vbTab & "4800.00"))
    End Sub

    ' Breakage and expiry taken back on credit note 8001, per product of BETA PHARMA.
    <Test>
    Public Sub StockReconciliationAllBreakageComp()
        Dim rows = Cells(RunEntryOn("breakagevehicletarget", "StockReconciliationAllBreakageComp_main", Period(#5/1/2024#, #6/30/2024#), Tick("BETA PHARMA")))
        Assert.That(rows, Has.Some.StartsWith(" 3" & vbTab & "COUGH SYRUP 100ML" & vbTab & "1 X 100" & vbTab & "0" & vbTab & "0.00" & vbTab & "4" & vbTab & "0" & vbTab & "144.00"))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10 X 15" & vbTab & "0" & vbTab & "0.00" & vbTab & "0" & vbTab & "3" & vbTab & "72.00"))
        Assert.That(rows, Has.Some.StartsWith("" & vbTab & "GRAND-2" & vbTab & "" & vbTab & "0.0" & vbTab & "0.00" & vbTab & "4.0" & vbTab & "3.0" & vbTab & "216.00"))
    End Sub

    ' Breakage comparison of BETA PHARMA when the period also holds another maker's lower product: the period
    ' figures still reach COUGH SYRUP, and the opening counts the free quantity of the earlier breakage.
    <Test>
    Public Sub StockReconciliationAllBreakageCompOtherMaker()
        Dim rows = Cells(RunEntryOn("brkcomp", "StockReconciliationAllBreakageComp_main", Period(#5/1/2024#, #6/30/2024#), Tick("BETA PHARMA")))
        Assert.That(rows, Has.Some.StartsWith(" 3" & vbTab & "COUGH SYRUP 100ML" & vbTab & "1 X 100" & vbTab & "0" & vbTab & "0.00" & vbTab & "6" & vbTab & "0" & vbTab & "216.00"))
        Assert.That(rows, Has.Some.StartsWith(" 4" & vbTab & "VITAMIN C TAB" & vbTab & "10 X 15" & vbTab & "3" & vbTab & "48.00"))
    End Sub

    ' One totals row for the godown: in come the purchases (550), credit note 1 (5, 180), the bill return
    ' (2, 128) and packing return 2801 (4, 80); the run is logged.
    <Test>
    Public Sub StockReconciliationAllSummaryGS()
        Dim report = RunEntryOn("packreturn", "StockReconciliationAllSummaryGS_Main", Period(#5/1/2024#, #6/30/2024#), Tick("MAIN"))
        Assert.That(report.Label3.Text, Does.Contain("Godown : MAIN From : 01/05/24 To 30/06/24"))
        Assert.That(Cells(report), Has.Some.StartsWith("500" & vbTab & "15100.00" & vbTab & "561" & vbTab & "388.00" & vbTab & "317" & vbTab & "9440.00" & vbTab & "744" & vbTab))
        Dim rs As New ADODB.Recordset
        rs.Open("select details from userlog", ADOStrcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
        Assert.That(CStr(rs.Fields("details").Value), Does.Contain("Godown : MAIN"))
    End Sub

    ' Day-wise stock register: purchases, sales and the credit note on their own days (the Filter's
    ' dd/MM/yy dates read day first).
    <Test>
    Public Sub StockRegister()
        Dim rows = Cells(RunEntry("MR_STOCKRegister_Main", Period(#5/1/2024#, #6/30/2024#), Tick(), Tick()))
        Dim para As Integer = rows.IndexOf("PARACETAMOL 500 TAB" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "")
        Assert.That(rows.GetRange(para + 1, 5), [Is].EqualTo(New String() {"02/05/24" & vbTab & "100.00" & vbTab & "200.00" & vbTab & "0.00" & vbTab & "300.00" & vbTab & "0.00" & vbTab & "300.00", "06/05/24" & vbTab & "300.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "300.00" & vbTab & "50.00" & vbTab & "250.00", "20/05/24" & vbTab & "250.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "250.00" & vbTab & "40.00" & vbTab & "210.00", "18/06/24" & vbTab & "210.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "210.00" & vbTab & "50.00" & vbTab & "160.00", "30/06/24" & vbTab & "160.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "160.00" & vbTab & "0.00" & vbTab & "160.00"}))
        Assert.That(rows, Has.Some.EqualTo("12/06/24" & vbTab & "195.00" & vbTab & "0.00" & vbTab & "5.00" & vbTab & "200.00" & vbTab & "0.00" & vbTab & "200.00"))
    End Sub

    ' Company-wise ALL SOPC of the current file: opening, sales, closing and collections per maker.
    <Test>
    Public Sub StockReportDetail()
        Dim rows = Cells(RunEntryOn("breakagevehicletarget", "MR_StockReportDetail_Main", Period(#5/1/2024#, #6/30/2024#), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("TOTAL SALES" & vbTab & "10800.00"))
        Assert.That(rows, Has.Some.StartsWith("ALPHA LABS" & vbTab & "200.0" & vbTab & "5500.00" & vbTab & "36.42" & vbTab & "300.0" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "217.0" & vbTab & "5700.00"))
        Assert.That(rows, Has.Some.StartsWith("GAMMA HEALTH" & vbTab & "100.0" & vbTab & "5000.00" & vbTab & "33.11" & vbTab & "0.0" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "15.0" & vbTab & "960.00"))
    End Sub

    ' The older ALL SOPC (through Args_, which gives the open file's folder) lists the current company's
    ' sales and each maker's opening stock, purchases and sales.
    <Test>
    Public Sub StockReportDetailOriginal()
        Dim rows = Cells(RunEntryOn("breakagevehicletarget", "MR_StockReportDetail_Main_Original", Period(#5/1/2024#, #6/30/2024#), Tick(), Tick()))
        Assert.That(rows, Has.Some.StartsWith("EVNEVEX TEST DISTRIBUTORS"))
        Assert.That(rows, Has.Some.StartsWith("TOTAL SALES" & vbTab & "10800.00"))
        Assert.That(rows, Has.Some.StartsWith("ALPHA LABS" & vbTab & "200.0" & vbTab & "5500.00" & vbTab & "36.42" & vbTab & "300.0" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "217.0" & vbTab & "5700.00"))
        Assert.That(rows, Has.Some.StartsWith("GAMMA HEALTH" & vbTab & "100.0" & vbTab & "5000.00"))
    End Sub

    ' Salesman targets: one row a target month of the ticked salesman, with his name, the target lines' quantity and
    ' the target amount; SUNIL DAS's June target, not ticked, stays out.
    <Test>
    Public Sub TargetSalesWise()
        Dim rows = Cells(RunEntryOn("breakagevehicletarget", "TargetSalesWiseMain", Period(#5/1/2024#, #6/30/2024#), Tick("RAVI KUMAR")))
        Assert.That(rows, Has.Some.StartsWith("01/05/24" & vbTab & "RAVI KUMAR" & vbTab & "200" & vbTab & "5000.00"))
        Assert.That(rows, Has.Some.StartsWith("01/06/24" & vbTab & "RAVI KUMAR" & vbTab & "150" & vbTab & "6000.00"))
        Assert.That(rows, Has.Some.Contains("TOTAL : " & vbTab & vbTab & "11000.00"))
        Assert.That(rows, Has.None.Contains("SUNIL DAS"))
    End Sub

    ' Top parties of ALPHA LABS (company-wise, sale bills) by net sale.
    <Test>
    Public Sub TopCustomerReport()
        Dim rows = Cells(RunEntry("as_TopCustomerReport_031211_Main_Original", Period(#5/1/2024#, #6/30/2024#), Tick(), Tick("ALPHA LABS")))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & vbTab & "KOCHI" & vbTab & "4500.00"))
        Assert.That(rows, Has.Some.EqualTo("NEW HEALTH STORES" & vbTab & "MADURAI" & vbTab & "800.00"))
        Assert.That(rows, Has.Some.EqualTo("TOTAL : 2" & vbTab & "" & vbTab & "5300.00"))
    End Sub

    ' Not grouped, top 1 asked: only the party with the largest net sale.
    <Test>
    Public Sub TopCustomerReportTopOne()
        Dim rows = Cells(RunEntry("as_TopCustomerReport_031211_Main_Original", Period(#5/1/2024#, #6/30/2024#),
                                  Sub(f As Form)
                                      DirectCast(f, SK_FrmCuspartyForm).Text1.Text = "1"
                                      Tick()(f)
                                  End Sub, Tick()))
        Assert.That(rows, Has.Some.EqualTo("CITY MEDICALS" & vbTab & "KOCHI" & vbTab & "4500.00"))
        Assert.That(rows, Has.None.StartsWith("NEW HEALTH STORES"))
    End Sub

    ' HQ trial balance of KOCHI: each party's debits and credits in the period.
    <Test>
    Public Sub TrailBalanceHqtr()
        Dim rows = Cells(RunEntry("TrailBalanceHqtr", Period(#5/1/2024#, #6/30/2024#), Tick("KOCHI")))
        Assert.That(rows, Has.Some.StartsWith("301" & vbTab & "CITY MEDICALS" & vbTab & "MG ROAD" & vbTab & "KOCHI" & vbTab & " 0 Cr." & vbTab & "4500.00" & vbTab & "1000.00" & vbTab & "3500.00 Dr."))
        Assert.That(rows, Has.Some.StartsWith("" & vbTab & "GRAND TOTAL : " & vbTab & "" & vbTab & "" & vbTab & "0.00 Cr." & vbTab & "8580.00" & vbTab & "8180.00" & vbTab & "400.00 Dr."))
        Assert.That(rows, Has.None.Contains("HQtr : MADURAI"))
    End Sub

    ' Parties without an ALPHA LABS sale in June, by HQ; the 2019 entry asks the same and shows the same.
    <Test>
    Public Sub UnTransactedParty()
        For Each routine As String In {"NK_UN_TRANSACTED_PARTY_MAIN", "NK_UN_TRANSACTED_PARTY_g10052019"}
            Dim rows = Cells(RunEntry(routine, Period(#6/1/2024#, #6/30/2024#), Tick("ALPHA LABS")))
            Assert.That(rows, Has.Some.StartsWith("LIFE CARE PHARMACY" & vbTab & "MARINE DRIVE" & vbTab & "KOCHI" & vbTab & "0484-200302"), routine)
            Assert.That(rows, Has.Some.StartsWith("SUN AGENCIES" & vbTab & "WEST MASI STREET" & vbTab & "MADURAI" & vbTab & "0452-200304"), routine)
            Assert.That(rows, Has.None.StartsWith("CITY MEDICALS"), routine)
        Next
    End Sub

    ' Untransacted parties of two makers in one HQ: each maker's list opens with the HQ heading.
    <Test>
    Public Sub UnTransactedPartyTwoMakersOneHq()
        Dim rows = Cells(RunEntry("NK_UN_TRANSACTED_PARTY_MAIN", Period(#5/1/2024#, #5/31/2024#), Tick("ALPHA LABS", "BETA PHARMA", "MADURAI")))
        Assert.That(rows.FindAll(Function(r) r.StartsWith("MADURAI" & vbTab)).Count, [Is].EqualTo(2))
        Assert.That(rows.FindAll(Function(r) r.StartsWith("SUN AGENCIES" & vbTab)).Count, [Is].EqualTo(2))
    End Sub

    ' Sale and transfer together: a party is untransacted only with neither a BETA PHARMA sale (SUN AGENCIES has
    ' one in June) nor a BETA PHARMA transfer (LIFE CARE PHARMACY has one, hqrparty).
    <Test>
    Public Sub UnTransactedPartySaleAndTransfer()
        Dim rows = Cells(RunEntryOn("hqrparty", "NK_UN_TRANSACTED_PARTY_g10052019", Period(#6/1/2024#, #6/30/2024#), Tick("TRANSFEROUT", "BETA PHARMA")))
        Assert.That(rows, Has.Some.StartsWith("CITY MEDICALS" & vbTab & "MG ROAD" & vbTab & "KOCHI" & vbTab & "0484-200301"))
        Assert.That(rows, Has.Some.StartsWith("NEW HEALTH STORES" & vbTab & "TOWN HALL ROAD" & vbTab & "MADURAI" & vbTab & "0452-200303"))
        Assert.That(rows, Has.None.StartsWith("LIFE CARE PHARMACY"))
        Assert.That(rows, Has.None.StartsWith("SUN AGENCIES"))
    End Sub

    ' Without a GST tax account the tax list is empty and no report is made.
    <Test>
    Public Sub VatWiseProductInputCreditNoTaxAccount()
        Dim report = RunEntry("RG_VatWise_ProductInputCredit", Period(#5/1/2024#, #6/30/2024#), Tick())
        Assert.That(report.Label3.Text, [Is].Empty)
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' Vehicle summary (both entries): June's bills by transport.
    <Test>
    Public Sub VehicleSummary()
        For Each routine As String In {"MR_vehiclesummary", "MR_vehiclesummary_g18102019"}
            Dim rows = Cells(RunEntryOn("breakagevehicletarget", routine, Period(#6/1/2024#, #6/30/2024#), Tick()))
            Assert.That(rows, Has.Some.EqualTo("KL-07-AB-1234" & vbTab & "1000.00" & vbTab & "2"), routine)
            Assert.That(rows, Has.Some.EqualTo("TN-59-CD-5678" & vbTab & "360.00" & vbTab & "1"), routine)
            Assert.That(rows, Has.Some.EqualTo("TOTAL : 2" & vbTab & "1360.00" & vbTab & "3"), routine)
        Next
    End Sub

    ' Vehicle summary (both entries) with a transport named O'BRIEN ROADWAYS ticked.
    <Test>
    Public Sub VehicleSummaryApostrophe()
        For Each routine As String In {"MR_vehiclesummary", "MR_vehiclesummary_g18102019"}
            Dim rows = Cells(RunEntryOn("transportquote", routine, Period(#6/1/2024#, #6/30/2024#), Tick("O'BRIEN ROADWAYS")))
            Assert.That(rows, Has.Some.EqualTo("O'BRIEN ROADWAYS" & vbTab & "500.00" & vbTab & "1"), routine)
        Next
    End Sub

    ' Multi-type voucher register (both entries): the journal's credit line.
    <Test>
    Public Sub VoucherTypeMnodetail()
        For Each routine As String In {"SK_VoucherTypeMnodetail_Main", "SK_VoucherTypeMnodetail_Main_g31072019"}
            Dim rows = Cells(RunEntryOn("breakagevehicletarget", routine, Period(#6/1/2024#, #6/30/2024#), Tick()))
            Assert.That(rows, Has.Some.StartsWith("JOURNAL"), routine)
            Assert.That(rows, Has.Some.EqualTo("J8001" & vbTab & "25/06/24" & vbTab & "CITY MEDICALS" & vbTab & "150.00" & vbTab & "0.00" & vbTab & "DISCOUNT ALLOWED"), routine)
        Next
    End Sub

    ' A voucher type named with an apostrophe (vchapostrophe.sql) lists its journal's credit line.
    <Test>
    Public Sub VoucherTypeMnodetailApostrophe()
        Dim rows = Cells(RunEntryOn("vchapostrophe", "SK_VoucherTypeMnodetail_Main_g31072019", Period(#6/1/2024#, #6/30/2024#), Tick()))
        Assert.That(rows, Has.Some.EqualTo("PJ6101" & vbTab & "20/06/24" & vbTab & "CITY MEDICALS" & vbTab & "120.00" & vbTab & "0.00" & vbTab & "RATE DIFFERENCE"))
    End Sub

    ' The same in the first multi-type voucher entry.
    <Test>
    Public Sub VoucherTypeMnodetailMainApostrophe()
        Dim rows = Cells(RunEntryOn("vchapostrophe", "SK_VoucherTypeMnodetail_Main", Period(#6/1/2024#, #6/30/2024#), Tick()))
        Assert.That(rows, Has.Some.EqualTo("PJ6101" & vbTab & "20/06/24" & vbTab & "CITY MEDICALS" & vbTab & "120.00" & vbTab & "0.00" & vbTab & "RATE DIFFERENCE"))
    End Sub

    ' Multi vouchers (multivch.sql): a type missing from vchtype is left out, and the grand total follows a last type of one row.
    <Test>
    Public Sub VoucherTypeMnodetailGrandTotal()
        For Each routine As String In {"SK_VoucherTypeMnodetail_Main", "SK_VoucherTypeMnodetail_Main_g31072019"}
            Dim rows = Cells(RunEntryOn("multivch", routine, Period(#6/1/2024#, #6/30/2024#), Tick()))
            Assert.That(rows, Has.None.StartsWith("MISC"), routine)
            Assert.That(rows, Has.Some.Match("^G(RAND)? TOTAL : \t\t\t800\.00\t0\.00"), routine)
        Next
    End Sub

    ' The multi voucher's cheque shows the bank it was deposited in.
    <Test>
    Public Sub VoucherReportChequeMultiBank()
        Dim rows = Cells(RunEntryOn("multivch", "SK_VoucherReportCheque_MAIN", Period(#6/1/2024#, #6/30/2024#), Tick("ALL", "MDATE")))
        Assert.That(rows, Has.Some.Match("^MJ9\t26/06/24\t654321\t.*\tCITY MEDICALS\t\t\tSTATE BANK\t"))
    End Sub

    ' No group ticked: the code's own message, and no report.
    <Test>
    Public Sub StockRecGodownGroupNoGroup()
        Dim report = RunEntry("StockRecGodownGroup_Main", Period(#5/1/2024#, #6/30/2024#), Tick("MAIN"), Tick())
        Assert.That(Messages, Has.Count.EqualTo(1))
        Assert.That(report.Label3.Text, [Is].Empty)
    End Sub

    ' Cancelling the selection ends the salesman-wise report before its grid is written.
    <Test>
    Public Sub SmHqtrPartyWiseProfitAnalysisCancelled()
        Dim report = RunEntry("AS_sm_hqtr_party_WiseProfitAnalysis_271111_Main", Period(#5/1/2024#, #6/30/2024#), Cancel())
        Assert.That(Cells(report), Has.None.Contains("PRODUCT"))
    End Sub

    ' Stop on the please-wait window: the HQ trial balance ends after the first HQ, without a grand total.
    <Test>
    Public Sub TrailBalanceHqtrStopped()
        StopOnProcess = True
        Dim rows = Cells(RunEntry("TrailBalanceHqtr", Period(#5/1/2024#, #6/30/2024#), Tick()))
        Assert.That(rows, Has.Some.Contains("HQtr : KOCHI"))
        Assert.That(rows, Has.None.Contains("HQtr : MADURAI"))
        Assert.That(rows, Has.None.Contains("GRAND TOTAL"))
    End Sub

    ' With a GST tax account, its tax plan and a taxed purchase (breakagevehicletarget.sql): the product's closing stock traced
    ' back to that purchase (40) and the rest to the opening, with the tax on each.
    <Test>
    Public Sub VatWiseProductInputCredit()
        Dim rows = Cells(RunEntryOn("breakagevehicletarget", "RG_VatWise_ProductInputCredit", Period(#4/1/2024#, #3/31/2025#), Tick()))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "GST12"))
        Assert.That(rows, Has.Some.StartsWith("5" & vbTab & "ANTACID GEL 200ML" & vbTab & "SYRUPS").And.Contains("G5A" & vbTab & "127" & vbTab & "8001" & vbTab & "10/07/24" & vbTab & "GH/8001").And.EndsWith("40" & vbTab & "50.00" & vbTab & "2000.00" & vbTab & "0" & vbTab & "0.00" & vbTab & "240.00" & vbTab & "2240.00"))
        Assert.That(rows, Has.Some.Contains("G TOTAL").And.EndsWith("127" & vbTab & vbTab & "6350.00" & vbTab & vbTab & "0.00" & vbTab & "762.00" & vbTab & "7112.00"))
    End Sub
End Class
