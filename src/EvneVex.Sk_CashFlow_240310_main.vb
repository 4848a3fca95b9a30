' Runs the cash flow report by resetting the form's grid, label and caption, settling the period
' dates in the class-level cdt1 and cdt2, recording the report on the display stack and then
' calling Sk_CashFlow_240310 to build it. When UseReportDateUniv is False, the company table's
' yearfrom and yearto fill in unset dates and Sk_CallDateDialog is always called. Otherwise the
' dialog is called only when a date is unset. A dialog result of 5 closes the connection and exits
' before anything is recorded. On success, retval11 returns the new stack depth and the record
' array.
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports System.Collections.Specialized

Imports word = Microsoft.Office.Interop.Word
Imports Scripting
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    Function Sk_CashFlow_240310_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, _
                                     ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
                                     ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                     Optional ByVal letterformat As Integer = 0)
        ' Any failing step, including opening the connection, is skipped and execution continues
        ' with whatever state it left behind.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim oConn As New ADODB.Connection
        Dim sSQl As String
        Dim asofdtstring, asofdtstring2 As String
        Dim startdate As Date
        oConn.Open(constring)
        Dim i As Object
        With myform
            ' Emptying rows and columns first means no output from an earlier report stays in the
            ' grid.
            .mshflexgrid1.rows = 0
            .mshflexgrid1.set_cols(0)
            .label3.text = ""

            .text = ""

        End With
        With myform

            cdt1 = cddt1
            cdt2 = cddt2

            If UseReportDateUniv = False Then

                Dim otemprs As New ADODB.Recordset
                sSQl = "SELECT yearfrom, yearto,prefix From company"
                otemprs.Open(sSQl, oConn, 3, -1)

                ' A date counts as unset if it is not a date or equals midnight, which is the
                ' value an empty Date holds.
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                    cdt1 = otemprs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = otemprs.Fields("yearto").Value
                    cdt1.AddDays(1)
                    startdate = otemprs.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If

                otemprs.Close()
                i = Sk_CallDateDialog(constring, 0)


                ' If this check is skipped, the report runs on the dates as they stood before the
                ' dialog.
                If i = 5 Then
                    oConn.Close()
                    Exit Function
                End If
            Else
                If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                    i = Sk_CallDateDialog(constring, 0)
                    If i = 5 Then
                        oConn.Close()
                        Exit Function
                    End If
                End If
            End If


            ' Formatting pins the dates to month/day/year whatever the locale, so 5 March 2024
            ' becomes 03/05/2024.
            asofdtstring = Format(cdt1, "MM/dd/yyyy")
            asofdtstring2 = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2

            If IsDate(cdt1) = False Then
                Exit Function
            End If
            If IsDate(cdt2) = False Then
                Exit Function
            End If


        End With

        i = Nothing
        ' With DispStack at 2, this entry fills row 3 of DispRecord: columns 0 to 6 hold the
        ' title, form, connection string, both dates and both formatted dates.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = " CASH FLOW ACCOUNT SPECIAL|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = asofdtstring
        DispRecord(DispStack, 6) = asofdtstring2

        Sk_CashFlow_240310((myform), constring, cdt1, cdt2, asofdtstring, asofdtstring2, LoginOperator)
        ' Keys "1" and "2" carry the depth and records back to the caller.
        retval11.Clear()
        retval11.Add("1", (DispStack))
        retval11.Add("2", (DispRecord))

        oConn.Close()
        Return retval11
    End Function
End Class
