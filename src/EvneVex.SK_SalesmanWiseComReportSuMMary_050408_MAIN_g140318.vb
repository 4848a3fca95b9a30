' Collects the options for a salesperson-wise commission summary and passes them to one of two
' report routines. The date range comes from the caller, the company year or SK_CallDateDialog. It
' is formatted into month-first strings for the SQL that lists salespersons active in sales,
' transfers, money and journal entries within the range. SK_LoadCusparty fills the SK_FrmCusparty
' picker with that list, with the account groups that have commission rows, and with type options.
' This method then reads the ticks back into a type code, a quoted name list and a group number
' list, records them in DispRecord, and calls NK_SalesmanWiseComReportSummary_210115_g140318 or
' SK_SalesmanWiseComReportSuMMary_050408.
Partial Public Class EvneVex

    Public Function SK_SalesmanWiseComReportSuMMary_050408_MAIN_g140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Under On Error Resume Next a failing statement, such as CDbl on an empty grid cell, does
        ' not stop the method; execution continues at the next line and the affected variable
        ' keeps its earlier value.
        On Error Resume Next
        Dim cnt As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim cmd As String
        Dim x As Integer
        Dim y As Object
        Dim z As Object
        Dim SortOrder As Object
        Dim CompanyYearFrom As Date
        Dim fday As String
        Dim tday As String
        ' Stores the connection string in a member declared outside this method, where other
        ' routines of the class can read it.
        ADOStrcnn = constring
        cnt.Open(constring)
        ' The caller's grid is reset to no rows and no columns through late binding, because
        ' myform is typed as Object.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        y = 0

        ' Clears the picker's grids so that ticks from an earlier run are not read back below.
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        '24aug2007
        cdt1 = cddt1
        ' cdt1 and cdt2 are members outside this method; the date dialog and the code below work
        ' on them, so they first take the caller's range.
        cdt2 = cddt2

        ' When False, an unset range is filled from the company year and the date dialog always
        ' opens; when True, the dialog opens only if the range is unset.
        If UseReportDateUniv = False Then
            '2606
            Dim cmdComp As ADODB.Command
            Dim rsComp As ADODB.Recordset
            Dim CompanyQuery As String

            rsComp = New ADODB.Recordset
            CompanyQuery = "SELECT yearfrom, yearto,prefix From company"
            rsComp.Open(CompanyQuery, cnt, ADODB.CursorTypeEnum.adOpenStatic)
            ' #12:00:00 AM# is the default Date value, so a caller that passed no dates is treated
            ' as having no range.
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                cdt1 = rsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsComp.Fields("yearto").Value
                cdt1.AddDays(+1)
                CompanyYearFrom = rsComp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsComp.Close()

            '2606

            Call SK_CallDateDialog(constring, 0)
        Else
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                Call SK_CallDateDialog(constring, 0)
            End If
        End If

        ' Month/day/year strings go between # signs in the SQL below, the Access-style date
        ' literal, so month-first order is kept whatever the locale.
        fday = Format$(cdt1, "MM/dd/yyyy")
        tday = Format$(cdt2, "MM/dd/yyyy")

        '24aug2007
        cddt1 = cdt1
        cddt2 = cdt2

        rs = New ADODB.Recordset
        cmd = "SELECT parameter.* FROM parameter"
        rs.Open(cmd, cnt, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first row of the parameter table is used.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        Dim ind1 As Integer
        ' A salespersonshow value of 2 takes the salesperson from the detail lines of sales and
        ' transfers; any other value takes it from the invoice header.
        ind1 = rs.Fields("salespersonshow").Value

        Dim Tablename1 As Object
        Dim Criteria1 As Object
        Dim FindField1 As Object
        Dim SortOrder1 As Object
        Dim FrmWidth1 As Object
        Dim ColWithLine1 As Object
        Dim OneTable1 As Object
        Dim Criteria2 As Object
        Dim FindField2 As Object
        Dim FrmWidth2 As Object
        Dim ColWithLine2 As Object
        Dim OneTable2 As Object
        Dim Criteria3 As Object
        Dim FindField3 As Object
        Dim SortOrder3 As Object
        Dim FrmWidth3 As Object
        Dim OneTable3 As Object

        ' These values are passed by position to SK_LoadCusparty as captions, queries and column
        ' widths for the picker's grids.
        Tablename1 = "|SL|SALE, TRANSFEROUT"
        SortOrder1 = "SELECT TYPE"
        FrmWidth1 = "3000"
        ColWithLine1 = "1"

        If ind1 = 2 Then
            ' UNION drops duplicates, so a salesperson who appears in several of the five sources
            ' in the range is listed once, sorted by name.
            Criteria1 = "Select Distinct Party.Pname As Name " & _
                "From (Saledetail Inner join Party On Saledetail.Salespersonno = Party.Pcode) inner join sale on sale.invno=saledetail.invno Where Sale.Invdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION Select Distinct Party.Pname As Name" & _
                " From (Transferoutdetail Inner join Party On Transferoutdetail.Salespersonno = Party.Pcode) inner join transferout on transferout.invno=transferoutdetail.invno Where Transferout.Invdate Between #" & fday & "# And #" & tday & "# " & _
                "union " & _
                "SELECT DISTINCT Party.Pname AS Name FROM [money] LEFT JOIN party ON party.pcode=money.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION " & _
                "SELECT DISTINCT Party.Pname AS Name FROM journal LEFT JOIN party ON party.pcode=journal.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION " & _
                "SELECT DISTINCT Party.Pname AS Name FROM mjournal LEFT JOIN party ON party.pcode=mjournal.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                "Order By Name"
        Else
            Criteria1 = "Select Distinct Party.Pname As Name " & _
                "From (Sale Inner join Party On Sale.Salespersonno = Party.Pcode) Where Sale.Invdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION " & _
                "Select Distinct Party.Pname As Name" & _
                " From (Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode) Where Transferout.Invdate Between #" & fday & "# And #" & tday & "# " & _
                "union " & _
                "SELECT DISTINCT Party.Pname AS Name FROM [money] LEFT JOIN party ON party.pcode=money.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION " & _
                "SELECT DISTINCT Party.Pname AS Name FROM journal LEFT JOIN party ON party.pcode=journal.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                "UNION " & _
                "SELECT DISTINCT Party.Pname AS Name FROM mjournal LEFT JOIN party ON party.pcode=mjournal.salespersonno Where mdate Between #" & fday & "# And #" & tday & "# " & _
                " Order By Name"
        End If

        OneTable1 = "SELECT PARTY"
        FindField1 = "4000"
        FindField2 = "1"
        '---------------------
        OneTable2 = "ON COLLECTION, INCLUDE JOURNAL"
        Criteria2 = "SELECT TYPE"
        FrmWidth2 = "4000"
        ColWithLine2 = "1"
        '------------
        OneTable3 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        Criteria3 = "SELECT GROUP,GROUP NO"
        FindField3 = "3000,1000"
        FrmWidth3 = "1,1"

        ' The picker's results are read from SK_FrmCusparty's grids and check boxes after this
        ' call returns, so this call must come before any of the reads below.
        Call SK_LoadCusparty(Tablename1, 1, SortOrder1, FrmWidth1, ColWithLine1, 1, cnt, 0, "", "INCLUDE SALES RETURN", Criteria1, 0, SortOrder3, FindField1, FindField2, 1, cnt, OneTable3, 0, Criteria3, FindField3, FrmWidth3, 1, cnt, OneTable2, 1, Criteria2, FrmWidth2, ColWithLine2, 1, cnt, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' A ticked reject box cancels the report: the jump skips the report and the DispRecord
        ' entry.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo ExitSub
        ElseIf (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1) Or (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 0) Then
            z = 3
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
            z = 1
        ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
            z = 2
        End If


        Dim ParIndex As Integer
        Dim cnt1 As Integer
        Dim CheckParty As String
        Dim ParStr As String
        Dim ParStr2 As String

        cnt1 = 0
        ' One row means only the header is present and no salesperson was listed, so no report is
        ' produced.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            rs.Close()
            cnt.Close()
            Exit Function
        End If
        ' Column 1 holds 1 for a ticked row and column 2 the name. Each name is quoted with inner
        ' quotes doubled, so ticked names A'B and C give 'A''B','C' for an IN list.
        For ParIndex = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ParIndex, 1)) = 1 Then
                If ParStr = "" Then
                    ParStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ParIndex, 2), "'", "''") & "'"
                Else
                    ParStr = ParStr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ParIndex, 2), "'", "''") & "'"
                End If
                x = x + 1
                cnt1 = cnt1 + 1
            End If
        Next ParIndex

        ' If no name is ticked, every listed name is used, the same as ticking all.
        If cnt1 = 0 Then
            For ParIndex = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If ParStr = "" Then
                    ParStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ParIndex, 2), "'", "''") & "'"
                Else
                    ParStr = ParStr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ParIndex, 2), "'", "''") & "'"
                End If
                x = x + 1
            Next ParIndex
        End If

        cnt1 = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            rs.Close()
            cnt.Close()
            Exit Function
        End If
        ' Column 3 holds the group number, joined without quotes. For example, ticked groups 4 and
        ' 7 give 4,7.
        For ParIndex = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ParIndex, 1)) = 1 Then
                If ParStr2 = "" Then
                    ParStr2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ParIndex, 3)
                Else
                    ParStr2 = ParStr2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ParIndex, 3)
                End If
                x = x + 1
                cnt1 = cnt1 + 1

            End If
        Next ParIndex
        ' As with names, if no group is ticked, every group is used.
        If cnt1 = 0 Then
            For ParIndex = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If ParStr2 = "" Then
                    ParStr2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ParIndex, 3)
                Else
                    ParStr2 = ParStr2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ParIndex, 3)
                End If
                x = x + 1
            Next ParIndex
        End If


        Dim Lan As Object
        ' Row 1 chooses which report routine runs. Row 2 becomes Lan1, which is passed only to the
        ' NK routine.
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
            Lan = 1
        Else
            Lan = 0
        End If

        Dim Lan1 As Object
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1)) = 1 Then
            Lan1 = 1
        Else
            Lan1 = 0
        End If

        Dim ShowDetailRecord As Integer
        If SK_FrmCusparty.Check1.Checked = True Then
            ShowDetailRecord = 1
        Else
            ShowDetailRecord = 0
        End If

        ' Every picker value this method needs has been copied out above, so the form can be
        ' closed here.
        SK_FrmCusparty.Close()
        Dim RepName As String
        RepName = ""

        ' Concatenating with "" turns a Nothing result from the dialog into an empty string.
        RepName = "" & NK_CHECK_LEVEL_DIALOG(constring)
        cnt.Close()

        ' The new entry goes into the next row of DispRecord. The array is shared with the caller,
        ' so the entry written below is visible to it.
        DispStack = DispStack + 1

        ' Column 0 joins the title, "PMS" and 5 with pipes. Columns 1 to 9 keep the form,
        ' connection, both date forms, z, names and the detail flag.
        DispRecord(DispStack, 0) = "COMMISSION REPORT SUMMARY" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fday
        DispRecord(DispStack, 4) = tday
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(z)
        DispRecord(DispStack, 8) = ParStr
        DispRecord(DispStack, 9) = CStr(ShowDetailRecord)

        ' Both routines receive the same selections. LetterFormat goes only to the SK routine and
        ' Lan1 only to the NK routine.
        If Lan = 1 Then
            NK_SalesmanWiseComReportSummary_210115_g140318(myform, constring, fday, tday, _
                cdt1, cdt2, z, ParStr, SortOrder, ind1, RepName, ShowDetailRecord, ParStr2, Lan1, LoginOperator, RptMenuPath, RptLegend)

        Else
            SK_SalesmanWiseComReportSuMMary_050408(myform, constring, fday, tday, _
                            cdt1, cdt2, z, ParStr, SortOrder, ind1, RepName, ShowDetailRecord, ParStr2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)


        End If
        GoTo ExitSub
MyErrorHandler:
        MsgBox(Err.Description & " " & Err.Number)
ExitSub:
    End Function

End Class
