' Computes a party's ledger balance as of a given date by using Jet/Access SQL over ADODB to sum
' that party's postings between the company's year start and the date. ReturnBalance_p reads the
' party row for its opening balances and account type. It then adds or subtracts totals from
' bills, notes, transfers and five money and journal detail tables, and some fixed party codes
' also pull in book-wide sale, purchase, note or stock totals. Debit-side totals are added and
' credit-side totals subtracted in one final expression, and the connection is either opened from
' a connection string and closed at the end, or taken from the caller and left open.
Imports VB = Microsoft.VisualBasic
Imports VBB = Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports System.Math
Imports System.Data.OleDb

Partial Public Class EvneVex

    ''' <summary>
    ''' Returns, as an Object holding a Double, the balance of party code acc from the company year
    ''' start through cdtt inclusive; Con or constring supplies the connection.
    ''' </summary>
    Public Function ReturnBalance_p(ByVal acc As Integer, ByVal cdtt As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        ' With this in force a failing statement is skipped and the next one runs, so a failed
        ' query leaves the total it feeds at its prior value instead of raising an error.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim dt1 As Date
        Dim dt2 As Date
        Dim cnX As New ADODB.Connection
        ' A non-empty constring makes the function open and own its connection; otherwise it uses
        ' Con as given, and the closing steps at the end leave that connection open for the
        ' caller.
        If constring <> "" Then
            cnX.Open(constring)
        Else
            cnX = Con
        End If
        Dim mySql As String
        Dim mySql1 As String
        Dim mySql2 As String
        Dim mySql3 As String
        Dim mySql4 As String
        Dim mySql5 As String
        Dim Acntid As String
        Dim rsback As New ADODB.Recordset
        Dim RSmain As New ADODB.Recordset
        Dim RSmain1 As New ADODB.Recordset
        Dim RSmain11 As New ADODB.Recordset
        Dim rsmain2 As New ADODB.Recordset
        Dim RSmain3 As New ADODB.Recordset
        Dim RSmain31 As New ADODB.Recordset
        Dim rsmain4 As New ADODB.Recordset
        Dim RSmain5 As New ADODB.Recordset
        Dim RSmain6 As New ADODB.Recordset
        Dim rsCom As New ADODB.Recordset
        Dim crt As Double, dbt As Double
        Dim ppentgrosstot As Double
        Dim ssentgrosstot As Double
        Dim ppentpttot As Double
        Dim ssentpttot As Double
        Dim ppenttrtot As Double
        Dim ssenttrtot As Double
        Dim retval As Double
        Dim openval As Double
        Dim openamt As Double
        Dim mtamt As Double
        Dim stkvalue As Double

        ppentgrosstot = 0
        ssentgrosstot = 0
        ppentpttot = 0
        ssentpttot = 0
        retval = 0
        dbt = 0
        openamt = 0


        rsCom = Nothing
        rsCom = New ADODB.Recordset
        ' Only the current first row of company is read, for yearfrom, which starts every date
        ' range below.
        rsCom.Open("select * from company", cnX, adOpenStatic, adLockUnspecified, -1)

        mySql4 = "select * from party where pcode =" & acc
        rsmain4 = Nothing
        rsmain4 = New ADODB.Recordset
        rsmain4.Open(mySql4, cnX, adOpenStatic, adLockUnspecified, -1)
        ' With no matching party the function exits before any result is assigned, so the Object
        ' result is Nothing; the two open recordsets and an owned connection are closed first.
        If rsmain4.RecordCount = 0 Then
            rsmain4.Close()
            rsCom.Close()
            If constring <> "" Then cnX.Close()
            Exit Function
        End If

        Acntid = rsmain4.Fields("accounttype").Value
        ' dt2 is cdtt itself and is the upper bound of every BETWEEN range below. BETWEEN
        ' includes both ends.
        dt2 = cdtt
        dt1 = rsCom.Fields("yearfrom").Value
        ' The opening balance is debit opening minus credit opening; for example, dropening 1000
        ' and cropening 250 give 750, which is added on the debit side of the final result.
        openamt = rsmain4.Fields("dropening").Value - rsmain4.Fields("cropening").Value
        ' Only for party code 4 is the opening stock value, (quantity + free quantity) × purchase
        ' rate summed over every row, added to the opening amount.
        If acc = 4 Then
            mySql4 = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            RSmain11 = Nothing
            RSmain11 = New ADODB.Recordset
            RSmain11.Open(mySql4, cnX, adOpenStatic, adLockUnspecified, -1)
            ' SUM over an empty table gives Null, which fails IsNumeric, so openamt is left
            ' unchanged.
            If VB.IsNumeric(RSmain11.Fields("ss2").Value) = True Then
                openamt = openamt + RSmain11.Fields("ss2").Value
            End If
        End If
        ' When the year start is on or after cdtt, the opening amount is assigned as the result,
        ' but the function does not exit here; the remaining queries still run and the assignment
        ' at the end replaces this value.
        If dt1 >= cdtt Then
            retval = openamt
            ReturnBalance_p = retval
        End If

        ' Account types 1 and 2 get bill-level totals. Sale, posted transfer-out and posted
        ' debit-note gross amounts count as debits (dbt), and purchase, posted transfer-in and
        ' posted credit-note amounts count as credits (crt).
        If rsmain4.Fields("accounttype").Value = 1 Or rsmain4.Fields("accounttype").Value = 2 Then
            ' Each date goes into a # literal built from characters 4–5, 1–2 and 7–10 of its text
            ' form, joined by hyphens; when that text is dd/MM/yyyy the literal reads MM-dd-yyyy.
            ' LTrim removes the leading space that Str puts before a positive number.
            mySql = "select sum(sale.gross) as billtot from sale where invdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and pcode = " & LTrim(Str(acc))
            mySql1 = "select sum(transferout.gross) as billtot from transferout where invdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            mySql2 = "select sum(debit.gross) as billtot from debit where creditdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            ' Each part returns one row holding its SUM. UNION ALL keeps all three rows even when
            ' two sums are equal, where plain UNION would merge them and the loop would
            ' undercount.
            mySql = mySql & " UNION ALL " & mySql1 & " UNION ALL " & mySql2
            rsmain2 = Nothing
            rsmain2 = New ADODB.Recordset
            rsmain2.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            ' A static cursor reports a true RecordCount, so the loop visits one row per union
            ' part; Null rows, from a part with no matching records, add nothing.
            If rsmain2.RecordCount > 0 Then
                rsmain2.MoveFirst()
                Do While rsmain2.EOF = False

                    If IsDBNull(rsmain2.Fields("billtot").Value) Then
                        dbt = dbt + 0
                    Else
                        dbt = dbt + rsmain2.Fields("billtot").Value
                    End If
                    rsmain2.MoveNext()
                Loop
            End If
            ' State 1 is adStateOpen; the recordset is closed before the variable is reused for
            ' the next query.
            If Not IsNothing(rsmain2) Then
                If rsmain2.State = 1 Then rsmain2.Close()
                rsmain2 = Nothing
            End If
            mySql = "select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and pcode = " & LTrim(Str(acc))
            mySql1 = "select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            mySql2 = "select sum(credit.gross) as purtot from credit where creditdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
            mySql = mySql & " UNION ALL " & mySql1 & " UNION ALL " & mySql2
            rsmain2 = Nothing
            rsmain2 = New ADODB.Recordset
            rsmain2.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If rsmain2.RecordCount > 0 Then
                rsmain2.MoveFirst()
                Do While rsmain2.EOF = False
                    If IsDBNull(rsmain2.Fields("purtot").Value) Then
                        crt = crt + 0
                    Else
                        crt = crt + rsmain2.Fields("purtot").Value
                    End If
                    rsmain2.MoveNext()
                Loop
            End If
            If Not IsNothing(rsmain2) Then
                If rsmain2.State = 1 Then rsmain2.Close()
                rsmain2 = Nothing
            End If
        End If
        ' The blocks below add book-wide totals for a few fixed party codes; their queries filter
        ' by date and, where present, the posting flag, but not by pcode.
        ppentpttot = 0
        ssentpttot = 0
        ' For code 2, net purchase value (total plus excise and kot amounts, less product
        ' discount) from purchases and from posted transfers-in is added on the debit side.
        If acc = 2 Then
            RSmain1 = Nothing
            RSmain1 = New Recordset
            mySql = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#"
            RSmain1.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain1.Fields("puractot").Value) Then
                ppentpttot = RSmain1.Fields("puractot").Value
            End If
            If Not IsNothing(RSmain1) Then
                If RSmain1.State = 1 Then RSmain1.Close()
                RSmain1 = Nothing
            End If
            RSmain31 = Nothing
            RSmain31 = New Recordset
            mySql = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true "
            RSmain31.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain31.Fields("puractot").Value) Then
                ppenttrtot = RSmain31.Fields("puractot").Value
            End If
            If Not IsNothing(RSmain31) Then
                If RSmain31.State = 1 Then RSmain31.Close()
                RSmain31 = Nothing
            End If
        ElseIf acc = 6 Then
            RSmain3 = Nothing
            RSmain3 = New Recordset
            mySql = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true "
            RSmain3.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain3.Fields("puractot").Value) Then
                ppentgrosstot = RSmain3.Fields("puractot").Value
            End If
            If Not IsNothing(RSmain3) Then
                If RSmain3.State = 1 Then RSmain3.Close()
                RSmain3 = Nothing
            End If
            RSmain3 = Nothing
            RSmain3 = New Recordset
            mySql = "select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# "
            RSmain3.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            ' This adds to the debit-note total from the query above.
            If Not IsDBNull(RSmain3.Fields("puractot").Value) Then
                ' Only the size of the summed adjustment is kept. A total of -250 becomes 250, so
                ' the amount added is never negative.
                If RSmain3.Fields("puractot").Value > 0 Then
                    ppentgrosstot = ppentgrosstot + RSmain3.Fields("puractot").Value
                Else
                    ppentgrosstot = ppentgrosstot + RSmain3.Fields("puractot").Value * -1
                End If
            End If
            If Not IsNothing(RSmain3) Then
                If RSmain3.State = 1 Then RSmain3.Close()
                RSmain3 = Nothing
            End If
        ElseIf acc = 7 Then
            RSmain31 = Nothing
            RSmain31 = New Recordset
            mySql = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true"
            RSmain31.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain31.Fields("saleactot").Value) Then
                ssentgrosstot = RSmain31.Fields("saleactot").Value
            End If
            If Not IsNothing(RSmain31) Then
                If RSmain31.State = 1 Then RSmain31.Close()
                RSmain31 = Nothing
            End If
        ElseIf acc = 3 Then
            RSmain3 = Nothing
            RSmain3 = New Recordset
            mySql = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#"
            RSmain3.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain3.Fields("saleactot").Value) Then
                ssentpttot = RSmain3.Fields("saleactot").Value
            End If
            If Not IsNothing(RSmain3) Then
                If RSmain3.State = 1 Then RSmain3.Close()
                RSmain3 = Nothing
            End If
            RSmain31 = Nothing
            RSmain31 = New Recordset
            mySql = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true "
            RSmain31.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
            If Not IsDBNull(RSmain31.Fields("saleactot").Value) Then
                ssenttrtot = RSmain31.Fields("saleactot").Value
            End If
            If Not IsNothing(RSmain31) Then
                If RSmain31.State = 1 Then RSmain31.Close()
                RSmain31 = Nothing
            End If
        End If

        ' Credit amounts posted to this party within the range in the money, voucher, journal,
        ' footer and mjournal detail tables are summed into openval. Detail rows are joined to
        ' their header for its date, except footerdetail, which carries mdate itself.
        mySql1 = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        mySql2 = "select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        mySql3 = "select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        mySql4 = "select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        mySql5 = "select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        mySql = mySql1 & " UNION ALL " & mySql2 & " UNION ALL " & mySql3 & " UNION ALL " & mySql4 & " UNION ALL " & mySql5
        rsmain2 = Nothing
        rsmain2 = New ADODB.Recordset
        rsmain2.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
        If rsmain2.RecordCount > 0 Then
            rsmain2.MoveFirst()
            Do While rsmain2.EOF = False
                If IsDBNull(rsmain2.Fields("mf1").Value) Then
                    openval = openval + 0
                Else
                    openval = openval + rsmain2.Fields("mf1").Value
                End If
                rsmain2.MoveNext()
            Loop
        End If
        If Not IsNothing(rsmain2) Then
            If rsmain2.State = 1 Then rsmain2.Close()
            rsmain2 = Nothing
        End If

        ' Debit amounts from the same five detail tables are summed into mtamt the same way;
        ' LTrim(Val(acc)) yields the same digit string as LTrim(Str(acc)) above.
        mySql1 = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and moneydetail.pcode = " & LTrim(Val(acc))
        mySql2 = "select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and voucherdetail.pcode = " & LTrim(Val(acc))
        mySql3 = "select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Val(acc))
        mySql4 = "select sum(footerdetail.dramount) as mt from footerdetail where (mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Val(acc))
        mySql5 = "select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(dt1, 4, 2) & "-" & Mid(dt1, 1, 2) & "-" & Mid(dt1, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Val(acc))
        mySql = mySql1 & " UNION ALL " & mySql2 & " UNION ALL " & mySql3 & " UNION ALL " & mySql4 & " UNION ALL " & mySql5
        rsmain2 = Nothing
        rsmain2 = New ADODB.Recordset
        rsmain2.Open(mySql, cnX, adOpenStatic, adLockUnspecified, -1)
        If rsmain2.RecordCount > 0 Then
            rsmain2.MoveFirst()
            Do While rsmain2.EOF = False
                If IsDBNull(rsmain2.Fields("mt").Value) Then
                    mtamt = mtamt + 0
                Else
                    mtamt = mtamt + rsmain2.Fields("mt").Value
                End If
                rsmain2.MoveNext()
            Loop
        End If
        If Not IsNothing(rsmain2) Then
            If rsmain2.State = 1 Then rsmain2.Close()
            rsmain2 = Nothing
        End If

        ' Debit-side totals are added and credit-side totals subtracted, so a positive result is a
        ' debit balance. For example, mtamt 500, dbt 1200 and openamt 300 against openval 700 and
        ' crt 400 give 500 + 1200 + 300 − (700 + 400) = 900.
        retval = Val(mtamt) + Val(dbt) + Val(ppentpttot) + Val(ppenttrtot) + Val(ssentgrosstot) + Val(openamt) - (Val(openval) + Val(crt) + Val(ssenttrtot) + Val(ssentpttot) + Val(stkvalue) + Val(ppentgrosstot))

        ReturnBalance_p = retval
        ' This closes cnX only when it was opened here from constring.
        rsmain4.Close()
        rsCom.Close()
        If constring <> "" Then cnX.Close()
    End Function

End Class
