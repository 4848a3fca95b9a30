' Fills the form's flex grid with a daily accounts status report built from a caller-supplied
' query, grouping records by date and then by type. The records arrive sorted by date, Type1,
' Tpno, Sno and Party. A single pass emits a highlighted date row, bold type headers and detail
' rows. Type, day and grand total rows are written whenever the date or type changes and once more
' after the last record. Rows whose Type1 is L are condensed per party and kept out of the day and
' grand totals, which sum only the other rows. A progress dialog opened on the first record can
' cancel the pass, and a user log entry is written only when the pass completes.
Partial Public Class EvneVex
    Public Sub SK_DailyStatusReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rsource As Object, ByVal P_SWORD As Object, ByVal P_TWORD As Object, ByVal P_PWORD As Object, ByVal P_NWORD As Object, ByVal P_Sname As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)
        Dim p_print As Object

        Dim varI As Integer, varDCount As Integer, varCL As Integer, varTpTag As Integer
        Dim vargheader As String, vargtype As String
        Dim varDbal As Double, varDpay As Double

        Dim varprevtag As String, vartype As String
        Dim tparty As String, tprvmrv As String
        Dim tdramt As Double, tcramt As Double, tdsamt As Double, tword As Double
        Dim tdate As String
        Dim ttqrem As Double, ttpamt As Double
        Dim lnI As Integer

        Dim ADOCOMM1 As ADODB.Connection
        Dim intprogress As Long, strgtext As String, lngcount As Double, varprogress As Integer

        ' Every later error is skipped rather than raised. If the query cannot be opened,
        ' RecordCount fails, lngcount stays 0, the loop is never entered, and the grid keeps only
        ' its header and blank rows.
        On Error Resume Next
        Dim clsErr As New clsPmsErrorLog
        ADOCOMM1 = New ADODB.Connection
        ADOCOMM1.Open(constring)

        Dim myadors1 As New ADODB.Recordset, strfind As String

        If p_print = 0 Then
            Call myform.Show()
        Else
            Call myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' Label3 carries the report title with the date range in dd/MM/yy, and its text is reused
        ' as the user log entry at the end.
        myform.Label3.Text = "Daily Accounts Status Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.text = "|| Daily Cheque List Accounts Special ||"

        With myform
            .MSHFlexGrid1.Clear()
            ' Two rows leave the header row plus one blank row. Every later row is appended by
            ' reading Rows as the new index and then growing Rows by one.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)


            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE / TYPE / INVNO")
            .MSHFlexGrid1.set_ColWidth(0, 2500)
            ' In the flex grid alignment settings, 1 is left-centre and 7 (used for the two amount
            ' columns) is right-centre.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "DR AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "CR AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(4, 3000)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            myadors1 = Nothing
            myadors1 = New ADODB.Recordset

            ' P_Rsource must be a statement that can take a trailing ORDER BY. The ordering is
            ' what makes the change detection below work, because each date, and each type within
            ' a date, must arrive as one contiguous run. A static cursor is used so that
            ' RecordCount is known before the loop starts.
            myadors1.Open(("" & P_Rsource) & " Order By Sdate,Type1,Tpno,Sno,Party", ADOCOMM1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            lngcount = myadors1.RecordCount

            If lngcount > 0 Then
                While (Not myadors1.EOF)
                    ' AbsolutePosition is 1 only on the first record, so the progress dialog is
                    ' opened once. Every later record polls it through the handle lnI for a cancel
                    ' request.
                    varprogress = myadors1.AbsolutePosition
                    intprogress = varprogress
                    strgtext = "Daily Account Status Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(intprogress) = 1 Then
                        lnI = pmsSetProcess("Please Wait !!! Preparing Report.....", strgtext)
                    Else

                        ' On cancel the method closes the recordset and connection and returns.
                        ' Rows written so far stay in the grid, and the user log entry and
                        ' pmsCloseProcess are skipped.
                        If pmsProcessStatus(lnI, "") = True Then
                            myadors1.Close()
                            ADOCOMM1.Close()
                            Exit Sub
                        End If

                    End If
                    strfind = "Gathering Information....."
                    tdate = myadors1.Fields("Sdate").Value
                    ' varprevtag starts empty, so the first record always opens a date section. At
                    ' that point varTpTag and varDCount are still 0, so no totals are written
                    ' before it.
                    If UCase(tdate) <> UCase(varprevtag) Then
                        ' Closes the type group that just ended, but only if it had at least two
                        ' detail rows or parties: a group of 3 gets a TOTAL row, while a group of
                        ' 1 gets none. For an L group, the pending blank row at the bottom is
                        ' reused and the label goes in column 1.
                        If varTpTag > 1 Then
                            varI = .MSHFlexGrid1.Rows
                            If LTrim(RTrim(vartype)) <> "L" Then
                                .MSHFlexGrid1.Rows = varI + 1
                            End If
                            If LTrim(RTrim(vartype)) = "L" Then varI = varI - 1
                            If LTrim(RTrim(vartype)) = "L" Then .MSHFlexGrid1.set_TextMatrix(varI, 1, "TOTAL :") Else .MSHFlexGrid1.set_TextMatrix(varI, 0, "TOTAL : ")

                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(ttpamt), "########0.00"))

                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(ttqrem), "########0.00"))
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' The day total is skipped when the day ended on an L row, because that
                        ' total is written when the L run begins in the type-change branch.
                        ' varDCount counts the non-L type groups of the day, so a day with only
                        ' one such group shows no day total.
                        If LTrim(RTrim(vartype)) <> "L" Then
                            If varDCount > 1 Then
                                varI = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = varI + 1
                                .MSHFlexGrid1.row = varI
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 0, "DAY TOTAL : ")
                                .MSHFlexGrid1.row = varI
                                .MSHFlexGrid1.Col = 2
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(varDbal), "########0.00"))
                                .MSHFlexGrid1.row = varI
                                .MSHFlexGrid1.Col = 3
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(varDpay), "########0.00"))
                            End If
                        End If
                        varI = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = varI + 1
                        ' The date row shows Sdate as dd/MM/yy, with a yellow background in column
                        ' 0.
                        .MSHFlexGrid1.set_TextMatrix(varI, 0, Format(myadors1.Fields("Sdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.Row = varI
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        ' Resetting vargheader to empty forces the type-change branch to run for
                        ' this record too. That branch also clears tprvmrv, so party merging never
                        ' spans two dates.
                        ttpamt = 0
                        ttqrem = 0
                        varTpTag = 0
                        varDbal = 0
                        varDpay = 0
                        varDCount = 0
                        vargtype = ""
                        vargheader = ""
                        ' varCL counts the dates whose first record is not L. The grand total
                        ' appears only once this count reaches 2.
                        If myadors1.Fields("Type1").Value <> "L" Then
                            varCL = varCL + 1
                        End If
                    End If
                    varprevtag = myadors1.Fields("Sdate").Value
                    vargtype = myadors1.Fields("Type").Value

                    If UCase(vargtype) <> UCase(vargheader) Then
                        If varTpTag > 1 Then
                            varI = .MSHFlexGrid1.Rows
                            If LTrim(RTrim(vartype)) <> "L" Then
                                .MSHFlexGrid1.Rows = varI + 1
                            End If
                            If LTrim(RTrim(vartype)) = "L" Then varI = varI - 1
                            If LTrim(RTrim(vartype)) = "L" Then .MSHFlexGrid1.set_TextMatrix(varI, 1, "TOTAL : ") Else .MSHFlexGrid1.set_TextMatrix(varI, 0, "TOTAL : ")
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(ttpamt), "########0.00"))
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(ttqrem), "########0.00"))
                            .MSHFlexGrid1.row = varI
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                        ' Entering an L group writes the day total for the non-L groups seen so
                        ' far in this day. This is why the date-change and end-of-data paths skip
                        ' the day total when the last row was L.
                        If myadors1.Fields("Type1").Value = "L" Then
                            If varDCount > 1 Then
                                varI = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = varI + 1
                                .MSHFlexGrid1.Row = varI
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 0, "DAY TOTAL : ")
                                .MSHFlexGrid1.Row = varI
                                .MSHFlexGrid1.Col = 2
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(varDbal), "########0.00"))
                                .MSHFlexGrid1.Row = varI
                                .MSHFlexGrid1.Col = 3
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(varDpay), "########0.00"))

                            End If


                        End If
                        ' An L group gets a blank spacer row before its header. Its first party is
                        ' later written into the header row itself, with the party in column 1
                        ' beside the type in column 0.
                        If myadors1.Fields("Type1").Value = "L" Then
                            varI = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = varI + 1
                        End If
                        varI = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = varI + 1
                        .MSHFlexGrid1.set_TextMatrix(varI, 0, myadors1.Fields("Type").Value)
                        .MSHFlexGrid1.Row = varI
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        ttpamt = 0
                        ttqrem = 0
                        varTpTag = 0
                        ' Clearing tprvmrv makes the first L record of the group start a new party
                        ' row rather than merge into an earlier one.
                        tprvmrv = ""
                        If myadors1.Fields("Type1").Value <> "L" Then
                            varDCount = varDCount + 1
                        End If

                    End If
                    vargheader = myadors1.Fields("Type").Value
                    ' Non-L records each get their own row, with Sno in column 0, and they feed
                    ' the type, day and grand totals.
                    If myadors1.Fields("Type1").Value <> "L" Then
                        varI = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = varI + 1
                        .MSHFlexGrid1.set_TextMatrix(varI, 0, myadors1.Fields("Sno").Value)
                        .MSHFlexGrid1.set_TextMatrix(varI, 1, myadors1.Fields("Party").Value)
                        .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(myadors1.Fields("Dramount").Value), "########0.00"))
                        ' The totals are summed from the formatted cell text, not from the raw
                        ' field, so they match what is displayed. For example, a Dramount of
                        ' 12.3456 shows as 12.35 and adds 12.35 to each total. The format has no
                        ' group separators, so Val reads the whole number back.
                        varDbal = Val(varDbal) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 2))
                        ttpamt = Val(ttpamt) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 2))
                        ' tdsamt here, and tword for credits, are never reset, so they accumulate
                        ' every non-L row of the report for the grand total.
                        tdsamt = Val(tdsamt) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 2))

                        .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(myadors1.Fields("Cramount").Value), "########0.00"))
                        varDpay = Val(varDpay) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 3))
                        ttqrem = Val(ttqrem) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 3))
                        tword = Val(tword) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 3))

                        If Not IsDBNull(myadors1.Fields("Remarks").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(varI, 4, myadors1.Fields("Remarks").Value)
                        End If
                        ' varTpTag counts the detail rows of the current type group and feeds the
                        ' two-or-more test for the TOTAL row.
                        varTpTag = Val(varTpTag) + 1
                    Else
                        ' L records are condensed per party. A party that differs from the
                        ' previous record's party fills the pending blank row and appends a new
                        ' blank one. Consecutive records of the same party add their amounts into
                        ' that party's row. L amounts feed only the type total.
                        tparty = myadors1.Fields("Party").Value
                        If UCase(tparty) <> UCase(tprvmrv) Then
                            varI = .MSHFlexGrid1.Rows

                            .MSHFlexGrid1.Rows = varI + 1

                            ' varI - 1 is the blank row left at the end of the grid, so the party
                            ' lands there and the newly appended row becomes the next pending
                            ' blank.
                            varI = varI - 1
                            .MSHFlexGrid1.set_TextMatrix(varI, 1, myadors1.Fields("Party").Value)
                            .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(myadors1.Fields("Dramount").Value), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(myadors1.Fields("Cramount").Value), "########0.00"))
                            ttqrem = Val(ttqrem) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 3))
                            ttpamt = Val(ttpamt) + Val(.MSHFlexGrid1.get_TextMatrix(varI, 2))

                            varTpTag = Val(varTpTag) + 1
                        Else
                            ' varI still indexes the row written for this party, because no row is
                            ' appended between same-party records of one group; any date or type
                            ' change clears tprvmrv first.
                            tcramt = myadors1.Fields("Cramount").Value
                            tdramt = myadors1.Fields("Dramount").Value
                            .MSHFlexGrid1.set_TextMatrix(varI, 2, Val(.MSHFlexGrid1.get_TextMatrix(varI, 2)) + Val(tdramt))
                            .MSHFlexGrid1.set_TextMatrix(varI, 3, Val(.MSHFlexGrid1.get_TextMatrix(varI, 3)) + Val(tcramt))
                            ttqrem = Val(ttqrem) + Val(tcramt)
                            ttpamt = Val(ttpamt) + Val(tdramt)
                        End If
                        tprvmrv = myadors1.Fields("Party").Value

                    End If
                    ' vartype keeps the previous record's Type1, so the total logic at the next
                    ' change knows how the group that just ended was laid out.
                    vartype = myadors1.Fields("Type1").Value

                    myadors1.MoveNext()
                End While

                ' After the last record, the final type and day totals are flushed with the same
                ' tests as inside the loop. For an L group, this path always appends a new row
                ' instead of reusing the pending blank, so that blank row stays empty above the
                ' TOTAL.
                If varTpTag > 1 Then
                    varI = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = varI + 1
                    If LTrim(RTrim(vartype)) = "L" Then


                        .MSHFlexGrid1.set_TextMatrix(varI, 1, "TOTAL : ")
                    Else
                        .MSHFlexGrid1.set_TextMatrix(varI, 0, "TOTAL : ")
                    End If


                    .MSHFlexGrid1.row = varI
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.row = varI
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(ttpamt), "########0.00"))

                    .MSHFlexGrid1.row = varI
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(ttqrem), "########0.00"))
                    .MSHFlexGrid1.row = varI
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                End If
                ' This is the final day total, skipped when the report ends inside an L run or
                ' when the last day had fewer than two non-L type groups.
                If LTrim(RTrim(vartype)) <> "L" Then
                    If varDCount > 1 Then
                        varI = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = varI + 1
                        .MSHFlexGrid1.Row = varI
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(varI, 0, "DAY TOTAL : ")
                        .MSHFlexGrid1.Row = varI
                        .MSHFlexGrid1.Col = 2
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(varDbal), "########0.00"))
                        .MSHFlexGrid1.Row = varI
                        .MSHFlexGrid1.Col = 3
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(varDpay), "########0.00"))


                    End If
                End If
                ' A blank row separates the grand total from the report. Its figures are the
                ' running non-L debit and credit sums, so L amounts are excluded.
                If varCL > 1 Then
                    varI = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = varI + 1
                    varI = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = varI + 1
                    .MSHFlexGrid1.Row = varI
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(varI, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = varI
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(varI, 2, Format(Val(tdsamt), "########0.00"))
                    .MSHFlexGrid1.Row = varI
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(varI, 3, Format(Val(tword), "########0.00"))
                End If
            End If

            ' A State of 1 is adStateOpen, so the recordset is closed only if it actually opened.
            If Not IsNothing(myadors1) Then
                If myadors1.State = 1 Then myadors1.Close()
                myadors1 = Nothing
            End If
            ' One extra blank row is appended at the end, and the header row is fixed. The
            ' selection is then placed on the first data row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' The log entry uses the form caption and at most the first 200 characters of the
            ' title. It and pmsCloseProcess run only when the loop was not cancelled.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(lnI)
        End With
        ADOCOMM1.Close()

        myadors1 = Nothing
        GC.Collect()

    End Sub
End Class
