' Builds the loyalty card-type report on the passed form: it clears the grid, settles the date
' range in the shared cdt1 and cdt2, pushes a display-stack record, then calls LoyaltyCardType.
' With the universal report date off, unset dates are taken from the company year range. The new
' stack count and array are returned through the shared retval11.
Partial Public Class EvneVex
Function MR_CardTypeReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal Loginoperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", optional ByVal letterformat as integer = 0) As Object
' Any failing statement, including the connection open or a query, is skipped and execution
' carries on.
On Error Resume Next
Dim kk As New clsPmsErrorLog
Dim conn As New ADODB.Connection
Dim startdate As String, enddate As String
Dim query1 As String, Constant As Integer

conn.Open(constring)
myform.mshflexgrid1.Rows = 0
Call myform.mshflexgrid1.set_Cols(0)
myform.label3.Text = ""
myform.Text = ""
cdt1 = cddt1
cdt2 = cddt2

If UseReportDateUniv = False Then
    Dim rsCurFinanceYear As New ADODB.Recordset
    query1 = "SELECT yearfrom, yearto,prefix From company"
    rsCurFinanceYear.Open(query1, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

    ' A date equal to "12:00:00 AM" is the Date default, so it counts as unset.
    If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
    cdt1 = rsCurFinanceYear("yearfrom").Value
    cdt1.AddDays(-1)
    cdt2 = rsCurFinanceYear("yearto").Value
    cdt1.AddDays(1)
    Dim frmfinance As Date
    frmfinance = rsCurFinanceYear("yearfrom").Value
    cdt1.AddDays(-1)
Else
cdt1 = cddt1
cdt2 = cddt2
End If
rsCurFinanceYear.Close()

' A dialog result of 5 closes the connection and returns without building the report.
If Sk_CallDateDialog(constring, 0) = 5 Then
conn.Close()
Exit Function
End If
Else
If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
If Sk_CallDateDialog(constring, 0) = 5 Then
conn.Close()
Exit Function
End If
End If
End If

startdate = Format(cdt1, "MM/dd/yyyy")
enddate = Format(cdt2, "MM/dd/yyyy")

Constant = 5
cddt1 = cdt1
        cddt2 = cdt2

        ' DispStack is passed ByVal, so the caller gets the new count only through retval11, while
        ' DispRecord's array is changed in place.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "LoyaltyProgram, Loyalty CardType Wise|PMS|" & Constant

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cddt1)
        DispRecord(DispStack, 4) = CStr(cddt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
Call LoyaltyCardType(myform, constring, cddt1, cddt2, cdt1, cdt2, Loginoperator, "", 0)
retval11.Add("1", DispStack)
   retval11.Add("2", DispRecord)
 conn.Close()

MR_CardTypeReport_Main = retval11
End Function
End Class
