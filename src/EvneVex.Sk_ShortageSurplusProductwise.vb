' Builds the product-wise shortage/surplus report on a form. It clears the form's grid and
' captions, settles the date range in cdt1 and cdt2 (set here but declared outside this method),
' and passes both dates to Sk_ShortageSurplusProductwisesub to fill the report. It then pushes a
' row describing the report onto DispRecord at a new DispStack depth and returns both in retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    Function Sk_ShortageSurplusProductwise(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped, and execution carries on at the next statement.
        On Error Resume Next
        Dim retval As Object
        Dim k As New clsPmsErrorLog
        Dim db As New ADODB.Connection
        db.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim sqlstring As String
        Dim fromdt As String
        Dim dt2 As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the shared report date, the company's year limits supply the range if either
        ' date is unset, and the date dialog is always shown.
        If UseReportDateUniv = False Then
            Dim rs0 As New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs0.Open(sqlstring, db, CursorTypeEnum.adOpenStatic)
            With rs0
                ' A Date equal to "12:00:00 AM" is the default, unset value.
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                    cdt1 = .Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = .Fields("yearto").Value
                    cdt1.AddDays(1)
                    Dim Fyear As Date
                    Fyear = .Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
            End With
            rs0.Close()
            retval = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 ends the method with no report and no stack push.
            If retval = 5 Then db.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                retval = Sk_CallDateDialog(constring, 0)
                If retval = 5 Then db.Close() : Exit Function
            End If
        End If
        ' Month comes first, so 5 March gives "03/05/" plus the four-digit year.
        fromdt = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        ' DispStack is ByVal, so the caller sees the new depth only through the returned retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SHORTAGE/SURPLUS REGISTER(PRODUCT WISE)|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = fromdt
        DispRecord(DispStack, 6) = dt2

        ' The parentheses pass copies of the date strings.
        Call Sk_ShortageSurplusProductwisesub(myform, constring, cdt1, cdt2, (fromdt), (dt2), LoginOperator, RptMenuPath, RptLegend, letterformat)
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        db.Close()
        Return retval11
    End Function

End Class
