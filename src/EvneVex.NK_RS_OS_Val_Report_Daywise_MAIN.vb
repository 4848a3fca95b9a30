' Gathers the inputs for a day-wise report and then runs it. It settles the date range from the
' arguments, the company year or a date dialog, and counts the MSR rows. It then shows a selection
' form through Sk_LoadCusparty. The choices read back from SK_FrmCusparty's two grids become a
' type code, a flag and a comma list of numbers, which are stored as a new DispRecord row and
' passed to NK_RS_OS_Val_Report_Daywise. One connection opened at the start serves every query and
' the loader call, and an early exit returns Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

    Public Function NK_RS_OS_Val_Report_Daywise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        '---------------------------------------------------------------------------------------
        ' PROCEDURE        : RS OS Val Report Daywise MAIN
        ' DESCRIPTION      : Prepares Report
        '---------------------------------------------------------------------------------------

        On Error Resume Next

        Dim ErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim csp_p1Option As String
        Dim rs As ADODB.Recordset

        Dim str As String
        Dim cdate1 As String
        Dim cdate2 As String
        Dim cSplOption As String
        Dim cmode As String
        Dim caption As String
        Dim aa As String
        Dim AllNames As String
        Dim AllSplName As String
        Dim AllSplCode As String

        Dim rpt_st_msr_no As String
        Dim msrcount As Integer
        Dim msrst_typ As Integer
        Dim msrcount_col As Integer
        Dim myc As Integer
        Dim msrst As Integer
        Dim rs1count As Integer
        Dim gratot As Double
        Dim CompYearFrm As Date


        ' With On Error Resume Next active, a failing statement such as this Open is skipped and
        ' execution carries on to the next line.
        cn.Open(constring)
        ' Empties the target form's grid and captions so no earlier report output remains while
        ' the new one is prepared.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        rs = New ADODB.Recordset

        'Setting the date value
        cdt1 = cddt1
        ' cdt1 and cdt2 are not declared in this method, so the range settled here stays visible
        ' to other members after the call returns.
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            str = "SELECT yearfrom, yearto,prefix From company"

            rs.Open(str, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date holding only midnight is what an unassigned Date holds, so either missing
            ' date makes the company year the range. CompYearFrm is set only on this path and
            ' otherwise stays at its default.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                CompYearFrm = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)


            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the run: the connection is closed and the function returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is true, the company year is never read and the dialog
            ' appears only if a date is missing.
            If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Month-first text copies of the range, stored in DispRecord and passed to the report
        ' alongside the Date values.
        cdate1 = Format(cdt1, "MM/dd/yyyy")
        cdate2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2

        'Getting an Option

        AllNames = "|SL| SALE,TRANSFEROUT,|SL|INCLUDE CREDIT"
        csp_p1Option = "1"
        cmode = "3000"
        cSplOption = "SELECT SALE TYPE"

        '-----------MSR Starts Here


        str = "select msrname,msrno from msr order by msrname"


        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(str, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The static cursor gives a usable RecordCount, kept in msrcount. With no MSR rows, str is
        ' swapped for the party query on account type 30, so the loader receives one query or the
        ' other.
        If rs.RecordCount > 0 Then
            msrcount = rs.RecordCount
        Else
            str = "SELECT party.pname, party.pcode FROM party WHERE party.accounttype=30 ORDER BY pname"
        End If

        ' The recordset is closed and released here; later steps read only the selection form.
        If (Not IsNothing(rs)) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If

        '--- MSR Ends Here

        aa = "1,1"
        AllSplName = "3000,1000"
        AllSplCode = "SELECT MSR NAME,NO"

        'Filling up the Customer / Party
        caption = "Select Invoice Type / MSR Wise Report"
        ' Shows the selection built from these option strings and str; the user's choices are read
        ' afterwards from SK_FrmCusparty's controls.
        Call Sk_LoadCusparty(AllNames, 1, cSplOption, cmode, csp_p1Option, 1, cn, 0, "", "", str, 0, AllSplCode, AllSplName, aa, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, caption, "", "", False)

        'Retrieving Customer / Party Details
        '-------MSR STarts Here
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            ' Row 0 is the header, so a single row means there is nothing to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            ' Rows 1 and 2 of column 1 give the type: both ticked or both clear yields 3, only row
            ' 1 yields 1, only row 2 yields 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                msrst_typ = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    msrst_typ = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        msrst_typ = 2
                    End If
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                msrst = 1
            Else
                msrst = 0
            End If

            myc = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Collects column 3 of each ticked row; ticks 1,0,1 over numbers 5,7,9 give "5,9" and
            ' myc 2.
            For rs1count = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(rs1count, 1) = 1 Then
                    If rpt_st_msr_no = "" Then
                        rpt_st_msr_no = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(rs1count, 3)
                    Else
                        rpt_st_msr_no = rpt_st_msr_no & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(rs1count, 3)
                    End If
                    msrcount_col = msrcount_col + 1
                    myc = myc + 1
                End If
            Next
            ' With nothing ticked, every row's number is used instead, so an empty choice means
            ' all.
            If myc = 0 Then
                For rs1count = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1


                    If rpt_st_msr_no = "" Then
                        rpt_st_msr_no = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(rs1count, 3)
                    Else
                        rpt_st_msr_no = rpt_st_msr_no & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(rs1count, 3)
                    End If
                    msrcount_col = msrcount_col + 1
                Next
            End If




            ' DispStack is passed ByVal, so the incremented value reaches the caller only through
            ' retval11. DispRecord's element writes are visible to the caller because arrays are
            ' references.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "RS OS Val Report Daywise|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring

            DispRecord(DispStack, 3) = cdate1
            DispRecord(DispStack, 4) = cdate2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(msrst_typ)
            DispRecord(DispStack, 8) = rpt_st_msr_no
            DispRecord(DispStack, 9) = CStr(msrst)
            DispRecord(DispStack, 10) = CStr(CompYearFrm)
            DispRecord(DispStack, 11) = CStr(gratot)
            DispRecord(DispStack, 12) = CStr(msrcount)
            ' Runs the report with the same values just stored in the record row.
            Call NK_RS_OS_Val_Report_Daywise(myform, constring, cdate1, cdate2, cdt1, cdt2, msrst_typ, rpt_st_msr_no, msrst, CompYearFrm, gratot, msrcount, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' retval11 is cleared before it receives the new stack position and the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)


            cn.Close()
            '-------MSR Ends Here
            Return retval11
        End If

    End Function
End Class
