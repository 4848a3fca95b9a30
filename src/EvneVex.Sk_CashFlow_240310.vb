' Builds a monthly cash flow summary in the form's grid from an ADODB connection it opens itself.
' Daily debit and credit totals are unioned from four detail tables for parties of account type 16
' within the date range. The rows are then folded into one grid row per month label, with a yellow
' grand total row when at least two records were read. A progress process is registered on the
' first record and polled on later ones so the user can cancel. At the end the process is closed
' and a user log entry is written.
Partial Public Class EvneVex
    Public Sub Sk_CashFlow_240310(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' With On Error Resume Next, any failing statement is skipped. If the query fails,
        ' l_rowcount stays 0 and the grid keeps only its header row.
        On Error Resume Next
        Dim i As Object
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim DBConnection As New ADODB.Connection
        DBConnection.Open(constring)
        Dim cmdstr As String, cmdstr1 As String, cmdstr2 As String, cmdstr3 As String, L_Mth As String, L_Pname As String, L_Smonth As String
        Dim l_Kdebit As Double, L_Transtype As String, l_Kcredit As Double, ltempmonth As String
        Dim l_rowcount As Integer, l_dramount As Double, l_cramount As Double, l_gdkredittotal As Double, l_gdkdebittotal As Double
        Dim l_Kbkdebit As Double, l_Kbkcredit As Double, L_clrow As Integer, L_crow As Integer
        Dim l_BatchName As String, l_process As Long, l_qry As String, l_num As Integer, l_pid As Integer
        Dim l_npdebit As Double, l_npcredit As Double, l_kbradebit As Double, l_kbracredit As Double, l_kbrbdebit As Double, l_kbrbcredit As Double
        Dim rs As New ADODB.Recordset
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Monthly Cash Flow Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.text = "|| Monthly Cash Flow Summary (Accounts Special) ||"
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            ' Four columns hold the month label, the inflow total, the outflow total and the net
            ' flow.
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "IN FLOW")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "OUT FLOW")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "NET FLOW")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            ' Each branch tags its source with a Type literal and groups by the exact day (Mdate),
            ' not by month. The month label comes from Format 'MMM YY'. p_Dt1 and p_Dt2 go between
            ' # delimiters, so they must be in a date form the database accepts.
            cmdstr = "Select '1' As Type,Format(Moneydetail.Mdate,'MMM YY') As Smonth,Moneydetail.Mdate As Mdate,Sum(Moneydetail.Cramount) As Cramount,Sum(Moneydetail.Dramount) As Dramount From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#  And Party.accounttype = (16) Group By Moneydetail.Mdate"
            cmdstr1 = "Select '2' As Type,Format(Voucherdetail.Mdate,'MMM YY') As Smonth,Voucherdetail.Mdate As Mdate,Sum(Voucherdetail.Cramount) As Cramount,Sum(Voucherdetail.Dramount) As Dramount From Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode Where Voucherdetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#  And Party.accounttype = (16) Group By Voucherdetail.Mdate"
            cmdstr2 = "Select '3' As Type,Format(Journaldetail.Mdate,'MMM YY') As Smonth,Journaldetail.Mdate As Mdate,Sum(Journaldetail.Cramount) As Cramount,Sum(Journaldetail.Dramount) As Dramount From Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode Where Journaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#  And Party.accounttype = (16) Group By Journaldetail.Mdate"
            cmdstr3 = "Select '4' As Type,Format(Mjournaldetail.Mdate,'MMM YY') As Smonth,Mjournaldetail.Mdate As Mdate,Sum(Mjournaldetail.Cramount) As Cramount,Sum(Mjournaldetail.Dramount) As Dramount From Mjournaldetail INNER JOIN Party On Mjournaldetail.Pcode = Party.Pcode Where Mjournaldetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#  And Party.accounttype = (16) Group By Mjournaldetail.Mdate"
            rs = Nothing
            rs = New ADODB.Recordset
            ' UNION drops duplicate rows, but the Type column keeps rows from different tables
            ' apart. Ordering by Mdate keeps each month's days together, which the month-change
            ' test below relies on. The static cursor gives RecordCount and AbsolutePosition.
            rs.Open(cmdstr & " UNION " & cmdstr1 & " UNION " & cmdstr2 & " UNION " & cmdstr3 & " Order By Mdate", DBConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            l_rowcount = rs.RecordCount
            If l_rowcount > 0 Then
                Do While Not rs.EOF
                    l_num = rs.AbsolutePosition
                    l_process = l_num
                    l_BatchName = "Monthly Cash Flow Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The first record creates the progress process. Each later record asks
                    ' pmsProcessStatus whether to stop. If it says yes, the method returns at once
                    ' and leaves the grid partly filled.
                    If Val(l_process) = 1 Then
                        l_pid = pmsSetProcess("Please Wait !!! Preparing Report.....", l_BatchName)
                    Else
                        If pmsProcessStatus(l_pid, "") Then
                            rs.Close()
                            DBConnection.Close()
                            Exit Sub
                        End If
                    End If
                    l_qry = "Gathering Information....."
                    L_Smonth = rs.Fields("Smonth").Value
                    ' A new grid row starts only when the month label changes. L_Mth is empty at
                    ' first, so the first record always opens a row. For example, days 03 Jan 24,
                    ' 15 Jan 24 and 02 Feb 24 land in rows 1, 1 and 2.
                    If L_Smonth <> L_Mth Then
                        L_crow = .MSHFlexGrid1.Rows
                    End If
                    .MSHFlexGrid1.Rows = L_crow + 1
                    .MSHFlexGrid1.SET_TextMatrix(L_crow, 0, L_Smonth)
                    L_clrow = L_clrow + 1
                    L_Mth = rs.Fields("Smonth").Value
                    ' Dramount goes to the IN FLOW column and Cramount to OUT FLOW. Null sums
                    ' count as 0.
                    l_Kcredit = IIf(IsDBNull(rs.Fields("Dramount").Value), 0, rs.Fields("Dramount").Value)
                    l_Kdebit = IIf(IsDBNull(rs.Fields("Cramount").Value), 0, rs.Fields("Cramount").Value)
                    l_kbradebit = Val(l_kbradebit) + Val(l_Kcredit)
                    ' l_npdebit and l_kbracredit are the running totals that feed the grand total
                    ' row.
                    l_npdebit = Val(l_npdebit) + Val(l_Kcredit)
                    l_npcredit = Val(l_npcredit) + Val(l_Kdebit)
                    l_kbracredit = Val(l_kbracredit) + Val(l_Kdebit)
                    ' Each cell is accumulated through its own text. The code reads it with Val,
                    ' adds the day's amount, then reformats it to two decimals. For example,
                    ' "100.00" plus 50.5 becomes "150.50". Net flow is recomputed after each
                    ' record as inflow minus outflow.
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 1, Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 1)) + Val(l_Kcredit))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 1)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 2, Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 2)) + Val(l_Kdebit))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 2)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 3, Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 1)) - Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 2)))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 3)), "########0.00"))
                    ltempmonth = L_Smonth
                    rs.MoveNext()
                Loop
                ' L_clrow counts records, not months, so two days in one month still produce a
                ' total. A blank spacer row is added first, then the total row. With a header and
                ' two month rows, the spacer is index 3 and the total is index 4.
                If L_clrow > 1 Then
                    L_crow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = L_crow + 1
                    L_crow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = L_crow + 1
                    For i = 0 To 3
                        ' Cell colour applies to the current selection, so each cell of the total
                        ' row is selected in turn before it is painted.
                        .mshflexgrid1.row = L_crow
                        .mshflexgrid1.col = i
                        .mshflexgrid1.cellbackcolor = Color.Yellow
                    Next
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 1, Format(Val(l_npdebit), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 2, Format(Val(l_kbracredit), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 3, Val(.MSHFlexGrid1.GET_TextMatrix(L_crow, 1)) - Val(.MSHFlexGrid1.GET_TextMatrix(L_crow, 2)))
                    .MSHFlexGrid1.set_TextMatrix(L_crow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(L_crow, 3)), "########0.00"))
                End If
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            ' An empty row is appended after the data. FixedRows keeps the header pinned, and the
            ' selection moves to the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' If no records were read, l_pid is still 0 when it is passed here.
            Call pmsCloseProcess(l_pid)
            ' The form caption and at most the first 200 characters of the label text are logged
            ' for the operator.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        DBConnection.Close()
        rs = Nothing
        ' A garbage collection is forced after the connection and recordset references are
        ' dropped.
        GC.Collect()
    End Sub
End Class
