' Produces the shortage/surplus register. It first settles the date range, then records the
' request on a display stack, then runs Sk_ShortageSurplusBillwise. When UseReportDateUniv is
' False and a date is unset, the range comes from the company table's year bounds. The stack
' counter and the record array are handed back through the shared retval11 collection.
Imports System.Data.OleDb
Imports System.Data.DataTable

Partial Public Class EvneVex

    Public Function Sk_ShortageSurplusBillwise_main(ByVal myform As Object, ByVal constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, DispStack As Object, DispRecord As Object, _
ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim clsPmsErr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the grid and labels so nothing from an earlier report remains visible during the
        ' run.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim sql As String
            Dim cryear As Date
            Dim rs As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to midnight of the default date counts as unset, and both ends must be
            ' set to keep the passed range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                cryear = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the dialog is always called; a result of 5 closes the connection and
            ' exits without running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv on, the dialog is called only when either date is unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim DtLowBnd As String = Format(cdt1, "MM/dd/yyyy")
        Dim DtUpBnd As String = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        ' DispStack is raised before writing, so the new entry goes one slot above the previous
        ' top.
        DispStack += 1
        DispRecord(DispStack, 0) = "SHORTAGE/SURPLUS REGISTER" & "|PMS|" & "3"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = DtLowBnd
        DispRecord(DispStack, 6) = DtUpBnd
        Call Sk_ShortageSurplusBillwise(myform, constring, cdt1, cdt2, DtLowBnd, DtUpBnd, LoginOperator)
        ' Clearing first means each call replaces the earlier returned stack and records rather
        ' than appending to them.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
