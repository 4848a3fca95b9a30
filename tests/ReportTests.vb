<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ReportTests
    ' The account ticked on the selection dialog, with its detail box (Check1) ticked.
    Private Shared Function WithDetail(ByVal name As String) As Action(Of Form)
        Return Sub(f As Form)
                   DirectCast(f, SK_FrmCuspartyForm).Check1.Checked = True
                   Tick(name)(f)
               End Sub
    End Function

    ' The state list ticked, the period answered: the grid shows each Kerala party's bills aged by due date.
    <Test>
    Public Sub AgeOutState()
        Dim report = RunEntry("AgeOutState_main", Period(#4/1/2024#, #3/31/2025#), Tick("KERALA"))
        Dim rows = Cells(report)
        Assert.That(report.Label3.Text, Does.Contain("From : 01/04/24 To 31/03/25"))
        Assert.That(rows, Has.Some.StartsWith("Name:LIFE CARE PHARMACY, KOCHI" & vbTab & "SALE-1002" & vbTab & "1680.00"))
        Assert.That(rows, Has.Some.Contains("G TOTAL : " & vbTab & vbTab & vbTab & "-180.00" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "5180.00" & vbTab & "5000.00"))
        Assert.That(Messages, [Is].Empty)
    End Sub

    ' With two states ticked, the second state's heading keeps its row and its parties follow below it.
    <Test>
    Public Sub AgeOutTwoStates()
        Dim rows = Cells(RunEntry("AgeOutState_main", Period(#4/1/2024#, #3/31/2025#), Tick("KERALA", "TAMIL NADU")))
        Dim heading = rows.FindIndex(Function(r) r.StartsWith("TAMIL NADU" & vbTab))
        Assert.That(heading, [Is].GreaterThan(0))
        Assert.That(rows(heading + 1), Does.StartWith("Name:SUN AGENCIES, MADURAI" & vbTab & "SALE-1004" & vbTab & "1860.00"))
    End Sub

    ' Cancelling the period dialog ends the entry before it writes its grid.
    <Test>
    Public Sub AgeOutStateCancelled()
        Dim report = RunEntry("AgeOutState_main", Cancel())
        Assert.That(report.MSHFlexGrid1.Rows, [Is].EqualTo(0))
    End Sub

    ' BatchName and DecimalUpto24Num read the parameter row; a NULL print name falls back to BATCH.
    <Test>
    Public Sub ParameterRow()
        NewDatabase("parameter")
        LoadMain()
        Assert.That(New EvneVex().BatchName(ADOStrcnn), [Is].EqualTo("LOT"))
        Assert.That(DecimalUpto24Num(12.5), [Is].EqualTo("12.500"))
        NewDatabase("nobatchname")
        LoadMain()
        Assert.That(New EvneVex().BatchName(ADOStrcnn), [Is].EqualTo("BATCH"))
        Assert.That(DecimalUpto24Num("x"), [Is].EqualTo("0.00"))
    End Sub

    ' Stop pressed on the please-wait window: the entry leaves before its grand total.
    <Test>
    Public Sub StoppedFromProcessWindow()
        StopOnProcess = True
        Dim rows = Cells(RunEntry("CompanyWiseInvestment_Main", Tick()))
        Assert.That(rows, Has.None.Contains("GRAND TOTAL"))
    End Sub

    ' A report that ran leaves a row in the user log with its title and the operator.
    <Test>
    Public Sub UserLogRow()
        Dim report = RunEntry("CompanyWiseInvestment_Main", Tick())
        Dim rs As New ADODB.Recordset
        rs.Open("select operator, title, details from userlog", ADOStrcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
        Assert.That(rs.RecordCount, [Is].EqualTo(1))
        Assert.That(rs.Fields("title").Value, [Is].EqualTo(report.Text))
        Assert.That(rs.Fields("details").Value, [Is].EqualTo(report.Label3.Text))
    End Sub

    ' A tax ledger (DUTIES & TAXES): the purchase's CGST, 6% of 2500 (the plan's subtractive row adds none), as taxcal_p reckons it, on an
    ' opening of 0 in the year's first ledger.
    <Test>
    Public Sub TaxLedgerPurchaseTax()
        Dim rows = Cells(RunEntryOn("taxledger", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "OP BALANCE : " & vbTab & vbTab & vbTab & vbTab & "0.00 Dr."))
        Assert.That(rows, Has.Some.StartsWith("01/08/24" & vbTab & "By - GAMMA HEALTH ( 2800 )" & vbTab & "PUR-2002" & vbTab & "150" & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' Credit note 1 in the tax ledger (tests/data/extra/schemecredit.sql): its line's scheme "5" has no free part, so the
    ' CGST is 6% of 5 x 36 = 180, as with no scheme.
    <Test>
    Public Sub TaxLedgerCreditSchemeWithoutFree()
        Dim rows = Cells(RunEntryOn("schemecredit", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("12/06/24" & vbTab & "By - LIFE CARE PHARMACY ( 180 )" & vbTab & "CDT - 1" & vbTab & "10.8"))
    End Sub

    ' A purchase account's ledger with product detail: its footer entry shows once, with the bill's party, so the total and
    ' balance are 100.
    <Test>
    Public Sub LedgerWithProdDetailFooterOnce()
        Dim rows = Cells(RunEntryOn("footerledger", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("PURCHASE A/C")))
        Assert.That(rows.Where(Function(r) r.Contains("PUR-7")).Count(), [Is].EqualTo(1))
        Assert.That(rows.Single(Function(r) r.Contains("PUR-7")), Does.Contain("GAMMA HEALTH"))
        Assert.That(rows, Has.Some.Contains("TOTAL : " & vbTab & vbTab & vbTab & vbTab & vbTab & "100" & vbTab & "0" & vbTab & "100.00 Dr."))
    End Sub

    ' The rounding account's ledger from October: two equal credits of 5 before it both count in the opening balance.
    <Test>
    Public Sub RoundOffLedgerOpening()
        Dim rows = Cells(RunEntryOn("roundoff", "ledgerpartywise_Main_p", Period(#10/1/2024#, #3/31/2025#), Tick("ROUNDED OFF")))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "Op. Bal. :" & vbTab & vbTab & vbTab & vbTab & "10.00 Cr."))
    End Sub

    ' The cash discount account's ledger from October: two equal cash discounts of 10 before it, on a sale and on a
    ' wholesale bill, both count in the opening balance.
    <Test>
    Public Sub CashDiscountLedgerOpening()
        Dim rows = Cells(RunEntryOn("cashdiscunion", "ledgerpartywise_Main_p", Period(#10/1/2024#, #3/31/2025#), WithDetail("CASH DISCOUNT")))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "Op. Bal. :" & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "20.00 Dr."))
    End Sub

    ' The cash discount account's ledger: purchase 2 has no cash discount amount, so it brings no row after sale 1012's
    ' discount of 15.
    <Test>
    Public Sub CashDiscountLedgerPurchaseWithoutDiscount()
        Dim rows = Cells(RunEntryOn("v4nullpurdisc", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CASH DISCOUNT")))
        Assert.That(rows, Has.Some.Contains("SALE-1012"))
        Assert.That(rows, Has.None.Contains("PUR-2"))
    End Sub

    ' The freight account's ledger with product detail: purchase 3 has no freight, so it brings no row after sale 1013's
    ' freight of 20.
    <Test>
    Public Sub FreightLedgerPurchaseWithoutFreight()
        Dim rows = Cells(RunEntryOn("v5nullfreight", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("FREIGHT")))
        Assert.That(rows, Has.Some.Contains("SALE-1013"))
        Assert.That(rows, Has.None.Contains("PUR-3"))
    End Sub

    ' A purchase account's ledger: cash voucher 1 (mop C) shows no cheque details.
    <Test>
    Public Sub PurchaseLedgerCashVoucher()
        Dim rows = Cells(RunEntryOn("vledgercashvch", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("PURCHASE A/C")))
        Assert.That(rows, Has.Some.StartsWith("01/07/24" & vbTab & "To CASH" & vbTab & "VHR-1" & vbTab & "50"))
        Assert.That(rows, Has.None.Contains("No. "))
    End Sub

    ' The tax ledger with product detail, its purchase line entered with no excise or CST suffered (tests/data/extra/taxnoexcise.sql):
    ' the purchase's CGST, 6% of 2500, still shows.
    <Test>
    Public Sub TaxLedgerWithDetailPurchaseNoExcise()
        Dim rows = Cells(RunEntryOn("taxnoexcise", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("01/08/24" & vbTab & "By - GAMMA HEALTH ( 2800 )" & vbTab & "PUR-2002" & vbTab & vbTab & vbTab & vbTab & "150" & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' The same without the detail: the purchase's CGST shows as in TaxLedgerPurchaseTax.
    <Test>
    Public Sub TaxLedgerPurchaseNoExcise()
        Dim rows = Cells(RunEntryOn("taxnoexcise", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("01/08/24" & vbTab & "By - GAMMA HEALTH ( 2800 )" & vbTab & "PUR-2002" & vbTab & "150" & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' The tax ledger, its purchase line entered with no free quantity and no discount % (tests/data/extra/taxnullfree.sql):
    ' the purchase's CGST, 6% of 2500, still shows.
    <Test>
    Public Sub TaxLedgerPurchaseNullFree()
        Dim rows = Cells(RunEntryOn("taxnullfree", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("01/08/24" & vbTab & "By - GAMMA HEALTH ( 2800 )" & vbTab & "PUR-2002" & vbTab & "150" & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' Credit note 1 in the tax ledger (tests/data/extra/schemecreditnull.sql): its second line has no scheme, so its CGST is
    ' 6% of 5 x 50 = 15, after the first line's 6% of 4 x 50 = 12 under scheme 4+1.
    <Test>
    Public Sub TaxLedgerCreditLineWithoutScheme()
        Dim rows = Cells(RunEntryOn("schemecreditnull", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("12/06/24" & vbTab & "By - LIFE CARE PHARMACY ( 180 )" & vbTab & "CDT - 1" & vbTab & "27" & vbTab))
    End Sub

    ' The same with the detail: the purchase's CGST shows as in TaxLedgerWithDetailPurchaseNoExcise.
    <Test>
    Public Sub TaxLedgerWithDetailPurchaseNullFree()
        Dim rows = Cells(RunEntryOn("taxnullfree", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith("01/08/24" & vbTab & "By - GAMMA HEALTH ( 2800 )" & vbTab & "PUR-2002" & vbTab & vbTab & vbTab & vbTab & "150" & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' The same from 9 September: the purchase's CGST of 150 is in the opening balance.
    <Test>
    Public Sub TaxLedgerOpeningPurchaseNullFree()
        Dim rows = Cells(RunEntryOn("taxnullfree", "ledgerpartywise_Main_p", Period(#9/9/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "OP BALANCE : " & vbTab & vbTab & vbTab & vbTab & "150.00 Dr."))
    End Sub

    ' Credit note 1 of schemecreditnull.sql from 11 July: both lines' CGST, 12 + 15, is in the opening balance.
    <Test>
    Public Sub TaxLedgerOpeningCreditLineWithoutScheme()
        Dim rows = Cells(RunEntryOn("schemecreditnull", "ledgerpartywise_Main_p", Period(#7/11/2024#, #3/31/2025#), Tick("CGST 6%")))
        Assert.That(rows, Has.Some.StartsWith(vbTab & "OP BALANCE : " & vbTab & vbTab & vbTab & vbTab & "27.00 Dr."))
    End Sub

    ' A purchase account's ledger with product detail: debit note D1's remark goes to the narration column, not the debit one.
    <Test>
    Public Sub LedgerWithProdDetailDebitNoteRemark()
        Dim rows = Cells(RunEntryOn("purdebitremark", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("PURCHASE A/C")))
        Assert.That(rows, Has.Some.StartsWith("10/07/24" & vbTab & "By - ALPHA LABS 500" & vbTab & "DBT - D1" & vbTab & vbTab & vbTab & vbTab & vbTab & "500" & vbTab & "500.00 Cr." & vbTab & "RATE DIFFERENCE"))
    End Sub

    ' A sale account's ledger with product detail: wholesale bill W1 shows its party.
    <Test>
    Public Sub LedgerWithProdDetailWholesaleParty()
        Dim rows = Cells(RunEntryOn("wholesaleledger", "ledgerpartywise_Main_p", Period(#4/1/2024#, #3/31/2025#), WithDetail("SALE A/C")))
        Assert.That(rows, Has.Some.StartsWith("12/07/24" & vbTab & "To - CITY MEDICALS (400)" & vbTab & "WHL-W1"))
    End Sub
End Class
