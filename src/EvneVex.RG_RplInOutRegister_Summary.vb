' Builds the replace in/out register summary: it clears the form's grid and labels, settles the
' report date range, records the report on a display stack and hands filling off to
' RG_RplInOutRegister_Summarysub. The dates come from the arguments, or from the company year
' range when UseReportDateUniv is False and either date is unset, with Sk_CallDateDialog able to
' cancel. It returns retval11 holding the new stack depth and the record array.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Drawing
Partial Public Class EvneVex
#Region "Replace In / Out Register Summary"
    Public Function RG_RplInOutRegister_Summary(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        ' Any failing step, such as opening the connection or reading a field, is skipped and
        ' execution continues.
        On Error Resume Next
        Dim Extool11_Click, clear_datagrid_summary, RptReplInOut
        Dim di As New clsPmsErrorLog
        Dim ds As New ADODB.Connection
        ds.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim squery1, rsek, rsei As String
        If UseReportDateUniv = False Then
            Dim ds_rset1 As New ADODB.Recordset
            squery1 = "SELECT yearfrom, yearto,prefix From company"
            ds_rset1.Open(squery1, ds, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date counts as unset when it is not a date or equals midnight, the default Date
            ' value.
            If Not (IsDate(cdt1) And cdt1 <> "12:00:00 AM") Or Not (IsDate(cdt2) And cdt2 <> "12:00:00 AM") Then
                cdt1 = ds_rset1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = ds_rset1.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = ds_rset1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ds_rset1.Close()
            ' A dialog result of 5 closes the connection and exits before anything is pushed, so
            ' the function returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then ds.Close() : Exit Function
        Else
            If Not (IsDate(cdt1) And cdt1 <> "12:00:00 AM") Or Not (IsDate(cdt2) And cdt2 <> "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then ds.Close() : Exit Function
            End If
        End If
        rsek = Format(cdt1, "MM/dd/yyyy")
        rsei = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If ds.State = 1 Then ds.Close()
        ' DispStack is passed ByVal, so the caller sees the new depth only through key "1" of the
        ' result, while writes to DispRecord reach the caller's array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACE IN / OUT REGISTER SUMMARY" & "|" & "PMS" & "|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = rsek
        DispRecord(DispStack, 6) = rsei
        Call RG_RplInOutRegister_Summarysub(myform, constring, cdt1, cdt2, rsek, rsei, LoginOperator, Extool11_Click, clear_datagrid_summary, RptReplInOut)
        ' Clearing first keeps keys "1" and "2" from clashing with a previous call's entries.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return Me.retval11
    End Function
#End Region
End Class
