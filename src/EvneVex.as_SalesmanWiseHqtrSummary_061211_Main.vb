' Builds a salesman-wise headquarters sales summary. It settles a date range, lets the user pick
' salesmen and an option pair in a selection dialog, then passes those choices to
' AS_PrepairReport_061211 to fill the form. Dates come from the caller, from the company table's
' fiscal year when either is unset, or from Sk_CallDateDialog. The chosen inputs are pushed as one
' entry onto the DispRecord stack, and the new depth and the array are returned in retval11. A
' rejected dialog or an empty salesman list jumps to label1Invalid.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Function as_SalesmanWiseHqtrSummary_061211_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this in place any failing statement, such as a bad connection string or a missing
        ' column, is skipped and execution continues with the next line.
        On Error Resume Next
        Dim cn1 As New clsPmsErrorLog
        Dim i As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid is emptied before any prompt, so a cancelled run leaves the form blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim h As String
        Dim Fdt As String
        Dim tdt As String
        Dim rs As ADODB.Recordset
        Dim FisDate As Date
        Dim sl1 As String
        Dim sl2 As String
        Dim sl3 As String
        Dim sl4 As String
        Dim sl5 As String
        Dim sl6 As String
        Dim sl7 As String
        Dim sl8 As String
        Dim sl9 As String

        myform.Label3.Text = ""
        myform.text = ""
        Dim frm As Object = myform
        cdt1 = cddt1
        cdt2 = cddt2
        Dim access4 As Integer
        Dim PartyStr As String
        Dim HqtrCode As Integer

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            h = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(h, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' CDate("12:00:00 AM") equals the unset Date value, so if either date is unset the
            ' whole range falls back to the company's yearfrom and yearto.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM"))) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                FisDate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return value of 5 from the date dialog abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo label1Invalid
            End If
        Else
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM"))) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo label1Invalid
                End If
            End If
        End If
        Fdt = VB.Format(cdt1, "MM/dd/yyyy")
        tdt = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function
        ' The union adds a BLANK row with code 0 to the accounttype 30 parties, so it can be
        ' picked like a salesman.
        sl1 = "select pname, pcode from (select distinct 'BLANK' AS PNAME, 0 as pcode from party union select pname,pcode from party where accounttype=30) order by pname"
        sl2 = "SALESMAN NAME,CODE"
        sl3 = 3600

        sl4 = "|SL|SALE,TOUT"

        sl9 = 3600

        sl7 = "Select Invoice Type SalesMan Wise Report "
        Call Sk_LoadCusparty(sl1, 0, sl2, sl3, sl8, 1, cn, 1, "", "", sl4, 1, sl6, sl9, sl5, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sl7, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo label1Invalid
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo label1Invalid
        End If
        ' Column 1 holds the tick (1 when checked) and column 3 the code. For example, ticked
        ' codes 12 and 40 give PartyStr "12,40".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                If PartyStr = "" Then
                    PartyStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    PartyStr = PartyStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                access4 = 1
            End If
        Next
        ' With nothing ticked, every listed row's code is used, so no selection means all rows.
        If access4 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If PartyStr = "" Then
                    PartyStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    PartyStr = PartyStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                access4 = 1
            Next
        End If
        ' Option Strict Off lets the grid text be compared with numbers. Ticks 1 and 0 give 1,
        ' ticks 0 and 1 give 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
            HqtrCode = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            HqtrCode = 2
        Else
            HqtrCode = 3
        End If
        ' The dialog is closed only after both of its grids have been read.
        SK_FrmCusparty.Close()
        ' DispRecord is an array, so element writes reach the caller even though it is passed
        ' ByVal. DispStack is not, so its new depth returns only through retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SM-DATE-HQ SALE SUMMARY|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = Fdt
        DispRecord(DispStack, 6) = tdt
        DispRecord(DispStack, 7) = PartyStr
        DispRecord(DispStack, 8) = CStr(HqtrCode)
        AS_PrepairReport_061211(myform, constring, cdt1, cdt2, Fdt, tdt, PartyStr, HqtrCode, LoginOperator)
        frm.Show()
        frm = Nothing
        retval11.Clear()
        ' Key "1" carries the stack depth and key "2" the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        as_SalesmanWiseHqtrSummary_061211_Main = retval11
        Exit Function
label1Invalid:
        ' No return value is assigned on this path, so the function returns Nothing.
        cn.Close()
    End Function

End Class
