' Collects the date range, sale-type options, MSR list and product-group list for a month-wise MSR
' value report, then runs the report and records its arguments. The date range comes from the
' caller, from the company year bounds or from the date dialog. The choices are read back from the
' grids of the shared selection form. They are pushed onto the caller's DispRecord stack and
' passed to nk_RsWiseMnthwisePBbillVolVal. An empty selection, the form's reject box or a dialog
' return of 5 ends the function early without running the report.
Imports ADODB

Partial Public Class EvneVex

    Public Function nk_RsWiseMnthwisePBbillVolVal_Main(ByVal myform As Object, ByVal constring As String, _
    ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
    ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, _
    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Errors do not stop execution, so each Err.Number test below is the only point where a
        ' failed open or query is noticed.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog

        Dim SK_con As New ADODB.Connection
        ' Stores the connection string in the shared field before the open, so later code can use
        ' it even if this open fails.
        ADOStrcnn = constring
        Err.Clear()
        SK_con.Open(constring)
        If Err.Number <> 0 Then
            Exit Function
        End If
        myform.Label3.Text = ""
        myform.text = ""
        Dim str1 As String
        Dim sdt2 As String
        Dim uptodt As Date
        Dim lw1text As String
        Dim lwText As String
        Dim RcdMsg As Object
        Dim lwHeader As String
        Dim lwMsrIds As String
        Dim lwGroups As String
        Dim lwMsrRowCount As String
        Dim lwMsrGrpIds As String
        Dim lwMsrTmpGrpIds As String
        Dim lwCrossTab As String
        Dim lfFlage As Integer
        Dim lwCounter As Integer
        Dim lwGrpIds As String
        Dim lwtmpGrpIds As String
        Dim lwGroups1 As String
        Dim lwMsrIds1 As String
        Dim i As Object
        Dim Lw_GrpCount As Integer
        Dim Lw_MsrCount As Integer
        Dim lwShowOnlyActive As Integer
        Dim lwAllgrpFlage As Integer

        Dim SK_rs1 As New ADODB.Recordset
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            sdt2 = "SELECT yearfrom, yearto,prefix From company"
            Err.Clear()
            SK_rs1.Open(sdt2, SK_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A Date that was never set equals the time-only value CDate("12:00:00 AM"), so this
            ' test treats an unset bound as missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then

                ' Without usable dates, the range comes from the company row's year bounds, and
                ' uptodt is set only here; on every other path it keeps the default Date.
                cdt1 = SK_rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = SK_rs1.Fields("yearto").Value
                cdt1.AddDays(+1)
                uptodt = SK_rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            If Err.Number <> 0 Then
                SK_con.Close()
                Exit Function
            End If
            SK_rs1.Close()
            ' When report dates are not used, the date dialog is shown on every run; a return of 5
            ' closes the connection and stops.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                SK_con.Close()
                Exit Function
            End If

        Else
            ' When report dates are used, the dialog appears only if either bound is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    SK_con.Close()
                    Exit Function
                End If
            End If
        End If
        ' The month/day/year text copies go to the report as display values, while cdt1 and cdt2
        ' themselves are passed on as dates.
        lw1text = Format(cdt1, "MM/dd/yyyy")
        lwText = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

' The code comes back here when the user chooses OK after an empty selection, so the ID lists and
' counters are reset on each pass.
para:
        lwMsrIds = ""
        lwGroups = ""
        Lw_MsrCount = 0
        Lw_GrpCount = 0
        lwHeader = "|SL| SALE,TRANSFEROUT,|SL|INCLUDE CREDIT"
        lwGrpIds = "3000"
        lwtmpGrpIds = "1"
        str1 = "select msrname,msrno from msr order by msrname"

        SK_rs1.Open(str1, SK_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' lwMsrRowCount is set only when the msr table has rows; otherwise the list source becomes
        ' the parties with account type 30.
        If SK_rs1.RecordCount > 0 Then
            lwMsrRowCount = SK_rs1.RecordCount
        Else
            str1 = "SELECT party.pname, party.pcode FROM party WHERE party.accounttype=30 ORDER BY pname"
        End If
        SK_rs1.Close()

        lwMsrTmpGrpIds = "1,1"
        lwMsrGrpIds = "3000,1000"
        lwCrossTab = "SELECT MSR NAME,NO"
        lwGroups1 = "SELECT DISTINCT PRODUCT.GROUPNAME FROM PRODUCT ORDER BY GROUPNAME"
        lwtmpGrpIds = "1"
        lwGrpIds = "3000"
        lwMsrIds1 = "SELECT GROUP NAME"

        Call Sk_LoadCusparty(lwHeader, 1, "SELECT SALE TYPE", lwGrpIds, lwtmpGrpIds, 1, SK_con, 0, "", "VALUE ON NET AMT", str1, 0, lwCrossTab, lwMsrGrpIds, lwMsrTmpGrpIds, 1, SK_con, lwGroups1, 0, lwMsrIds1, lwGrpIds, lwtmpGrpIds, 1, SK_con, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type/MSR/Group", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_con.Close()
            Exit Function
        End If
        ' In VB, And binds tighter than Or, so this reads (both rows are 1) or (both rows are 0),
        ' giving lfFlage 3; otherwise row 1 alone gives 1 and row 2 alone gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            lfFlage = 3
            GoTo MSR2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            lfFlage = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            lfFlage = 2
        End If
MSR2:
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            lwShowOnlyActive = 1
        Else
            lwShowOnlyActive = 0
        End If
        lwCounter = 0

        ' A grid with just its header row has no choices, so the function ends without a message.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_con.Close()
            Exit Function
        End If
        ' Each checked row adds its column 3 value to a comma list; for example, checked rows
        ' holding 4 and 7 give "4,7".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If lwMsrIds = "" Then

                    lwMsrIds = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                Else

                    lwMsrIds = lwMsrIds & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                Lw_MsrCount = Lw_MsrCount + 1
                lwCounter = lwCounter + 1
            End If
        Next i
        ' If nothing was checked, every row is taken, so an empty check list means all MSRs.
        If lwCounter = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If lwMsrIds = "" Then

                    lwMsrIds = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                Else

                    lwMsrIds = lwMsrIds & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                Lw_MsrCount = Lw_MsrCount + 1

            Next
        End If

        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            SK_con.Close()
            Exit Function
        End If

        ' Group names are wrapped in single quotes, for example 'A','B', so the list can sit
        ' inside an SQL IN clause.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If lwGroups = "" Then
                    lwGroups = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"

                Else
                    lwGroups = lwGroups & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                End If
                Lw_GrpCount = Lw_GrpCount + 1
                lwCounter = lwCounter + 1
            End If
        Next
        ' lwCounter still holds the MSR count from the loop above, so this all-groups fallback
        ' runs only when neither grid had a checked row.
        If lwCounter = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If lwGroups = "" Then
                    lwGroups = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"

                Else
                    lwGroups = lwGroups & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                End If
                Lw_GrpCount = Lw_GrpCount + 1

            Next
        End If

        If SK_FrmCusparty.Check1.Checked = True Then
            lwAllgrpFlage = 1

        Else
            lwAllgrpFlage = 0

        End If

        ' Comparing a String to Nothing in VB tests for an empty string, so this catches a list
        ' that stayed empty even after the fallback.
        If lwMsrIds = Nothing Then
            RcdMsg = MsgBox("No MSR Name Selected!!, " & vbCrLf & " Select Cancel to Exit...", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Information")
            ' OK closes the selection form and jumps back to para to reopen it; any other answer
            ' closes the connection and exits.
            If RcdMsg = DialogResult.OK Then
                SK_FrmCusparty.Close()
                GoTo para
            End If
            SK_con.Close()
            Exit Function
        ElseIf lwGroups = Nothing Then
            RcdMsg = MsgBox("No Group Name Selected!!, " & vbCrLf & " Select Cancel to Exit...", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Information")
            If RcdMsg = DialogResult.OK Then
                SK_FrmCusparty.Close()
                GoTo para
            Else
                SK_con.Close()
                Exit Function
            End If
        End If
        SK_FrmCusparty.Close()
        SK_con.Close()

        ' Slots 1 to 13 of the new stack row hold the same arguments, in the same order, as the
        ' report call below, so the report can be run again from the stored row.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SD-RS MONTH SR Wise Val Report|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = lw1text
        DispRecord(DispStack, 4) = lwText
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(lfFlage)
        DispRecord(DispStack, 8) = lwMsrIds
        DispRecord(DispStack, 9) = CStr(lwShowOnlyActive)
        DispRecord(DispStack, 10) = CStr(uptodt)
        DispRecord(DispStack, 11) = lwMsrRowCount
        DispRecord(DispStack, 12) = CStr(lwAllgrpFlage)
        DispRecord(DispStack, 13) = lwGroups

        nk_RsWiseMnthwisePBbillVolVal(myform, constring, lw1text, lwText, cdt1, cdt2, lfFlage, lwMsrIds, lwShowOnlyActive, uptodt, lwMsrRowCount, lwAllgrpFlage, lwGroups, LoginOperator, RptMenuPath, RptLegend, 0)
        ' The shared retval11 is cleared and given the stack count and the record array, then
        ' returned as this function's result.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        nk_RsWiseMnthwisePBbillVolVal_Main = retval11

    End Function

End Class
