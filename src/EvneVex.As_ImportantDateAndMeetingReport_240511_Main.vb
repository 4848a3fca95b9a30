' Runs the Important Date and Meeting report. It settles the date range: an unset date is filled
' from the company's financial year, then a date dialog may cancel the run. It then shows a
' selection form of groups, accounts and a status option. The ticked codes are joined into comma
' lists, which are stored in the next DispRecord row and passed to
' As_ImportantDateAndMeetingReport_240511. Because On Error Resume Next is active, a failing
' statement is skipped and the method carries on rather than stopping.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem


Partial Public Class EvneVex
    Public Function As_ImportantDateAndMeetingReport_240511_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object
        ' Purpose   : Display Important Date And Meeting Report
        On Error Resume Next
        Dim i As Object
        Dim xE1 As New clsPmsErrorLog
        Dim OpnCn As New ADODB.Connection
        OpnCn.Open(constring)

        ' Clears the target form's grid, caption and label before any data is chosen, so an early
        ' exit leaves it empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' cdt1 and cdt2 are not locals; they carry the working range through the rest of the
        ' method.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim tRs As New ADODB.Recordset
            Dim fy As Date
            Dim tfycomp As String = "SELECT yearfrom, yearto,prefix From company"
            tRs.Open(tfycomp, OpnCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date holding only 12:00:00 AM is the unset default value, so either an invalid or
            ' an unset date falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(tRs("yearfrom").value)
                cdt1.AddDays(-1)
                cdt2 = CDate(tRs("yearto").value)
                cdt1.AddDays(+1)
                fy = CDate(tRs("yearfrom").value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            tRs.Close()

            ' A dialog result of 5 ends the run here after closing the connection; in this branch
            ' the dialog is always shown.
            If (Sk_CallDateDialog(constring, 0)) = 5 Then
                OpnCn.Close()
                Exit Function
            End If
        Else

            ' With UseReportDateUniv set, the dialog is shown only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If (Sk_CallDateDialog(constring, 0)) = 5 Then
                    OpnCn.Close()
                    Exit Function
                End If
            End If
        End If


        ' Fixed month/day/year text is kept alongside the Date values so later query text does not
        ' depend on the machine's regional format.
        Dim cdt1s As String = Format(cdt1, "MM/dd/yyyy")
        Dim cdt2s As String = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim Pdl As String = "SELECT groupname, groupacCno from groupaccount order by groupname"
        Dim Pdt As String = "GROUP,CODE"
        Dim Pdw As String = "3600,1000"
        Dim Pdv As String = "0,0"
        Dim P1 As String = "SELECT pname, pcode, accounttype from party order by pname::2=1"
        Dim P2 As String = "ACCOUNT,CODE"
        Dim P3 As String = "3600,1000"
        Dim P4 As String = "0,0"
        Dim PDs As String = "|SL|ALL,CONTINUE,DIS-CONTINUE"
        Dim PDs1 As String = ""
        Dim Pdu As String = "3600"
        Dim Pdw1 As String = "0"
        Dim PTitle As String = "Select Group Type / Account Wise Report "
        ' Loads and shows the selection form from the group query, the party query and the status
        ' list; the grids read below are filled by this call.
        Call Sk_LoadCusparty(Pdl, 0, Pdt, Pdw, Pdv, 1, OpnCn, 0, "", "", P1, 0, P2, P3, P4, 1, OpnCn, PDs, 1, PDs1, Pdu, P4, 2, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, PTitle, "", "", False)

        ' When the reject box is ticked, the whole block is skipped and the method returns
        ' Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = False Then
            Dim PMSelectedGroupList As String = ""
            Dim PMSelectedaccountList As String = ""
            Dim Ccs1 As Integer = 1
            Dim accnotaken As Integer = 0

            ' A grid with one row has only its header, so there is nothing to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                OpnCn.Close()
                Exit Function
            End If
            ' Column 1 holds the tick ("1") and column 3 the code; ticked rows with codes G1 and
            ' G3 give "G1,G3".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If PMSelectedGroupList = "" Then
                        PMSelectedGroupList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        PMSelectedGroupList = PMSelectedGroupList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    accnotaken = 1
                End If
            Next
            ' If nothing was ticked, every group row is taken instead.
            If accnotaken = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If PMSelectedGroupList = "" Then
                        PMSelectedGroupList = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else
                        PMSelectedGroupList = PMSelectedGroupList & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                Next
            End If
            ' The flag is reset so the account grid is judged on its own ticks.
            accnotaken = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                OpnCn.Close()
                Exit Function
            End If

            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then

                    If PMSelectedaccountList = "" Then
                        PMSelectedaccountList = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else
                        PMSelectedaccountList = PMSelectedaccountList & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    accnotaken = 1
                End If
            Next

            ' Likewise, no ticked account means all accounts.
            If accnotaken = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If PMSelectedaccountList = "" Then
                        PMSelectedaccountList = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        PMSelectedaccountList = PMSelectedaccountList & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            ' The first ticked of the first three rows sets Ccs1 to 0, 1 or 2; with none ticked it
            ' stays 1.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                Ccs1 = 0
            Else
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    Ccs1 = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                        Ccs1 = 2
                    End If
                End If
            End If

            If PMSelectedGroupList = "" Then
                SK_FrmCusparty.Close()
                OpnCn.Close()
                Exit Function

            End If


            If PMSelectedaccountList = "" Then
                SK_FrmCusparty.Close()
                OpnCn.Close()
                Exit Function
            End If


            ' The form must be read completely before it is closed, and the connection is released
            ' before the report runs.
            SK_FrmCusparty.Close()
            OpnCn.Close()

            ' DispStack is ByVal, so the new depth reaches the caller only through retval11.
            ' DispRecord is an array, so these writes land in the caller's array.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Important Date && Meeting Report" + "|" + "PMS" + "|" + CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1s
            DispRecord(DispStack, 4) = cdt2s
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(Ccs1)
            DispRecord(DispStack, 8) = PMSelectedGroupList
            DispRecord(DispStack, 9) = PMSelectedaccountList
            ' Builds the report with the chosen range, status and code lists.
            Call As_ImportantDateAndMeetingReport_240511(myform, constring, cdt1s, cdt2s, cdt1, cdt2, Ccs1, PMSelectedGroupList, PMSelectedaccountList, LoginOperator, RptMenuPath, RptLegend)
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If
        ' Reached only when the selection was rejected.
        OpnCn.Close()
    End Function
End Class
