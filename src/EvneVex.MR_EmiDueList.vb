' Builds an EMI due list report. It clears the target form, settles a reporting period, then asks
' the user to pick districts and then parties through the shared selection form SK_FrmCusparty.
' The chosen party codes go to one of four detail or summary report routines. Control moves dialog
' by dialog, and a cancel or an empty result closes the connection and returns Nothing. The
' period, party list and detail flag are also stored in DispRecord at a new DispStack index, and
' both come back in retval11 so the caller can replay the run.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex


    Public Function MR_EmiDueList(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim i As Integer
        ' With Resume Next, a failing statement, such as the open or a query, is passed over and
        ' execution carries on with the next line instead of leaving the function.
        On Error Resume Next

        Dim ERRfunc As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' The caller's grid and captions are cleared before any dialog appears, so a cancelled run
        ' leaves an empty form rather than the previous report.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        Dim SSQL As String
        Dim SS99 As String, S1 As String, S2 As String, S3 As String, S4 As String, S5 As String
        Dim rsRep As New ADODB.Recordset

        ' From here on, the working period is read from cdt1 and cdt2, not from the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is off, an unset period falls back to the yearfrom and
        ' yearto values of the company table.
        If UseReportDateUniv = False Then
            Dim rscompy As New ADODB.Recordset
            Dim Prefix As String
            SSQL = "SELECT yearfrom, yearto,prefix From company"
            rscompy.Open(SSQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date parameter left at its default compares equal to "12:00:00 AM" (midnight with
            ' no date part), so this test catches an unset bound as well as a non-date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscompy.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscompy.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim c1 As Date
                c1 = rscompy.Fields("yearfrom").Value
                c1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscompy.Close()
            ' In this branch the date dialog is always shown; a return value of 5 ends the report
            ' before any district query, with the connection closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Return Nothing
            End If
        Else
            ' With the universal date in use, the date dialog is shown only when a bound is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Return Nothing
                End If
            End If
        End If
        ' These strings go into # date literals, which are read month first, so the fixed
        ' MM/dd/yyyy turns the 5th of March into 03/05/yyyy whatever the locale.
        Dim DtStringFrom As String = VB.Format(cdt1, "MM/dd/yyyy")
        Dim DtStringTo As String = VB.Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        Dim cndist, jcndist As String
        Dim MAXDIST As Integer
        Dim SelectedDist As String = ""
        Dim Districtcondition As String = ""
        Dim Condetail As Integer = 0
        Dim HeadQtrFlag As Integer = 0
        Dim Dcomp As String
        Dim ListStyle As Integer
        Dim district As String

        SSQL = ""
        ' Lists only districts whose parties have instalments in the period; a missing or empty
        ' district name is folded into a single 'BLANK' row.
        SSQL = "select DISTINCT iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],district.districtno AS [CODE]  from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # order by iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname),district.districtno "
        district = "4000,800"
        Dcomp = "1,1"
        S4 = "Select District  "
        S5 = "District Selection"
        Sk_LoadCusparty(SSQL, 0, S4, district, Dcomp, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, S5, "", "", False)
        ' Checking cbCheckReject on the district form skips district filtering: SelectedDist and
        ' Districtcondition stay empty and HeadQtrFlag stays 0, so the unfiltered default party
        ' query below is used.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' Rows = 1 leaves only the header row, meaning no district had instalments in the
            ' period.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Return Nothing
            Else
                ' Column 1 holds the tick (1 when selected) and column 2 the district name. Names
                ' are quoted with single quotes doubled so they can go straight into an IN list.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) <> "BLANK" Then
                            If SelectedDist = "" Then
                                SelectedDist = "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                SelectedDist = SelectedDist & "," & "'" & VB.Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2), "'", "''") & "'"
                            End If
                        End If
                        ' The BLANK row becomes a null-or-empty test, joined by "or" when named
                        ' districts are already collected and by "and" when none are. For example,
                        ' ticking BLANK and then EAST first sets " and (...)". When EAST is added,
                        ' the next branch switches it to " or (...)", which gives "in ('EAST') or
                        ' (...)".
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) = "BLANK" And SelectedDist <> "" Then
                            Districtcondition = " or (district.districtname is null or Len(district.districtname)<=0)"
                        Else
                            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) = "BLANK" And SelectedDist = "" Then
                                Districtcondition = " and (district.districtname is null or Len(district.districtname)<=0)"
                            Else
                                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) <> "BLANK" And Districtcondition <> "" And SelectedDist <> "" Then
                                    Districtcondition = " or (district.districtname is null or Len(district.districtname)<=0)"
                                End If
                            End If
                        End If
                        MAXDIST = MAXDIST + 1
                        ListStyle = 5
                    End If
                Next
                ' If no district is ticked, HeadQtrFlag is set to 1. That removes district
                ' filtering from the party query and later selects the non-Hqtr report routines.
                If MAXDIST = 0 Then
                    HeadQtrFlag = 1
                End If
                SK_FrmCusparty.Close()
            End If
        End If
        ' MAXDIST is reset so it can count ticked parties.
        MAXDIST = 0


        ' This default party query is kept when HeadQtrFlag is 1 or when none of the branches
        ' below match, as after the district form was rejected.
        SSQL = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from emi left join emidetail on emi.emino=emidetail.emino where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # order by partyname "
        If HeadQtrFlag = 1 Then
            SSQL = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from emi left join emidetail on emi.emino=emidetail.emino where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # order by partyname "
        ElseIf HeadQtrFlag = 0 And SelectedDist <> "" And Districtcondition <> "" Then
            ' The IN list and the blank-district "or" are wrapped together in parentheses, so the
            ' "or" cannot bypass the date condition.
            SSQL = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # and (district.districtname in (" & SelectedDist & ") " & Districtcondition & ") order by partyname "
        ElseIf HeadQtrFlag = 0 And SelectedDist <> "" And Districtcondition = "" Then
            SSQL = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # and district.districtname in (" & SelectedDist & ")" & " order by partyname "
        ElseIf HeadQtrFlag = 0 And SelectedDist = "" And Districtcondition <> "" Then
            SSQL = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno where emidetail.emimonth BETWEEN # " & DtStringFrom & "# and # " & DtStringTo & " # " & Districtcondition & " order by partyname "
        End If
        district = "4000,800,3500"
        Dcomp = "1,1,1"
        S4 = "Select Party  "
        S5 = "Party Selection"
        Sk_LoadCusparty(SSQL, 0, S4, district, Dcomp, 1, cn, 0, "", "Detail", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, S5, "", "", False)


        ' Unlike on the district form, a reject here ends the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Return Nothing
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Return Nothing
            Else
                ' Column 3 values are joined with commas, unquoted, into jcndist. By the same
                ' offset that put district names in column 2, these are the pcode values.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If jcndist = "" Then
                            jcndist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            jcndist = jcndist & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3) & ""
                        End If
                        MAXDIST = MAXDIST + 1
                        ListStyle = 5
                    End If
                Next
                ' Ticking no party means every listed party is taken; for example, three rows and
                ' no ticks give all three codes.
                If MAXDIST = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If jcndist = "" Then
                            jcndist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            jcndist = jcndist & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3) & ""
                        End If
                        ListStyle = 5
                    Next
                End If
                ' Exit Function here returns Nothing, like the other early exits.
                If jcndist = "" Then MsgBox("No Party Found!!, Exiting...") : SK_FrmCusparty.Close() : cn.Close() : Exit Function
                ' Check1 chooses detail output (Condetail 1) over summary (0).
                If SK_FrmCusparty.Check1.Checked Then
                    Condetail = 1
                Else
                    Condetail = 0
                End If
                SK_FrmCusparty.Close()
            End If
        End If

        ' DispStack is passed ByVal, so the caller sees the new index only through retval11.
        ' DispRecord is an array, so writes to its slots are visible to the caller directly.
        DispStack = DispStack + 1
        ' Slot 0 joins the title, "PMS" and ListStyle with "|". ListStyle is 5 here, because it is
        ' set wherever a party code is added.
        DispRecord(DispStack, 0) = "EMI Due List Interest Calculation|PMS|" & ListStyle

        ' Slots 1 to 8 keep the form, connection string, period and party choice that the report
        ' routines receive, so the stored entry can reproduce this run.
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DtStringFrom
        DispRecord(DispStack, 4) = DtStringTo
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = jcndist
        DispRecord(DispStack, 8) = Condetail


        ' HeadQtrFlag 1 (no district ticked) picks the plain routines and 0 picks the Hqtr
        ' variants; Condetail picks detail or summary.
        If Condetail = 1 Then
            If HeadQtrFlag = 1 Then
                MR_EmiDueList_Detail(myform, constring, DtStringFrom, DtStringTo, cdt1, cdt2, jcndist, Condetail, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Else
                MR_EmiDueListHqtr_Detail(myform, constring, DtStringFrom, DtStringTo, cdt1, cdt2, jcndist, Condetail, LoginOperator, RptMenuPath, RptLegend, letterformat)
            End If
        Else
            If HeadQtrFlag = 1 Then
                MR_EmiDueList_Summary(myform, constring, DtStringFrom, DtStringTo, cdt1, cdt2, jcndist, Condetail, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Else
                MR_EmiDueListHqtr_Summary(myform, constring, DtStringFrom, DtStringTo, cdt1, cdt2, jcndist, Condetail, LoginOperator, RptMenuPath, RptLegend, letterformat)
            End If
        End If

        ' retval11 is not declared in this method, so it is cleared before keys "1" and "2" are
        ' added again.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection served only the selection queries; the report routines receive the
        ' connection string instead.
        cn.Close()

        Return retval11
    End Function


End Class
