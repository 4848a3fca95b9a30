' Computes one party account's balance for a date range through ADO and returns it. The function
' reads the party's opening debit minus credit. It then runs four UNION ALL queries in turn, each
' summing one column across several transaction tables between cdtt and cdtt2, and nets the four
' totals against the opening figure. The connection is opened from constring or taken from Con.
' The single recordset variable rsttb is reopened and closed for each query, so each block has to
' finish before the next one starts.
Imports ADODB
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class EvneVex
    ''' <summary>
    ''' With no As clause the result is an Object. It is Nothing when acc has no party row, the
    ''' unformatted opening Double when the company year starts after cdtt2, and otherwise a String
    ''' with two decimals.
    ''' </summary>
    Public Function ReturnRoundBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' Errors never reach the caller: a failing statement is skipped and execution carries on
        ' with the next one.
        On Error Resume Next
        Dim k As clsPmsErrorLog
        k = New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        ' A non-empty constring takes priority, and only then does this function own the
        ' connection it opens.
        If constring <> "" Then
            conn.Open(constring)
        Else
            conn = Con
        End If
        Dim rstr, scr1, scr2, scr3, scr4, scr5, sfild As String
        Dim rsttb As New ADODB.Recordset
        Dim rstcomp As New ADODB.Recordset
        Dim rstact As New ADODB.Recordset
        Dim opbal As Double
        Dim dr As Double
        Dim cr As Double
        Dim tr As Double
        Dim cLB As Double
        Dim yrfrom As Date
        Dim asdon As Date
        Dim dronlyopen As Double
        cLB = 0
        opbal = 0
        dronlyopen = 0
        rstr = "Select * from party where pcode =" & acc & ""
        rstact = Nothing
        rstact = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic, which makes RecordCount return a real count, so the zero
        ' test below can detect a missing party.
        rstact.Open(rstr, conn, 3)
        If rstact.RecordCount = 0 Then
            rstact.Close()
            If constring <> "" Then conn.Close()
            Exit Function
        End If
        rstcomp = Nothing
        rstcomp = New ADODB.Recordset
        rstcomp.Open("Select * from company", conn, 3)
        asdon = cdtt2
        yrfrom = rstcomp.Fields("yearfrom").Value
        ' The opening balance is kept debit-positive; for example, dropening 500 and cropening 200
        ' give 300.
        dronlyopen = rstact.Fields("dropening").Value - rstact.Fields("cropening").Value
        asdon = cdtt2
        yrfrom = rstcomp.Fields("yearfrom").Value
        rstact.Close()
        rstcomp.Close()
        ' When the financial year begins after the range end, none of the range's transactions
        ' count, so only the opening balance is returned.
        If yrfrom > cdtt2 Then
            cLB = dronlyopen
            ReturnRoundBalance_p = cLB
            If constring <> "" Then conn.Close()
            Exit Function
        End If
        ' From here yrfrom holds the range start cdtt rather than the company year start, and
        ' every query below uses it as the lower bound.
        yrfrom = cdtt
        ' The column name is spliced into each document-table query below, and it is set to
        ' roundedoff only for account 8.
        If acc = 8 Then sfild = "roundedoff"
        ' Each date is rebuilt as a #month-day-year# literal from its text form. When the text is
        ' dd/mm/yyyy, 05/03/2024 gives #03-05-2024#, so day and month must each be two digits.
        ' BETWEEN includes both end dates.
        scr1 = "Select sum(sale." & sfild & ") As billtot from  sale where invdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# "
        ' Transfer-out and debit rows are counted only when postinginaccount is True.
        scr2 = "Select sum(transferout." & sfild & ") As billtot from  transferout where invdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And postinginaccount = True"
        scr3 = "Select sum(wholesale." & sfild & ") As billtot from  wholesale where invdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "#"
        scr4 = "Select sum(debit." & sfild & ") As billtot from  debit where creditdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And postinginaccount = True"
        ' UNION ALL keeps one row per table even when two tables have the same sum; plain UNION
        ' would merge two rows of 150 into one and lose 150.
        rstr = scr1 & " UNION ALL " & scr2 & " UNION ALL " & scr3 & " UNION ALL " & scr4
        rsttb = Nothing
        rsttb = New ADODB.Recordset
        rsttb.Open(rstr, conn, 3)
        If rsttb.RecordCount > 0 Then
            rsttb.MoveFirst()
            Do While Not rsttb.EOF
                ' SUM over no matching rows yields NULL, so such a table adds nothing to the
                ' total.
                If IsDBNull(rsttb.Fields("billtot").Value) = False Then
                    opbal = opbal + rsttb.Fields("billtot").Value
                Else
                    opbal = opbal + 0
                End If
                rsttb.MoveNext()
            Loop
        End If
        ' rsttb is closed and cleared so the next block can reopen it fresh.
        If IsNothing(rsttb) = False Then
            If rsttb.State = 1 Then
                rsttb.Close()
            End If
            rsttb = Nothing
        End If

        ' Purchase, transfer-in and credit totals are gathered into cr, which is added to the
        ' balance rather than subtracted.
        scr1 = "Select sum(purchase." & sfild & ") As billtot from  purchase where sdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# "
        scr2 = "Select sum(transferin." & sfild & ") As billtot from  transferin where sdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And postinginaccount = True"
        scr3 = "Select sum(credit." & sfild & ") As billtot from  credit where creditdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And postinginaccount = True"
        rstr = scr1 & " UNION ALL " & scr2 & " UNION ALL " & scr3
        rsttb = Nothing
        rsttb = New ADODB.Recordset
        rsttb.Open(rstr, conn, 3)
        If rsttb.RecordCount > 0 Then
            rsttb.MoveFirst()
            Do While Not rsttb.EOF
                If IsDBNull(rsttb.Fields("billtot").Value) = False Then
                    cr = cr + rsttb.Fields("billtot").Value
                Else
                    cr = cr + 0
                End If
                rsttb.MoveNext()
            Loop
        End If
        If IsNothing(rsttb) = False Then
            If rsttb.State = 1 Then
                rsttb.Close()
            End If
            rsttb = Nothing
        End If

        ' These voucher-type queries filter on the party code, unlike the document tables above.
        ' Each detail table is joined to its header so that the header's mdate bounds the range,
        ' except footerdetail, which carries its own mdate.
        scr1 = "Select sum(moneydetail.cramount) As mf1 from  (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And moneydetail.pcode = " & LTrim(Str(acc))
        scr2 = "Select sum(voucherdetail.cramount) As mf1 from(voucherdetail left join voucher On voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And voucherdetail.pcode = " & LTrim(Str(acc))
        scr3 = "Select sum(journaldetail.cramount) As mf1 from  (journaldetail left join journal On journal.mno=journaldetail.mno)where journal.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And journaldetail.pcode = " & LTrim(Str(acc))
        scr4 = "Select sum(mjournaldetail.cramount) As mf1 from  (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And mjournaldetail.pcode = " & LTrim(Str(acc))
        scr5 = "Select sum(footerdetail.cramount) As mf1 from  footerdetail  where mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And pcode = " & LTrim(Str(acc))
        rstr = scr1 & " UNION ALL " & scr2 & " UNION ALL " & scr3 & " UNION ALL " & scr4 & " UNION ALL " & scr5
        rsttb = Nothing
        rsttb = New ADODB.Recordset
        rsttb.Open(rstr, conn, 3)
        If rsttb.RecordCount > 0 Then
            rsttb.MoveFirst()
            Do While Not rsttb.EOF
                If IsDBNull(rsttb.Fields("mf1").Value) = False Then
                    tr = tr + rsttb.Fields("mf1").Value
                Else
                    tr = tr + 0
                End If
                rsttb.MoveNext()
            Loop
        End If
        If IsNothing(rsttb) = False Then
            If rsttb.State = 1 Then
                rsttb.Close()
            End If
            rsttb = Nothing
        End If

        ' The debit query repeats the credit one over the same five sources. The money rows here
        ' are filtered on moneydetail.mdate instead of money.mdate.
        scr1 = "Select sum(mjournaldetail.dramount) As mt1 from  (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And mjournaldetail.pcode = " & LTrim(Str(acc))
        scr2 = "Select sum(moneydetail.dramount) As mt1 from ( moneydetail left join [money] On money.mno=moneydetail.mno)where moneydetail.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And moneydetail.pcode = " & LTrim(Str(acc))
        scr3 = "Select sum(voucherdetail.dramount) As mt1 from  (voucherdetail left join voucher On voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And voucherdetail.pcode = " & LTrim(Str(acc))
        scr4 = "Select sum(journaldetail.dramount) As mt1 from  (journaldetail left join journal On journal.mno=journaldetail.mno)where journal.mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And journaldetail.pcode = " & LTrim(Str(acc))
        scr5 = "Select sum(footerdetail.dramount) As mt1 from  footerdetail  where mdate between #" & Mid(yrfrom, 4, 2) & "-" & Mid(yrfrom, 1, 2) & "-" & Mid(yrfrom, 7, 4) & "# And #" & Mid(asdon, 4, 2) & "-" & Mid(asdon, 1, 2) & "-" & Mid(asdon, 7, 4) & "# And pcode = " & LTrim(Str(acc))
        rstr = scr1 & " UNION ALL " & scr2 & " UNION ALL " & scr3 & " UNION ALL " & scr4 & " UNION ALL " & scr5
        rsttb = Nothing
        rsttb = New ADODB.Recordset
        rsttb.Open(rstr, conn, 3)
        If rsttb.RecordCount > 0 Then
            rsttb.MoveFirst()
            Do While Not rsttb.EOF
                If IsDBNull(rsttb.Fields("mt1").Value) = False Then
                    dr = dr + rsttb.Fields("mt1").Value
                Else
                    dr = dr + 0
                End If
                rsttb.MoveNext()
            Loop
        End If
        If IsNothing(rsttb) = False Then
            If rsttb.State = 1 Then
                rsttb.Close()
            End If
            rsttb = Nothing
        End If

        ' The balance is debits plus cr plus the opening balance, minus credits and sale-side
        ' totals. For example, dr 100, cr 50, opening 20, tr 30 and opbal 40 give 170 - 70 = 100.
        cLB = Val(dr) + Val(cr) + Val(dronlyopen) - (Val(tr) + Val(opbal))

        ' The result is a string with at least one integer digit and exactly two decimals, such as
        ' 100.00 or -12.50.
        ReturnRoundBalance_p = Format(cLB, "#########0.00")
        ' Unlike the early exits, this closes the connection whether it was opened here or passed
        ' in as Con.
        conn.Close()
    End Function
End Class
