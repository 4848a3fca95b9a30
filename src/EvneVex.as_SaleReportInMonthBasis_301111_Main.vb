' Runs a two-step, dialog-driven monthly sale-quantity report and records its inputs on a display
' stack. It settles a date range from the arguments, the company year and a date dialog. A first
' Sk_LoadCusparty form picks the customer-side level, the product level, the sale side and
' grouping. A second form lists the rows of those levels, and their checked codes become
' comma-separated filters for as_PrepairReport_301111. The inputs are pushed onto DispRecord, and
' the new stack depth and array go back through retval11.
Partial Public Class EvneVex

    ''' <summary>
    ''' Each Exit Function path before the stack push returns nothing; only a completed run returns
    ''' retval11.
    ''' </summary>
    Function as_SaleReportInMonthBasis_301111_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next line runs. A failed query or missing grid
        ' cell therefore never stops the flow; the affected variable keeps its earlier value.
        On Error Resume Next
        Dim startyear As Date

        Dim obj As New clsPmsErrorLog
        Dim conn As New ADODB.Connection

        Dim titlespace As String

        Dim fmdt, todt As String

        conn.Open(constring)

        ' Empties the host grid and captions so a cancelled run leaves no rows from an earlier
        ' report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        With myform


            .Label3.Text = ""

            .Text = "SM-HQ-PY BRAND QTY WISE SALE RPT (M)"

            ' cdt1/cdt2 are the working dates used from here on; cddt1/cddt2 keep the caller's
            ' values for the comparison below.
            cdt1 = cddt1
            cdt2 = cddt2

            If UseReportDateUniv = False Then

                Dim rscompany As ADODB.Recordset

                rscompany = New ADODB.Recordset

                Dim cf_year As String = "SELECT yearfrom, yearto,prefix From company"
                rscompany.Open(cf_year, conn, ADODB.CursorTypeEnum.adOpenStatic)

                ' CDate("12:00:00 AM") equals the default Date value, so this catches a date that
                ' was never set. In that case the company's yearfrom and yearto become the range.
                If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then

                    cdt1 = rscompany.Fields("yearfrom").Value
                    cdt1.AddDays(-1)

                    cdt2 = rscompany.Fields("yearto").Value
                    cdt1.AddDays(1)
                    startyear = rscompany.Fields("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                rscompany.Close()



                ' In this branch the date dialog is always shown. A result of 5 cancels the report
                ' and closes the connection first.
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            Else
                ' With UseReportDateUniv set, the company year is not read. The dialog appears
                ' only when a passed date is unset.
                If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                    If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                        conn.Close()
                        Exit Function
                    End If
                End If
            End If

            ' Dates are fixed to month/day/year text so they read the same regardless of the
            ' machine's regional date format.
            fmdt = Format(cdt1, "MM/dd/yyyy")
            todt = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2


            If Not IsDate(cdt1) Then Exit Function
            If Not IsDate(cdt2) Then Exit Function


            Dim tmptbl, strpgr1, fldpgr1, sizepgr1, type_direction, strpgr2, fldpgr2, sizepgr2, tmpstock As String

            ' First selection form: three choice lists (customer-side level, product level,
            ' SALE/TOUT) plus a grouping list, each given as a comma-separated caption string.
            tmptbl = "|SL|SALESMAN,HQtr,CUSTOMER"

            sizepgr1 = 3600
            strpgr1 = "|SL|BRAND,SUB-BRAND,GROUP,SUB-GROUP"


            strpgr2 = "PRODUCT CATEGORY"


            sizepgr2 = 3600

            type_direction = "|SL|SALE,TOUT"
            Dim Addfld1 As String
            Dim Addfld2 As String

            Addfld1 = ""
            Addfld2 = "3600"

            Sk_ModCusparty.Sk_LoadCusparty(tmptbl, 1, fldpgr1, sizepgr1, tmpstock, 2, conn, 0, "", "", strpgr1, 1, strpgr2, sizepgr2, fldpgr2, 2, conn, type_direction, 1, Addfld1, Addfld2, "0", 1, conn, "SINGLE BRAND GROUPING,MULTI GROUPING,|SL|NONE", 1, "SELECT TYPE", "4000", "1", 2, conn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / SalesMan / Brand Wise", "", "", False)

            ' The form's reject checkbox marks a cancel, and a grid with only its header row means
            ' nothing to choose. Both end the run.
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                conn.Close()
                Exit Function
            End If
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    conn.Close()
                    Exit Function
                End If
                Dim slective_pg1, slective_pg2 As Integer
                Dim slective_side As Integer

                Dim SM_Hld, BD_Hld As Boolean
                Dim bm_Hld As Boolean

                SM_Hld = False
                BD_Hld = False
                bm_Hld = False

                ' bm_Hld becomes True when either of the first two grouping rows is ticked; the
                ' NONE row leaves it False.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                    bm_Hld = True
                End If

                ' SM_Hld and BD_Hld are set True unconditionally, so the report always receives
                ' True for both.
                SM_Hld = True

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                    bm_Hld = True
                End If

                BD_Hld = True

                ' The first ticked row wins. If no row is ticked slective_pg1 stays 0, no lookup
                ' query is chosen below, and tmptbl keeps the caption string set earlier.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    slective_pg1 = 1
                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    slective_pg1 = 2
                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                    slective_pg1 = 3

                Else : End If

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    slective_pg2 = 1

                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    slective_pg2 = 2
                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                    slective_pg2 = 3
                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                    slective_pg2 = 4

                Else : End If

                ' Only SALE ticked gives 1 and only TOUT ticked gives 2. Both ticked, or neither,
                ' gives 3.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
                    slective_side = 1

                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    slective_side = 2
                Else

                    slective_side = 3
                End If
                ' The form must be closed before it is loaded again with the detail lists below.
                Sk_ModCusparty.SK_FrmCusparty.Close()

                ' Salesmen (accounttype 30) and HQtrs get an extra 'BLANK' row with code 0, so
                ' records without an assignment can be selected. Customers (accounttype 1) get no
                ' such row.
                If slective_pg1 = 1 Then
                    tmptbl = "select pname,pcode from (select distinct 'BLANK' AS pname,0 as pcode from party where accounttype=30 union all select pname,pcode from party where accounttype=30) order by pname"
                    fldpgr1 = "SALESMAN NAME,CODE"
                    titlespace = "Select SalesMan"

                ElseIf slective_pg1 = 2 Then
                    tmptbl = "select districtname,districtno from (SELECT 'BLANK' AS districtname,0 as districtno from district union select districtname,districtno from district) order by districtname "
                    fldpgr1 = "HQtr,CODE"

                    titlespace = "Select HQtr"

                ElseIf slective_pg1 = 3 Then
                    tmptbl = "select pname,pcode from party where accounttype=1 order by pname"

                    fldpgr1 = "CUSTOMER NAME,CODE"
                    titlespace = "Select Customer"

                Else : End If
                sizepgr1 = 3600
                ' slective_pg2 1–4 maps to the product tables prodlevel1–prodlevel4, each listed
                ' as name and code.
                If slective_pg2 = 1 Then
                    strpgr1 = "select Sname,SNO from prodlevel1 order by sname"
                    strpgr2 = "BRAND NAME,CODE"
                    titlespace = "Select Brand"
                ElseIf slective_pg2 = 2 Then
                    strpgr1 = "select Sname,SNO from prodlevel2 order by sname"
                    strpgr2 = "SUB-BRAND NAME,CODE"
                    titlespace = "Select Sub-Brand"
                ElseIf slective_pg2 = 3 Then
                    strpgr1 = "select Sname,SNO from prodlevel3 order by sname"
                    strpgr2 = "GROUP NAME,CODE"
                    titlespace = "Select Group"
                ElseIf slective_pg2 = 4 Then
                    strpgr1 = "select Sname,SNO from prodlevel4 order by sname"
                    strpgr2 = "SUB-GROUP NAME,CODE"
                    titlespace = "Select Sub_Group"
                Else : End If
                sizepgr2 = 3600

                ' This overwrites the per-level titles set above. The second form receives the
                ' same fixed title as a literal argument.
                titlespace = "Select SalesMan / Customer Name / HQtr / Brand Name "
                Sk_ModCusparty.Sk_LoadCusparty(tmptbl, 0, fldpgr1, sizepgr1, tmpstock, 1, conn, 1, "", "", strpgr1, 0, strpgr2, sizepgr2, fldpgr2, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select SalesMan / Customer Name / HQtr / Brand Name ", "", "", False)

                If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                    conn.Close()
                    Exit Function
                End If
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    conn.Close()
                    Exit Function
                End If
                Dim tselected As Integer
                Dim tempcolm, tempcolm2 As String
                tselected = 0
                tempcolm = ""
                tempcolm2 = ""
                Dim k3 As Object
                ' Column 1 holds the tick flag and column 3 the code. Ticked codes 12 and 40 give
                ' tempcolm = "12,40".
                For k3 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k3, 1)) = 1 Then
                        If tempcolm = "" Then
                            tempcolm = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k3, 3)
                        Else
                            tempcolm = tempcolm & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k3, 3)
                        End If
                        tselected = 1
                    End If
                Next
                ' With nothing ticked every listed code is used, so no selection means "all"
                ' rather than an empty filter.
                If tselected = 0 Then
                    For k3 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If tempcolm = "" Then
                            tempcolm = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k3, 3)
                        Else
                            tempcolm = tempcolm & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k3, 3)
                        End If
                    Next
                End If

                tselected = 0
                ' The same tick-or-all rule builds tempcolm2 from the product list.
                For k3 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k3, 1)) = 1 Then
                        If tempcolm2 = "" Then
                            tempcolm2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k3, 3)
                        Else
                            tempcolm2 = tempcolm2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k3, 3)
                        End If
                        tselected = 1
                    End If
                Next
                If tselected = 0 Then
                    For k3 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If tempcolm2 = "" Then
                            tempcolm2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k3, 3)
                        Else
                            tempcolm2 = tempcolm2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k3, 3)
                        End If
                    Next
                End If

                ' An empty list can only come from a grid with no data rows, and the report is
                ' then skipped.
                If tempcolm = "" Then
                    conn.Close()
                    Exit Function
                End If
                If tempcolm2 = "" Then
                    conn.Close()
                    Exit Function
                End If

                Sk_ModCusparty.SK_FrmCusparty.Close()

            ' DispStack is passed by value, so the new depth reaches the caller only through
            ' retval11. The writes into the DispRecord array are seen by the caller directly.
            DispStack = DispStack + 1
            ' Columns 1–14 hold the same inputs, in the same order, that are passed to
            ' as_PrepairReport_301111, with the flags stored as strings.
            DispRecord(DispStack, 0) = "SALESMAN-HQtr-PARTY BRAND QTY WISE SALE REPORT (MONTH) " & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = fmdt
            DispRecord(DispStack, 6) = todt
            DispRecord(DispStack, 7) = tempcolm
            DispRecord(DispStack, 8) = tempcolm2
            DispRecord(DispStack, 9) = CStr(bm_Hld)
            DispRecord(DispStack, 10) = CStr(slective_side)
            DispRecord(DispStack, 11) = CStr(slective_pg1)
            DispRecord(DispStack, 12) = CStr(slective_pg2)
            DispRecord(DispStack, 13) = CStr(SM_Hld)
            DispRecord(DispStack, 14) = CStr(BD_Hld)


            ' The report is built into myform using the resolved dates, the two code lists and the
            ' selection flags.
            as_PrepairReport_301111(myform, constring, cdt1, cdt2, fmdt, todt, tempcolm, tempcolm2, bm_Hld, slective_side, slective_pg1, slective_pg2, SM_Hld, BD_Hld, LoginOperator)



            .Show()
        End With

            ' retval11 is reset first so it carries only this run's stack depth and record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
        conn.Close()
        Return retval11

    End Function


End Class
