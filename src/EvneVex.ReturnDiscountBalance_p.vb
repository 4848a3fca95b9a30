' Computes a party's balance over a date range from a database that takes #-delimited date
' literals, reached through ADODB. The single function reads the party's opening debit minus
' credit. Unless the company's year starts after the range end, it then adds cash-discount totals
' from sales-side tables and the party's debit postings across five ledger tables. It subtracts
' purchase-side discount totals and the party's credit postings. Each table group is queried as
' one UNION ALL of per-table sums, and the rows are added in a loop.
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns Nothing when the party code has no row, and the raw Double opening balance when the
    ''' year starts after cdtt2. Otherwise it returns the balance as a String with two decimals, so
    ''' callers receive an Object in all three cases.
    ''' </summary>
    Public Function ReturnDiscountBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object

        ' With errors resumed, a failed open or query does not stop the method; the failing
        ' statement is skipped and execution continues at the next one.
        On Error Resume Next
        Dim openingdate As Date
        Dim f As Date
        Dim pmserror As New clsPmsErrorLog
        Dim cts As New ADODB.Connection
        ' A non-empty connection string makes this method open its own connection; otherwise it
        ' works on Con, and the early exits close the connection only in the first case.
        If constring <> "" Then
            cts.Open(constring)
        Else
            cts = Con
        End If
        Dim ss5 As Double, ss6 As Double
        Dim ss1 As String, ss2 As String, ss3 As String, ss4 As String, ss7 As String
        Dim ss8 As Double, ss9 As Double, ss10 As Double
        Dim ss11 As String, ss12 As String
        Dim ss13 As Double, ss14 As Double, ss15 As Double, ss16 As Double
        Dim d As Double = 0
        ss8 = 0
        ss10 = 0
        Dim h As Double = 0
        ss15 = 0
        ss16 = 0

        Dim rs2 As New ADODB.Recordset
        Dim rsmain2 As New ADODB.Recordset
        Dim rsmax As New ADODB.Recordset
        ' acc is concatenated as a bare number, so party codes are matched numerically.
        ss11 = "select * from party where pcode =" & acc & ""
        rsmax = Nothing
        rsmax = New ADODB.Recordset
        rsmax.Open(ss11, cts, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown party leaves the return value unassigned, so the caller receives Nothing.
        If rsmax.RecordCount = 0 Then
            If constring <> "" Then cts.Close()
            Exit Function
        End If
        ' Only the current row's yearfrom is read, and it serves solely as the cut-off test below.
        rsmain2.Open("select * from company", cts, ADODB.CursorTypeEnum.adOpenStatic)

        f = cdtt2
        openingdate = rsmain2.Fields("yearfrom").Value
        ' Opening balance is debit opening minus credit opening; for example, 500 debit and 200
        ' credit give 300.
        ss16 = rsmax.Fields("dropening").Value - rsmax.Fields("cropening").Value
        rsmax.Close()
        ' If the year begins after the range end, nothing is summed and the opening figure is
        ' returned unformatted; otherwise the range runs from cdtt to cdtt2.
        If (openingdate > cdtt2) Then
            h = ss16
            ReturnDiscountBalance_p = h
            If constring <> "" Then cts.Close()
            Exit Function
        Else
            openingdate = cdtt
        End If

        ' The summed sales-side column is named only for account 9; for any other code ss12 stays
        ' unset.
        If acc = 9 Then
            ss12 = "cashdiscount"
        End If
        ' Each date is turned into text and rearranged with Mid, which assumes day/month/year
        ' text: characters 4-5, 1-2 and 7-10 become month-day-year between # delimiters. BETWEEN
        ' includes both ends.
        ss1 = "select sum(sale." & ss12 & ") as billtot from  sale where invdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# "
        ss2 = "select sum(transferout." & ss12 & ") as billtot from  transferout where invdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and postinginaccount = true"
        ss3 = "select sum(wholesale." & ss12 & ") as billtot from  wholesale where invdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "#"
        ' Each SELECT yields one sum row, so the union gives three rows; transfers count only when
        ' flagged as posted in accounts.
        ss11 = ss1 & " UNION ALL " & ss2 & " UNION ALL " & ss3
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(ss11, cts, ADODB.CursorTypeEnum.adOpenStatic)
        ' Null sums, from tables with no rows in range, add nothing, so ss15 ends as the total of
        ' the non-null sums.
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
            Do While Not rs2.EOF
                If IsDBNull(rs2.Fields("billtot").Value) = False Then
                    ss15 = ss15 + rs2.Fields("billtot").Value
                Else
                    ss15 = ss15 + 0
                End If
                rs2.MoveNext()
            Loop
        End If
        rs2.Close()

        ' Purchase-side discounts for the same range go into d, which is later subtracted; like
        ' the sales side, these sums carry no party filter.
        ss1 = "select sum(purchase.cashdiscountamount) as billtot from  purchase where sdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# "
        ss2 = "select sum(transferin.cashdiscountamount) as billtot from  transferin where sdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and postinginaccount = true"
        ss3 = "select sum(credit.cashdiscountamt) as billtot from  credit where creditdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and postinginaccount = true"
        ss11 = ss1 & " UNION ALL " & ss2 & " UNION ALL " & ss3
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(ss11, cts, ADODB.CursorTypeEnum.adOpenStatic)
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
            Do While Not rs2.EOF
                If IsDBNull(rs2.Fields("billtot").Value) = False Then
                    d = d + rs2.Fields("billtot").Value
                Else
                    d = d + 0
                End If
                rs2.MoveNext()
            Loop
        End If
        rs2.Close()
        '***********************************c y b cr *****************************************

        ss9 = 0
        ss6 = 0
        ss5 = 0
        ss14 = 0
        ss13 = 0
        ' Debit amounts posted to this party in five ledgers. The left joins filter on the header
        ' date, so detail rows need a matching header, except footerdetail, which carries its own
        ' mdate. LTrim strips the leading space Str gives non-negative numbers.
        ss1 = "select sum(moneydetail.dramount) as mt1 from  (moneydetail left join [money] on moneydetail.mno=money.mno) where money.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and moneydetail.pcode = " & LTrim(Str(acc))
        ss2 = "select sum(voucherdetail.dramount) as mt1 from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        ss3 = "select sum(journaldetail.dramount) as mt1 from  (journaldetail left join journal on journal.mno=journaldetail.mno)where journal.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and journaldetail.pcode = " & LTrim(Str(acc))
        ss4 = "select sum(footerdetail.dramount) as mt1 from  footerdetail  where mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and pcode = " & LTrim(Str(acc))
        ss7 = "select sum(mjournaldetail.dramount) as mt1 from  (mjournaldetail left join mjournal on mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        ' Five one-row sums, accumulated into ss10 below with nulls skipped.
        ss11 = ss1 & " UNION ALL " & ss2 & " UNION ALL " & ss3 & " UNION ALL " & ss4 & " UNION ALL " & ss7
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(ss11, cts, ADODB.CursorTypeEnum.adOpenStatic)
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
            Do While Not rs2.EOF
                If IsDBNull(rs2.Fields("mt1").Value) = False Then
                    ss10 = ss10 + rs2.Fields("mt1").Value
                Else
                    ss10 = ss10 + 0
                End If
                rs2.MoveNext()
            Loop
        End If
        rs2.Close()

        ' The same five ledgers summed on credit amounts, accumulated into ss8.
        ss1 = "select sum(moneydetail.cramount) as mf1 from  (moneydetail left join [money] on moneydetail.mno=money.mno) where money.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and moneydetail.pcode = " & LTrim(Str(acc))
        ss2 = "select sum(voucherdetail.cramount) as mf1 from  (voucherdetail left join voucher on voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and voucherdetail.pcode = " & LTrim(Str(acc))
        ss3 = "select sum(journaldetail.cramount) as mf1 from  (journaldetail left join journal on journal.mno=journaldetail.mno)where journal.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and journaldetail.pcode = " & LTrim(Str(acc))
        ss4 = "select sum(footerdetail.cramount) as mf1 from  footerdetail where mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and pcode = " & LTrim(Str(acc))
        ss7 = "select sum(mjournaldetail.cramount) as mf1 from  (mjournaldetail left join mjournal on mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Mid(openingdate, 4, 2) & "-" & Mid(openingdate, 1, 2) & "-" & Mid(openingdate, 7, 4) & "# and #" & Mid(f, 4, 2) & "-" & Mid(f, 1, 2) & "-" & Mid(f, 7, 4) & "# and mjournaldetail.pcode = " & LTrim(Str(acc))
        ss11 = ss1 & " UNION ALL " & ss2 & " UNION ALL " & ss3 & " UNION ALL " & ss4 & " UNION ALL " & ss7
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(ss11, cts, ADODB.CursorTypeEnum.adOpenStatic)
        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
            Do While Not rs2.EOF
                If IsDBNull(rs2.Fields("mf1").Value) = False Then
                    ss8 = ss8 + rs2.Fields("mf1").Value
                Else
                    ss8 = ss8 + 0
                End If
                rs2.MoveNext()
            Loop
        End If
        rs2.Close()

        '**********************************end of cyb******************************************
        h = Val(ss10) + Val(ss16) + Val(ss15) - (Val(ss8) + Val(d))
        ' Balance is debits plus opening plus sales-side discounts, minus credits and
        ' purchase-side discounts; for example, 50 + 300 + 20 - (30 + 10) = 330, returned as
        ' "330.00".
        ReturnDiscountBalance_p = Format(h, "#########0.00")
        ' Closes the connection whether it was opened here or passed in as Con.
        cts.Close()
    End Function


End Class
