' Sets up and launches the cash book register report on the given form. It clears the form's grid
' and captions, then settles the report period. That period comes either from the dates passed in
' or from the company table's year bounds, and a date dialog can cancel it. It then pushes a
' display record describing the report, runs Sk_CashDaybook_NOV2009, and returns the stack
' position and records in retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex



    Function Sk_CashDaybook_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing step, such as the connection or a missing company row, is skipped silently
        ' and execution carries on.
        On Error Resume Next

        Dim s As String

        Dim strch1 As String

        Dim strch2 As String

        Dim strch3 As String

        Dim intch4 As Integer, dt10 As Date

        Dim errlog As New clsPmsErrorLog()

        Dim ch1 As ADODB.Connection, rs6 As ADODB.Recordset

        ch1 = New ADODB.Connection()
        ch1.Open(constring)

        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""

        myform.text = ""

        rs6 = New ADODB.Recordset 'costing info

        cdt1 = cddt1

        cdt2 = cddt2
        If UseReportDateUniv = False Then

            Dim rsdate As New ADODB.Recordset

            s = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(s, ch1, ADODB.CursorTypeEnum.adOpenStatic)

            ' An unset Date equals midnight of day one, so comparing with "12:00:00 AM" catches
            ' dates that were never given.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = rsdate.Fields("yearfrom").Value

                cdt1.AddDays(-1)

                cdt2 = rsdate.Fields("yearto").Value

                cdt1.AddDays(1)

                ' dt10 is only set here, so on every other path it keeps its default Date value
                ' when recorded and passed on.
                dt10 = rsdate.Fields("yearfrom").Value

                cdt1.AddDays(-1)

            Else

                cdt1 = cddt1

                cdt2 = cddt2

            End If

            rsdate.Close()

            ' A dialog result of 5 closes the connection and returns Nothing without running the
            ' report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then ch1.Close() : Return Nothing

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then ch1.Close() : Return Nothing
            End If
        End If
        strch1 = Format(cdt1, "MM/dd/yyyy")

        strch2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1

        cddt2 = cdt2

        intch4 = 1
        SK_ModCusparty.SK_FrmCusparty.Close()
        DispStack = DispStack + 1
        ' Slot 0 holds the title, module and a code joined with "|", and the remaining slots hold
        ' the form, connection string and period.
        DispRecord(DispStack, 0) = "CASH BOOK REGISTER" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strch1
        DispRecord(DispStack, 4) = strch2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(dt10)
        Sk_CashDaybook_NOV2009(myform, constring, strch1, strch2, cdt1, cdt2, dt10, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" carries the new stack position and key "2" the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ch1.Close()

        Return retval11

    End Function

End Class
