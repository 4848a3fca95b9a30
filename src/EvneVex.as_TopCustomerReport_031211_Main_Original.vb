' Builds the top-customer report for a date range by taking the user through up to three selection
' dialogs and then passing the chosen filters to AS_PrepairReport_031211_Original. The working
' dates come from the arguments. When they are not universal report dates, an unset date falls
' back to the company year range, and a date dialog may also be shown. The first Sk_LoadCusparty
' dialog picks a grouping (company, salesman, HQtr, product or product criteria) and invoice
' types; the second picks entries within that grouping; a third, for product criteria only, picks
' brand-level entries. Each dialog is read back through SK_FrmCusparty and closed before the next
' step, and cancelling or an empty grid ends the run with Nothing. On success the filters are
' pushed as one DispRecord row, the form is shown, and the new depth and array are returned in
' retval11.
Imports ADODB
Imports EvneVex.Module1
Partial Public Class EvneVex

    Public Function as_TopCustomerReport_031211_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and execution carries on with the next one, so a failed
        ' Open, query or out-of-range DispRecord index does not stop the function; later steps
        ' then run on whatever values were left in the variables.
        On Error Resume Next
        Dim dbcon As New Connection
        Dim rs As ADODB.Recordset
        Dim dbstring01 As String

        Dim cdt1str As String
        Dim cdt2str As String
        Dim STR As String
        Dim A As Date

        dbcon.Open(constring)
        ' The target form's grid, label and caption are emptied before any dialog appears, so a
        ' run cancelled at any later point leaves the form blank.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim K As Integer
        Dim SELECTCRCO As Long
        Dim EXCLUTAXES As Long
        Dim Discountpercent As Long
        Dim k1
        Dim SETSTR As String
        Dim SETSTR1 As String
        Dim SETSTR2 As String
        Dim SETSTR3 As String
        Dim ReportTitle As String
        Dim ReportTitle2 As String
        Dim ReportTitleStr As String
        Dim dbstring02 As String
        Dim Paratay As String
        Dim Paratay1 As String
        Dim P_BRANDNAME As String
        Dim FilteredBrand As Long
        Dim PARTYGROUPBRK_TDS As Boolean
        ' Second reference to myform, used only to show the form at the end and then released.
        Dim ReportForm As Object = myform

        ' cdt1 and cdt2 are the working dates for the rest of the run; the parameters only seed
        ' them.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            STR = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(STR, dbcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date still at its default value compares equal to the midnight string, so this
            ' catches dates the caller never set and replaces them with yearfrom/yearto from the
            ' first company row.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                A = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' On this path the date dialog is shown whether or not the dates were defaulted; a
            ' return of 5 closes the connection and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbcon.Close()
                Exit Function
            End If
        Else
            ' With universal report dates the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbcon.Close()
                    Exit Function
                End If
            End If
        End If

        ' Month-first text copies of the dates, e.g. day 5 of month 3 gives 03/05 followed by the
        ' year; they are stored in DispRecord and passed to the report alongside the Date values.
        cdt1str = Format(cdt1, "MM/dd/yyyy")
        cdt2str = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt2) = False Then
            Exit Function

        ElseIf IsDate(cdt1) = False Then
            Exit Function

        Else
            '----------------Party Selection-----------------------
            dbstring01 = "|SL|COMPANY,SALESMAN,HQtr,PRODUCT,PRODUCT CRITERIA"
            ' SETSTR is a String, so the number 3600 is stored as the text "3600".
            SETSTR = 3600
            dbstring02 = "|SL|SALE,TOUT"
            ReportTitle2 = ""
            SETSTR2 = "3600"
            SETSTR3 = "0"
            ReportTitleStr = "Select Invoice Type"
            ' The first dialog shows the five groupings as a |SL| list, the SALE and TOUT invoice
            ' types in its second grid, and a numeric text box prompted as the number of customers
            ' to include; all three are read back from SK_FrmCusparty after the call.
            Sk_LoadCusparty(dbstring01, 1, ReportTitle, SETSTR, SETSTR1, 2, dbcon, 1, "Nos of Customer to Include", "", dbstring02, 1, ReportTitle2, SETSTR2, SETSTR3, 1, dbcon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitleStr, "", "", False)


            ' A ticked reject box ends the run, as does a grid holding only its header row; both
            ' close the connection and return Nothing.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                dbcon.Close()
                Exit Function
            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    dbcon.Close()
                    Exit Function

                Else
                    ' SELECTCRCO takes the first ticked row, so with rows 2 and 4 ticked it is 2.
                    ' With none ticked it stays 0, no query below is chosen and dbstring01 keeps
                    ' the |SL| grouping list.
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                        SELECTCRCO = 1
                    ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        SELECTCRCO = 2
                    ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                        SELECTCRCO = 3
                    ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                        SELECTCRCO = 4
                    ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
                        SELECTCRCO = 5
                    End If
                    '---------------For Product -----------------------------
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
                        ' EXCLUTAXES is 1 when only the first invoice type is ticked, 2 when only
                        ' the second is, and 3 when both or neither are.
                        EXCLUTAXES = 1
                    ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                        EXCLUTAXES = 2
                    Else
                        EXCLUTAXES = 3
                    End If
                    ' Val reads only the leading number, so "10 parties" gives 10 and a blank box
                    ' gives 0; storing into a Long rounds any fraction.
                    Discountpercent = Val(SK_FrmCusparty.Text1.Text)
                    SK_FrmCusparty.Close()

                    '--------------------------------------------------------
                    If SELECTCRCO = 1 Then
                        dbstring01 = "select party.pname,party.pcode from party where party.accounttype=2 order by pname"
                        ReportTitle = "COMPANY NAME,CODE"
                        ReportTitleStr = "Select Company"

                    ElseIf SELECTCRCO = 2 Then
                        ' The salesman and HQtr lists gain an extra BLANK entry with code 0,
                        ' merged into the name-sorted rows, so code 0 can be picked alongside the
                        ' real entries.
                        dbstring01 = "select pname,pcode from (select distinct 'BLANK' AS pname,0 as pcode from party where accounttype=30 union all select pname,pcode from party where accounttype=30) order by pname"
                        ReportTitle = "SALESMAN NAME,CODE"
                        ReportTitleStr = "Select Sales Man"
                    ElseIf SELECTCRCO = 3 Then
                        dbstring01 = "select districtname,districtno from (SELECT 'BLANK' AS districtname,0 as districtno from district union select districtname,districtno from district) order by districtname "
                        ReportTitle = "HQtr,CODE"
                        ReportTitleStr = "Select HQtr"
                    ElseIf SELECTCRCO = 4 Then
                        dbstring01 = "select pname,pNO1 from product order by pname"
                        ReportTitle = "PRODUCT NAME,CODE"
                        ReportTitleStr = "Select Product"
                    ElseIf SELECTCRCO = 5 Then
                        dbstring01 = "|SL|BRAND,SUB-BRAND,GROUP,SUB-GROUP"
                        ReportTitle = "PRODUCT CRITERIA"
                        ReportTitleStr = "Select Product Criteria"
                    End If
                    SETSTR = 3600
                    ' This overwrites the per-grouping prompt set above, so the second dialog
                    ' always shows the combined prompt.
                    ReportTitleStr = "Select Company / HQtr / SalesMan / Product"
                    ' The second argument is 1 exactly when dbstring01 holds a |SL| list (product
                    ' criteria), matching the first call; otherwise dbstring01 is SQL for the
                    ' grid.
                    Sk_LoadCusparty(dbstring01, IIf(SELECTCRCO = 5, 1, 0), ReportTitle, SETSTR, SETSTR1, IIf(SELECTCRCO < 5, 1, 2), dbcon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitleStr, "", "", False)
                    '----------------product criteria---------------------
                    If SK_FrmCusparty.cbCheckReject.Checked = True Then
                        dbcon.Close()
                        Exit Function
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                            dbcon.Close()
                            Exit Function
                        Else
                            PARTYGROUPBRK_TDS = False
                            P_BRANDNAME = ""
                            If SELECTCRCO = 5 Then
                                ' FilteredBrand takes the last ticked row, unlike SELECTCRCO,
                                ' because each If overwrites the one before; rows 1 and 3 ticked
                                ' give 3. With none ticked it stays 0 and no query is chosen.
                                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                                    FilteredBrand = 1
                                End If
                                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                                    FilteredBrand = 2
                                End If
                                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                                    FilteredBrand = 3
                                End If
                                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                                    FilteredBrand = 4
                                End If
                                ' The criteria dialog is closed before the third dialog reuses
                                ' SK_FrmCusparty.
                                SK_FrmCusparty.Close()
                                If FilteredBrand = 1 Then
                                    dbstring01 = "Select sname,sno from prodlevel1 order by sname"
                                    ReportTitle = "BRAND NAME,CODE"
                                    SETSTR = "3600"
                                    SETSTR1 = "0"
                                    ReportTitleStr = "Select Brand"
                                ElseIf FilteredBrand = 2 Then
                                    dbstring01 = "Select sname,sno from prodlevel2 order by sname"
                                    ReportTitle = "SUB BRAND NAME,CODE"
                                    SETSTR = "3600"
                                    SETSTR1 = "0"
                                    ReportTitleStr = "Select Sub Brand"
                                ElseIf FilteredBrand = 3 Then
                                    dbstring01 = "Select sname,sno from prodlevel3 order by sname"
                                    ReportTitle = "GROUP NAME,CODE"
                                    SETSTR = "3600"
                                    SETSTR1 = "0"
                                    ReportTitleStr = "Select Group"
                                ElseIf FilteredBrand = 4 Then
                                    dbstring01 = "Select sname,sno from prodlevel4 order by sname"
                                    ReportTitle = "SUB GROUP NAME,CODE"
                                    SETSTR = "3600"
                                    SETSTR1 = "0"
                                    ReportTitleStr = "Select Sub Group"
                                End If
                                ' Overwrites the per-level prompt chosen above.
                                ReportTitleStr = "Select Brand / Group Wise Report "
                                Sk_LoadCusparty(dbstring01, 0, ReportTitle, SETSTR, SETSTR1, 1, dbcon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitleStr, "", "", False)
                                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                                    dbcon.Close()
                                    Exit Function
                                Else
                                    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                                        dbcon.Close()
                                        Exit Function
                                    Else
                                        ' Paratay collects column 3 of each ticked row as a comma
                                        ' list, e.g. ticked rows holding 5 and 9 give "5,9". K
                                        ' flags that some row was ticked, and PARTYGROUPBRK_TDS
                                        ' records an explicit selection.
                                        For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                            If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 1)) = 1 Then
                                                If Paratay = "" Then
                                                    Paratay = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                                Else
                                                    Paratay = Paratay & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                                End If
                                                K = 1
                                                PARTYGROUPBRK_TDS = True
                                            End If
                                        Next K1
                                        ' With nothing ticked every row is taken instead, so no
                                        ' selection means all entries, and PARTYGROUPBRK_TDS stays
                                        ' False.
                                        If K = 0 Then
                                            For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                                If Paratay = "" Then
                                                    Paratay = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                                Else
                                                    Paratay = Paratay & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                                End If
                                            Next
                                        End If
                                        ' K must be cleared before it serves as the ticked flag
                                        ' for the second pass.
                                        K = 0
                                        ' Paratay1 follows the same ticked-or-all rule using
                                        ' column 2.
                                        For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 1) = 1 Then
                                                If Paratay1 = "" Then
                                                    Paratay1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                                Else
                                                    Paratay1 = Paratay1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                                End If
                                                K = 1
                                            End If
                                        Next K1
                                        If K = 0 Then
                                            For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                                If Paratay1 = "" Then
                                                    Paratay1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                                Else
                                                    Paratay1 = Paratay1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                                End If
                                            Next
                                        End If
                                        K = 0
                                        ' Closed only after both lists are built, since both
                                        ' passes read its grid.
                                        SK_FrmCusparty.Close()
                                    End If
                                End If
                            Else
                                ' For the other groupings the second dialog's grid is read with
                                ' the same ticked-or-all rule, filling Paratay from column 3 and
                                ' Paratay1 from column 2.
                                For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 1)) = 1 Then
                                        If Paratay = "" Then
                                            Paratay = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                        Else
                                            Paratay = Paratay & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                        End If
                                        K = 1
                                        PARTYGROUPBRK_TDS = True
                                    End If
                                Next K1
                                If K = 0 Then
                                    For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                        If Paratay = "" Then
                                            Paratay = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                        Else
                                            Paratay = Paratay & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 3)
                                        End If
                                    Next
                                End If
                                K = 0
                                For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 1) = 1 Then
                                        If Paratay1 = "" Then
                                            Paratay1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                        Else
                                            Paratay1 = Paratay1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                        End If
                                        K = 1
                                    End If
                                Next K1
                                If K = 0 Then
                                    For K1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                        If Paratay1 = "" Then
                                            Paratay1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                        Else
                                            Paratay1 = Paratay1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K1, 2)
                                        End If
                                    Next
                                End If
                                SK_FrmCusparty.Close()
                            End If
                            ' If column 3 is blank in every row taken, Paratay stays empty and the
                            ' run ends before anything is pushed or shown.
                            If Paratay = "" Then
                                dbcon.Close()
                                Exit Function
                            End If
                            ' DispStack is passed ByVal, so the incremented depth reaches the
                            ' caller only through retval11. The row itself is written into the
                            ' caller's array, which needs room for index DispStack and columns 0
                            ' to 13.
                            DispStack = DispStack + 1
                            ' Column 0 holds the report title tagged with |PMS| and 3. Columns 1
                            ' to 13 hold, in the same order, the values passed to
                            ' AS_PrepairReport_031211_Original on the next line, with dates and
                            ' numbers stored as strings.
                            DispRecord(DispStack, 0) = "TOP PARTY ANALYSIS" & "|PMS|" & 3
                            DispRecord(DispStack, 1) = myform
                            DispRecord(DispStack, 2) = constring
                            DispRecord(DispStack, 3) = CStr(cdt1)
                            DispRecord(DispStack, 4) = CStr(cdt2)
                            DispRecord(DispStack, 5) = cdt1str
                            DispRecord(DispStack, 6) = cdt2str
                            DispRecord(DispStack, 7) = Paratay
                            DispRecord(DispStack, 8) = CStr(SELECTCRCO)
                            DispRecord(DispStack, 9) = CStr(FilteredBrand)
                            DispRecord(DispStack, 10) = CStr(PARTYGROUPBRK_TDS)
                            DispRecord(DispStack, 11) = CStr(EXCLUTAXES)
                            DispRecord(DispStack, 12) = CStr(Discountpercent)
                            DispRecord(DispStack, 13) = Paratay1
                            ' LoginOperator goes to the report routine here but is not kept in
                            ' DispRecord.
                            AS_PrepairReport_031211_Original(myform, constring, cdt1, cdt2, cdt1str, cdt2str, Paratay, SELECTCRCO, FilteredBrand, PARTYGROUPBRK_TDS, EXCLUTAXES, Discountpercent, Paratay1, LoginOperator)
                            ReportForm.Show()
                            ' Releases only this local reference; the shown form itself stays
                            ' open.
                            ReportForm = Nothing
                            ' retval11 is cleared first, so it carries only this run's stack depth
                            ' and record array back to the caller.
                            retval11.Clear()
                            retval11.Add("1", DispStack)
                            retval11.Add("2", CType(DispRecord, Object))
                            dbcon.Close()
                            Return retval11
                        End If
                    End If

                End If
            End If
            '-------------------------------------------------------------
        End If
        Exit Function

    End Function

End Class
