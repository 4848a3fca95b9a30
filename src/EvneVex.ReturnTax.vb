' Works out one net tax figure for one tax account (acc) over the dates cdtt to cdtt2. It returns
' the figure as a two-decimal string, or Nothing when acc has no party row. DC picks the side. DC
' 2 totals credit-side ledger postings and the tax on sales, outward transfers and debit notes. DC
' 1 totals debit-side postings and the tax on purchases, inward transfers and credit notes. Ledger
' amounts come from SUM queries, while line tax comes from TaxCal, called once per detail row
' whose tax name is mapped to acc in taxplan, and one closing formula adds the DC 1 totals and
' subtracts the DC 2 totals.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex


    ''' <summary>
    ''' DC is an Object compared under late binding. A value other than 1 or 2 runs neither branch,
    ''' so every total stays 0 and the result is "0.00". acc is joined straight into each SQL
    ''' string, so it must be the numeric party code.
    ''' </summary>
    Public Function ReturnTax(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object) As Object
        ' With this in force, any runtime error (a failed open, a missing field, a bad query) is
        ' passed over and the next statement runs. A failing step therefore leaves its total at 0
        ' or at its last value instead of stopping the method.
        On Error Resume Next
        Dim PmsErrorLogObj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection serves every recordset below and is closed just before the final
        ' return.
        cn.Open(constring)

        Dim qop As Double

        Dim drcr As Double
        Dim openingvatin As Double
        Dim openingvatout As Double
        Dim exciseadded As Object
        Dim vatintot As Double
        Dim cstintot As Double
        Dim Vatouttot As Double
        Dim moneyvat As Double
        Dim moneycst As Double
        Dim vouchervat As Double
        Dim vouchercst As Double
        Dim journalvat As Double
        Dim journalcst As Double
        Dim mjournalvat As Double
        Dim mjournalcst As Double

        Dim yrob3 As New ADODB.Recordset 'yearob 3
        Dim Party As New ADODB.Recordset 'Party
        Dim YrObj As New ADODB.Recordset 'year
        Dim openingobj As New ADODB.Recordset 'year
        Dim yrob0 As New ADODB.Recordset
        Dim YrObj2 As New ADODB.Recordset
        Dim taxplan As New ADODB.Recordset

        Dim MObj As New ADODB.Recordset 'money
        Dim MFromObj As New ADODB.Recordset 'moneydetail
        Dim MToObj As New ADODB.Recordset 'moneydetail
        Dim vObj As New ADODB.Recordset 'voucher
        Dim VDrObj As New ADODB.Recordset 'voucher
        Dim jObj As New ADODB.Recordset 'journal
        Dim JdrObj As New ADODB.Recordset 'journaldetail
        Dim MjObj As New ADODB.Recordset 'mjournal
        Dim mjdrObj As New ADODB.Recordset 'mjournaldetail
        Dim SObj As New ADODB.Recordset 'sale

        Dim SdrObj As New ADODB.Recordset 'saledetail
        Dim POObj As New ADODB.Recordset 'po
        Dim pobrobj As New ADODB.Recordset  'pobrokerage
        Dim QcObj As New ADODB.Recordset 'qc
        Dim tinObj As New ADODB.Recordset 'transferin
        Dim tindrObj As New ADODB.Recordset 'transferin
        Dim toutObj As New ADODB.Recordset 'transferout
        Dim toutdrObj As New ADODB.Recordset 'transferout
        Dim slistObj As New ADODB.Recordset
        Dim ybalobj As New ADODB.Recordset
        Dim chqObj As New ADODB.Recordset 'chqissue

        Dim PromoObj As New ADODB.Recordset


        Dim salecstvalue As Double
        Dim iPos As String
        Dim denominator As String
        Dim multirate As Double


        Dim yearfromtt As Date
        Dim yeartott As Date
        Dim taxamount As Double
        Dim SOPC As Double
        Dim TAXSALETOTAL As Double
        Dim TAXPURCHASETOTAL As Double
        Dim CRTOTPC As Double
        Dim DBTOTPC As Double
        Dim PurchaseExcise As Double
        Dim PurchaseCst As Double

        qop = 0
        drcr = 0
        openingvatin = 0
        cstintot = 0
        taxamount = 0
        TAXSALETOTAL = 0
        openingvatout = 0

        Party = Nothing
        Party = New ADODB.Recordset
        ' A static cursor is used so that RecordCount holds the real row count for the check
        ' below; a forward-only cursor can report -1.
        Party.Open("select * from party where party.pcode=" & acc, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown party code ends the call here, and ReturnTax is then Nothing because no value
        ' has been assigned to it.
        If Party.RecordCount = 0 Then
            Exit Function
        End If
        yeartott = cdtt2
        yearfromtt = yrob3.Fields("yearfrom").Value
        ' The yearfrom value taken from yrob3 is compared with cdtt. If it is later, the call
        ' returns openingvatout, which is still 0 here, without querying anything else.
        If yearfromtt > cdtt Then
            taxamount = openingvatout
            ReturnTax = taxamount
            Exit Function
        End If
        ' From here the window is cdtt to cdtt2 inclusive, because every date filter below uses
        ' BETWEEN on these two values.
        yearfromtt = cdtt
        Dim openingsaddvat As Double
        Dim oddvatintot As Double
        Dim oddvatouttot As Double

        moneyvat = 0
        vouchervat = 0
        journalvat = 0
        vatintot = 0
        oddvatintot = 0
        PurchaseExcise = 0
        openingsaddvat = 0
        moneycst = 0
        vouchercst = 0
        journalcst = 0
        TAXSALETOTAL = 0
        Vatouttot = 0
        oddvatouttot = 0
        PurchaseCst = 0
        salecstvalue = 0
        TAXPURCHASETOTAL = 0
        CRTOTPC = 0

        ' DC 2 is the credit side. The four cramount sums feed moneycst, vouchercst, journalcst
        ' and mjournalcst, and line tax feeds TAXSALETOTAL and DBTOTPC; the final formula
        ' subtracts all of them.
        If DC = 2 Then

            MFromObj = Nothing
            MFromObj = New ADODB.Recordset
            ' Dates become Jet-style #mm-dd-yyyy# literals by slicing each date's string form,
            ' which assumes a dd/mm/yyyy short date with two-digit day and month. For example,
            ' 05/03/2024 gives Mid 4,2 = 03, Mid 1,2 = 05 and Mid 7,4 = 2024, so #03-05-2024#. SUM
            ' returns one row whose value is Null when nothing matches, and that case is handled
            ' further down.
            MFromObj.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)
            '-----------------------------------
            VDrObj = Nothing
            VDrObj = New ADODB.Recordset
            VDrObj.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)
            '-------------------------------------------------
            YrObj2 = Nothing
            YrObj2 = New ADODB.Recordset
            YrObj2.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)
            '----------------------------------------------------
            mjdrObj = Nothing
            mjdrObj = New ADODB.Recordset
            mjdrObj.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)


            Dim DTAXSALEIN As Double
            Dim CTAXSALEIN As Double

            DTAXSALEIN = 0
            CTAXSALEIN = 0
            SOPC = 0


            'From saledetail
            Dim tmrp As Double
            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Only sale lines whose taxper equals a taxname mapped to acc in taxplan are read, so
            ' each account picks up just its own tax names. Sale headers carry no postinginaccount
            ' filter, unlike transfers and notes.
            SdrObj.Open("select saledetail.rate,saledetail.quantity,saledetail.freequantity,saledetail.mrp,saledetail.discountper,saledetail.taxper,saledetail.disfornet,saledetail.discountrs,saledetail.orgmrp  from saledetail where invno in (select sale.invno  from sale where invdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "# ) and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' MoveFirst runs only when rows exist; on an empty set EOF is already true and the
            ' loop is skipped.
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()

            Dim msrp As Double
            Do While Not SdrObj.EOF
                tmrp = 0
                ' A non-zero orgmrp is used, and a zero falls back to mrp. Every detail loop below
                ' repeats this choice.
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If
                ' For sales, TaxCal gets 0 as its eighth argument and disfornet plus discountrs as
                ' its last. The note loops pass 0 in both places, and the purchase loops pass
                ' excise plus CstSuffered as the eighth.
                SOPC = TaxCal(constring, SdrObj.Fields("rate").Value, msrp, SdrObj.Fields("quantity").Value, SdrObj.Fields("freequantity").Value, SdrObj.Fields("discountper").Value, SdrObj.Fields("taxper").Value, 0, acc, 0, SdrObj.Fields("disfornet").Value + SdrObj.Fields("discountrs").Value)

                ' Format returns a string rounded to two places, which Option Strict Off turns
                ' back into a number for the addition, so each line is rounded before summing. For
                ' example, 10.456 and 2.004 add as 10.46 + 2.00 = 12.46.
                TAXSALETOTAL = TAXSALETOTAL + Format(SOPC, "##########0.00")
                SdrObj.MoveNext()
            Loop

            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Outward transfers add to the same sales tax total, but only headers with
            ' postinginaccount = true are read.
            SdrObj.Open("select transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.mrp,transferoutdetail.discountper,transferoutdetail.taxper,transferoutdetail.disfornet,transferoutdetail.discountrs,transferoutdetail.orgmrp  from transferoutdetail where invno in (select transferout.invno  from transferout where invdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "# and postinginaccount=true) and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()

            Do While Not SdrObj.EOF
                tmrp = 0
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If
                SOPC = TaxCal(constring, SdrObj.Fields("rate").Value, msrp, SdrObj.Fields("quantity").Value, SdrObj.Fields("freequantity").Value, SdrObj.Fields("discountper").Value, SdrObj.Fields("taxper").Value, 0, acc, 0, SdrObj.Fields("disfornet").Value + SdrObj.Fields("discountrs").Value)

                TAXSALETOTAL = TAXSALETOTAL + Format(SOPC, "##########0.00")
                SdrObj.MoveNext()
            Loop


            Dim DBPC As Double

            DBTOTPC = 0
            DBPC = 0
            SOPC = 0

            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Debit-note lines are matched on taxtype rather than taxper, and only posted notes
            ' are read; their tax builds DBTOTPC.
            SdrObj.Open("select debitdetail.*  from debitdetail where creditno in (select debit.creditno  from debit where creditdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()
            Dim rate1 As Double
            Do While Not SdrObj.EOF
                SOPC = 0
                ' Status F, B or E values the line at rate1 scaled by the scheme, and status P
                ' uses rate2 minus rate1. Any other status leaves rate1 as the previous row set
                ' it, or 0 on the first row.
                If SdrObj.Fields("status").Value = "F" Or SdrObj.Fields("status").Value = "B" Or SdrObj.Fields("status").Value = "E" Then
                    Dim scheduled As String
                    scheduled = SdrObj.Fields("scheme").Value
                    ' An empty scheme keeps the plain line value, rate1 times quantity.
                    If scheduled = "" Then
                        multirate = SdrObj.Fields("rate1").Value * SdrObj.Fields("quantity").Value
                    Else
                        ' A scheme is read as two numbers around a plus sign, n+m, and the line
                        ' value is scaled by n/(n+m). For 10+2 with rate1 50 and quantity 6:
                        ' mTotsplit = 12 and multirate = 10*50/12*6 = 250. iPos holds the position
                        ' as a String, and it is converted back in the arithmetic.
                        iPos = InStr(scheduled, "+")
                        Dim noffer As Integer
                        Dim ndenominator As Integer
                        Dim mTotsplit As Integer

                        ' The trimmed length is only used as a Mid length long enough to reach the
                        ' end, so everything after the plus sign is taken as m.
                        denominator = Len(LTrim(RTrim(scheduled)))
                        noffer = Val(Mid(scheduled, 1, iPos - 1))
                        ndenominator = Val(Mid(scheduled, iPos + 1, denominator))
                        mTotsplit = noffer + ndenominator
                        multirate = (noffer * SdrObj.Fields("rate1").Value) / mTotsplit * SdrObj.Fields("quantity").Value
                    End If

                    ' Dividing by quantity turns the scaled line value back into a per-unit rate,
                    ' so 250 over 6 gives about 41.67. A zero quantity cannot yield a usable rate
                    ' here.
                    rate1 = multirate / SdrObj.Fields("quantity").Value
                Else
                    If SdrObj.Fields("status").Value = "P" Then
                        rate1 = SdrObj.Fields("rate2").Value - SdrObj.Fields("rate1").Value
                    End If
                End If

                tmrp = 0
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If

                ' The derived rate1 goes to TaxCal in place of the raw field, and the free
                ' quantity comes from quantityfree rather than freequantity.
                SOPC = TaxCal(constring, rate1, msrp, SdrObj.Fields("quantity").Value, SdrObj.Fields("quantityfree").Value, SdrObj.Fields("discountper").Value, SdrObj.Fields("taxtype").Value, 0, acc, 0, 0)
                DBTOTPC = DBTOTPC + Format(SOPC, "###########0.00")
                SdrObj.MoveNext()
            Loop

            'vatin & vatout,cstin & cstout calc from money, moneydetail table
            If IsDBNull(MFromObj.Fields("mfromtot").Value) Then
                ' A Null sum means no matching ledger rows and counts as 0. Otherwise the sum is
                ' rounded to two places through Format, as in the three checks that follow.
                moneycst = 0
            Else
                moneycst = Format(MFromObj.Fields("mfromtot").Value, "#########0.00")
            End If


            'vatin & vatout,cstin & cstout calc from voucher, voucherdetail table
            If IsDBNull(VDrObj.Fields("vfromtot").Value) Then
                vouchercst = 0
            Else
                vouchercst = Format(VDrObj.Fields("vfromtot").Value, "###########0.00")
            End If


            'vatin & vatout,cstin & cstout calc from journal, journaldetail table
            If IsDBNull(YrObj2.Fields("vfromtot").Value) Then
                journalcst = 0
            Else
                journalcst = Format(YrObj2.Fields("vfromtot").Value, "##########0.00")
            End If

            'vatin & vatout,cstin & cstout calc from mjournal, mjournaldetail table
            If IsDBNull(mjdrObj.Fields("vfromtot").Value) Then
                mjournalcst = 0
            Else
                mjournalcst = Format(mjdrObj.Fields("vfromtot").Value, "##########0.00")
            End If

        ElseIf DC = 1 Then

            ' DC 1 is the debit side. The dramount sums feed moneyvat, vouchervat, journalvat and
            ' mjournalvat, and line tax feeds CRTOTPC and TAXPURCHASETOTAL; the final formula adds
            ' all of them. Date literals are built as in the DC 2 branch.
            MToObj = Nothing
            MToObj = New ADODB.Recordset
            MToObj.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)

            '-------------------------------------------------
            vObj = Nothing
            vObj = New ADODB.Recordset
            vObj.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)
            '----------------------------------------------------
            jObj = Nothing
            jObj = New ADODB.Recordset
            jObj.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)
            MjObj = Nothing
            MjObj = New ADODB.Recordset
            MjObj.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and pcode = " & LTrim(Str(acc)) & "", cn, ADODB.CursorTypeEnum.adOpenStatic)

            'From Credit table prior to sale tax on creditdetail
            Dim CRPC As Double
            Dim tmrp As Double
            CRPC = 0
            SOPC = 0
            Dim scheduledd As String
            Dim multiratec As Double
            Dim ratem As Double
            Dim noffer0 As Integer
            Dim ndenominator0 As Integer
            Dim mTotsplit0 As Integer

            Dim msrp As Double


            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Credit-note lines follow the debit-note rules above, with ratem in place of rate1
            ' and noffer0 and ndenominator0 as the scheme parts. ratem likewise carries over from
            ' the previous row when the status is none of F, B, E or P.
            SdrObj.Open("select creditdetail.*  from creditdetail where creditno in (select credit.creditno  from credit where creditdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()

            Do While Not SdrObj.EOF
                If SdrObj.Fields("status").Value = "F" Or SdrObj.Fields("status").Value = "B" Or SdrObj.Fields("status").Value = "E" Then
                    scheduledd = SdrObj.Fields("scheme").Value
                    If scheduledd = "" Then
                        multiratec = SdrObj.Fields("rate1").Value * SdrObj.Fields("quantity").Value
                    Else
                        iPos = InStr(scheduledd, "+")
                        denominator = Len(LTrim(RTrim(scheduledd)))

                        noffer0 = Val(Mid(scheduledd, 1, iPos - 1))
                        ndenominator0 = Val(Mid(scheduledd, iPos + 1, denominator))
                        mTotsplit0 = noffer0 + ndenominator0
                        multiratec = (noffer0 * SdrObj.Fields("rate1").Value) / mTotsplit0 * SdrObj.Fields("quantity").Value
                    End If
                    ratem = multiratec / SdrObj.Fields("quantity").Value
                Else
                    If SdrObj.Fields("status").Value = "P" Then
                        ratem = SdrObj.Fields("rate2").Value - SdrObj.Fields("rate1").Value
                    End If
                End If
                tmrp = 0
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If
                SOPC = TaxCal(constring, ratem, msrp, SdrObj.Fields("quantity").Value, SdrObj.Fields("quantityfree").Value, SdrObj.Fields("discountper").Value, SdrObj.Fields("taxtype").Value, 0, acc, 0, 0)
                CRTOTPC = CRTOTPC + Format(SOPC, "###########0.00")
                SdrObj.MoveNext()
            Loop

            ''''''=============from purchasedetail
            Dim qtybilledt As Double
            Dim freet As Double
            Dim ratet As Double
            Dim discper1t As Double
            Dim taxtt As String
            Dim PurchaseTaxTotal As Double
            Dim PurchaseExciseTot As Double

            PurchaseTaxTotal = 0
            PurchaseExciseTot = 0
            SOPC = 0

            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Purchase lines are filtered on taxper, and like sales their headers have no posting
            ' filter. The transferin query below adds postinginaccount = true.
            SdrObj.Open("select purchasedetail.qtybilled,purchasedetail.qtyfree,purchasedetail.purchaserate,purchasedetail.discountper,purchasedetail.mrp,purchasedetail.excise,purchasedetail.CstSuffered,purchasedetail.taxper,purchasedetail.orgmrp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "#) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()

            Do While Not SdrObj.EOF
                qtybilledt = SdrObj.Fields("qtybilled").Value
                freet = SdrObj.Fields("qtyfree").Value
                ratet = SdrObj.Fields("purchaserate").Value
                discper1t = SdrObj.Fields("discountper").Value

                tmrp = 0
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If

                exciseadded = SdrObj.Fields("Excise").Value + SdrObj.Fields("CstSuffered").Value
                taxtt = SdrObj.Fields("taxper").Value
                ' Here the eighth TaxCal argument is the row's excise plus CstSuffered, where the
                ' sale and note loops pass 0. Each line is rounded to two places before it joins
                ' TAXPURCHASETOTAL.
                SOPC = TaxCal(constring, SdrObj.Fields("purchaserate").Value, msrp, SdrObj.Fields("qtybilled").Value, SdrObj.Fields("qtyfree").Value, SdrObj.Fields("discountper").Value, taxtt, SdrObj.Fields("excise").Value + SdrObj.Fields("cstsuffered").Value, acc, 0, 0)
                TAXPURCHASETOTAL = TAXPURCHASETOTAL + Format(SOPC, "###########0.00")

                SdrObj.MoveNext()
            Loop

            SdrObj = Nothing
            SdrObj = New ADODB.Recordset
            ' Inward transfers add to the same purchase tax total, limited to headers posted in
            ' accounts.
            SdrObj.Open("select transferindetail.qtybilled,transferindetail.qtyfree,transferindetail.purchaserate,transferindetail.discountper,transferindetail.mrp,transferindetail.excise,transferindetail.CstSuffered,transferindetail.Taxper, Transferindetail.orgmrp from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(yearfromtt, 4, 2) & "-" & Mid(yearfromtt, 1, 2) & "-" & Mid(yearfromtt, 7, 4) & "# and #" & Mid(yeartott, 4, 2) & "-" & Mid(yeartott, 1, 2) & "-" & Mid(yeartott, 7, 4) & "# and postinginaccount = true) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If SdrObj.RecordCount > 0 Then SdrObj.MoveFirst()

            Do While Not SdrObj.EOF
                qtybilledt = SdrObj.Fields("qtybilled").Value
                freet = SdrObj.Fields("qtyfree").Value
                ratet = SdrObj.Fields("purchaserate").Value
                discper1t = SdrObj.Fields("discountper").Value

                tmrp = 0
                tmrp = SdrObj.Fields("orgmrp").Value
                If tmrp <> 0 Then
                    msrp = tmrp
                Else
                    msrp = SdrObj.Fields("mrp").Value
                End If

                exciseadded = SdrObj.Fields("Excise").Value + SdrObj.Fields("CstSuffered").Value
                taxtt = SdrObj.Fields("taxper").Value
                SOPC = TaxCal(constring, SdrObj.Fields("purchaserate").Value, msrp, SdrObj.Fields("qtybilled").Value, SdrObj.Fields("qtyfree").Value, SdrObj.Fields("discountper").Value, taxtt, SdrObj.Fields("excise").Value + SdrObj.Fields("cstsuffered").Value, acc, 0, 0)
                TAXPURCHASETOTAL = TAXPURCHASETOTAL + Format(SOPC, "###########0.00")
                SdrObj.MoveNext()
            Loop

            SOPC = 0
            ' As on the credit side, a Null sum counts as 0 and a non-null sum is rounded to two
            ' decimals through Format.
            If IsDBNull(MToObj.Fields("mtotot").Value) Then
                moneyvat = 0
            Else
                moneyvat = Format(MToObj.Fields("mtotot").Value, "##########0.00")
            End If
            If IsDBNull(vOBj.Fields("vtotot").Value) Then
                vouchervat = 0
            Else
                vouchervat = Format(vOBj.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(jOBj.Fields("vtotot").Value) Then
                journalvat = 0
            Else
                journalvat = Format(jOBj.Fields("vtotot").Value, "##########0.00")
            End If
            If IsDBNull(mjOBj.Fields("vtotot").Value) Then
                mjournalvat = 0
            Else
                mjournalvat = Format(mjOBj.Fields("vtotot").Value, "##########0.00")
            End If
        End If

        ' Each recordset is closed only when its State is 1 (adStateOpen) and is then released.
        ' Objects never opened in the branch that ran are just released.
        If Not IsNothing(SdrObj) Then
            If SdrObj.State = 1 Then SdrObj.Close()
            SdrObj = Nothing
        End If
        If Not IsNothing(MFromObj) Then
            If MFromObj.State = 1 Then MFromObj.Close()
            MFromObj = Nothing
        End If
        If Not IsNothing(VDrObj) Then
            If VDrObj.State = 1 Then VDrObj.Close()
            VDrObj = Nothing
        End If
        If Not IsNothing(YrObj2) Then
            If YrObj2.State = 1 Then YrObj2.Close()
            YrObj2 = Nothing
        End If
        If Not IsNothing(mjdrObj) Then
            If mjdrObj.State = 1 Then mjdrObj.Close()
            mjdrObj = Nothing
        End If
        If Not IsNothing(MToObj) Then
            If MToObj.State = 1 Then MToObj.Close()
            MToObj = Nothing
        End If
        If Not IsNothing(vObj) Then
            If vObj.State = 1 Then vObj.Close()
            vObj = Nothing
        End If
        If Not IsNothing(jObj) Then
            If jObj.State = 1 Then jObj.Close()
            jObj = Nothing
        End If
        If Not IsNothing(MjObj) Then
            If MjObj.State = 1 Then MjObj.Close()
            MjObj = Nothing
        End If
        If Not IsNothing(MFromObj) Then
            If MFromObj.State = 1 Then MFromObj.Close()
            MFromObj = Nothing
        End If
        If Not IsNothing(Party) Then
            If Party.State = 1 Then Party.Close()
            Party = Nothing
        End If

        ' These three are zeroed right before the formula, so they add nothing to it. The same
        ' holds for vatintot, oddvatintot, openingvatout, Vatouttot and oddvatouttot, which stay
        ' at 0 throughout.
        salecstvalue = 0
        PurchaseCst = 0
        PurchaseExcise = 0

        ' The debit-side sums plus CRTOTPC and TAXPURCHASETOTAL, minus the credit-side sums plus
        ' TAXSALETOTAL and DBTOTPC. Only one branch ran, so one bracket is zero. For example, DC 2
        ' with money 1000, voucher 200, no journal rows, sale tax 150.25 and debit-note tax 20
        ' gives -(1000 + 200 + 150.25 + 20) = -1370.25.
        taxamount = Val(moneyvat) + Val(vouchervat) + Val(journalvat) + Val(mjournalvat) + Val(vatintot) + Val(oddvatintot) + Val(openingvatout) + Val(PurchaseExcise) + Val(CRTOTPC) + Val(TAXPURCHASETOTAL) - (Val(moneycst) + Val(vouchercst) + Val(journalcst) + Val(mjournalcst) + Val(TAXSALETOTAL) + Val(Vatouttot) + Val(oddvatouttot) + Val(PurchaseCst) + Val(salecstvalue) + Val(DBTOTPC))
        If cn.State = 1 Then cn.Close()
        ' The figure is returned as a string with two decimals and no grouping, so -1370.25 comes
        ' back as "-1370.25". Callers receive a String inside the Object, not a Double.
        ReturnTax = Format(taxamount, "##########0.00")

    End Function


End Class
