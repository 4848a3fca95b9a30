' Runs a two-step selection flow for a month-by-month executive and product-group sales summary,
' then hands the chosen options to one of three report routines. It fixes the report period from
' the arguments, the company's year bounds or a date dialog, and shows a first Sk_LoadCusparty
' dialog for fields, product groups and format options. It then builds month headings from the
' period and shows a second dialog for salesmen, groups and the summary or detail mode. Each
' selection grid is read the same way: ticked rows (column 1 equal to 1) are joined with commas,
' and when none is ticked every row is taken. The options are pushed as a new DispRecord row at
' DispStack + 1, and the counter and table come back together in retval11; every cancel or
' empty-selection path closes the connection and returns no value.
Partial Public Class EvneVex

    Public Function as_MonthExecutiveProductGroupWiseSummary_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and execution carries on with the next one, so errors
        ' from the database or the dialogs never reach the caller.
        On Error Resume Next


        Dim k, cdate1, cdate2, Prf, l As Object

        Dim lgstring As New clsPmsErrorLog

        Dim cn5 As New ADODB.Connection

        ' This one connection serves the company query and both dialogs; every exit path below
        ' closes it.
        cn5.Open(constring)

        Dim myform1 As Object = myform

        Dim MSHFlexGrid1 As Object = myform1.MSHFlexGrid1

        cdt1 = cddt1
        cdt2 = cddt2


        Dim c8 As ADODB.Connection

        Dim decimalformat As String
        Dim RetGrp As Boolean
        Dim isselect As String

        Dim CheckItem1, CheckItem2 As Boolean

        Dim s As String
        Dim i As Integer, mg As Integer
        Dim onlygrid As Boolean
        Dim uptodt1 As Date
        Dim agk As String, ggk As String
        Dim exedt As Date
        Dim stdt1, stdt2 As String
        Dim SMan, SManName, SMe1, SMe2, tit_inc_dec As String
        Dim chk_p As Boolean
        Dim cq1 As Integer
        Dim exe_incdec_per As Double

        Dim datestring, fld, aw, gr, jf, wj, fldd, aa, mj, mjj, aa1, SMPre, fldr2q, jq, wjq As Object


        'Check Report DateParameter

        'Report date Start

        If UseReportDateUniv = False Then

            ' Without the shared report date, the period falls back to the company's year bounds
            ' whenever either passed date is unset.
            Dim dbandate As New ADODB.Recordset()

            datestring = "SELECT yearfrom, yearto,prefix From company"

            dbandate.Open(datestring, cn5, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date holding no value prints as "12:00:00 AM", so this string test catches dates
            ' that were never filled in, as well as non-dates.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                ' In that case the period becomes yearfrom to yearto, and h_cdt1 also keeps the
                ' year start.
                cdt1 = dbandate.Fields("yearfrom").Value

                cdt1.AddDays(-1)


                cdt2 = dbandate.Fields("yearto").Value

                cdt1.AddDays(1)

                h_cdt1 = dbandate.Fields("yearfrom").Value

                cdt1.AddDays(-1)

            Else

                cdt1 = cddt1

                cdt2 = cddt2


            End If

            dbandate.Close()


            ' The date dialog is shown in either case; a result of 5 means the user cancelled, so
            ' the report stops here.
            If Sk_CallDateDialog(constring, 0) = 5 Then

                cn5.Close()

                Exit Function

            End If

        Else

            ' With the shared report date in use, the dialog appears only when a passed date is
            ' missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then

                    cn5.Close()

                    Exit Function

                End If

            End If

        End If


        'Report Date End

        cdate1 = Format(cdt1, "MM/dd/yyyy")

        ' Both bounds are formatted month first for the report routines, whatever the local date
        ' format.
        cdate2 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1

        cddt2 = cdt2


        c8 = New ADODB.Connection()

        ' Headquarter and division start switched on and amounts start as whole numbers; the first
        ' dialog's option grids can turn these off or switch to two decimals.
        CheckItem1 = True ''''''''''''Headquater

        CheckItem2 = True ''''''''''''Division

        isselect = ""

        RetGrp = False

        decimalformat = "#######0"


        ' These strings describe the first dialog as comma lists of headings with matching number
        ' lists, such as 3600,3000 and 1,1 for the two-column product-group grid filled from the
        ' [group] table.
        fld = "DISTRIBUTION,TRANSFEROUT"

        aw = "3600"

        Prf = "1"

        gr = "SELECT Groupname,gno from [group] order by groupname"

        jf = "3600,3000"

        wj = "1,1"

        fldd = "PRODUCT GROUP,CODE"

        aa = "|SL|ROUND AMOUNT"

        mj = "3600"

        mjj = "1"

        aa1 = "|SL|CALC TAX ON TOTAL COLL(TC),|SL|TAX CALC ON OTHER COLLECTION,BACK COLLECTION BEFORE PERIOD"

        ' The dialog stays loaded after this call so that cbCheckReject and its grids can be read
        ' below.
        Sk_LoadCusparty(fld, 1, "", aw, Prf, 1, cn5, 0, "", "", gr, 0, fldd, jf, wj, 1, cn5, aa, 1, "", mj, mjj, 1, cn5, aa1, 1, "", "3600", "1", 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A ticked reject box means the user cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn5.Close()
            Exit Function
        End If

        mg = 0

        s = ""

        ' Column 1 holds the tick and column 2 the value; ticked values are joined unquoted, so
        ' two ticked rows holding A and B give "A,B".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then

                If s = "" Then

                    s = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)

                Else

                    s = s & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)

                End If

            End If

        Next


        ' Nothing ticked in the first grid ends the report with a message and no return value.
        If s = "" Then

            MsgBox("NO Selection !!!!!")

            SK_FrmCusparty.Close()

            cn5.Close()

        Else

            ' Product groups are quoted for an SQL IN list, e.g. 'G1','G2'; mg records whether any
            ' row was ticked.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then

                    If isselect = "" Then

                        isselect = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    Else

                        isselect = isselect & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    End If

                    mg = 1

                End If

            Next

            ' No ticked group means all groups, so the list is rebuilt from every row.
            If mg = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If isselect = "" Then

                        isselect = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    Else

                        isselect = isselect & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    End If

                Next

            End If

            mg = 0


            ' uptodt1 is the day before the period starts and is passed to the report routines.
            uptodt1 = DateAdd("d", -1, cdt1)

            onlygrid = False


            ' The option grids are read before the form is closed; a 0 in column 1 means that
            ' option row was unticked.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 Then decimalformat = "#######0.00"


            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 0 Then CheckItem1 = False

            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 0 Then CheckItem2 = False


            ' The third option row works the other way round: ticked turns onlygrid on.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then onlygrid = True


            SK_FrmCusparty.Close()


            ' stdt1 and stdt2 widen the period to whole months as day/month/year text, so an end
            ' month that is February of a leap year gives stdt2 starting with 29; they bound the
            ' salesman query.
            stdt1 = "01/" & Format(cdt1, "MM/yyyy")

            stdt2 = Format(DateTime.DaysInMonth(cdt2.Year, cdt2.Month), "00") & "/" & Format(cdt2, "MM/yyyy")


            ' Subtracting Day - 1 days moves exedt to day 1 of cdt1's month, so day 17 goes back
            ' 16 days.
            exedt = cdt1.AddDays(1 - cdt1.Day)

            ' Because exedt is always the first of a month, cdt2's own month is still included
            ' when cdt2 falls mid-month.
            Do Until exedt > cdt2

                If agk = "" Then

                    agk = Format(exedt, "MMM yy")

                    ggk = "'" & Format(exedt, "MMM yy") & "'"

                Else

                    agk = agk & "," & Format(exedt, "MMM yy")

                    ggk = ggk & ",'" & Format(exedt, "MMM yy") & "'"

                End If

                ' This steps one month at a time from the first of cdt1's month, giving headings such as "Apr
                ' yy,May yy,Jun yy" with a two-digit year.
                exedt = DateAdd("m", 1, exedt)

            Loop


            ' The month headings become the field list of the second dialog, and gr lists only
            ' salesmen used between stdt1 and stdt2.
            fld = agk

            aw = "3600"

            Prf = "1"

            SMPre = ""

            gr = as_SqlQueryForUsedSalesMan281012(stdt1, stdt2)

            jf = "3600,3000"

            wj = "1,1"

            fldd = "SALESMAN NAME,CODE"

            aa = "SELECT Groupname,gno from [group] order by groupname"

            mj = "3600,3000"

            mjj = "1,1"

            fldr2q = "PRODUCT GROUP,CODE"

            aa1 = "|SL|SUMMARY,DETAIL"

            jq = "3600"

            wjq = "1"


            ' Its choices are read back below from four grids, Check1 and Text1 before the form is
            ' closed.
            Sk_LoadCusparty(fld, 1, SMPre, aw, Prf, 1, cn5, 0, "Increase/Decrease Expense By %", "&Headquarter wise summary.", gr, 0, fldd, jf, wj, 1, cn5, aa, 0, fldr2q, mj, mjj, 1, cn5, aa1, 1, "", jq, wjq, 2, Nothing, "Executive Wise Sale Summary", 2, 0, 0, 0, 0, 1, 0, False, "Select The Range", "", "", False)


            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                cn5.Close()
                Exit Function
            End If


            exe_incdec_per = 0

            cq1 = 1

            l = 0

            SMan = ""

            SManName = ""

            SMe1 = ""

            SMe2 = ""

            tit_inc_dec = ""

            chk_p = False


            ' The same tick-or-all rule builds SMan, SManName, SMe1, SMe2 and tit_inc_dec; l flags
            ' whether any row was ticked and is reset to 0 before each grid.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 1) = 1 Then

                    If SMan = "" Then

                        SMan = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"

                    Else

                        SMan = SMan & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"

                    End If

                    l = 1

                End If

            Next k

            If l = 0 Then

                For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If SMan = "" Then

                        SMan = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"

                    Else

                        SMan = SMan & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"

                    End If

                Next k

            End If

            l = 0

            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then

                    If SManName = "" Then

                        SManName = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"

                    Else

                        SManName = SManName & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"

                    End If

                    l = 1

                End If

            Next k

            If l = 0 Then

                For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If SManName = "" Then

                        SManName = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"

                    Else

                        SManName = SManName & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"

                    End If

                Next k

            End If


            l = 0

            ' SMe1 takes column 3 of the same rows as SManName, unquoted, so both lists line up
            ' entry for entry.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then

                    If SMe1 = "" Then

                        SMe1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)

                    Else

                        SMe1 = SMe1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)

                    End If

                    l = 1

                End If

            Next k

            If l = 0 Then

                For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If SMe1 = "" Then

                        SMe1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)

                    Else

                        SMe1 = SMe1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)

                    End If

                Next k

            End If


            l = 0

            ' Ticks in this grid are compared through Val, so a blank cell counts as 0.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 1)) = 1 Then

                    If SMe2 = "" Then

                        SMe2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"

                    Else

                        SMe2 = SMe2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"

                    End If

                    l = 1

                End If

            Next k

            If l = 0 Then

                For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If SMe2 = "" Then

                        SMe2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"

                    Else

                        SMe2 = SMe2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"

                    End If

                Next k

            End If

            l = 0


            ' tit_inc_dec takes column 3 of the same rows as SMe2, unquoted.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 1)) = 1 Then

                    If tit_inc_dec = "" Then

                        tit_inc_dec = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)

                    Else

                        tit_inc_dec = tit_inc_dec & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)

                    End If

                    l = 1

                End If

            Next k

            If l = 0 Then

                For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If tit_inc_dec = "" Then

                        tit_inc_dec = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)

                    Else

                        tit_inc_dec = tit_inc_dec & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)

                    End If

                Next k

            End If


            ' A tick in row 1 of the last grid selects summary mode (cq1 = 1); anything else gives
            ' 2, the detail report.
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then

                cq1 = 1

            Else

                cq1 = 2

            End If


            ' Because of the fallback above, these lists are empty only when their grid has no
            ' rows; the report then ends without a value.
            If SMan = "" Then

                SK_FrmCusparty.Close()

                cn5.Close()

            ElseIf SManName = "" Then

                SK_FrmCusparty.Close()

                cn5.Close()

            ElseIf SMe2 = "" Then

                SK_FrmCusparty.Close()

                cn5.Close()

            Else

                ' Check1 counts only in summary mode, so detail mode always has chk_p False.
                If cq1 = 1 And SK_FrmCusparty.Check1.Checked Then

                    chk_p = True

                Else

                    chk_p = False

                End If

                ' Val turns a blank or non-numeric entry into 0 and stops at the first non-numeric
                ' character, so "12.5%" gives 12.5.
                exe_incdec_per = Val(SK_FrmCusparty.Text1.Text)

                SK_FrmCusparty.Close()


                ' Each branch pushes the same 23-column record: column 0 is the title tag, columns
                ' 1 to 20 follow the report routine's arguments in order, and 21 and 22 hold the
                ' raw period bounds.
                If cq1 = 1 And chk_p = True Then


                    ' The counter is raised before writing, so the record lands in the next row; a
                    ' counter of 3 becomes 4 and row 4 is filled.
                    DispStack = DispStack + 1


                    DispRecord(DispStack, 0) = "EXUCITIVE GROUP SALES SUMMARY" + "|PMS|" + CStr(21)

                    DispRecord(DispStack, 1) = myform

                    DispRecord(DispStack, 2) = s

                    DispRecord(DispStack, 3) = decimalformat

                    DispRecord(DispStack, 4) = CStr(exe_incdec_per)

                    DispRecord(DispStack, 5) = CStr(cq1)

                    DispRecord(DispStack, 6) = SMan

                    DispRecord(DispStack, 7) = SManName

                    DispRecord(DispStack, 8) = SMe1

                    DispRecord(DispStack, 9) = SMe2

                    DispRecord(DispStack, 10) = tit_inc_dec

                    DispRecord(DispStack, 11) = CStr(chk_p)

                    DispRecord(DispStack, 12) = CStr(RetGrp)

                    DispRecord(DispStack, 13) = constring

                    DispRecord(DispStack, 14) = CStr(CheckItem1)

                    DispRecord(DispStack, 15) = CStr(CheckItem2)

                    DispRecord(DispStack, 16) = isselect

                    DispRecord(DispStack, 17) = CStr(onlygrid)

                    DispRecord(DispStack, 18) = CStr(uptodt1)

                    DispRecord(DispStack, 19) = CStr(cdate1)

                    DispRecord(DispStack, 20) = CStr(cdate2)

                    DispRecord(DispStack, 21) = CStr(cdt1)

                    DispRecord(DispStack, 22) = CStr(cdt2)


                    ' Summary mode with Check1 ticked goes to the headquarter-wise summary.
                    as_Report1_SummaryHqtrWise(myform, s, decimalformat, exe_incdec_per, cq1, SMan, SManName, SMe1, SMe2, tit_inc_dec, chk_p, RetGrp, constring, CheckItem1, CheckItem2, isselect, onlygrid, uptodt1, cdate1, cdate2)


                ElseIf cq1 = 1 And chk_p = False Then


                    DispStack = DispStack + 1

                    DispRecord(DispStack, 0) = "EXUCITIVE GROUP SALES SUMMARY" + "|PMS|" + CStr(21)

                    DispRecord(DispStack, 1) = myform

                    DispRecord(DispStack, 2) = s

                    DispRecord(DispStack, 3) = decimalformat

                    DispRecord(DispStack, 4) = CStr(exe_incdec_per)

                    DispRecord(DispStack, 5) = CStr(cq1)

                    DispRecord(DispStack, 6) = SMan

                    DispRecord(DispStack, 7) = SManName

                    DispRecord(DispStack, 8) = SMe1

                    DispRecord(DispStack, 9) = SMe2

                    DispRecord(DispStack, 10) = tit_inc_dec

                    DispRecord(DispStack, 11) = CStr(chk_p)

                    DispRecord(DispStack, 12) = CStr(RetGrp)

                    DispRecord(DispStack, 13) = constring

                    DispRecord(DispStack, 14) = CStr(CheckItem1)

                    DispRecord(DispStack, 15) = CStr(CheckItem2)

                    DispRecord(DispStack, 16) = isselect

                    DispRecord(DispStack, 17) = CStr(onlygrid)

                    DispRecord(DispStack, 18) = CStr(uptodt1)

                    DispRecord(DispStack, 19) = CStr(cdate1)

                    DispRecord(DispStack, 20) = CStr(cdate2)

                    DispRecord(DispStack, 21) = CStr(cdt1)

                    DispRecord(DispStack, 22) = CStr(cdt2)


                    ' Summary mode without Check1 uses the plain summary routine.
                    as_Report2_Summary(myform, s, decimalformat, exe_incdec_per, cq1, SMan, SManName, SMe1, SMe2, tit_inc_dec, chk_p, RetGrp, constring, CheckItem1, CheckItem2, isselect, onlygrid, uptodt1, cdate1, cdate2)


                Else


                    DispStack = DispStack + 1

                    DispRecord(DispStack, 0) = "EXUCITIVE GROUP SALES SUMMARY" + "|PMS|" + CStr(21)

                    DispRecord(DispStack, 1) = myform

                    DispRecord(DispStack, 2) = s

                    DispRecord(DispStack, 3) = decimalformat

                    DispRecord(DispStack, 4) = CStr(exe_incdec_per)

                    DispRecord(DispStack, 5) = CStr(cq1)

                    DispRecord(DispStack, 6) = SMan

                    DispRecord(DispStack, 7) = SManName

                    DispRecord(DispStack, 8) = SMe1

                    DispRecord(DispStack, 9) = SMe2

                    DispRecord(DispStack, 10) = tit_inc_dec

                    DispRecord(DispStack, 11) = CStr(chk_p)

                    DispRecord(DispStack, 12) = CStr(RetGrp)

                    DispRecord(DispStack, 13) = constring

                    DispRecord(DispStack, 14) = CStr(CheckItem1)

                    DispRecord(DispStack, 15) = CStr(CheckItem2)

                    DispRecord(DispStack, 16) = isselect

                    DispRecord(DispStack, 17) = CStr(onlygrid)

                    DispRecord(DispStack, 18) = CStr(uptodt1)

                    DispRecord(DispStack, 19) = CStr(cdate1)

                    DispRecord(DispStack, 20) = CStr(cdate2)

                    DispRecord(DispStack, 21) = CStr(cdt1)

                    DispRecord(DispStack, 22) = CStr(cdt2)


                    ' Every cq1 of 2 ends here, whatever Check1 held.
                    as_Report3_Details(myform, s, decimalformat, exe_incdec_per, cq1, SMan, SManName, SMe1, SMe2, tit_inc_dec, chk_p, RetGrp, constring, CheckItem1, CheckItem2, isselect, onlygrid, uptodt1, cdate1, cdate2)

                End If

                MSHFlexGrid1 = Nothing

                myform1 = Nothing

                ' State 1 is ADODB's open state; the report routines were given constring, not
                ' this connection.
                If cn5.State = 1 Then cn5.Close()


                ' DispStack was passed ByVal, so the caller sees the raised counter only through
                ' retval11; clearing first leaves just these two entries, labelled "1" and "2".
                retval11.Clear()

                retval11.Add("1", DispStack)

                retval11.Add("2", DispRecord)

                Return retval11

            End If

        End If


    End Function


End Class
