' Prepares and launches two report runs, a godown transfer report and a product-wise godown
' transaction report, on a connection opened from the given string. Both entry points clear the
' caller's form, settle a date range in the class-level cdt1 and cdt2, and may show a date dialog.
' Each then pushes a row describing the run onto the caller's DispRecord stack before calling the
' report routine. The second entry point also asks the user to pick godowns and passes them on as
' a comma-separated list. Both return the updated stack through the class-level retval11
' collection, or nothing when the run is abandoned.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    Function StockTransferReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any failing statement, such as a failed open or a missing field, is skipped and
        ' execution goes on to the next line rather than leaving the function.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog

        Dim cn As ADODB.Connection
        cn = New ADODB.Connection

        ' Each exit path below closes this connection, including the early ones.
        cn.Open(constring)

        ' The form's grid, label and caption are cleared before any early exit, so a run that is
        ' abandoned leaves the form blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        Dim rpath As String
        Dim rst As ADODB.Recordset
        Dim sqlstr As String

        ' Later steps read the working range from the class-level cdt1 and cdt2, not from the
        ' parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        '******************************************************************
        '      For Use report Date Univ.
        '******************************************************************
        If UseReportDateUniv = False Then
            rst = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rst.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A range counts as unset when either end is not a date or equals the midnight time
            ' literal, which is what an unfilled Date holds.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' yearfrom and yearto from the company row become the default start and end of the
                ' range.
                cdt1 = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rst.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim yr1 As Date
                yr1 = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rst.Close()
            '*******************************************************************
            '*******************************************************************
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when the incoming range is
            ' unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                '*******************************************************************
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
                '*******************************************************************
            End If
        End If
        Dim fromdate As String
        Dim todate As String
        Dim GdwnNoList As Integer
        ' The range is passed on as month/day/year text; for example, day 5 of month 3 gives
        ' "03/05" followed by the four-digit year.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Call SK_FrmCusparty.Close

        ' A new stack row is added. Column 0 holds the report label, 1 the form, 2 the connection
        ' string, 3 and 4 the formatted dates, 5 and 6 the dates as strings, and 7 the godown
        ' argument.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Godown Wise Godown Transfer|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(GdwnNoList)

        Call StockTransferReport(myform, constring, fromdate, todate, cdt1, cdt2, GdwnNoList, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' DispStack was passed by value, so its new depth reaches the caller only through
        ' retval11, together with the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()
        Return retval11

    End Function


    ''' <summary>
    ''' Uses the same date handling as the transfer report, then adds a godown selection step before
    ''' the report runs.
    ''' </summary>
    Function Sk_GodownTransactionProductWise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As ADODB.Connection

        cn = New ADODB.Connection

        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        Dim rpath As String
        Dim rst As ADODB.Recordset
        Dim sqlstr As String
        cdt1 = cddt1
        cdt2 = cddt2
        '******************************************************************
        '      For Use report Date Univ.
        '******************************************************************
        If UseReportDateUniv = False Then
            rst = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rst.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rst.Fields("yearto").Value
                cdt1.AddDays(+1)
                Dim yr1 As Date
                yr1 = rst.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rst.Close()
            '*******************************************************************
            '*******************************************************************
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                '*******************************************************************
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
                '*******************************************************************
            End If
        End If
        Dim fromdate As String
        Dim todate As String

        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The selection form is filled with every godown, sorted by name, under the caption
        ' "Godown Wise Selection".
        sqlstr = "SELECT GODOWN.GODOWNNAME, GODOWN.GODOWNNO FROM GODOWN ORDER BY GODOWNNAME"
        Call Sk_LoadCusparty(sqlstr, 0, "Godown Name,Godown No", "3000", "1", 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Godown Wise Selection", "", "", False)
        Dim count As Integer
        ' When the reject box on the selection form is ticked, the run ends without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        Dim g As Object
        Dim tempstr2 As String
        Dim i As Integer '*** For Array ***
        count = 0
        ' A grid with a single row holds no godowns, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' Rows whose column 1 reads 1 are the ticked ones, and their column 3 text is joined with
        ' commas; ticked values 4 and 7 give "4,7".
        For g = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 1) = 1 Then
                If tempstr2 = "" Then 'That is the first item stop with a comma
                    tempstr2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                Else
                    tempstr2 = tempstr2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                End If
                i = i + 1
                count = count + 1
            End If
        Next g
        ' When nothing is ticked, every row is included, so an empty choice means all godowns.
        If count = 0 Then
            For g = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If tempstr2 = "" Then 'That is the first item stop with a comma
                    tempstr2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                Else
                    tempstr2 = tempstr2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(g, 3)
                End If
                i = i + 1
            Next g
        End If

        cddt1 = cdt1
        cddt2 = cdt2
        Call SK_FrmCusparty.Close()
        ' An empty list ends the run with no stack row and no return value.
        If tempstr2 = "" Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            ' The stack row matches the transfer report's layout, except that column 7 carries the
            ' comma-separated godown list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Godown Wise Stock Ledger|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = tempstr2

            ' The report receives the same list, so the stack row and the report agree on the
            ' godowns chosen.
            Call Sk_GodownTransactionProductWise(myform, constring, fromdate, todate, cdt1, cdt2, tempstr2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If
    End Function


End Class
