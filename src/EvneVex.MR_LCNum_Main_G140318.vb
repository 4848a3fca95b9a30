' Collects the settings for an LC-number report and passes them to MR_LCNum_G140318. It opens a
' connection and sets the shared cdt1 and cdt2, using the company's yearfrom and yearto when the
' given dates are blank. It then shows a date dialog and a selection dialog, and turns the two
' ticks into a Radio1 code.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
	
    Function MR_LCNum_Main_G140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error moves on to the next statement, so a failed query or dialog call does
        ' not stop the flow.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        Dim sqlstr As Object
        Dim startdate, enddate As Object
        Dim orderby As Object
        Dim TitleTmp As Object
        Dim selection As Object
        Dim Radio1 As Object
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sqlstr, cn, 3)

            '~~Display Dialog
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' A date counts as missing when it is not a date or equals the midnight time-only
                ' value.
                cdt1 = rs1!yearfrom : cdt1.AddDays(-1)
                cdt2 = rs1!yearto : cdt1.AddDays(1)
                h_cdt1 = rs1!yearfrom : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rs1.Close()

            ' When the dialog returns 5, the function closes the connection and ends without
            ' running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        startdate = Format(cdt1, "MM/dd/yyyy")
        enddate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        selection = "|SL|Without LC No,With LC No" : TitleTmp = "Select" : Radio1 = "2500" : orderby = "1"
        'call dialog box
        Sk_LoadCusparty(selection, optType.Series, TitleTmp, Radio1, orderby, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' When the reject box is checked, this chain does nothing, and control drops to the final
        ' close.
        If SK_FrmCusparty.cbCheckReject.Checked Then 'If cancel_Renamed or close clicked

        ElseIf SK_FrmCusparty.cbCheckReject.Checked Then 'clicking cross button
            Exit Function
        ElseIf SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            MsgBox("No Record Found!")
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                cn.Close()
                Exit Function
            End If

            ' A row whose column 1 is 1 is ticked. Only row 1 ticked gives 1, only row 2 gives 2,
            ' and both or neither give 3.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Radio1 = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                Radio1 = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Radio1 = 2
            Else
                Radio1 = 3
            End If

            ' The report receives the connection string, not this connection, so both the dialog
            ' and the connection are closed first.
            SK_FrmCusparty.Close()
            cn.Close()

            Call MR_LCNum_G140318(myform, constring, startdate, enddate, cdt1, cdt2, Radio1, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If
        ' This closes the connection on paths that reach here with it still open, such as the
        ' reject and no-record cases.
        If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
    End Function

End Class
