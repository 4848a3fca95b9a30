' Runs a voucher-type register: it settles the reporting period, lets the user pick voucher types
' posted in Mjournal within it, then passes the picks to SK_VoucherTypeMnodetail_g31072019 to
' build the report on myForm. The period is carried in the shared cdt1 and cdt2 values, taken from
' the arguments, the company year range or the date dialog. Sk_LoadCusparty fills the
' SK_FrmCusparty selection screen, whose grid is read back afterwards, so that call must come
' before the scan. Each completed run pushes its inputs onto DispStack and DispRecord, which are
' returned through retval11.
Option Explicit On

Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    Function SK_VoucherTypeMnodetail_Main_g31072019(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failing query or grid call does not stop the function.
        On Error Resume Next
        Dim i As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The target grid and captions are emptied before the period is known, so a cancelled run
        ' leaves the form blank.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.label3.text = ""
        myForm.text = ""
        Dim qrystr As String
        Dim vchtypelist As String = ""
        Dim s2 As Date
        Dim rs1 As New ADODB.Recordset, rs2 As New ADODB.Recordset, rs3 As New ADODB.Recordset
        Dim myForm1 As Object = myForm
        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsd As New ADODB.Recordset, usedate As String
            usedate = "SELECT yearfrom, yearto,prefix From company"
            rsd.Open(usedate, cn, 3, -1)
            ' A period that is not a date, or equals bare midnight, counts as not supplied and is
            ' replaced by the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsd.Fields("yearto").Value
                cdt1.AddDays(1)
                s2 = rsd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsd.Close()
            ' On this branch the date dialog is shown on every run, and a return of 5 ends the run
            ' with the connection closed.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when the period is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim c, d As String
        ' The dates are written month first because they are embedded between # delimiters in the
        ' query text.
        c = Format(cdt1, "MM/dd/yyyy")
        d = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        If IsDate(cdt1) = False Then Exit Function
        If IsDate(cdt2) = False Then Exit Function
        ' Lists each distinct voucher type posted in the period, and this list feeds the selection
        ' screen.
        qrystr = "Select Distinct Type As vchtype From Mjournal Where mdate between #" & c & "# And #" & d & "#"

        Dim no1 As String = "1", no2 As String = "3000", formcnt As String = "VOUCHER", heading As String = "Select Voucher Type Report"
        Sk_ModCusparty.Sk_LoadCusparty(qrystr, 0, formcnt, no2, no1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, heading, "", "", False)
        ' A checked reject box cancels the run, and the function returns no result.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            Dim j, t1 As Integer
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                Exit Function
            End If
            j = 0
            ' A single row is only the header, which means no voucher types exist in the period.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Column 1 holds the tick flag and column 2 the type. Ticking JV and SV but not PV
            ' builds the list 'JV','SV'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If vchtypelist = "" Then
                        vchtypelist = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        vchtypelist = vchtypelist & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    t1 = t1 + 1
                    j = j + 1
                End If
            Next i
            ' When nothing is ticked, every listed type is used.
            If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If vchtypelist = "" Then
                        vchtypelist = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        vchtypelist = vchtypelist & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    t1 = t1 + 1
                Next i
            End If
            myForm1 = Nothing
            ' The new stack entry stores the report name and every input needed to rebuild this
            ' report, with slot 7 holding the type list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OTHER REPORT-MULTI TYPE VOUCHER REGISTER|PMS|" & 3
            DispRecord(DispStack, 1) = myForm
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = c
            DispRecord(DispStack, 6) = d
            DispRecord(DispStack, 7) = vchtypelist
            SK_VoucherTypeMnodetail_g31072019(myForm, constring, cdt1, cdt2, c, d, vchtypelist, LoginOperator)
            ' retval11 is cleared and reused, with the stack depth stored under "1" and the record
            ' array under "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If
    End Function
End Class
