' Builds the party-wise quantity sale report. It opens an ADODB connection and settles the date
' range from the passed dates, from the company year or through a date dialog. It then asks the
' user for an invoice type and a cycle value through SK_FrmCusparty and runs
' SK_PartyWiseQtyWiseSaleReport. The chosen settings are pushed onto the DispRecord stack, and the
' new stack depth and the array are returned in retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Function SK_PartyWiseQtyWiseSaleReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error is skipped and execution carries on with the next statement, so a
        ' failed step does not halt the report.
        On Error Resume Next

        Dim PmsErrorLog As New clsPmsErrorLog
        Dim Mycn As New ADODB.Connection
        Call Mycn.Open(constring)

        ' Empties the host form's grid and captions so no output from an earlier report remains.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then

            '----------------------------
            Dim rsmisc As New ADODB.Recordset
            Dim SqlStr As String
            Dim YearStart As Date
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsmisc.Open(SqlStr, Mycn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A non-date or a value equal to midnight counts as unset, and the company's yearfrom
            ' and yearto then supply the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsmisc.Fields("yearfrom").Value
                cdt1.AddDays(-1.0#)
                cdt2 = rsmisc.Fields("yearto").Value
                cdt1.AddDays(1.0#)

                YearStart = rsmisc.Fields("yearfrom").Value
                cdt1.AddDays(-1.0#)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If



            rsmisc.Close()


            ' A dialog result of 5 closes the connection and leaves with no report and no return
            ' value.
            If Sk_CallDateDialog(constring, 0) = 5 Then Mycn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Mycn.Close() : Exit Function
            End If
        End If

        Dim STR1, Str2 As String

        ' Month-first text copies of the range go to the report alongside the Date values.
        Str1 = Format(cdt1, "MM/dd/yyyy")
        Str2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2



        Dim tStr As String
        tStr = ""
        tStr = "|SL|SALE, TRANSFEROUT"


        Dim tstr1, tstr2, tstr3, tstr7 As String
        Dim ts1 As Integer
        Dim ts2 As Double
        tstr1 = "Select Type"
        tstr2 = "2000"
        tstr3 = "1"

        ' Preloads "2", so the cycle value read back after the dialog stays 2 if the user leaves
        ' the box unchanged.
        SK_FrmCusparty.Text1.Text = "2"

        tstr7 = "Select Invoice Type Report"


        Call Sk_LoadCusparty(tStr, 1, tstr1, tstr2, tstr3, 1, Mycn, 0, "No Of Month In A Cycle", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tstr7, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Mycn.Close()
            Exit Function
        Else
            ' VB evaluates And before Or. Both flags 1 or both 0 gives 3, only row 1 set gives 1,
            ' and only row 2 set gives 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                ts1 = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    ts1 = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        ts1 = 2
                    End If
                End If
            End If
            ' Val turns non-numeric text into 0.
            ts2 = Val(SK_FrmCusparty.Text1.Text)


            SK_FrmCusparty.Close()

            ' DispStack is a local copy, but the elements written to DispRecord reach the caller's
            ' array, and the new depth goes back through retval11.
            DispStack = DispStack + 1
            ' Slot 0 holds a title, a source tag and the value 5, joined by "|".
            DispRecord(DispStack, 0) = "Party Qty Wise Sale Report" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Str1
            DispRecord(DispStack, 4) = Str2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(ts1)
            DispRecord(DispStack, 8) = CStr(ts2)
            Call SK_PartyWiseQtyWiseSaleReport(myform, constring, Str1, Str2, cdt1, cdt2, ts1, ts2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' Clearing first leaves only key "1" (the stack depth) and key "2" (the record array)
            ' in the returned collection.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Mycn.Close()
            Return (retval11)
        End If

    End Function
End Class
