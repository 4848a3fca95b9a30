' Prepares and launches the sale permit report. It settles the reporting period, records the
' request on a caller-supplied display stack, then hands the dates to SaleRoadPermitRpt. The
' period comes from the passed dates, falling back to the company year range when they are unset,
' and the date dialog can cancel the run. The new stack position and the array are returned
' together in retval11.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Partial Public Class EvneVex
    Public Function SaleRoadPermitRpt_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With errors resumed, a failed open or query leaves later lines running on whatever
        ' values are already set.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim myAdoConn As New ADODB.Connection
        Dim d1, d2 As String
        Dim yearfrom As Date
        myAdoConn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim sqlstring As String
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqlstring, myAdoConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing with "12:00:00 AM" matches an unset Date, whose default is midnight of the
            ' minimum date, so a blank period falls back to the company year.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfrom = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the run without a report, closing the connection and
            ' returning Nothing.
            If (Sk_CallDateDialog(constring, 0)) = 5 Then
                myAdoConn.Close()
                Exit Function
            End If

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0)) = 5 Then
                    myAdoConn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Example: 1 April 2023 becomes "04/01/2023".
        d1 = Format(cdt1, "MM/dd/yyyy")
        d2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the incremented position reaches the caller only
        ' through retval11 key "1".
        DispStack = DispStack + 1
        ' Column 0 packs title, module and a code with "|" separators; columns 1 to 7 keep the
        ' form, connection string and both date forms.
        DispRecord(DispStack, 0) = ("SALE PERMIT REPORT" & "|" & "PMS" & "|" & 5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = d1
        DispRecord(DispStack, 4) = d2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(yearfrom)
        SaleRoadPermitRpt(myform, constring, d1, d2, cdt1, cdt2, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        myAdoConn.Close()
        Return retval11
    End Function

End Class
