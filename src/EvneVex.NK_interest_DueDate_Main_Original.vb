' Runs an outstanding-interest report by first settling the date range, either from the passed
' dates or from the company year plus a date dialog. It then fills a selection dialog with
' transaction types, parties and interest types and turns the ticked rows into a selection code, a
' comma-separated party list and an interest code. Depending on the first row of the fourth grid,
' it calls either the message report or the full due-date report. The chosen parameters are pushed
' as one new row of the display stack, and the updated stack and record array are returned in the
' shared retval11 collection.
Imports ADODB
Partial Public Class EvneVex
    Function NK_interest_DueDate_Main_Original(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed read leaves that variable
        ' at its default value.
        On Error Resume Next
        Dim mysno, t, RTFilePath, myrow, mycol, i, objdialog, [ctype], BypartyIndex, id, ij, categoryID, CategoryType, PartyCount, NWDT, ACDT, intindex As Object
        Dim cn As New ADODB.Connection, rs As New ADODB.Recordset
        Dim cname, csellfrom, csellto, ccurr, cparty, ccat, cproperty, cinterest, criteria, PartyName, PartyCode, Selection, ptypeval, ptextval, pindexval, Cusvend, SortOrder, Interest, Person, SelectSL As String
        Dim ASDT, NWCDT, Werk, NwWerk As Date
        Dim Selectioncolumn, ptypecolumn, NewSelection, Detailtype, SelectionType, RandType, NewInterest, PmsIntCal As Integer
        Dim k, l, m As Integer

        cn.Open(constring)
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim CompRs As New ADODB.Recordset
            criteria = "SELECT yearfrom, yearto,prefix From company"
            ' CursorType 3 is a static cursor and LockType -1 leaves the lock type unspecified;
            ' only the first company row is read.
            CompRs.Open(criteria, cn, 3, -1)

            ' A Date equal to #12:00:00 AM# is the unset Date value, so either an unset start or
            ' end date replaces both with the company yearfrom and yearto. Only this path sets
            ' ASDT, so it stays unset when the caller supplies both dates.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                cdt1 = CompRs.Fields("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = CompRs.Fields("yearto").Value : cdt1.AddDays(1)
                ASDT = CompRs.Fields("yearfrom").Value : cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            CompRs.Close()
            ' A return of 5 ends the method with no result; in this branch the dialog is shown
            ' even when valid dates were found.
            mysno = Sk_CallDateDialog(constring, 0)
            'mysno=object 5 selected}
            If mysno = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                mysno = Sk_CallDateDialog(constring, 0)
                'mysno=object 5 selected}
                If mysno = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' cname and csellfrom are reused to carry the range as MM/dd/yyyy text for both report
        ' calls.
        cname = Format(cdt1, "MM/dd/yyyy")
        csellfrom = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Detailtype = 1
        'Load party
        criteria = "|SL|Sale, Transferout"
        Cusvend = "Select type"
        PartyCode = "2000" : PartyName = "1"
        cparty = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=1 order by pname"
        ccat = "PARTY NAME, PARTY CODE"
        cproperty = "3000,2000" : pindexval = "1,1"
        cinterest = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"
        Selection = "SELECT INTEREST"
        ptypeval = "3000" : ptextval = "1"
        'MSHFlexGrid3 (Interest)
        Call Sk_LoadCusparty(criteria, 1, Cusvend, PartyCode, PartyName, 1, cn, 0, "", "Include Journal", cparty, 0, ccat, cproperty, pindexval, 1, cn, cinterest, 1, Selection, ptypeval, ptextval, 2, cn, "|SL|DETAIL,SUMMARY", 1, "", "3000", "1", 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' The reject box being ticked means the user dismissed the dialog.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        'MSHFlexGrid1 (Sales)
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        ' Column 1 holds the tick flag. Both Sale and Transferout ticked, or neither ticked, gives
        ' 3; only Sale gives 1; only Transferout gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            SelectionType = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            SelectionType = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            SelectionType = 2
        End If
        RandType = 0
        'party selection
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        ' Joins the column 3 values of the ticked party rows; ticking two rows with values A and B
        ' gives "A,B".
        For intindex = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(intindex, 1) = 1 Then
                If SortOrder = "" Then
                    SortOrder = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(intindex, 3)
                Else
                    SortOrder = SortOrder & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(intindex, 3)
                End If
                ptypecolumn = ptypecolumn + 1
                RandType = RandType + 1
            End If
        Next
        ' When no party is ticked, every party row is used instead.
        If RandType = 0 Then
            For intindex = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SortOrder = "" Then
                    SortOrder = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(intindex, 3)
                Else
                    SortOrder = SortOrder & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(intindex, 3)
                End If
                ptypecolumn = ptypecolumn + 1
            Next
        End If
        ' Row 1 gives 1 and row 2 gives 2, in the order of the cinterest list; with neither
        ' ticked, NewInterest stays 0.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            NewInterest = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            NewInterest = 2
        End If


        cn.Close()

        ' This exit leaves no return value, unlike the normal path.
        If SortOrder = "" Then Exit Function
        If SortOrder = "" Then Exit Function
        If SK_FrmCusparty.Check1.Checked = True Then
            PmsIntCal = 1
        Else
            PmsIntCal = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then 'Msg report
            If cn.State = 1 Then cn.Close()
            If cn.State = 1 Then cn.Close()
            ' DispStack is passed ByVal, so the caller sees the new count only through retval11.
            ' DispRecord is an array, so these element writes are made on the caller's array.
            ' Column 10 holds PmsIntCal here but ASDT in the other branch.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cname
            DispRecord(DispStack, 4) = csellfrom
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(SelectionType)
            DispRecord(DispStack, 8) = SortOrder
            DispRecord(DispStack, 9) = CStr(NewInterest)
            DispRecord(DispStack, 10) = CStr(PmsIntCal)
            Call RG_PartyPaymentDetail_Interest_Original(myform, constring, cname, csellfrom, cdt1, cdt2, SelectionType, SortOrder, NewInterest, PmsIntCal, LoginOperator)
        Else 'ALL report
            If cn.State = 1 Then cn.Close()
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cname
            DispRecord(DispStack, 4) = csellfrom
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(SelectionType)
            DispRecord(DispStack, 8) = SortOrder
            DispRecord(DispStack, 9) = CStr(NewInterest)
            DispRecord(DispStack, 10) = CStr(ASDT)
            Call NK_interest_DueDate_Original(myform, constring, cname, csellfrom, cdt1, cdt2, SelectionType, SortOrder, NewInterest, ASDT, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If
        ' Key "1" carries the stack count and key "2" the record array back to the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        NK_interest_DueDate_Main_Original = retval11
    End Function
End Class
