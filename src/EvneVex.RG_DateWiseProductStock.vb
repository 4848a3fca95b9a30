' Builds the date-wise product stock report: it resets the form's grid and labels, reads the
' company's financial year and settles the report date range, falling back to that year or asking
' through a date dialog. It then saves the report's parameters in a new display-stack row and
' passes the formatted dates to RG_DateWisePrdStock. The stack position and record array are
' returned together through retval11.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EvneVex
    Public Function RG_DateWiseProductStock(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement is skipped and the next one runs, so a failed open or an empty
        ' company table does not stop the function.
        On Error Resume Next
        Dim err1 As clsPmsErrorLog
        err1 = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring) 'establishing connection
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        ' Initialise the Count Label and Status Bar
        Form11.Label3.Text = ""
        Form11.Text = ""
        Dim Sqlstring, ccdt1, ccdt2 As String
        Dim Frd As String
        Dim FormDate As Date
        Dim ToDate As Date
        Dim rs As New ADODB.Recordset
        Sqlstring = "SELECT yearfrom, yearto,prefix From company"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(Sqlstring, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Frd holds the financial-year start as month/day/year text and goes into both the stack
        ' record and the report call.
        Frd = VB.Format(CDate(rs.Fields("yearfrom").Value), "MM/dd/yyyy")
        cdt1 = cddt1
        cdt2 = cddt2
        ' With the universal date off, a missing or midnight-only date falls back to yearfrom and
        ' yearto, and the date dialog always opens; a return of 5 cancels.
        If UseReportDateUniv = False Then
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                FormDate = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            rs.Close()
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' For example, 5 March 2024 becomes "03/05/2024".
        ccdt1 = VB.Format(cdt1, "MM/dd/yyyy")
        ccdt2 = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The new row stores the title tag, form, connection string and both date forms, so the
        ' report can be rebuilt from it.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Date Wise Product Stock Report|PMS" & "|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ccdt1
        DispRecord(DispStack, 4) = ccdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = Frd
        RG_DateWisePrdStock(Form11, constring, ccdt1, ccdt2, cdt1, cdt2, Frd, LoginOperator)
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        RG_DateWiseProductStock = retval11
        Exit Function

    End Function

End Class
