' Gathers the filters for a salesman-wise product sales report and passes them to
' Sk_SalesmanLevelProdSale_280510_g210318. It first settles the date range from the passed dates,
' the company's yearfrom and yearto, or a date dialog. It then runs two selection passes through
' Sk_LoadCusparty and reads the picked rows back from SK_FrmCusparty's grids. The first pass
' yields the sale-type code and the product level 4 names, and the second yields the salesmen,
' districts and bill series. If the user cancels, or a list has no rows, the connection is closed
' and the routine ends without producing the report.
Partial Public Class EvneVex

    Sub Sk_SalesmanLevelProdSale_280510_Main_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failed query or grid read leaves the affected variable as it was.
        On Error Resume Next
        Dim Const1, Dt1, Dt2, Header1, Width1, Caption1, Const2, Caption2, Width2, dg, lkl, h, pname, ps, Const3, Caption3, Width3, pcode, pdistrict, vnm As Object
        Dim DeclareCnF1 As New ADODB.Connection
        DeclareCnF1.Open(constring)
        ' Empties the caller's grid first, so an early exit leaves it blank rather than showing an
        ' earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        ' cdt1 and cdt2 start from the passed dates; the branches below may replace them.
        cdt1 = cddt1 : cdt2 = cddt2
        ' When the shared report dates are not used, a missing date falls back to the company's
        ' yearfrom and yearto. A date counts as missing when it is not a date or is the bare
        ' midnight value "12:00:00 AM".
        If UseReportDateUniv = False Then
            Dim rtn As New ADODB.Recordset
            Const1 = "SELECT yearfrom, yearto,prefix From company"
            rtn.Open(Const1, DeclareCnF1, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rtn.Fields("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = rtn.Fields("yearto").Value : cdt1.AddDays(1)
                h_cdt1 = rtn.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            ' In this branch the date dialog is always shown; a return of 5 closes the connection
            ' and abandons the report.
            rtn.Close() : If Sk_CallDateDialog(constring, 0) = 5 Then DeclareCnF1.Close() : Exit Sub
        Else
            ' With the shared dates, the dialog is shown only when either date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then DeclareCnF1.Close() : Exit Sub
            End If
        End If

        ' Dates reach the report as MM/dd/yyyy text, for example 18 March 2021 becomes
        ' "03/18/2021". They are also written back to cddt1 and cddt2, which are ByVal, so the
        ' caller does not see the change.
        Dt1 = Format(cdt1, "MM/dd/yyyy")
        Dt2 = Format(cdt2, "MM/dd/yyyy") : cddt1 = cdt1 : cddt2 = cdt2

        ' Stops when the date dialog or the fallback still left a value that is not a date.
        If Not IsDate(cdt1) Then DeclareCnF1.Close() : Exit Sub
        If Not IsDate(cdt2) Then DeclareCnF1.Close() : Exit Sub

        ' First pass: a fixed two-entry list goes in grid 1, and the level 4 names from ProdLevel4
        ' go in grid 2.
        Const1 = "|SL|SALE,TRANSFEROUT" : Header1 = "1" : Width1 = "3000" : Caption1 = "SELECT SALE TYPE"
        Const2 = "select sname, sno  from ProdLevel4 Order By Sname" : Caption2 = "SELECT LEVEL 4" : Width2 = "3000,1000"
        Sk_LoadCusparty(Const1, 1, Caption1, Width1, Header1, 1, DeclareCnF1, 0, "", "",
                        Const2, 0, Caption2, Width2, Header1, 1, DeclareCnF1,
                        "", 0, "", "", "", 0, Nothing,
                        "", 0, "", "", "", 0, Nothing,
                        "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Rejecting the form, or a grid reporting -1 rows, ends the routine without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then DeclareCnF1.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then DeclareCnF1.Close() : Exit Sub
        ' Grid 1 column 1 holds the tick flag for the two entries. Both ticked or neither ticked
        ' gives dg = 3, only row 1 gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            dg = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            dg = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            dg = 2
        End If

        lkl = 0
        ' A grid with only its header row offers nothing to choose from, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then DeclareCnF1.Close() : Exit Sub
        ' Builds a quoted, comma-separated list of the ticked names and doubles any apostrophes.
        ' For example, ticking A and O'K gives 'A','O''K'.
        For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 1) = 1 Then
                If pname = "" Then pname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2), "'", "''") & "'" Else pname = pname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2), "'", "''") & "'"
                ps = ps + 1 : lkl = lkl + 1
            End If
        Next
        ' When nothing was ticked, every row is included, so no selection means all.
        If lkl = 0 Then
            For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If pname = "" Then pname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2), "'", "''") & "'" Else pname = pname & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2), "'", "''") & "'"
                ps = ps + 1
            Next
        End If
        ' The form is closed only after its grids have been read into dg and pname.
        SK_FrmCusparty.Close()

        ' Second pass: salesmen (Party rows with accounttype 30) by pcode go in grid 1, districts
        ' by number in grid 2, and bill series by type in grid 3.
        Const1 = "Select pname,pcode From Party Where accounttype = (30) Order By pname" : Header1 = "1" : Caption1 = "SELECT SALESMAN,PCODE" : Width1 = "3000,1000"
        Const2 = "Select districtname,districtno From district Order By districtname" : Caption2 = "SELECT DISTRICT NAME,DISTRICT NO." : Width2 = "3000,1000"
        Const3 = "Select seriesname,billtype  From BillSeries Order By Seriesname" : Caption3 = "SELECT SERIES NAME,BILL TYPE" : Width3 = "3000,1000"
        Sk_LoadCusparty(Const1, 0, Caption1, Width1, Header1, 1, DeclareCnF1, 0, "", "",
                        Const2, 0, Caption2, Width2, Header1, 1, DeclareCnF1,
                        Const3, 0, Caption3, Width3, Header1, 1, DeclareCnF1,
                        "", 0, "", "", "", 0, Nothing,
                        "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then DeclareCnF1.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then DeclareCnF1.Close() : Exit Sub
        lkl = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then DeclareCnF1.Close() : Exit Sub
        ' Uses the same tick-or-all rule, but pcode and district values are quoted without
        ' doubling apostrophes.
        For h = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(h, 1) = 1 Then
                If pcode = "" Then pcode = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(h, 2) & "'" Else pcode = pcode & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(h, 2) & "'"
                ps = ps + 1 : lkl = lkl + 1
            End If
        Next
        If lkl = 0 Then
            For h = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pcode = "" Then pcode = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(h, 2) & "'" Else pcode = pcode & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(h, 2) & "'"
                ps = ps + 1
            Next
        End If

        lkl = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then DeclareCnF1.Close() : Exit Sub
        For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 1) = 1 Then
                If pdistrict = "" Then pdistrict = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2) & "'" Else pdistrict = pdistrict & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2) & "'"
                ps = ps + 1 : lkl = lkl + 1
            End If
        Next
        If lkl = 0 Then
            For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If pdistrict = "" Then pdistrict = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2) & "'" Else pdistrict = pdistrict & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 2) & "'"
                ps = ps + 1
            Next
        End If

        lkl = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then DeclareCnF1.Close() : Exit Sub
        ' Bill types are joined without quotes, for example "S,R". When none is ticked, all of
        ' them are joined with ", " instead.
        For h = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(h, 1) = 1 Then
                If vnm = "" Then vnm = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(h, 2) Else vnm = vnm & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(h, 2)
                ps = ps + 1 : lkl = lkl + 1
            End If
        Next
        If lkl = 0 Then
            For h = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If vnm = "" Then vnm = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(h, 2) Else vnm = vnm & ", " & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(h, 2)
                ps = ps + 1
            Next
        End If
        ' The connection is closed before the handoff, so the report call receives only the
        ' connection string, the dates and the collected filters.
        SK_FrmCusparty.Close()
        DeclareCnF1.Close()
        Sk_SalesmanLevelProdSale_280510_g210318(myform, constring, Dt1, Dt2, cdt1, cdt2, dg, pname, pcode, pdistrict, vnm, LoginOperator, RptMenuPath, RptLegend)

    End Sub

End Class
