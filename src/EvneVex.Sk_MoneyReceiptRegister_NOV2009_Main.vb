' Produces a money receipt register: it settles a date range, asks the user for a report layout
' and period, records the request on a display stack, then passes everything to
' Sk_MoneyReceiptRegister_NOV2009. The dates come from the caller, or else from the company's
' yearfrom/yearto range, and Sk_CallDateDialog confirms them. The layout and period choices are
' read back from the two grids on SK_FrmCusparty. The new stack count and the record array are
' returned together in retval11.
#Const acion = -1
#Const excel2007 = -1
#Const dotnetport = -1
#Const GENERATEREPORNEW = 1
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex
    Public Function Sk_MoneyReceiptRegister_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are resumed, so the only failure that is checked is the connection open just
        ' below; later failures carry on silently.
        On Error Resume Next

        Dim clsPmsErrorLog1 As New clsPmsErrorLog
        Dim mkConnection As New ADODB.Connection
        mkConnection.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If
        ' Clears the host form's grid, label and caption before any new output is drawn.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim dt1 As String
        Dim dt2 As String
        Dim sqlst3 As String, sqlst4 As String, ttop2 As String, ttop11 As String, ttop12 As String, popretval As String, ttop14 As String
        Dim rptFormat As Integer, rptPeriod As Integer
        Dim yearFrom As Date

        Dim party As ADODB.Recordset
        party = New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim comprs As ADODB.Recordset
            comprs = New ADODB.Recordset
            sqlst4 = "SELECT yearfrom, yearto,prefix From company"
            comprs.Open(sqlst4, mkConnection, ADODB.CursorTypeEnum.adOpenStatic)
            ' A bare midnight time with no date equals the default Date value, so it counts as an
            ' unset date; if either end is unset, the company's yearfrom/yearto range replaces
            ' both ends.
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = comprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = comprs.Fields("yearto").Value
                cdt1.AddDays(1)
                ' yearFrom is filled only on this path; otherwise it keeps the default Date value
                ' when it is passed on.
                yearFrom = comprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            comprs.Close()

            ' A return of 5 from the date dialog means the user cancelled, so the connection is
            ' closed and the function ends without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mkConnection.Close()
                Exit Function
            End If
        Else

            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM"))) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mkConnection.Close()
                    Exit Function
                End If
            End If
        End If

        ' dt1 and dt2 are month-first strings, so the second day of March becomes 03/02 followed
        ' by the four-digit year.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim rptType As Integer
        rptType = 1
        ' The first list offers the format (DATE WISE or BILL WISE) and the second offers the
        ' period (DAILY or MONTHLY); each list becomes one grid on SK_FrmCusparty.
        popretval = "|SL|DATE WISE, BILL WISE"
        ttop12 = "DAILY,|SL|MONTHLY"
        sqlst3 = "SELECT TYPE"
        ttop14 = 2000
        ttop11 = "1"
        ttop2 = "Select Invoice Type Daily / Monthly Wise Report"
        Call Sk_LoadCusparty(popretval, 1, sqlst3, ttop14, ttop11, 2, mkConnection, 0, "", "", ttop12, 1, sqlst3, ttop14, ttop11, 2, mkConnection, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ttop2, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mkConnection.Close()
            Exit Function
        End If
        ' A grid with only its header row means no choice was made, so the form is closed and the
        ' function returns Nothing.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            mkConnection.Close()
        Else
            ' Column 1 holds 1 on the selected row, and row 1 maps to 1 while row 2 maps to 2; for
            ' example, a ticked BILL WISE row gives rptFormat 2. If neither row is ticked, the
            ' value stays 0.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                rptFormat = 1
            Else
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                    rptFormat = 2
                End If
            End If

            If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1 Then
                rptPeriod = 1
            Else
                If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1 Then
                    rptPeriod = 2
                End If
            End If
            ' DispStack is passed by value, so the incremented count reaches the caller only
            ' through retval11. DispRecord is an array, so its new row is written straight into
            ' the caller's array. Slot 0 holds the title tag and slots 1 to 10 hold the arguments
            ' that describe this report.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "MONEY RECEIPT REGISTER" + "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dt1
            DispRecord(DispStack, 4) = dt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(rptType)
            DispRecord(DispStack, 8) = CStr(rptFormat)
            DispRecord(DispStack, 9) = CStr(rptPeriod)
            DispRecord(DispStack, 10) = CStr(yearFrom)

            Sk_MoneyReceiptRegister_NOV2009(myform, constring, dt1, dt2, cdt1, cdt2, rptType, rptFormat, rptPeriod, yearFrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' retval11 is kept on the class; key "1" carries the stack count and key "2" carries
            ' the record array.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            mkConnection.Close()
            Return retval11
        End If

    End Function
End Class
