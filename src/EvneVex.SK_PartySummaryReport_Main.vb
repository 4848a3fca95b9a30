' Prepares a party summary report: it settles the reporting dates, shows a selection dialog for
' parties and options, and then runs one of two report routines. Dates come from the caller, from
' the company's year range, or from a date dialog, and are kept in the class-level cdt1 and cdt2.
' The choices made on SK_FrmCusparty's grids and checkbox become a set of flags and a
' comma-separated list of party codes. Each run pushes a row onto the caller's DispRecord stack.
' The updated stack is returned through retval11, which lets the caller replay the report later.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Collections.Specialized
Partial Public Class EvneVex

    Function SK_PartySummaryReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error moves on to the next line, so a failed query, a closed form or an
        ' index outside DispRecord does not stop the function.
        On Error Resume Next

        Dim varcmdstring As String
        Dim Cusparty As String

        Dim oErrorLog As New clsPmsErrorLog

        Dim c As New ADODB.Connection
        Dim rs As ADODB.Recordset

        c.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""
        ' The class-level cdt1 and cdt2 hold the working dates, and every later step reads those
        ' fields rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset

            varcmdstring = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(varcmdstring, c, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

            ' A blank date shows up as midnight, so "12:00:00 AM" counts as no date given. In that
            ' case the company's yearfrom..yearto range is used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                Dim formsd As Date

                formsd = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' If the date dialog returns 5, the function closes the connection and ends with
            ' Nothing, so no report is built.
            If Sk_CallDateDialog(constring, 0) = 5 Then c.Close() : Exit Function
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then c.Close() : Exit Function
            End If

        End If
        Dim ecdt1, ecdt2 As String
        ' These month-first text forms are passed to the report routine and stored in the stack,
        ' next to the plain CStr forms of the same dates.
        ecdt1 = Format(cdt1, "MM/dd/yyyy")
        ecdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Dim lookfor As Integer
        Dim balancename As String
        Dim temst As String

        Dim vtype As String
        vtype = "|SL|Sale, Transferout" ''user defined criteria code
        balancename = "Select Invoice Type Party Wise"
        ' Only parties with accounttype 1 are offered for selection, listed by name.
        Cusparty = "select party.pname as party, party.pcode as pcode from party where party.accounttype=1 order by party.pname"
        ''User Defined Custpar Call

        Call Sk_LoadCusparty(vtype, 1, "Select Type", "2000", "1", _
                        1, c, 0, "", "INCLUDE OPENING AND CLOSING", _
                        Cusparty, 0, "SELECT PARTY", _
                       "2000,1000", "1,1", 1, c, _
                       "WITH PARTY OPENING DETAIL", 1, "SELECT TYPE", _
                      "4000", "1", 1, c, "", 0, "", _
                        "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, _
                       False, balancename, "", "", False)
        Dim j As Object

        ' If the reject box is ticked, control falls through to the final Close, and the function
        ' returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")

            Else

                ' Column 1 of rows 1 and 2 holds two tick flags. If both are 1 or both are 0,
                ' lookfor is 3. If only row 1 is 1, lookfor is 1, and if only row 2 is 1, it is 2.
                ' Any other value leaves lookfor at 0.
                If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then

                    lookfor = 3

                Else

                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                        lookfor = 1

                    Else

                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                            lookfor = 2
                        End If

                    End If

                End If

                Dim lop, cntchk As Integer
                cntchk = 0

                ' A grid with only its header row has no parties, so the function stops here.
                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then c.Close() : Exit Function

                ' This builds temst from column 3 of every ticked row. For example, if the rows
                ' hold codes A, B and C and only B and C are ticked, temst is "B,C".
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then

                        If temst = "" Then

                            temst = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                        Else

                            temst = temst & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                        End If

                        lop = lop + 1
                        cntchk = cntchk + 1

                    End If

                Next
                ' If no row is ticked, all parties are treated as selected, so every code in
                ' column 3 is joined instead.
                If cntchk = 0 Then

                    For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If temst = "" Then

                            temst = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                        Else

                            temst = temst & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)

                        End If

                        lop = lop + 1
                    Next

                End If

                Dim pstkloop, pstkwithope As Integer
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then

                    pstkloop = 1

                Else

                    pstkloop = 0

                End If

                If SK_FrmCusparty.Check1.Checked = True Then
                    pstkwithope = 1
                Else
                    pstkwithope = 0

                End If

                ' The opening variant stores eleven slots (0 to 10), adding the opening flag and
                ' pstkloop. The plain variant stores nine slots (0 to 8). Each slot-0 title ends
                ' in "|PMS|5".
                If pstkwithope = 1 Then
                    ' DispStack is a local copy, so the new count reaches the caller only through
                    ' retval11. DispRecord is an array, so the writes land in the caller's own
                    ' array.
                    DispStack += 1
                    DispRecord(DispStack, 0) = "Party Summary Report With Opening|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring

                    DispRecord(DispStack, 3) = ecdt1
                    DispRecord(DispStack, 4) = ecdt2
                    DispRecord(DispStack, 5) = CStr(cdt1)

                    DispRecord(DispStack, 6) = CStr(cdt2)
                    DispRecord(DispStack, 7) = temst
                    DispRecord(DispStack, 8) = CStr(pstkwithope)

                    DispRecord(DispStack, 9) = CStr(lookfor)

                    DispRecord(DispStack, 10) = CStr(pstkloop)

                    NK_PartySummaryReport_Withopening(myform, constring, ecdt1, ecdt2, _
                                                     cdt1, cdt2, temst, pstkwithope, _
                                                      lookfor, pstkloop, LoginOperator, _
                                                     RptMenuPath, RptLegend, letterformat)

                Else
                    DispStack += 1
                    DispRecord(DispStack, 0) = "Party Summary Report|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring

                    DispRecord(DispStack, 3) = ecdt1
                    DispRecord(DispStack, 4) = ecdt2

                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)

                    DispRecord(DispStack, 7) = temst
                    DispRecord(DispStack, 8) = CStr(lookfor)

                    SK_PartySummaryReport(myform, constring, ecdt1, ecdt2, _
                                      cdt1, cdt2, temst, lookfor, LoginOperator, RptMenuPath, RptLegend, letterformat)
                End If

                ' retval11 is cleared before use, so it only ever holds this run's stack counter
                ' and record array. It is returned only when a report has been run.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)

                c.Close()
                Return retval11

            End If
        End If
        ' This is reached only when the reject box was ticked, and it returns Nothing.
        c.Close()

    End Function

End Class
