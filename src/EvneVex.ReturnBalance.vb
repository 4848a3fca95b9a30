' Computes the balance of one ledger account at the start of a given date. It adds the account's
' opening figures to every posting dated from the company's year start up to the previous day,
' drawn from the sales, purchase, transfer, debit, credit, money, voucher and journal tables.
' ReturnBalance opens its own ADO connection from the passed string, reads the party row and the
' company year start, then builds SQL with # date literals over that range. Account codes 2, 3, 4,
' 6 and 7 also pull ledger-wide totals that are not filtered by party. Debit-side sums minus
' credit-side sums are returned, so a positive result means a debit balance.
Imports System.Data.SqlClient
Imports PmsEssNet
Imports System.Math
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns the balance as an Object. It is Nothing when no party row matches acc, the opening
    ''' balance alone when cdtt falls on or before the year start, and otherwise the full
    ''' debit-minus-credit total.
    ''' </summary>
    Public Function ReturnBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal constring As String) As Object
        '<summary>
        'RETURN BALANCE OF THAT PARTICULAR ACCOUNT REGARDING STATIC CONNECTIVITY.
        '</summary>
        On Error Resume Next
        Dim strstrSql As String
        Dim objRes As Object
        Dim rsTmp As Object
        Dim rs As Object
        Dim strType As Object, msstring As String
        Dim bdate, edate As Date
        Dim n, i As Integer
        Dim objDate As clsCheckDate
        Dim ssbill1, ssbill As Double
        Dim yearfrom, yearto As Date
        Dim total, purtot, puractot, saleactot As Double
        Dim mf, stot, mfiltot, btot, itot, mfiltot1, mt, dramt, cramt, mfv1, msubtot, slstot, prodstocktot As Double
        Dim virtualconn As ADODB.Connection
        Dim cn, pconn As ADODB.Connection
        Dim ssrs As Object
        Dim ssrs1 As Object
        Dim ssrs2 As Object
        Dim mrs As Object
        Dim retval As Object
        Dim losterr, ctr As clsPmsErrorLog

        ctr = New clsPmsErrorLog

        ' The function works only through this private connection, which is opened here from
        ' constring and closed on each return path.
        virtualconn = New ADODB.Connection()

        If constring <> "" Then
            virtualconn.Open(constring) '' SECOND CONNECTION HAS TO BE OPEN.
        End If

        Dim bdebit, bcredit As Double
        Dim rssale As ADODB.Recordset
        rssale = New ADODB.Recordset

        prodstocktot = 0
        objRes = 0
        rs = 0
        rsTmp = 0
        total = 0
        ssbill1 = 0
        bdebit = 0

        Dim rsaccopen As ADODB.Recordset
        rsaccopen = New ADODB.Recordset()
        Dim sqlcmd As Object

        ' The party row supplies the account type and the dropening/cropening figures used as the
        ' starting balance.
        sqlcmd = "select * from party where pcode =" & acc & ""

        rsaccopen.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown account code ends the function before any date or company lookup, leaving the
        ' return value unset.
        If rsaccopen.RecordCount = 0 Then
            rsaccopen.Close()
            virtualconn.Close()
            Exit Function
        End If
        strType = rsaccopen.Fields("accounttype").Value

        Dim dtfrm As Date
        Dim objdt As clsCheckDate
        ' Postings are counted only up to the day before cdtt, so the result is the balance
        ' carried into cdtt rather than one that includes that day's entries.
        dtfrm = DateAdd("d", -1, cdtt)

        Dim com As ADODB.Recordset
        com = New ADODB.Recordset
        ' Only yearfrom is used here; the first company row gives the start of every date range
        ' below.
        sqlcmd = "SELECT yearfrom, yearto,prefix From company"
        com.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
        yearfrom = com.Fields("yearfrom").Value

        com.Close()
        ' The opening balance is stored as separate debit and credit columns; their difference is
        ' the signed starting point. For example, dropening 1500 and cropening 400 give bdebit
        ' 1100.
        bdebit = rsaccopen.Fields("dropening").Value - rsaccopen.Fields("cropening").Value
        ' For account code 4 the opening stock valuation is added to the opening balance. Free
        ' quantity is valued at purchase rate too, so 10 units plus 2 free at 50 add 600.
        If acc = 4 Then
            Dim rspr As ADODB.Recordset
            rspr = New ADODB.Recordset
            sqlcmd = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            rspr.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsNumeric(rspr.Fields("ss2").Value) Then
                bdebit = bdebit + (Format(rspr.Fields("ss2").Value, "#########0.00"))
            End If
        End If
        ' When the requested date is on or before the year start, no postings can precede it, so
        ' the opening balance is the answer and no range queries run.
        If yearfrom >= cdtt Then     '' IF FIRST BALANCE SHEET.
            total = bdebit
            ReturnBalance = total
            rsaccopen.Close()
            virtualconn.Close()
        Else
            ' Account types 1 and 2 are the only ones whose own sales, purchases, transfers and
            ' notes are summed by party code; every other type relies on the voucher-style tables
            ' further down.
            If rsaccopen.Fields("accounttype").Value = 1 Or rsaccopen.Fields("accounttype").Value = 2 Then
                ' Each date is turned into text and characters 1-2, 4-5 and 7-10 are read as day,
                ' month and year, then reordered as month-day-year inside # delimiters. This
                ' relies on the date's string form being dd/mm/yyyy.
                sqlcmd = "select sum(sale.gross) as billtot from sale where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#  and pcode = " & LTrim(Str(acc))
                ' UNION ALL keeps each aggregate row even when two sums are equal, whereas a plain
                ' UNION would drop one of a pair of identical totals and undercount.
                sqlcmd = sqlcmd & " UNION all select sum(transferout.gross) as billtot from transferout where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                sqlcmd = sqlcmd & " UNION all select sum(debit.gross) as billtot from debit where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                ' Each SELECT yields exactly one row, and its sum is NULL when nothing matched, so
                ' the loop below sees three rows and skips the NULL ones.
                rssale.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If rssale.RecordCount > 0 Then
                    rssale.MoveFirst()
                    While rssale.EOF = False
                        If IsDBNull(rssale.Fields("billtot").Value) = True Then
                            ssbill1 = ssbill1 + 0
                        Else
                            ' Format rounds each sum to two decimals before it is added; the
                            ' resulting text is converted back to a number by the addition.
                            ssbill1 = ssbill1 + (Format(rssale.Fields("billtot").Value, "#########0.00"))
                        End If
                        rssale.MoveNext()
                    End While
                End If
                ' An ADO recordset must be closed before it can be opened again, so rssale is
                ' closed between each of its uses.
                rssale.Close()
                ' Purchases, posted transfers in and credit notes for this party form the credit
                ' side, collected in ssbill.
                sqlcmd = "select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and pcode = " & LTrim(Str(acc))
                sqlcmd = sqlcmd & " UNION all select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                sqlcmd = sqlcmd & " UNION all select sum(credit.gross) as purtot from credit where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
                rssale.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If rssale.RecordCount > 0 Then
                    rssale.MoveFirst()
                    While rssale.EOF = False
                        If IsDBNull(rssale.Fields("purtot").Value) = True Then
                            ssbill = ssbill + 0
                        Else
                            ssbill = ssbill + (Format(rssale.Fields("purtot").Value, "#########0.00"))
                        End If
                        rssale.MoveNext()
                    End While
                End If
                rssale.Close()
            End If

            Dim purchaseamt As Double
            purchaseamt = 0

            Dim saleamt As Double
            saleamt = 0

            ' Account code 2 collects ledger-wide purchase values net of product discount plus
            ' excise and the other charges, from purchases and posted inward transfers, as debits.
            If acc = 2 Then
                Dim rsbl As Object
                rsbl = New ADODB.Recordset
                sqlcmd = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#"
                rsbl.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsbl.Fields("puractot").Value) Then
                    purchaseamt = Format(rsbl.Fields("puractot").Value, "#########0.00")
                End If
                Dim rsin As ADODB.Recordset
                rsin = New ADODB.Recordset
                sqlcmd = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true "
                rsin.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsin.Fields("puractot").Value) Then
                    purtot = Format(rsin.Fields("puractot").Value, "#########0.00")
                End If
            ElseIf acc = 6 Then
                Dim rsexp As ADODB.Recordset
                rsexp = New ADODB.Recordset
                sqlcmd = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true "
                rsexp.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsexp.Fields("puractot").Value) Then
                    puractot = Format(rsexp.Fields("puractot").Value, "#########0.00")
                End If
                rsexp = Nothing
                rsexp = New ADODB.Recordset
                ' The purchase otheradj sum is added in addition to the debit-note amount already
                ' in puractot.
                sqlcmd = "select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# "
                rsexp.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsexp.Fields("puractot").Value) Then
                    ' The adjustment is always added as a positive amount whatever its stored
                    ' sign, so a sum of -75 and a sum of 75 both add 75.
                    If rsexp.Fields("puractot").Value > 0 Then
                        puractot = puractot + Format(rsexp.Fields("puractot").Value, "#########0.00")
                    Else
                        puractot = puractot + Format(rsexp.Fields("puractot").Value * -1, "#########0.00")
                    End If
                End If

            ElseIf acc = 7 Then
                Dim rsin As ADODB.Recordset
                rsin = New ADODB.Recordset
                sqlcmd = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true"
                rsin.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rsin.Fields("saleactot").Value) Then
                    saleactot = Format(rsin.Fields("saleactot").Value, "#########0.00")
                End If
            ElseIf acc = 3 Then
                Dim rssbill As ADODB.Recordset
                rssbill = New ADODB.Recordset
                sqlcmd = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#"
                rssbill.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rssbill.Fields("saleactot").Value) Then
                    saleamt = Format(rssbill.Fields("saleactot").Value, "#########0.00")
                End If

                Dim rstr As ADODB.Recordset
                rstr = New ADODB.Recordset
                sqlcmd = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "# and postinginaccount = true "
                rstr.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rstr.Fields("saleactot").Value) Then
                    slstot = Format(rstr.Fields("saleactot").Value, "#########0.00")
                End If
            End If


            ' Credit amounts posted to this party in money, voucher, journal, footer and mjournal
            ' entries are summed together. Footer rows carry their own mdate, so that table needs
            ' no join.
            sqlcmd = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))

            ' Five one-row results come back; NULL rows come from tables with no matching entries
            ' and add nothing to mfiltot1.
            rssale.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
            If rssale.RecordCount > 0 Then

                rssale.MoveFirst()
                While rssale.EOF = False
                    If IsDBNull(rssale.Fields("mf1").Value) = True Then
                        mfiltot1 = mfiltot1 + 0
                    Else
                        mfiltot1 = mfiltot1 + (Format(rssale.Fields("mf1").Value, "#########0.00"))
                    End If
                    rssale.MoveNext()
                End While

            End If
            rssale.Close()

            ' The same five sources are queried again for debit amounts, accumulated in mfiltot.
            sqlcmd = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(footerdetail.dramount) as mt from footerdetail where (mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            sqlcmd = sqlcmd & " UNION all select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(dtfrm, 4, 2) & "-" & Mid(dtfrm, 1, 2) & "-" & Mid(dtfrm, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))

            rssale.Open(sqlcmd, virtualconn, ADODB.CursorTypeEnum.adOpenStatic)
            If rssale.RecordCount > 0 Then

                rssale.MoveFirst()
                While rssale.EOF = False
                    If IsDBNull(rssale.Fields("mt").Value) = True Then
                        mfiltot = mfiltot + 0
                    Else
                        mfiltot = mfiltot + (Format(rssale.Fields("mt").Value, "##########0.00"))
                    End If
                    rssale.MoveNext()
                End While

            End If
            rssale.Close()

            ' Debit-side sums (cash and journal debits, party sales, code 2 purchases, code 7
            ' credit notes and the opening balance) minus credit-side sums. For example, opening
            ' 1100 plus debits 500 minus credits 300 gives 1300, a debit balance.
            total = Val(mfiltot) + Val(ssbill1) + Val(purchaseamt) + Val(purtot) + Val(saleactot) + Val(bdebit) - (Val(mfiltot1) + Val(ssbill) + Val(slstot) + Val(saleamt) + Val(retval) + Val(puractot))
            ' Only this path closes the connection; rsaccopen stays open here.
            ReturnBalance = total
            virtualconn.Close()
        End If
    End Function

End Class
