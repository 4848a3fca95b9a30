' Builds an LC number report: it opens an ADODB connection, settles the date range in cdt1 and
' cdt2, then asks the user through a two-option selection grid whether to list entries without an
' LC number, with one, or both. The choice becomes a filter code, the connection is closed, and
' the parameters are pushed as a new row of DispRecord before MR_LCNum draws the report.
' Cancelling or finding no rows ends early without the stack row being added.
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class EvneVex
    Function MR_LCNum_Main(ByVal myform As Object, ByVal constring As String,
                           ByVal UseReportDateUniv As Object, ByVal cddt1 As Date,
                           ByVal cddt2 As Date, ByVal DispStack As Object,
                           ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as the connection open or a field read, is skipped and
        ' execution continues with the next line, so errors never reach the caller.
        On Error Resume Next
        Dim db_err As New clsPmsErrorLog

        Dim Acpcon As New ADODB.Connection
        Acpcon.Open(constring)
        ' Empties the target grid before any dialog runs, so a cancelled run leaves it blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim storedate As New Recordset
            Dim sqlst As String = "SELECT yearfrom, yearto,prefix From company"
            storedate.Open(sqlst, Acpcon, CursorTypeEnum.adOpenStatic)
            ' A date equal to the default Date value (midnight of day one) counts as unset, so the
            ' range falls back to the company yearfrom and yearto columns.
            If Not IsDate(cdt1) = True Or CDate(cdt1) = CDate("12:00:00 AM") Or (Not IsDate(cdt2) = True Or CDate(cdt2) = CDate("12:00:00 AM")) Then
                Dim dtfin As Date
                cdt1 = storedate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = storedate.Fields("yearto").Value
                cdt1.AddDays(1)
                dtfin = storedate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            storedate.Close()
            ' A return of 5 from the date dialog closes the connection and leaves without a
            ' result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Acpcon.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) = True Or CDate(cdt1) = CDate("12:00:00 AM") Or (Not IsDate(cdt2) = True Or CDate(cdt2) = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Acpcon.Close()
                    Exit Function
                End If
            End If
        End If
        Dim cfdate, ctdate As String
        ' These MM/dd/yyyy strings go both to MR_LCNum and into the stack row.
        cfdate = Format(cdt1, "MM/dd/yyyy")
        ctdate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Dim filter2, filtercaption2, filterdef2, filterlen2 As String
        Dim filtervar0 As Integer
        ' Offers two options whose checked state comes back in column 1 of rows 1 and 2 of the
        ' selection grid.
        filter2 = "|SL|Without LC No,With LC No"
        filtercaption2 = "Select"
        filterdef2 = "2500"
        filterlen2 = "1"
        Sk_LoadCusparty(filter2, 1, filtercaption2,
                                filterdef2, filterlen2, 1, Acpcon, 0, "",
                                "", "", 0, "", "", "",
                                0, Nothing, "", 0,
                                "", "", "", 0, Nothing, "",
                                0, "", "", "", 0, Nothing, "",
                                0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Rejecting the dialog only closes the form and connection; the function then returns
        ' nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            Acpcon.Close()
        Else
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                MsgBox("No Record Found!")
                SK_FrmCusparty.Close()
                Acpcon.Close()
            Else
                If SK_FrmCusparty.MSHFlexGrid1.rows = -1 Then
                    SK_FrmCusparty.Close()
                    Acpcon.Close()
                    Exit Function
                Else
                    ' Both rows checked gives 3; only the first ("Without LC No") gives 1; only
                    ' the second gives 2; neither falls back to 3, the same as both.
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        filtervar0 = 3
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                            filtervar0 = 1
                        Else
                            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                                filtervar0 = 2
                            Else
                                filtervar0 = 3
                            End If
                        End If
                    End If
                    SK_FrmCusparty.Close()
                    Acpcon.Close()

                    ' DispStack is passed ByVal, so this increment stays local, but DispRecord is
                    ' an array reference, so the caller sees the row written here.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "ADDITIONAL REPORT>LC NUMBER REPORT " & "|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = cfdate
                    DispRecord(DispStack, 4) = ctdate
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)
                    DispRecord(DispStack, 7) = CStr(filtervar0)

                    Call MR_LCNum(myform, constring, cfdate, ctdate, cdt1, cdt2, filtervar0, LoginOperator, RptMenuPath, RptLegend, letterformat)
                    ' retval11 carries the new stack index and the filled array back to the
                    ' caller.
                    retval11.Add("1", DispStack)
                    retval11.Add("2", DispRecord)
                    Return retval11
                End If
            End If

        End If
    End Function
End Class
