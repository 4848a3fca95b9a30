' Runs the purchase road permit report by choosing a date range, recording the run on a display
' stack and calling PurchaseRoadPermitRpt to fill the form. When report-date mode is off and the
' passed dates are unset, the company's yearfrom and yearto supply the range. Either mode may stop
' early through Sk_CallDateDialog. The report's arguments go into a new DispRecord row, and the
' stack depth and array return to the caller through retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.OleDb
Partial Public Class EvneVex
#Region "Alert_Return"
#End Region
    Function PurchaseRoadPermitRpt_Main(ByVal myform As Object, ByVal constring As String, _
                      ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                      ByVal DispStack As Object, ByVal DispRecord As Object(,), _
                      ByVal LoginOperator As String, _
                      Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                      Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid call does
        ' not stop the report.
        On Error Resume Next
        Dim FromDate As Object, errobj As New clsPmsErrorLog, cn As New ADODB.Connection
        Dim formatdate1, formatdate2, sOkSQLString As String, formatdate3 As Date
        cn.Open(constring)
        ' The grid, label and caption are cleared before the date checks, so they stay blank if
        ' the run is cancelled.
        myform.MSHFlexGrid1.rows = 0
        myform.MSHFlexGrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsc As New ADODB.Recordset
            sOkSQLString = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(sOkSQLString, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date counts as unset when it is not a date or equals 12:00:00 AM.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsc.Fields("yearto").Value
                cdt1.AddDays(1)
                formatdate3 = rsc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsc.Close()
            ' This branch always calls the dialog; a return of 5 closes the connection and returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' In report-date mode the dialog is called only when a date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        formatdate1 = Format$(cdt1, "MM/dd/yyyy")
        formatdate2 = Format$(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are passed by value, so these writes stay local.
        cddt1 = cdt1
        cddt2 = cdt2
        SK_FrmCusparty.Close()

        ' DispStack is by value, so the new depth reaches the caller only through retval11.
        ' DispRecord needs a row at this index and at least eight columns.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "PURCHASE ROAD PERMIT REPORT" + "|PMS|" + CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = formatdate1
        DispRecord(DispStack, 4) = formatdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' formatdate3 is set only from the company yearfrom; otherwise it keeps its default Date
        ' value.
        DispRecord(DispStack, 7) = CStr(formatdate3)

        PurchaseRoadPermitRpt(myform, constring, formatdate1, formatdate2, _
                                cdt1, cdt2, formatdate3, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Key "1" holds the new stack depth and key "2" holds the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function
End Class
