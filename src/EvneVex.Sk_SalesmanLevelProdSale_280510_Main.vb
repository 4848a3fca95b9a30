' Builds a level-wise salesman and product sales report. It settles a date range, runs two
' selection dialogs, turns the chosen grid rows into filter lists, records the request on a
' display stack and then runs the report. The range comes from the caller or, when unusable, from
' the company table's year, and Sk_CallDateDialog can end the run. Each Sk_LoadCusparty call fills
' SK_FrmCusparty's grids, which are read after it returns and before the form is closed, so that
' form is state shared between the two steps. The dates, DispType and filter lists are saved in
' DispRecord, passed to SK_SalesmanLevelProdSale_280510, and handed back through retval11.
Imports AxMSHierarchicalFlexGridLib

Partial Public Class EvneVex

    Function Sk_SalesmanLevelProdSale_280510_Main(ByVal myform As Object, ByVal constring As String, _
                                                 ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution goes on with the next statement, so a failing
        ' query, an empty grid cell or a non-numeric CDbl does not stop the function and results
        ' may be partly built.
        On Error Resume Next

        Dim q As Object, i As Object, k As Object
        Dim Errlog13 As New clsPmsErrorLog
        Dim rs12 As New ADODB.Connection
        ' This one connection serves both dialogs and is closed on every exit path below before
        ' the function returns.
        rs12.Open(constring)

        ' The target form's grid and captions are emptied before any dialog runs, so an early exit
        ' leaves a blank form rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        Dim sqlst138 As String
        Dim caption As String, discon As String, saletypeout As String
        Dim sale As Integer

        Dim allPriCusStr141, allPriSalestr, allPrisstr1144, allprilistr1147, allgencodestr1149, allsaletostr1151, allsaletranstr1152 As String
        Dim prodlist As String, serieslist As String, billtolist As String
        Dim DispType As Integer, ObjType, isAll, icheck, jcheck As Integer
        Dim cnt As Integer
        Dim salmanlist As String = ""
        prodlist = ""
        serieslist = ""
        billtolist = ""

        Dim bdt1 As String, bdt2 As String
        Dim partlist As String
        ' cdt1 and cdt2 are not declared in this function; they hold the working range that every
        ' later step reads, starting from the caller's dates.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then

            Dim rs217 As New ADODB.Recordset
            Dim sql25 As String
            Dim retval2 As Integer
            ' Only the current row of company is read; its yearfrom and yearto give the fallback
            ' range when the caller's dates are unusable.
            sql25 = "SELECT yearfrom, yearto,prefix From company"
            rs217.Open(sql25, rs12, ADODB.CursorTypeEnum.adOpenStatic)

            Dim finyrfrm As Date
2:          If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' A bound counts as unusable when it fails IsDate or equals the default midnight
                ' Date; either bound being unusable replaces both with the company year.
                cdt1 = rs217!yearfrom
                cdt1.AddDays(-1)
                cdt2 = rs217!yearto
                cdt1.AddDays(+1)
                finyrfrm = rs217!yearfrom
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If

            ' In this branch the date dialog is always consulted after the range is set; a result
            ' of 5 closes the connection and ends the function, returning Nothing.
            rs217.Close()
            '--------check the order of call dates procedure
            If Sk_CallDateDialog(constring, 0) = 5 Then
                rs12.Close()
                Exit Function
            End If

        Else
4:          If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                ' When the caller's range is already valid here, no dialog is shown and the dates
                ' are used as given.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    rs12.Close()
                    Exit Function
                End If
            End If
        End If

7:      bdt1 = Format(cdt1, "MM/dd/yyyy")
        ' bdt1 and bdt2 are month-first text copies of the range, so the 7th of March becomes
        ' 03/07 followed by the four-digit year, and they travel to the report beside the Date
        ' values.
        bdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

11:     If IsDate(Cdt1) = False Then

            ' If the range is still not a valid date at this point, the function stops without
            ' running the report.
            rs12.Close()
            Exit Function
        End If

13:     If IsDate(Cdt2) = False Then

            rs12.Close()
            Exit Function
        End If


18:     partlist = "|SL|SALE,TRANSFEROUT"
19:     allPriSalestr = "1"
20:     allPrisstr1144 = "3000"
21:     discon = "SELECT SALE TYPE"


22:     allprilistr1147 = "select sname, sno  from ProdLevel4 Order By Sname"
24:     allgencodestr1149 = "LEVEL"
31:     allsaletostr1151 = "3000,1000"
        ' In the first dialog, grid 1's first two rows decide DispType and the checked rows of
        ' grid 2 become salmanlist.
        caption = "Select Invoice Type / Level Wise Report"
27:     Sk_LoadCusparty(partlist, 1, discon, allPrisstr1144, allPriSalestr, _
                                1, rs12, 0, "", "", allprilistr1147, 0, allgencodestr1149, _
                       allsaletostr1151, allPriSalestr, 1, rs12, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, caption, "", "", False)
67:     If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ' When cbCheckReject is checked the function ends without building anything.
            rs12.Close()
69:         Exit Function
        End If

71:     If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            ' A row count of -1 is treated as an unusable grid and also ends the run.
            rs12.Close()
73:         Exit Function
        End If


75:     If (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Or _
            (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0) Then
            ' Column 1 holds 1 for a checked row; both rows checked or both unchecked give 3, only
            ' row 1 gives 1, only row 2 gives 2, so flags 1 and 0 fall to the Else branch and
            ' yield DispType 1.
            DispType = 3
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                DispType = 1
            Else
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                    DispType = 2
                End If
            End If
        End If

79:     cnt = 0
81:     If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            ' A grid holding only its header row offers nothing to pick, so the run ends.
            rs12.Close()
83:         Exit Function
        End If

85:     For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            ' Checked rows' column-2 text is gathered into a quoted, comma-separated list with
            ' embedded single quotes doubled, so A'B and C checked give 'A''B','C'.
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If salmanlist = "" Then
                    salmanlist = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    salmanlist = salmanlist & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                jcheck = jcheck + 1
                cnt = cnt + 1
            End If
        Next i

        ' No checked row is read as no restriction, so every row is taken instead; cnt counts only
        ' checked rows, while jcheck keeps a running total across all lists.
        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If salmanlist = "" Then
                    salmanlist = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    salmanlist = salmanlist & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                jcheck = jcheck + 1
            Next i
        End If
87:     SK_FrmCusparty.Close()



        '-----------------------------------------------------------------salesmn
89:     partlist = "Select pname,pcode From Party Where accounttype = (30) Order By pname"

92:     allPriSalestr = "1"
94:     discon = "SALESMAN,PCODE"
93:     allPrisstr1144 = "3000,1000"

98:     allprilistr1147 = "Select districtname,districtno From district Order By districtname"
100:    allgencodestr1149 = "DISTRICT NAME,DISTRICT NO."
109:    allsaletostr1151 = "3000,1000"

117:    allsaletranstr1152 = "Select seriesname,billtype  From BillSeries Order By Seriesname"
        Dim allbilltostr1154 As String = "SERIES NAME,BILL TYPE"
        Dim allbilltostr11541 As String = "3000,1000"

        ' The second dialog offers three lists, salesmen from Party with accounttype 30, districts
        ' and bill series, each with its own query, header text and number string.
        caption = "Select SalesMan / District / Bill Series Wise"
123:    Sk_LoadCusparty(partlist, 0, discon, allPrisstr1144, allPriSalestr, _
                                    1, rs12, 0, "", "", allprilistr1147, 0, allgencodestr1149, _
                                    allsaletostr1151, allPriSalestr, 1, rs12, allsaletranstr1152, 0, allbilltostr1154, allbilltostr11541, allPriSalestr, 1, rs12, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, caption, "", "", False)
226:    If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ' The same reject and row-count exits apply to this dialog, and each of its three
            ' grids must hold more than a header row.
            rs12.Close()
228:        Exit Function
        End If

230:    If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            rs12.Close()
232:        Exit Function
        End If

        cnt = 0
234:    If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            rs12.Close()
236:        Exit Function
        End If

238:    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Grid 1 fills prodlist with quoted, comma-separated column-2 values, falling back to
            ' all rows when none is checked.
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                If prodlist = "" Then
                    prodlist = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    prodlist = prodlist & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                jcheck = jcheck + 1
                cnt = cnt + 1
            End If
        Next i


        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If prodlist = "" Then
                    prodlist = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    prodlist = prodlist & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                jcheck = jcheck + 1
            Next i
        End If

        ' cnt is reset before each grid so the fallback test looks only at that grid's own checks.
        cnt = 0
240:    If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            rs12.Close()
242:        Exit Function
        End If

244:    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If serieslist = "" Then
                    ' Grid 2 fills serieslist in the same quoted, comma-separated form.
                    serieslist = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    serieslist = serieslist & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
                jcheck = jcheck + 1
                cnt = cnt + 1
            End If
        Next i

        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If serieslist = "" Then
                    serieslist = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                Else
                    serieslist = serieslist & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                End If
                jcheck = jcheck + 1
            Next i
        End If

        cnt = 0
245:    If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            rs12.Close()
246:        Exit Function
        End If

247:    For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                If billtolist = "" Then
                    ' billtolist values are joined without quotes, so checked values 2 and 5 give
                    ' 2,5.
                    billtolist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                Else
                    billtolist = billtolist & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                End If
                jcheck = jcheck + 1
                cnt = cnt + 1
            End If
        Next i

        If cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If billtolist = "" Then
                    billtolist = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                Else
                    ' The all-rows fallback separates with a comma and a space, giving 2, 5 for
                    ' the same values.
                    billtolist = billtolist & ", " & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                End If
                jcheck = jcheck + 1
            Next i
        End If


        SK_FrmCusparty.Close()


        ' The request is pushed onto the display stack: the new DispRecord row keeps the title,
        ' target form, connection string, both date forms, DispType and the four filter lists.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Level Wise Salesman/Product|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = bdt1
        DispRecord(DispStack, 4) = bdt2
        DispRecord(DispStack, 5) = CStr(Cdt1) 'FromDate
        DispRecord(DispStack, 6) = CStr(Cdt2) 'ToDate
        DispRecord(DispStack, 7) = CStr(DispType)
        DispRecord(DispStack, 8) = salmanlist 'salemanlist
        DispRecord(DispStack, 9) = prodlist 'productlist
        DispRecord(DispStack, 10) = serieslist 'series list
        DispRecord(DispStack, 11) = billtolist 'billtolist

        ' The report routine receives the same values that were just saved, so the stacked record
        ' and the shown report match.
        SK_SalesmanLevelProdSale_280510(myform, constring, bdt1, bdt2, Cdt1, Cdt2, DispType, salmanlist, prodlist, _
                                                serieslist, billtolist, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is not declared here and is emptied first, so it carries only this call's
        ' results; since DispStack is passed ByVal, its raised count reaches the caller only
        ' through retval11.
        retval11.Clear()
        '-------------------------------------------------------

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        rs12.Close()
        ' The connection is closed before returning; every earlier exit returns Nothing instead of
        ' retval11.
        Return retval11

    End Function

End Class
