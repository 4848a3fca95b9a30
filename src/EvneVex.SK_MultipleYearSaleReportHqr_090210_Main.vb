' Builds and runs a multi-year sale comparison report. It reads the current company's financial
' year and lets the user pick other year databases through the shared selection form. It opens one
' ADODB connection per chosen year and then gathers the date range, head-quarter, grouping and
' summary choices in further passes of that form. Each pass fills SK_FrmCusparty grids that are
' read at once; a ticked reject box or an empty grid ends the function after closing the open
' connections. The gathered values are stored as a new DispRecord frame at DispStack and handed to
' SK_MultipleYearSaleReportHqr_090210, and both stack values are returned through retval11.
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns retval11 holding the raised DispStack under key "1" and DispRecord under key "2".
    ''' cddt1 and cddt2 are passed ByVal, so the values written to them later do not reach the
    ''' caller.
    ''' </summary>
    Public Function SK_MultipleYearSaleReportHqr_090210_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' Under On Error Resume Next a failed Open, query or grid read does not stop the method;
        ' execution goes on with the next statement.
        On Error Resume Next
        Dim cerror_reason, starthqfromhqr, endhqfromhqr, cust_one As Object
        Dim cust_two, halt_rep_one, halt_rep_two, itemnohqr, itemnohqr11 As Object
        Dim eventlogrec As New clsPmsErrorLog
        Dim fldlist, fldwidth, fldalign, numfrom, numto, i, num As Object
        Dim myconn As ADODB.Connection
        Dim yearconn() As ADODB.Connection
        Dim yearfrom(), yearto() As Date
        Dim yearrec As ADODB.Recordset
        Dim fld_count, myfrm, con, head_qtr, products, mrecord As Object
        Dim cDate1, cDate2, cddt3, company, myrecord, sysrecord As Object
        Dim sales_person, recd, barcode, worstring1, zstring1, var_srepp As Object
        Dim array_head, group_by As Object
        Dim fld_list, varc_list, fld_width, fld_align, group_end, change, fld_align1, num2 As Object
        Dim fld_list1, fld_width1, fld_align2, fld_list3, fld_width3, fld_align3 As Object
        Dim group_tot, product_wise, subtotal_option, group_end1, change1 As Object
        Dim l, varleft As Object
        Dim i_as, con_as, var_x1 As Object
        Dim targetstring1 As String
        myconn = New ADODB.Connection
        ' myconn serves only the option lists and the Company lookups, and it is closed before the
        ' report runs, while the year connections stay open.
        myconn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        num = 1

        Dim var_BirthDate1, var_BirthDate2 As String
        con = myform
        ' Runs before temp333 is queried for the first selection pass.
        preMultiYear(constring, D_pwd, WArea1)
        Dim rec_deduction As New ADODB.Recordset
        rec_deduction.Open("Select * From Company", myconn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The current year's bounds from the Company table become entry 0 of yearfrom and yearto;
        ' other years' bounds come from the grid.
        var_BirthDate1 = Format(rec_deduction.Fields("yearfrom").Value, "dd/MM/yyyy")
        var_BirthDate2 = Format(rec_deduction.Fields("yearto").Value, "dd/MM/yyyy")

        rec_deduction.Close()

        fldlist = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
        fldwidth = "3000,1500,1500,1,1"
        fldalign = "1,1,1,1,1"
        ' Column 1 of the grid is the tick column, so the five fields land in columns 2 to 6: FROM
        ' YEAR and TO YEAR are read from columns 3 and 4, and CONSTR, a connection string for
        ' another year's database, from column 6.
        zstring1 = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"

        Call Sk_ModCusparty.Sk_LoadCusparty(zstring1, 0, fldlist, fldwidth, fldalign, 1, myconn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            myconn.Close()
            Exit Function
        End If

        ' A grid with one row holds only the header, so there is nothing to compare.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then myconn.Close() : Exit Function

        If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
            If IsDBNull(yearconn) = False And IsNothing(yearconn) = False Then
                For i = LBound(yearconn) To UBound(yearconn)
                    yearconn(i).Close()
                Next i
            End If
            ' num starts at 1 so that slot 0 stays reserved for the current year. For example, two
            ' ticked rows give num = 3, and ReDim(3) creates indexes 0 to 3, of which 0 to 2 are
            ' filled below.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) > 0 Then
                    num = num + 1
                End If
            Next i
            ReDim yearconn(num)
            ReDim yearfrom(num)
            ReDim yearto(num)
            yearconn(0) = New ADODB.Connection
            yearconn(0).Open(constring)
            yearfrom(0) = var_BirthDate1
            yearto(0) = var_BirthDate2
            ' i_as is the next free slot; it advances only for ticked rows, so the arrays stay
            ' packed when unticked rows lie between them.
            i_as = 1
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) > 0 Then
                    con_as = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 6)
                    yearconn(i_as) = New ADODB.Connection
                    yearconn(i_as).Open(con_as)
                    ' The grid text is converted implicitly to Date, so it must parse under the
                    ' current culture.
                    yearfrom(i_as) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    yearto(i_as) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 4)
                    i_as = i_as + 1
                End If
            Next i
        Else
            ' With no rows at all, only the current year's connection and bounds are set up.
            ReDim yearfrom(0)
            ReDim yearto(0)
            ReDim yearconn(0)
            yearconn(0) = New ADODB.Connection
            yearconn(0).Open(constring)
            yearfrom(0) = var_BirthDate1
            yearto(0) = var_BirthDate2
        End If

        var_BirthDate1 = ""
        var_BirthDate2 = ""


        ' cdt1, cdt2 and h_cdt1 are not declared in this method, so they are class members that
        ' outlive this call.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, an invalid date or one equal to the midnight time
        ' string is replaced by the company's financial year before the dialog opens. Otherwise
        ' the dialog appears only when a date is missing. In both branches a dialog result of 5
        ' closes every connection and aborts.
        If UseReportDateUniv = False Then
            Dim rs1 As New ADODB.Recordset
            var_x1 = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(var_x1, myconn, ADODB.CursorTypeEnum.adOpenStatic)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            If (Sk_CallDateDialog(constring, 0) = 5) Then SK_CloseMultiYearConns(myconn, yearconn) : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then SK_CloseMultiYearConns(myconn, yearconn) : Exit Function
            End If
        End If

        ' Month-first text copies of the range travel alongside the Date values into the report
        ' call and the saved frame.
        cDate1 = Format(cdt1, "MM/dd/yyyy")
        cDate2 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2
        ' The second pass fills four grids. Grid 1 holds DISTRIBUTION and TRANSFEROUT, grid 2
        ' holds the district (head-quarter) list, grid 3 holds the three GROUP BY choices and grid
        ' 4 holds the two summary choices. Their ticks are read below by row number.
        fldlist = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        zstring1 = "SELECT"
        fldwidth = "3000"
        fldalign = "1"
        varc_list = "Select Districtname From District Order By Districtname"
        fld_list1 = "HEAD QTR"
        fld_width1 = "3500"
        fld_align1 = "1"

        subtotal_option = "|SL|GROUP BY HEAD-QTR,GROUP BY GROUP,GROUP BY SALESPERSON"
        fld_list = "SELECT"
        fld_width = "3000"
        fld_align = "1"

        fld_list3 = "|SL|MONTHLY BREAK UP,ONLY HEAD-QTR SUMMARY"
        fld_width3 = "SELECT"
        fld_align3 = "3000"
        fld_align2 = "1"


        Call Sk_ModCusparty.Sk_LoadCusparty(fldlist, 1, zstring1, fldwidth, fldalign, 1, myconn, 0, "", "", varc_list, 0, fld_list1, fld_width1, fld_align1, 1, myconn, subtotal_option, 1, fld_list, fld_width, fld_align, 2, Nothing, fld_list3, 1, fld_width3, fld_align3, fld_align2, 2, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_CloseMultiYearConns(myconn, yearconn)
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(myconn, yearconn) : Exit Function
        ' Grid 3 rows 1 to 3 map to mrecord, recd and sales_person, and grid 4 rows 1 and 2 map to
        ' head_qtr and products. Each becomes 1 only when its tick cell equals 1.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            mrecord = 1
        Else
            mrecord = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            recd = 1
        Else
            recd = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
            sales_person = 1
        Else
            sales_person = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            head_qtr = 1
        Else
            head_qtr = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            products = 1
        Else
            products = 0
        End If


        ' The first matching branch fixes the title. For example, mrecord = 1 with products = 1
        ' skips the first branch and, with recd and sales_person at 0, lands on "Head Qtr Wise".
        ' When nothing is ticked, the result is "Party Wise".
        If (Val(mrecord) > 0 And Val(products) = 0) Then

            targetstring1 = "Head Qtr/Product Wise Multi-Year Sale Comparison"
            worstring1 = "Head Qtr/Product Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM yy")) & " To " & UCase(Format(cdt2, "MMMM yy"))

        ElseIf (Val(recd) = 1 And Val(products) = 1) Then

            targetstring1 = "Group Wise/Product Wise Multi-Year Sale Comparison"
            worstring1 = "Group Wise/Product Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM yy")) & " To " & UCase(Format(cdt2, "MMMM yy"))
        ElseIf (Val(sales_person) = 1 And Val(products) = 1) Then

            targetstring1 = "SalesPerson Wise/Product Wise Multi-Year Sale Comparison"
            worstring1 = "SalesPerson WiseProduct Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM yy")) & " To " & UCase(Format(cdt2, "MMMM yy"))
        ElseIf (Val(products) > 0) Then
            targetstring1 = "Head Qtr Wise Multi-Year Sale Comparison"
            worstring1 = "Head Qtr Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM yy")) & " To " & UCase(Format(cdt2, "MMMM yy"))
        Else
            targetstring1 = "Party Wise Multi-Year Sale Comparison"
            worstring1 = "Party Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM yy")) & " To " & UCase(Format(cdt2, "MMMM yy"))

        End If



        ' array_head encodes the DISTRIBUTION and TRANSFEROUT ticks: both give 3, only the first
        ' gives 1, only the second gives 2, and neither also gives 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

                array_head = 3

            Else
                array_head = 1

            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

                array_head = 2
            Else
                array_head = 3
            End If
        End If

        ' The ticked districts are joined into a quoted, comma-separated list, with each
        ' apostrophe doubled so the text can sit inside SQL quotes. For example, A and B'C give
        ' 'A','B''C'.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If group_end = "" Then
                    group_end = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                Else
                    group_end = group_end & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                End If
            End If
        Next i

        ' The form is closed after its grids are read, so the next Sk_LoadCusparty pass starts
        ' from a fresh form.
        SK_FrmCusparty.Close()

        ' The product-group pass runs only when GROUP BY GROUP was ticked, and its picks build
        ' group_by in the same quoted-list form.
        If recd = 1 Then

            varc_list = "Select distinct product.groupname from product order by groupname"
            fld_list1 = "GROUP NAME:"
            fld_width1 = "3500"
            fld_align1 = "1"

            Call Sk_ModCusparty.Sk_LoadCusparty(varc_list, 0, fld_list1, fld_width1, fld_align1, 1, myconn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_CloseMultiYearConns(myconn, yearconn)
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(myconn, yearconn) : Exit Function


            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If group_by = "" Then
                        group_by = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                    Else
                        group_by = group_by & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                    End If
                End If
            Next i
        End If
        SK_FrmCusparty.Close()

        ' The salesperson pass lists parties whose accounttype is 30 and collects the ticked names
        ' into group_tot.
        If sales_person = 1 Then
            varc_list = "Select distinct party.pname from party where party.accounttype=30 order by pname"
            fld_list1 = "GROUP NAME:"
            fld_width1 = "3500"
            fld_align1 = "1"

            Call Sk_ModCusparty.Sk_LoadCusparty(varc_list, 0, fld_list1, fld_width1, fld_align1, 1, myconn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_CloseMultiYearConns(myconn, yearconn)
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(myconn, yearconn) : Exit Function
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If group_tot = "" Then
                        group_tot = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                    Else
                        group_tot = group_tot & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2).Replace("'", "''") & "'"
                    End If
                End If
            Next i
        End If

        SK_FrmCusparty.Close()

        ' Only myconn is closed here. The yearconn connections stay open, because the report call
        ' and the stored frame both use them.
        If myconn.State = 1 Then myconn.Close()
        con = Nothing

        If myconn.State = 1 Then myconn.Close()
        ' Pushes a frame whose slot 0 is the report tag and whose slots 1 to 22 hold the arguments
        ' in the same order as the call below, so the stack holds everything needed to rerun the
        ' report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MULTIYEAR->SALE HQTR/PRODUCT|PMS|3"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(cDate1)
        DispRecord(DispStack, 6) = CStr(cDate2)
        DispRecord(DispStack, 7) = CStr(group_by)
        DispRecord(DispStack, 8) = CStr(group_tot)
        DispRecord(DispStack, 9) = yearconn
        DispRecord(DispStack, 10) = yearfrom
        DispRecord(DispStack, 11) = yearto
        DispRecord(DispStack, 12) = CStr(group_end)
        DispRecord(DispStack, 13) = CStr(array_head)
        DispRecord(DispStack, 14) = CStr(mrecord)
        DispRecord(DispStack, 15) = CStr(head_qtr)
        DispRecord(DispStack, 16) = CStr(products)
        DispRecord(DispStack, 17) = CStr(recd)
        ' itemnohqr and itemnohqr11 are never assigned in this method, so CStr turns them into
        ' empty strings.
        DispRecord(DispStack, 18) = CStr(sales_person)
        DispRecord(DispStack, 19) = CStr(itemnohqr)
        DispRecord(DispStack, 20) = CStr(itemnohqr11)

        DispRecord(DispStack, 21) = CStr(targetstring1)
        DispRecord(DispStack, 22) = CStr(worstring1)

        ' The report runs with exactly the values just stored in the frame.
        Call SK_MultipleYearSaleReportHqr_090210(myform, constring, cdt1, cdt2, cDate1, cDate2, group_by, group_tot, yearconn, yearfrom, yearto, group_end, array_head, mrecord, head_qtr, products, recd, sales_person, itemnohqr, itemnohqr11, targetstring1, worstring1, LoginOperator)
        ' retval11 is not declared here, so it is a class-level collection; clearing it first
        ' leaves only the two keys added here.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
