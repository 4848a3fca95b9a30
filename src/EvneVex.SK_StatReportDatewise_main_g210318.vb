' Picks a date range for a datewise statistics report and passes it to SK_StatReportDatewise. The
' range comes from the caller, the company year bounds or a date dialog, where a result of 5
' cancels the run.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math

Partial Public Class EvneVex

    Public Sub SK_StatReportDatewise_main_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the routine, so a failing step is skipped and the next line runs.
        On Error Resume Next
        Dim Sql, frmX
        Dim cn As New Connection

        frmX = myform
        cn.Open(constring)

        'call date function
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        cdt1 = cddt1
        cdt2 = cddt2

        ' With this flag off, a missing or midnight-only date falls back to the company
        ' yearfrom–yearto range, and the dialog always opens.
        If UseReportDateUniv = False Then
            Dim rsComp As New Recordset

            Sql = "SELECT yearfrom, yearto,prefix From company"
            rsComp.Open(Sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'mean it should prompt date
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsComp.Fields("yearfrom").Value 'for col 5 since the beginning
                cdt1.AddDays(-1)
                cdt2 = rsComp.Fields("yearto").Value  'for col 5 since the beginning
                cdt1.AddDays(1)
                h_cdt1 = rsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsComp.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If
        End If
        'server date
        Dim frd, tod
        ' For example, 5 March 2021 becomes 03/05/2021.
        frd = Format(cdt1, "MM/dd/yyyy")
        tod = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub


        ' A State of 1 means open, and the report routine receives only the connection string.
        If cn.State = 1 Then
            cn.Close()
        End If
        Call SK_StatReportDatewise(myform, constring, cdt1, cdt2, frd, tod, LoginOperator)
    End Sub
End Class
