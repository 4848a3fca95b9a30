' Builds a party-wise sale and transfer-out bill report. It settles a date range, lets the user
' tick Sale, Transferout or both in the SK_FrmCusparty picker, then sets the form's caption and
' heading and passes the range and choice to SK_PartySaleTranSferOutReport. Before that call it
' records the form, connection string, dates, tick count and choice at a new DispStack index of
' DispRecord. It returns both in retval11. The ADODB connection opened here serves the
' company-year lookup and the picker.
Imports System.Collections.Specialized
Imports adodb

Partial Public Class EvneVex


    Public Function SK_PartySaleTranSferOutReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                           ByVal cddt1 As Date, ByVal cddt2 As Date,
                                           ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, _
                                            Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                            Optional ByVal letterformat As Integer = 0) As Object

        ' With Resume Next, a failing step is skipped and the next one runs, so a failed company
        ' query leaves the dates as they were rather than stopping the report.
        On Error Resume Next

        Dim cn1 As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        Dim specialc As String
        Dim i As Object
        Dim ssql As String
        Dim cdt1Str As String
        Dim cdt2Str As String
        Dim k1 As String

        cn.Open(constring)

        ' Clears the grid, heading and caption so nothing from an earlier run shows while the new
        ' choices are made.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        myform.Label3.Text = ""
        myform.text = ""


        With myform

            cdt1 = cddt1
            cdt2 = cddt2

            ' When the shared report date is not used, an unset range falls back to the company's
            ' year and the date dialog is always shown; otherwise the dialog appears only if a
            ' date is unset.
            If UseReportDateUniv = False Then
                Dim rsyear As New Recordset
                ssql = "SELECT yearfrom, yearto,prefix From company"
                rsyear.Open(ssql, cn, CursorTypeEnum.adOpenStatic)

                ' A Date that was never set equals the default midnight value, so comparing with
                ' "12:00:00 AM" treats it as missing.
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    cdt1 = CDate(rsyear!yearfrom)
                    cdt2 = CDate(rsyear!yearto)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rsyear.Close()
                ' A dialog result of 5 ends the call with no report and no stack entry.
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            Else
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
                End If
            End If

            ' The MM/dd/yyyy strings are stored on the stack and passed to the report alongside
            ' the Date values.
            cdt1Str = Format(cdt1, "MM/dd/yyyy")
            cdt2Str = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2
            If IsDate(cdt1) = False Then
                Exit Function
            End If
            If IsDate(cdt2) = False Then
                Exit Function
            End If

            ssql = "|SL|Sale,Transferout"
            ' Opens the picker with the two choices; the code below treats grid row 1 as Sale and
            ' row 2 as Transferout, with column 1 equal to 1 meaning ticked.
            Call Sk_LoadCusparty(ssql, 1, "Select Type", "1500", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

            ' Ticking reject cancels the report before any heading or stack entry is made.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                    Exit Function
                End If
            End If

            k1 = "0"
            ' k1 holds the count of ticked rows as a string; ticking both rows gives "2".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    k1 = Val(k1) + 1
                End If
            Next
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)

            ' With at least one tick, rows 1 and 2 decide the choice: both ticked gives Both, only
            ' row 1 gives Sale, only row 2 gives Transferout (k1 "1" with row 2 ticked).
            If CDbl(k1) > 0 Then
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        specialc = "Both"
                        .text = "|| Party Wise Bill Detail Accounts Special ||"
                        .Label3.Text = "Sale And TransferOut Detail " & "From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    Else
                        specialc = "Sale"
                        .text = "|| Party Wise Bill Detail Accounts Special ||"
                        .Label3.Text = "Sale Detail " & "From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    End If
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                            specialc = "Both"
                            .text = "|| Party Wise Bill Detail Accounts Special ||"
                            .Label3.Text = "Sale And TransferOut Detail " & "From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        Else
                            specialc = "Transferout"
                            .text = "|| Party Wise Bill Detail Accounts Special ||"
                            .Label3.Text = "TransferOut Detail " & "From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        End If
                    End If
                End If


            Else
                ' Nothing ticked is read as Both, so the report covers sales and transfer-outs.
                specialc = "Both"
                .text = "|| Party Wise Bill Detail Accounts Special ||"
                .Label3.Text = "Sale And TransferOut Detail " & "From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If
            myform.Show()
        End With
        ' The entry at the new index keeps, in order, a report key, the form, connection string,
        ' both dates as text, both formatted dates, the tick count and the choice.
        DispStack += 1
        DispRecord(DispStack, 0) = "PARTYWISE BILL DETAIL" & "|" & "PMS" & "|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = cdt1Str
        DispRecord(DispStack, 6) = cdt2Str
        DispRecord(DispStack, 7) = k1
        DispRecord(DispStack, 8) = specialc

        ' The report is filled only after the form is shown and its stack entry exists.
        SK_PartySaleTranSferOutReport(myform, constring, cdt1, cdt2, cdt1Str, cdt2Str, k1, specialc, LoginOperator)
        retval11.Clear()
        ' The caller gets the updated stack depth under key "1" and the stack array under "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()
        Return retval11
    End Function


End Class
