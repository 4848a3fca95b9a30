' Gathers the settings for a GST sale based tax report, records them on a display stack and then
' runs MR_GstInputOutput. Both functions follow the same path. They settle a date range, from the
' passed dates or the company table's yearfrom/yearto, and then call Sk_CallDateDialog.
' Sk_LoadCusparty then shows choices whose answers are read back from SK_FrmCusparty's grid, check
' box and text box. The class-level cdt1, cdt2, h_cdt1, WArea and retval11 are shared across
' calls. The main version also lets one CompanySub row supply an .accdb connection string, while
' the SingleYear version skips that step and passes an empty one.
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 holding the stack number under key "1" and the parameter array under key
    ''' "2". Every early Exit Function returns Nothing instead.
    ''' </summary>
    Function MR_GstInputOutput_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        Dim i As Integer
        ' A failing statement, such as opening the connection, is skipped silently and the next
        ' one runs, so later queries can run on a connection that never opened.
        On Error Resume Next
        Dim funinit As New clsPmsErrorLog
        Dim cnx As New ADODB.Connection
        cnx.Open(constring)
        Dim rs As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        ' Only this branch reads the company table; the query's first row gives the year bounds.
        If UseReportDateUniv = False Then
            Dim rsc As New ADODB.Recordset
            Dim dm
            dm = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(dm, cnx, ADODB.CursorTypeEnum.adOpenStatic)
            ' Either date counts as missing if it equals the time-only value 12:00:00 AM, which is
            ' what an unset Date holds; the company year bounds then replace both dates.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsc.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else : cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsc.Close()
            ' Here the date dialog is always shown, whereas the other branch shows it only for
            ' missing dates. A result of 5 closes the connection and returns Nothing.
            If (Sk_CallDateDialog(constring, 0) = 5) Then cnx.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then cnx.Close() : Exit Function
            End If
        End If

        ' Both strings put the month first, then the day, then a four-digit year.
        Dim dt As String = Format(cdt1, "MM/dd/yyyy")
        Dim dt1 As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim mxcol = 0
        Dim dbstr = ""
        If rs.State = 1 Then rs.Close()
        ' A failed open, an empty or null count, or a count of zero or less jumps to aa, so dbstr
        ' stays empty and no company is offered.
        rs.Open("select count(*) as mx from  CompanySub", cnx, ADODB.CursorTypeEnum.adOpenStatic)
        If rs.State = 1 Then
            If rs.RecordCount > 0 Then
                If Not IsDBNull(rs.Fields("mx").Value) Then
                    If Val(rs.Fields("mx").Value) > 0 Then
                        mxcol = mxcol + rs.Fields("mx").Value
                    Else : GoTo aa
                    End If
                End If
            Else : GoTo aa
            End If
        Else : GoTo aa
        End If

        ' The loop below reads grid column 1 as the tick and column 4 as the file name.
        Dim cb_combos As String = "SELECT cname,sno,dbname from CompanySub order by cname"
        Dim cb_leng As String = "1,1,1"
        Dim cb_wdth As String = "3700,1000,2000"
        Dim cb_header As String = "COMPANY NAME,CODE,FILE"
        Call Sk_LoadCusparty(cb_combos, 0, cb_header, cb_wdth, cb_leng, 1, cnx, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Checking cbCheckReject on the form ends the report here with the connection closed.
        If SK_FrmCusparty.cbCheckReject.Checked Then cnx.Close() : Exit Function
        For i = 1 To mxcol
            Dim ii As Integer
            ' Pass i reads grid row i, because row 0 holds the headers. With 3 companies, rows 1, 2
            ' and 3 are read.
            ii = i
            ' A row counts only when column 1 holds 1.
            ' Each match overwrites dbstr, so the last one read is kept.
            If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 1)) = 1 Then
                If i = 1 Then
                    Dim fname
                    fname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 4)
                    WArea = Application.StartupPath
                    ' The file is looked for beside the program: a row naming "abc" gives Data
                    ' Source=<startup folder>\abc.accdb with an empty database password.
                    dbstr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & WArea & "\" & fname & ".accdb;Persist Security Info=False;Jet OLEDB:Database Password="
                ElseIf i >= 2 Then
                    Dim fname
                    fname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 4)
                    WArea = Application.StartupPath
                    dbstr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & WArea & "\" & fname & ".accdb;Persist Security Info=False;Jet OLEDB:Database Password="
                End If
            End If
        Next
        If rs.State = 1 Then rs.Close()
' This label is reached after the company loop or straight from the count checks above.
aa:
        Dim cb_combos1 As String = "Show Detail"
        Dim cb_leng1 As String = "1"
        Dim cb_wdth1 As String = "3000"
        Dim cb_header1 As String = "Select:"
        ' A one-row prompt whose row 1, column 1 becomes Chk and whose text box becomes Show_D.
        Call Sk_LoadCusparty(cb_combos1, 1, cb_header1, cb_wdth1, cb_leng1, 1, cnx, 0, "PROFIT ON %", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then cnx.Close() : Exit Function
        ' A grid with only its header row means there is no answer to read, so the function
        ' returns Nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        Dim Chk As Integer = 0
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then Chk = 1

        ' Val gives 0 for blank or non-numeric text, and the next line turns 0 into 1, so an empty
        ' box means 1.
        Dim Show_D As Integer = Val(SK_FrmCusparty.Text1.Text)

        If Show_D = 0 Then Show_D = 1
        cnx.Close()

        ' The stack slot stores the title string "GST SALE BASED TAX REPORT|PMS|5" in column 0,
        ' then the form, connection string, date strings, dates, Chk, Show_D and dbstr in columns
        ' 1 to 9.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "GST SALE BASED TAX REPORT" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt
        DispRecord(DispStack, 4) = dt1
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = Chk
        DispRecord(DispStack, 8) = Show_D
        DispRecord(DispStack, 9) = dbstr
        ' The report runs with the main connection already closed; dbstr is empty unless a ticked
        ' company row was found.
        MR_GstInputOutput(myform, constring, dt, dt1, cdt1, cdt2, Chk, Show_D, dbstr, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is one shared collection that is cleared and refilled on each call, so a caller
        ' still holding an earlier result sees it change.
        retval11.Clear()
        retval11.Add("1", DispStack) ' Display Stack No
        retval11.Add("2", DispRecord) ' Display Parameter
        Return retval11
    End Function

    ''' <summary>
    ''' Uses the same date handling as MR_GstInputOutput_Main but never offers the company list. It
    ''' fills only stack columns 0 to 6.
    ''' </summary>
    Function MR_GstInputOutput_Main_SingleYear(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim funinit As New clsPmsErrorLog
        Dim cnx As New ADODB.Connection
        cnx.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsc As New ADODB.Recordset
            Dim dm
            dm = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(dm, cnx, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsc.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else : cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsc.Close()
            If (Sk_CallDateDialog(constring, 0) = 5) Then cnx.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then cnx.Close() : Exit Function
            End If
        End If

        Dim dt As String = Format(cdt1, "MM/dd/yyyy")
        Dim dt1 As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim cb_combos1 As String = "Show Detail"
        Dim cb_leng1 As String = "1"
        Dim cb_wdth1 As String = "3000"
        Dim cb_header1 As String = "Select:"
        Dim cb_msg1 As String = "Select To Show Detail Report"
        ' Same prompt as the main version except for the message text cb_msg1.
        Call Sk_LoadCusparty(cb_combos1, 1, cb_header1, cb_wdth1, cb_leng1, 1, cnx, 0, "PROFIT ON %", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cb_msg1, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then cnx.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        Dim Chk As Integer = 0
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then Chk = 1

        Dim Show_D As Integer = Val(SK_FrmCusparty.Text1.Text)

        If Show_D = 0 Then Show_D = 1
        cnx.Close()

        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "GST SALE BASED TAX REPORT" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt
        DispRecord(DispStack, 4) = dt1
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        ' Passes an empty string where the main version passes the chosen company's connection
        ' string.
        MR_GstInputOutput(myform, constring, dt, dt1, cdt1, cdt2, Chk, Show_D, "", LoginOperator, RptMenuPath, RptLegend)
        retval11.Clear()
        retval11.Add("1", DispStack) ' Display Stack No
        retval11.Add("2", DispRecord) ' Display Parameter
        Return retval11
    End Function

End Class
