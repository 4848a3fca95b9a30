' Collects the date range and selections for a level-wise salesman, party and product sales
' report, then hands them to Sk_SalesmanLevelProdSaleParty_280510. Dates come from the caller or
' from the company year. Two passes through SK_FrmCusparty then gather a sale type, salesmen and
' ProdLevel4 entries, followed by parties, districts and bill series. Each selection becomes a
' list of codes, where ticking nothing means every row. The chosen values are pushed onto the
' DispStack/DispRecord pair and returned through the shared retval11 collection, and the one ADODB
' connection opened from constring is closed on each exit path.
Partial Public Class EvneVex
    Public Function Sk_SalesmanLevelProdSaleParty_280510_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every runtime error is skipped and execution carries on with the next line, so a failed
        ' query or grid read leaves variables at their defaults instead of stopping the report.
        On Error Resume Next
        Dim Cnt12 As Integer
        Dim cnt As Object
        Dim MyErr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the output grid, label and caption before any selection, so a report abandoned
        ' below leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        ' cdt1 and cdt2 are class-level dates, not locals; they keep the range after this call and
        ' feed the dispatch and record below.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim t As String
        Dim s1, s2, s3 As String
        Dim s4, s5, s6 As String
        Dim s7, s8, s9 As String
        Dim s10, s11 As String
        Dim i, j As Integer
        Dim lenstr As Integer
        Dim prefix As String
        Dim fyear As Date
        Dim frstyr, lstyr As String
        Dim oky As Integer
        Dim pcode1, pcode2 As String
        Dim rsyear As ADODB.Recordset
        ' When UseReportDateUniv is False, a missing date range falls back to the company's
        ' yearfrom and yearto.
        If UseReportDateUniv = False Then
            rsyear = New ADODB.Recordset
            t = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(t, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unassigned Date compares equal to "12:00:00 AM", since both are midnight of the
            ' first day of year 1, so this test catches dates the caller never set.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsyear!yearfrom
                cdt1.AddDays(-1)
                cdt2 = rsyear!yearto
                cdt1.AddDays(1)
                fyear = rsyear!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()
            ' In either branch, a date dialog result of 5 closes the connection and returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the company year is not read, and the dialog appears
            ' only when a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        Dim lycdt1, lycdt2 As String
        ' The range is also kept as MM/dd/yyyy strings, so 1 April 2010 becomes "04/01/2010".
        lycdt1 = Format(cdt1, "MM/dd/yyyy")
        lycdt2 = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so this write-back changes only this call's copies.
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            cn.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            cn.Close()
            Exit Function
        End If

        ' In the first dialog, grid 1 lists the sale types in s1, grid 2 lists parties of
        ' accounttype 30, and grid 3 lists ProdLevel4 entries; s4/s5 and s10/s11 give each grid's
        ' header text and the numbers paired with it.
        s1 = "|SL|SALE,TRANSFEROUT"
        s7 = "1"
        s8 = "3000"
        s2 = "SELECT SALE TYPE"
        s3 = "Select pname,pcode From Party Where accounttype = (30) Order By pname"
        s4 = "SALESMAN,PCODE"
        s5 = "3000,1000"
        s6 = "Select sname,sno From ProdLevel4 Order By Sname"
        s10 = "LEBEL,SNO"
        s11 = "3000,1000"
        s9 = "Select Invoice Type / Party Name / Label Wise"
        Call Sk_LoadCusparty(s1, 1, s2, s8, s7, 1, cn, 0, "", "", s3, 0, s4, s5, s7, 1, cn, s6, 0, s10, s11, s7, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, s9, "", "", False)
        ' Rejecting the dialog, or a grid reporting -1 rows, ends the report without output.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then cn.Close() : Exit Function
        Dim saletype As Integer
        Dim partycode1, partycode2 As String
        ' And binds tighter than Or here, so ticking both sale type rows or neither gives 3, only
        ' row 1 gives 1, and only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            saletype = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            saletype = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            saletype = 2
        End If
        Cnt12 = 0
        'Salesman
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        ' Collects column 2 of each row whose column 1 is 1 into a quoted comma list; ticking
        ' codes 7 and 9 gives "'7','9'".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 1) = 1 Then
                If pcode1 = "" Then
                    pcode1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode1 = pcode1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
                Cnt12 = Cnt12 + 1
            End If
        Next cnt
        ' With nothing ticked, every row's code is taken, so an empty selection means all rows.
        If Cnt12 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If pcode1 = "" Then
                    pcode1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode1 = pcode1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
            Next cnt
        End If
        'Product
        Cnt12 = 0
        ' The same tick-or-all rule gathers the ProdLevel4 sno values into pcode2.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Function
        'Product
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 1) = 1 Then
                If pcode2 = "" Then
                    pcode2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode2 = pcode2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
                Cnt12 = Cnt12 + 1
            End If
        Next cnt
        If Cnt12 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If pcode2 = "" Then
                    pcode2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode2 = pcode2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
            Next cnt
        End If
        ' The form is closed before the second dialog reuses it; its grids are read only after
        ' Sk_LoadCusparty returns.
        SK_FrmCusparty.Close()


        Dim pcode11, pcode22, pcode23 As String
        ' In the second dialog, grid 1 lists parties of accounttype 1, grid 2 lists districts, and
        ' grid 3 lists bill series with their bill types.
        s3 = "Select pname,pcode From Party Where accounttype = (1) Order By pname"
        s7 = "1"
        s8 = "3000,1000"
        s2 = "PARTY,PCODE"
        s9 = "Select districtname,districtno From district Order By districtname"
        s4 = "DISTRICT NAME,NO"
        s5 = "3000,1000"
        s6 = "Select seriesname,billtype From BillSeries Order By Seriesname"
        s10 = "SERIES NAME,BILL TYPE"
        s11 = "3000,1000"
        t = "Select Party / District Name / Bill Series"
        Call Sk_LoadCusparty(s3, 0, s2, s8, s7, 1, cn, 0, "", "", s9, 0, s4, s5, s7, 1, cn, s6, 0, s10, s11, s7, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, t, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then cn.Close() : Exit Function
        Cnt12 = 0
        ' Cnt12 was reset just above, so it now counts only ticked party rows.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function

        ' Party codes go into pcode11, quoted, using the same tick-or-all rule.
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 1) = 1 Then
                If pcode11 = "" Then
                    pcode11 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode11 = pcode11 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
                Cnt12 = Cnt12 + 1
            End If
        Next cnt
        If Cnt12 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pcode11 = "" Then
                    pcode11 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode11 = pcode11 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
            Next cnt
        End If

        'District
        Cnt12 = 0
        ' District numbers go into pcode22 with the same quoting and fallback.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        'district
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 1) = 1 Then
                If pcode22 = "" Then
                    pcode22 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode22 = pcode22 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
                Cnt12 = Cnt12 + 1
            End If
        Next cnt
        If Cnt12 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If pcode22 = "" Then
                    pcode22 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                Else
                    pcode22 = pcode22 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(cnt, 2) & "'"
                End If
                lenstr = lenstr + 1
            Next cnt
        End If
        'seriesno
        Cnt12 = 0
        ' Bill types go into pcode23 without quotes, so ticking 2 and 5 gives "2,5".
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Function
        'seriesno
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 1) = 1 Then
                If pcode23 = "" Then
                    pcode23 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2)
                Else
                    pcode23 = pcode23 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2)
                End If
                lenstr = lenstr + 1
                Cnt12 = Cnt12 + 1
            End If
        Next cnt
        If Cnt12 = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If pcode23 = "" Then
                    pcode23 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2)
                Else
                    pcode23 = pcode23 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(cnt, 2)
                End If
                lenstr = lenstr + 1
            Next cnt
        End If
        SK_FrmCusparty.Close()
        ' Advances the stack and fills its new row with the title, form, connection string, both
        ' date forms, the sale type and all five code lists; the new index reaches the caller only
        ' through retval11, because DispStack is ByVal.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Level Wise SalesMan/Party/Product|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = lycdt1
        DispRecord(DispStack, 4) = lycdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(saletype)
        DispRecord(DispStack, 8) = pcode1
        DispRecord(DispStack, 9) = pcode2
        DispRecord(DispStack, 10) = pcode11
        DispRecord(DispStack, 11) = pcode22
        DispRecord(DispStack, 12) = pcode23
        ' Runs the report itself with the same values that were just recorded.
        Sk_SalesmanLevelProdSaleParty_280510(myform, constring, lycdt1, lycdt2, cdt1, cdt2, saletype, pcode1, pcode2, pcode11, pcode22, pcode23, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is a shared field that is cleared on each call; key "1" holds the stack index
        ' and key "2" holds the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
