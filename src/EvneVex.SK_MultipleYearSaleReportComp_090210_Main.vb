' Collects the settings for a multi-year sale comparison through a chain of picker dialogs, runs
' the report routine with them and returns the updated display stack. It first reads the current
' financial year from Company. It then opens one ADODB connection per ticked year database into
' array n, with parallel arrays for year bounds. It settles the date range, reads the report-mode
' ticks and the chosen companies, groups and salespersons as quoted comma lists, and pushes
' everything as a new DispRecord row at DispStack before calling
' SK_MultipleYearSaleReportComp_090210. A reject, an empty picker or a date-dialog result of 5
' closes the connections through SK_CloseMultiYearConns and exits without storing a row.
Partial Public Class EvneVex

    Function SK_MultipleYearSaleReportComp_090210_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                                                 ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' With this in force, any failing call, such as opening a connection or CDbl on a blank
        ' grid cell, is skipped silently, and later steps run with whatever values were set before
        ' it.
        On Error Resume Next
        Dim myerrorlogclass As New clsPmsErrorLog
        Dim mcnn As New ADODB.Connection
        Dim OrgFrom, Headername, cHwidth, cHline, dtSource, datatype, i As Object
        Dim tsql, cQty, ckey, ckey1, ckey2 As Object
        Dim crs As ADODB.Recordset
        Dim myform1 As Object

        mcnn.Open(constring)
        ' The caller's grid is emptied before any picker opens, so it is left blank even if the
        ' user backs out.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim n() As ADODB.Connection
        Dim cyearfrom1 As Date()
        Dim cyearto1 As Date()
        myform1 = myform
        preMultiYear(constring, D_pwd, WArea1)
        Dim rser As New ADODB.Recordset
        Dim myyearfrom, myyearto As Object
        ' The Company table's first row gives the current year bounds; they are kept in day-first
        ' text and cast back to Date for slot 0 of the year arrays.
        rser.Open("Select * From Company", mcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        myyearfrom = Format((rser.Fields("yearfrom").Value), "dd/MM/yyyy")
        myyearto = Format((rser.Fields("yearto").Value), "dd/MM/yyyy")
        rser.Close()
        '******************
        'PreProcessing for Multi Year Report
        OrgFrom = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
        cHwidth = "3000,1500,1500,1,1"
        cHline = "1,1,1,1,1"
        dtSource = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
        Sk_LoadCusparty(dtSource, 0, OrgFrom, cHwidth, cHline, , mcnn)

        Dim m1, j As Object
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
        ' Rows = 1 means only the header row came back, so there is no year to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
            If (Not IsDBNull(n)) And (Not IsNothing(n)) Then
                For j = LBound(n) To UBound(n)
                    n(j).Close()
                Next j
            End If
            ' This counting pass sizes the arrays; for example, three ticked rows give i = 3, and
            ' ReDim n(3) makes four slots: slot 0 for the current database and slots 1 to 3 for
            ' the ticked years.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) > 0 Then
                    i = i + 1
                End If
            Next j
            ReDim n(i)
            ReDim cyearfrom1(i)
            ReDim cyearto1(i)

            ' Slot 0 is always the current database with the Company year bounds, whatever is
            ' ticked.
            n(0) = New ADODB.Connection
            n(0).Open(constring)
            cyearfrom1(0) = CType(myyearfrom, Date)
            cyearto1(0) = CType(myyearto, Date)
            cQty = 1
            ' The filling pass walks the rows in the same order as the counting pass, so cQty runs
            ' from 1 up to i and never passes the array bound.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) > 0 Then
                    m1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 6)
                    n(cQty) = New ADODB.Connection
                    n(cQty).Open(CStr(m1))
                    cyearfrom1(cQty) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    cyearto1(cQty) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 4)
                    cQty = cQty + 1
                End If
            Next j
        Else
            ' This branch is reached only when the grid has no rows at all, and the report then
            ' covers the current database alone.
            ReDim cyearfrom1(0)
            ReDim cyearto1(0)
            ReDim n(0)
            n(0) = New ADODB.Connection
            n(0).Open(constring)
            cyearfrom1(0) = CType(myyearfrom, Date)
            cyearto1(0) = CType(myyearto, Date)
        End If

        myyearfrom = ""
        myyearto = ""

        cdt1 = cddt1
        cdt2 = cddt2
        ' When report dates are not universal, the Company financial year replaces either passed
        ' date if it is not a valid date or compares equal to a bare midnight; in both cases the
        ' date dialog is then shown.
        If UseReportDateUniv = False Then
            'Finding Starting Date & Ending Date of the Year(Fin.Year only)
            crs = New ADODB.Recordset
            tsql = "SELECT yearfrom, yearto,prefix From company"
            crs.Open(tsql, mcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = crs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = crs.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 keeps the untouched start of the financial year alongside cdt1.
                h_cdt1 = crs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            crs.Close()
            ' A dialog result of 5 ends the run. In this branch the dialog always appears; in the
            ' other branch it appears only when a passed date is unset.
            If Sk_CallDateDialog(constring) = 5 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring) = 5 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
            End If
        End If
        ' The report gets the range in month-first text, unlike the day-first text read from
        ' Company above.
        myyearfrom = Format(cdt1, "MM/dd/yyyy")
        myyearto = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are passed ByVal, so these assignments do not reach the caller.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim MyOrgFrom, MyCWidth, MyCHline As Object
        ' The second picker has four panels, read back below by row order. MSHFlexGrid1 holds the
        ' two OrgFrom options and MSHFlexGrid2 the company list. MSHFlexGrid3 holds the three
        ' grouping ticks (head-qtr, group, salesperson) and MSHFlexGrid4 the two layout ticks
        ' (monthly break up, head-qtr summary only).
        OrgFrom = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        MyOrgFrom = "SELECT"
        MyCWidth = "3000"
        MyCHline = "1"

        Headername = "Select Distinct Party.pname As Company From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        Dim HeaderName1 As Object

        HeaderName1 = "COMPANY NAME"
        Dim cWidth As Object
        Dim cHdrLine As Object
        cWidth = "3500"
        cHdrLine = "1"

        datatype = "|SL|GROUP BY HEAD-QTR,GROUP BY GROUP,GROUP BY SALESPERSON"
        Dim MyOrgFrom12, MyCWidth12, MyCHline12 As Object
        MyOrgFrom12 = "SELECT"
        MyCWidth12 = "3000"
        MyCHline12 = "1"

        Dim datatype3 As Object
        Dim MyOrgFrom3, MyCWidth3, MyCHline3 As Object
        datatype3 = "|SL|MONTHLY BREAK UP,ONLY HEAD-QTR SUMMARY"
        MyOrgFrom3 = "SELECT"
        MyCWidth3 = "3000"
        MyCHline3 = "1"

        Sk_LoadCusparty(OrgFrom, 1, MyOrgFrom, MyCWidth, MyCHline, , mcnn, , , , Headername, 0, HeaderName1, cWidth, cHdrLine, 1, mcnn, datatype, 1, MyOrgFrom12, MyCWidth12, MyCHline12, 2, , datatype3, 1, MyOrgFrom3, MyCWidth3, MyCHline3, 2)
        Dim chkflag1, chkflag2, interval7, interval8, interval9, ifyear As Object
        Dim intervalText4, intervalText5, interval3 As Object

        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
        ' chkflag1, chkflag2 and interval7 take the head-qtr, group and salesperson ticks;
        ' interval8 and interval9 take the monthly and summary ticks. Each is 1 when ticked, else
        ' 0.
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            chkflag1 = 1
        Else
            chkflag1 = 0
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1)) = 1 Then
            chkflag2 = 1
        Else
            chkflag2 = 0
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1)) = 1 Then
            interval7 = 1
        Else
            interval7 = 0
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
            interval8 = 1
        Else
            interval8 = 0
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1)) = 1 Then
            interval9 = 1
        Else
            interval9 = 0
        End If
        myform.Label3.Font = New Font(myform.Label3.font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)

        ' The first matching branch sets the title. For example, head-qtr ticked with summary
        ' unticked gives the Company/Product title even if group is also ticked. Only month names
        ' of the range appear, such as APRIL To MARCH.
        If Val(chkflag1) > 0 And Val(interval9) = 0 Then
            intervalText4 = "Company/Product Wise Multi-Year Sale Comparison"
            intervalText5 = "Company/Product Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        ElseIf Val(chkflag2) = 1 And Val(interval9) = 1 Then
            intervalText4 = "Group Wise/Party Wise Multi-Year Sale Comparison"
            intervalText5 = "Group Wise/Party Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        ElseIf Val(interval7) = 1 And Val(interval9) = 1 Then
            intervalText4 = "SalesPerson Wise/Party Wise Multi-Year Sale Comparison"
            intervalText5 = "SalesPerson Wise/Party Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        ElseIf Val(interval9) > 0 Then
            intervalText4 = "Company Wise Multi-Year Sale Comparison"
            intervalText5 = "Company Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        Else
            intervalText4 = "Product Wise Multi-Year Sale Comparison"
            intervalText5 = "Product Wise Multi-Year Sale Comparison Report From " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
        End If

        ' ifyear is 1 when only the first option is ticked, 2 when only the second is, and 3 when
        ' both or neither are.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                ifyear = 3
            Else
                ifyear = 1
            End If
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                ifyear = 2
            Else
                ifyear = 3
            End If
        End If

        interval3 = "Preparing Grid For Report"
        ' ckey starts empty and collects column 2 of each ticked company row as a quoted comma
        ' list; ticking A and B gives 'A','B', ready for an SQL IN list.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If ckey = "" Then
                    ckey = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    ckey = ckey & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
            End If
        Next
        ' The same picker form is reused for each list, so it is closed before the next load.
        SK_FrmCusparty.Close()
        ' Groups are asked for only when the group tick is set; otherwise ckey1 stays empty in the
        ' record and the report call.
        If Val(chkflag2) = 1 Then
            Headername = "Select distinct product.groupname from product order by groupname"
            HeaderName1 = "GROUP NAME:"
            cWidth = "3500"
            cHdrLine = "1"

            Sk_LoadCusparty(Headername, 0, HeaderName1, cWidth, cHdrLine, , mcnn)
            ' Cancelling or getting an empty list here closes the open connections and ends with
            ' no display record stored.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If ckey1 = "" Then
                        ckey1 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        ckey1 = ckey1 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                End If
            Next
        End If
        SK_FrmCusparty.Close()
        ' Salespersons are the parties with accounttype 30 and go into ckey2; this list is built
        ' only when the salesperson tick is set.
        If Val(interval7) = 1 Then
            Headername = "Select distinct party.pname from party where party.accounttype=30 order by pname"
            HeaderName1 = "GROUP NAME:"
            cWidth = "3500"
            cHdrLine = "1"

            Sk_LoadCusparty(Headername, 0, HeaderName1, cWidth, cHdrLine, , mcnn)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_CloseMultiYearConns(mcnn, n) : Exit Function
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If ckey2 = "" Then
                        ckey2 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        ckey2 = ckey2 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                End If
            Next
        End If
        SK_FrmCusparty.Close()
        ' mcnn served only the pickers and date lookups. The year connections in n stay open
        ' because they are handed to the report and stored in the record.
        If mcnn.State = 1 Then mcnn.Close()
        myform1 = Nothing
        If mcnn.State = 1 Then mcnn.Close()
        ' The new row sits one above the previous top. Slot 0 is a label ending in menu code 3,
        ' and slots 1 to 20 hold the form, the connection string and the same values passed to the
        ' report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MULTIYEAR->SALE COMPANY/PRODUCT|PMS|" & 3 'Menu Int
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(myyearfrom)
        DispRecord(DispStack, 6) = CStr(myyearto)
        DispRecord(DispStack, 7) = CStr(ckey1)
        DispRecord(DispStack, 8) = CStr(ckey2)
        DispRecord(DispStack, 9) = n
        DispRecord(DispStack, 10) = cyearfrom1
        DispRecord(DispStack, 11) = cyearto1
        DispRecord(DispStack, 12) = CStr(ckey)
        DispRecord(DispStack, 13) = CStr(ifyear)
        DispRecord(DispStack, 14) = CStr(chkflag1)
        DispRecord(DispStack, 15) = CStr(interval8)
        DispRecord(DispStack, 16) = CStr(interval9)
        DispRecord(DispStack, 17) = CStr(chkflag2)
        DispRecord(DispStack, 18) = CStr(interval7)
        DispRecord(DispStack, 19) = CStr(intervalText4)
        DispRecord(DispStack, 20) = CStr(intervalText5)
        'RUNNING A MODULE
        SK_MultipleYearSaleReportComp_090210(myform, constring, cdt1, cdt2, CStr(myyearfrom), CStr(myyearto), ckey1, ckey2, n, cyearfrom1, cyearto1, ckey, ifyear, chkflag1, interval8, interval9, chkflag2, interval7, intervalText4, intervalText5, LoginOperator)

        ' retval11 is cleared and refilled on each call, with key "1" for the new stack height and
        ' key "2" for the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
