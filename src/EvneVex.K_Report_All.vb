' Builds a bank-clearing report of 'H' and 'D' mode entries in a nine-column grid on a form the
' caller passes in. K_Report_All first picks a date rule from K_RepNo. For each source code in
' k_sllist1 it writes one SQL query against the money, voucher or journal table. It then opens the
' chosen queries on one shared ADODB connection and appends one grid row per record, with a lookup
' of the first detail amount and the party name for each. Rows from the money source drive a
' progress display that can end the loops early. Both the normal end and that early jump lead to
' the same cleanup, which closes the progress display, writes a user-log entry and closes the
' connection.
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. k_sllist1 is
    ''' an array of source codes (1 money, 2 voucher, 3 journal). K_RepNo selects rule 1 to 4; any
    ''' other value leaves every query unset, so only the header and one blank row appear.
    ''' LoginOperator is passed only to the user log.
    ''' </summary>
    Public Sub K_Report_All(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal K_SlList As String, ByVal k_sllist1 As Object, ByVal K_RepNo As Integer, ByVal K_reptitle As String, ByVal LoginOperator As String)
        ' Every runtime error is skipped and execution goes on with the next statement. A failed
        ' source query shows its message and ends the report; an unreadable field does not stop it,
        ' and the grid keeps whatever was written before the failure.
        On Error Resume Next
        Dim i, k As Object
        Dim K_ErrMsg As New clsPmsErrorLog ' Class
        Dim s As New ADODB.Connection
        ' This one connection serves every query below, including the per-row detail and party
        ' lookups, so it must stay open until the cleanup at the end closes it.
        Call s.Open(constring)
        Dim ddate1, ddate2, mopdate As String
        Dim select_string, j As Integer
        Dim rptInfo, proinfo As String
        Dim pg As Long
        Dim pmsPr As Integer
        Dim al As Integer
        Dim sql_chq, sql_voucher, sql_journal As String
        ' Index 0 is money, 1 is voucher and 2 is journal. True means that source was not selected
        ' and its recordset was set to Nothing, so the grid loops must skip it.
        Dim flg(2) As Boolean
        Dim abc As Boolean
        Dim fdt1, fdt2 As Date
        ' cleardate1 holds the money query, vbnk_date the voucher query and rec_typ the journal
        ' query. Each stays unset unless its code appears in k_sllist1, and an unset String
        ' compares equal to "" in the tests below.
        Dim rec_typ As String
        Dim cleardate1, vbnk_date As String
        Dim rs_chq = New ADODB.Recordset
        Dim rs_voucher = New ADODB.Recordset
        Dim rs_journal = New ADODB.Recordset
        Dim rs_moneydetail = New ADODB.Recordset
        Dim rs_vouchdetail = New ADODB.Recordset
        Dim rs_jourdetail = New ADODB.Recordset
        Dim rs_party = New ADODB.Recordset
        Dim rs_moneyenter = New ADODB.Recordset


        If k = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        ' Font properties are read-only, so a new Font with the same name and size but bold style
        ' replaces the old one.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "|| Bank Clear Date (Other Report) ||"
        ' Both dates are shown as dd/MM/yy with two-digit years. This label text is also what the
        ' user log receives at the end, cut to 200 characters.
        myform.Label3.Text = K_reptitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        fdt1 = cdt1
        fdt2 = cdt2
        ' Rules 1 and 2 filter on mdate within the range and split on whether cleardate is filled.
        ' Rule 3 filters on cleardate within the range. Rule 4 filters on mopdate and has no
        ' ordering. In every rule codes other than 1, 2 and 3 are ignored, and a repeated code
        ' just rebuilds the same string.
        If K_RepNo = 1 Then 'As on date bank clear date
            ' An empty array has an upper bound of -1, so the loop runs zero passes and every
            ' query stays unset.
            For i = 0 To UBound(k_sllist1)
                select_string = k_sllist1(i)
                If select_string = 1 Then
                    ' The Mid calls read the Date's default string form as dd/MM/yyyy: positions
                    ' 4-5 give the month, 1-2 the day and 7-10 the year, so the literal is written
                    ' month first, as #MM/dd/yyyy#. For day 5 of month 3 that gives #03/05/
                    ' followed by the year#. val(mno) sorts the numbers numerically, so "10"
                    ' follows "9".
                    cleardate1 = "select [money].* from [money] where mop in('H','D') and  format([money].mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is not null order by val(mno)"
                ElseIf select_string = 2 Then
                    vbnk_date = "select voucher.* from voucher where mop in('H','D') and  format(voucher.mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is not null order by val(mno)"
                ElseIf select_string = 3 Then
                    rec_typ = "select journal.* from journal where mop in('H','D') and  format(journal.mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is not null order by val(mno)"
                End If
            Next
        ElseIf K_RepNo = 2 Then 'As on date not bank clear date
            For i = 0 To UBound(k_sllist1)
                select_string = k_sllist1(i)
                If select_string = 1 Then
                    cleardate1 = "select [money].* from [money] where mop in('H','D') and  format([money].mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is null order by val(mno)"
                ElseIf select_string = 2 Then
                    vbnk_date = "select voucher.* from voucher where mop in('H','D') and  format(voucher.mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is null order by val(mno)"
                ElseIf select_string = 3 Then
                    rec_typ = "select journal.* from journal where mop in('H','D') and  format(journal.mdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# and cleardate is null order by val(mno)"
                End If
            Next
        ElseIf K_RepNo = 3 Then 'Cleared Cheque report
            For i = 0 To UBound(k_sllist1)
                select_string = k_sllist1(i)
                If select_string = 1 Then
                    ' Because the between test is on cleardate, rows whose cleardate is null
                    ' cannot satisfy it and drop out without a separate null check.
                    cleardate1 = "select [money].* from [money] where mop in('H','D') and  format([money].cleardate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# order by val(mno)"
                ElseIf select_string = 2 Then
                    vbnk_date = "select voucher.* from voucher where mop in('H','D') and  format(voucher.cleardate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# order by val(mno)"
                ElseIf select_string = 3 Then
                    rec_typ = "select journal.* from journal where mop in('H','D') and  format(journal.cleardate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "# order by val(mno)"
                End If
            Next
        ElseIf K_RepNo = 4 Then 'Operation Date Report
            For i = 0 To UBound(k_sllist1)
                select_string = k_sllist1(i)
                If select_string = 1 Then
                    ' No order by clause here, so rows arrive in whatever order the database
                    ' returns them.
                    cleardate1 = "select [money].* from [money] where mop in('H','D') and  format([money].mopdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "#"
                ElseIf select_string = 2 Then
                    vbnk_date = "select voucher.* from voucher where mop in('H','D') and  format(voucher.mopdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "#"
                ElseIf select_string = 3 Then
                    rec_typ = "select journal.* from journal where mop in('H','D') and  format(journal.mopdate,'dd/MM/yy') between #" & Mid(fdt1, 4, 2) & "/" & Mid(fdt1, 1, 2) & "/" & Mid(fdt1, 7, 4) & "# and #" & Mid(fdt2, 4, 2) & "/" & Mid(fdt2, 1, 2) & "/" & Mid(fdt2, 7, 4) & "#"
                End If
            Next
        End If

        ' Rows = 2 gives header row 0 and a blank row 1. Each data loop adds a row and writes at
        ' Rows - 2. Rows 2→3 writes row 1, and 3→4 writes row 2, so data starts at row 1 and one
        ' empty row always trails.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 9
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.ColWidth(0) = 1800
        myform.MSHFlexGrid1.ColWidth(1) = 800
        myform.MSHFlexGrid1.ColWidth(2) = 1100
        myform.MSHFlexGrid1.ColWidth(3) = 1400
        myform.MSHFlexGrid1.ColWidth(4) = 1300
        myform.MSHFlexGrid1.ColWidth(5) = 2500
        myform.MSHFlexGrid1.ColWidth(6) = 1500
        myform.MSHFlexGrid1.ColWidth(7) = 1500
        myform.MSHFlexGrid1.ColWidth(8) = 1500

        ' In MSHFlexGrid alignment values, 1 is left-center and 7 is right-center. Only the amount
        ' column, and its header through ColAlignmentFixed, is right-aligned.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignment(2) = 1
        myform.MSHFlexGrid1.ColAlignment(3) = 1
        myform.MSHFlexGrid1.ColAlignment(4) = 1
        myform.MSHFlexGrid1.ColAlignment(5) = 1
        myform.MSHFlexGrid1.ColAlignment(6) = 7
        myform.MSHFlexGrid1.ColAlignmentfixed(6) = 7
        myform.MSHFlexGrid1.ColAlignment(7) = 1
        myform.MSHFlexGrid1.ColAlignment(8) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 0) = "TYPE OF"
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "NO"
        myform.MSHFlexGrid1.TextMatrix(0, 2) = "DATE"
        myform.MSHFlexGrid1.TextMatrix(0, 3) = "DD/CH NO"
        myform.MSHFlexGrid1.TextMatrix(0, 4) = "CLEAR DATE"
        myform.MSHFlexGrid1.TextMatrix(0, 5) = "PARTY NAME"
        myform.MSHFlexGrid1.TextMatrix(0, 6) = "AMT"
        myform.MSHFlexGrid1.TextMatrix(0, 7) = "BANK NAME"
        myform.MSHFlexGrid1.TextMatrix(0, 8) = "DD/CH DATE"

        ' Shrinking Rows keeps the text already in rows 0 and 1, so row 1 is blanked to drop
        ' anything left from an earlier report on the same form.
        myform.MSHFlexGrid1.TextMatrix(1, 0) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 1) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 2) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 3) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 4) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 5) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 6) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 7) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 8) = ""

        myform.MSHFlexGrid1.TextMatrix(1, 0) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 1) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 2) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 3) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 4) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 5) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 6) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 7) = ""
        myform.MSHFlexGrid1.TextMatrix(1, 8) = ""


        ' Clearing here makes the test after the three Open calls report only errors raised from
        ' this point on, not from the grid setup above.
        Err.Clear()
        If cleardate1 = "" Then
            rs_chq = Nothing
            flg(0) = True
        Else
            ' A static cursor gives a real RecordCount rather than -1, and the loops below depend
            ' on it to decide whether to read.
            rs_chq.Open(cleardate1, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
            flg(0) = False
            ' This label fills column 0 of every money row.
            sql_chq = "MONEY RECEIPT"
        End If
        If vbnk_date = "" Then
            rs_voucher = Nothing
            flg(1) = True
        Else
            rs_voucher.Open(vbnk_date, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
            flg(1) = False
            sql_voucher = "VOUCHER"
        End If
        If rec_typ = "" Then
            rs_journal = Nothing
            flg(2) = True
        Else
            rs_journal.Open(rec_typ, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
            flg(2) = False
            sql_journal = "JOURNAL"
        End If
        ' If any source query fails, its message is shown, the connection is closed if open (State
        ' 1), and the method leaves before filling the grid, without touching progress or writing
        ' the user log.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If s.State = 1 Then s.Close()
            Exit Sub
        End If

        With myform.MSHFlexGrid1
            .Rows = 2

            If flg(0) = False Then
                If rs_chq.RecordCount > 0 Then
                    rs_chq.MoveFirst()
                    abc = True
                    While Not rs_chq.EOF
                        ' AbsolutePosition is 1-based. On the first record pmsSetProcess starts
                        ' the progress display and its result is kept in al. Each later record
                        ' calls pmsProcessStatus(al, ""), and a True result jumps to Cont_Exit,
                        ' skipping all remaining money, voucher and journal rows.
                        pmsPr = rs_chq.AbsolutePosition
                        pg = pmsPr
                        proinfo = "Bank Clear Date From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(pg) = 1 Then
                            ' Only this loop starts progress, so when money is not selected al is
                            ' still 0 when pmsCloseProcess runs at Cont_Exit.
                            al = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", proinfo)
                        Else
                            If SK_ModGlobal.pmsProcessStatus(al, "") = True Then
                                GoTo Cont_Exit
                            End If
                        End If

                        rptInfo = "Gathering Information....."
                        With myform
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            ' j points at the trailing blank row that existed before the
                            ' increment, so the newly added row becomes the new trailing blank.
                            j = .MSHFlexGrid1.Rows - 2
                            .MSHFlexGrid1.TextMatrix(j, 0) = sql_chq
                            .MSHFlexGrid1.TextMatrix(j, 1) = rs_chq.Fields("mno").Value
                            ddate1 = Format(rs_chq.Fields("mdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 2) = IIf(Not IsDBNull(ddate1), ddate1, "")
                            .MSHFlexGrid1.TextMatrix(j, 3) = IIf(Not IsDBNull(rs_chq.Fields("mopno").Value), rs_chq.Fields("mopno").Value, "")
                            ddate2 = Format(rs_chq.Fields("cleardate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 4) = IIf(Not IsDBNull(ddate2), ddate2, "")

                            rs_moneydetail = Nothing
                            rs_moneydetail = (New ADODB.Recordset)
                            ' A fresh recordset is opened per row. mno is trimmed and its single
                            ' quotes doubled so it can sit inside the quoted literal. Only credit
                            ' lines with cramount > 0 qualify, and only the first is read, so an
                            ' entry with several such lines shows one amount.
                            rs_moneydetail.Open("select moneydetail.* from moneydetail where cramount>0 and mno='" & Replace(LTrim(RTrim(rs_chq.Fields("mno").Value)), "'", "''") & "'", s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                            ' With no qualifying detail line, the amount and party columns of this
                            ' row stay empty.
                            If rs_moneydetail.RecordCount > 0 Then
                                rs_moneydetail.MoveFirst()
                                ' The format always gives two decimals and no thousands separator:
                                ' 1234.5 becomes "1234.50" and 0.5 becomes "0.50".
                                .MSHFlexGrid1.TextMatrix(j, 6) = Format(rs_moneydetail.Fields("cramount").Value, "#######0.00")

                                rs_party = Nothing
                                rs_party = (New ADODB.Recordset)
                                ' pcode is joined without quotes, so it is compared as a number,
                                ' and only the first matching party row's name is used.
                                rs_party.Open("select * from party where party.pcode=" & rs_moneydetail.Fields("pcode").Value, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                                If rs_party.RecordCount > 0 Then
                                    .MSHFlexGrid1.TextMatrix(j, 5) = rs_party.Fields("pname").Value
                                Else
                                    .MSHFlexGrid1.TextMatrix(j, 5) = ""
                                End If
                                ' The party and detail recordsets are closed (State 1) and
                                ' released before the next record, because each row opens its own.
                                If Not IsNothing(rs_party) Then
                                    If rs_party.State = 1 Then
                                        rs_party.Close()
                                    End If
                                    rs_party = Nothing
                                End If
                            End If
                            If Not IsNothing(rs_moneydetail) Then
                                If rs_moneydetail.State = 1 Then
                                    rs_moneydetail.Close()
                                End If
                                rs_moneydetail = Nothing
                            End If
                            ' A DBNull bank value is written as an empty cell.
                            .MSHFlexGrid1.TextMatrix(j, 7) = IIf(Not IsDBNull(rs_chq.Fields("mopbank").Value), rs_chq.Fields("mopbank").Value, "")
                            mopdate = Format(rs_chq.Fields("mopdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 8) = IIf(Not IsDBNull(mopdate), mopdate, "")
                        End With
                        ' Without this step EOF would never be reached and the loop would not end.
                        rs_chq.MoveNext()
                    End While
                End If
            End If
            ' This loop follows the money loop but never checks progress, so it cannot be stopped
            ' early. It takes the amount from voucherdetail lines with dramount > 0 rather than
            ' cramount, and writes mopno without a DBNull test.
            If flg(1) = False Then
                If rs_voucher.RecordCount > 0 Then
                    rs_voucher.MoveFirst()
                    abc = True
                    While Not rs_voucher.EOF
                        With myform
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            j = .MSHFlexGrid1.Rows - 2
                            .MSHFlexGrid1.TextMatrix(j, 0) = sql_voucher
                            .MSHFlexGrid1.TextMatrix(j, 1) = rs_voucher.Fields("mno").Value
                            ddate1 = Format(rs_voucher.Fields("mdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 2) = IIf(Not IsDBNull(ddate1), ddate1, "")
                            .MSHFlexGrid1.TextMatrix(j, 3) = rs_voucher.Fields("mopno").Value
                            ddate2 = Format(rs_voucher.Fields("cleardate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 4) = IIf(Not IsDBNull(ddate2), ddate2, "")

                            rs_vouchdetail = Nothing
                            rs_vouchdetail = (New ADODB.Recordset)
                            ' Same quoting and trimming of mno as the money lookup, but on the
                            ' debit column.
                            rs_vouchdetail.Open("select voucherdetail.* from voucherdetail where dramount>0 and mno='" & Replace(LTrim(RTrim(rs_voucher.Fields("mno").Value)), "'", "''") & "'", s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                            If rs_vouchdetail.RecordCount > 0 Then
                                rs_vouchdetail.MoveFirst()
                                .MSHFlexGrid1.TextMatrix(j, 6) = Format(rs_vouchdetail.Fields("dramount").Value, "#######0.00")

                                rs_party = Nothing
                                rs_party = (New ADODB.Recordset)
                                rs_party.Open("select * from party where party.pcode=" & rs_vouchdetail.Fields("pcode").Value, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                                If rs_party.RecordCount > 0 Then
                                    .MSHFlexGrid1.TextMatrix(j, 5) = rs_party.Fields("pname").Value
                                Else
                                    .MSHFlexGrid1.TextMatrix(j, 5) = ""
                                End If
                                If Not IsNothing(rs_party) Then
                                    If rs_party.State = 1 Then
                                        rs_party.Close()
                                    End If
                                    rs_party = Nothing
                                End If
                            End If
                            If Not IsNothing(rs_vouchdetail) Then
                                If rs_vouchdetail.State = 1 Then
                                    rs_vouchdetail.Close()
                                End If
                                rs_vouchdetail = Nothing
                            End If

                            .MSHFlexGrid1.TextMatrix(j, 7) = IIf(Not IsDBNull(rs_voucher.Fields("mopbank").Value), rs_voucher.Fields("mopbank").Value, "")
                            ' Column 8 gets the raw mopdate value rather than dd/MM/yy text, so
                            ' its display follows the value's default string conversion, unlike
                            ' the other two sources.
                            .MSHFlexGrid1.TextMatrix(j, 8) = IIf(Not IsDBNull(rs_voucher.Fields("mopdate").Value), rs_voucher.Fields("mopdate").Value, "")
                        End With
                        rs_voucher.MoveNext()
                    End While
                End If
            End If
            ' Journal rows use journaldetail credit lines like money rows, but mdate, mopno and
            ' cleardate go into the grid without DBNull tests, and no progress check is made.
            If flg(2) = False Then
                If rs_journal.RecordCount > 0 Then
                    rs_journal.MoveFirst()
                    abc = True
                    While Not rs_journal.EOF
                        With myform
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            j = .MSHFlexGrid1.Rows - 2
                            .MSHFlexGrid1.TextMatrix(j, 0) = sql_journal
                            .MSHFlexGrid1.TextMatrix(j, 1) = rs_journal.Fields("mno").Value
                            .MSHFlexGrid1.TextMatrix(j, 2) = Format(rs_journal.Fields("mdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 3) = rs_journal.Fields("mopno").Value
                            .MSHFlexGrid1.TextMatrix(j, 4) = Format(rs_journal.Fields("cleardate").Value, "dd/MM/yy")

                            rs_jourdetail = Nothing
                            rs_jourdetail = (New ADODB.Recordset)
                            ' Same single-line lookup as the money source: the first journaldetail
                            ' row for this mno with cramount > 0.
                            rs_jourdetail.Open("select journaldetail.* from journaldetail where cramount>0 and mno='" & Replace(LTrim(RTrim(rs_journal.Fields("mno").Value)), "'", "''") & "'", s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                            If rs_jourdetail.RecordCount > 0 Then
                                rs_jourdetail.MoveFirst()
                                .MSHFlexGrid1.TextMatrix(j, 6) = Format(rs_jourdetail.Fields("cramount").Value, "#######0.00")

                                rs_party = Nothing
                                rs_party = (New ADODB.Recordset)
                                rs_party.Open("select * from party where party.pcode=" & rs_jourdetail.Fields("pcode").Value, s, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                                If rs_party.RecordCount > 0 Then
                                    .MSHFlexGrid1.TextMatrix(j, 5) = rs_party.Fields("pname").Value
                                Else
                                    .MSHFlexGrid1.TextMatrix(j, 5) = ""
                                End If
                                If Not IsNothing(rs_party) Then
                                    If rs_party.State = 1 Then
                                        rs_party.Close()
                                    End If
                                    rs_party = Nothing
                                End If
                            End If
                            If Not IsNothing(rs_jourdetail) Then
                                If rs_jourdetail.State = 1 Then
                                    rs_jourdetail.Close()
                                End If
                                rs_jourdetail = Nothing
                            End If

                            ' As in the other loops, a DBNull bank is written as an empty cell.
                            .MSHFlexGrid1.TextMatrix(j, 7) = IIf(Not IsDBNull(rs_journal.Fields("mopbank").Value), rs_journal.Fields("mopbank").Value, "")
                            mopdate = Format(rs_journal.Fields("mopdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(j, 8) = IIf(Not IsDBNull(mopdate), mopdate, "")
                        End With
                        rs_journal.MoveNext()
                    End While
                End If
            End If
        End With
' Reached after all three loops finish or when the progress check jumps out. Either way the
' progress display is closed and a log entry is written with the form title, the first 200
' characters of Label3, the connection string and LoginOperator.
Cont_Exit:
        SK_ModGlobal.pmsCloseProcess(al)
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The connection is closed here. The recordsets are only released by dropping their
        ' references, and GC.Collect asks the runtime to collect now so those ADODB wrappers can
        ' be reclaimed sooner.
        s.Close()
        rs_chq = Nothing
        rs_voucher = Nothing
        rs_journal = Nothing
        rs_moneydetail = Nothing
        rs_vouchdetail = Nothing
        rs_jourdetail = Nothing
        rs_party = Nothing
        rs_moneyenter = Nothing

        System.GC.Collect()

    End Sub
End Class
