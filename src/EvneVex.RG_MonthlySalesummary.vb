' Gathers a date range and a product selection, then builds a monthly sales summary by passing
' them to RG_MonthlySaleview, which fills Form11. Control runs in order: open the connection,
' clear Form11, settle the dates cdt1 and cdt2, run the SK_FrmCusparty product picker, turn the
' ticked rows into a comma list of codes, read the tax checkbox, push a record onto DispRecord,
' call the view, and return retval11. cdt1, cdt2, retval11 and SK_FrmCusparty are shared with
' other code, because they are used here without being declared locally.
Partial Public Class EvneVex
    Function RG_MonthlySalesummary(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Runtime errors are skipped and execution carries on, so a failed query or grid call
        ' leaves its values unchanged instead of ending the report.
        On Error Resume Next
        ''''''''' ERROR LOG  '''''''''''        
        Dim clsobj As New clsPmsErrorLog
        Dim newtextmatrix, product, cat, Select_Condition1, field_value, field_width, fieldlist, Category_Condition, sortorder, clause_data, category_value As String
        Dim product_Condition1 As String
        Dim i As Object
        Dim j, vendorcond, Operator_Id, Employee_Category, dayreport As Integer
        Dim Company, schemereport As Integer
        Dim repdate, repdate1, CompanyCondition As String
        Dim cddt11, cddt22, cddt111, cddt222 As Date
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        ' Clearing rows, columns and captions stops rows from an earlier report from showing while
        ' this one is built.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs_company As New ADODB.Recordset
            Dim repstdate11, rependdate11 As Date
            Dim sqlst111 As String
            sqlst111 = "SELECT yearfrom, yearto,prefix From company"
            rs_company.Open(sqlst111, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date equal to "12:00:00 AM" is the default, unset value, so a missing bound makes
            ' both dates fall back to the company's yearfrom and yearto fields, read from the
            ' first company row.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs_company.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs_company.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim repstdate33 As Date
                repstdate33 = rs_company.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs_company.Close()
            ' On this path the date dialog is shown every time, and a return of 5 closes the
            ' connection and exits with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when a date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If
        End If
        repdate = Format(cdt1, "MM/dd/yyyy")
        repdate1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The query's columns line up one to one with the fieldlist, field_width and clause_data
        ' entries below.
        Select_Condition1 = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"
        fieldlist = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        field_width = "3000,2000,1200,2500,1000"
        clause_data = "1,1,1,1,1"
        sortorder = "Select Product Wise Report"
        Call Sk_LoadCusparty(Select_Condition1, 0, fieldlist, field_width, clause_data, 1, cn1, 1, "", "Show All Product", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sortorder, "", "", False)
        ' When cbCheckReject is ticked, the picker was rejected, so the function closes the
        ' connection and stops.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            Exit Function
        End If
        Dim co As Integer
        co = 0
        Dim srcondition As String
        srcondition = ""
        ' Column 1 holds 1 on ticked rows and column 6 holds the code that is collected. If rows
        ' with codes 101 and 205 are ticked, srcondition becomes "101,205".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If srcondition = "" Then
                    srcondition = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                Else
                    srcondition = srcondition & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                End If
                co = 1
            End If
        Next
        ' With nothing ticked, every row's code is used, so the report covers all listed products.
        ' An empty grid leaves srcondition as "".
        If co = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If srcondition = "" Then
                    srcondition = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                Else
                    srcondition = srcondition & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                End If
            Next
        End If
        Dim withtax As Integer
        withtax = 0
        If SK_FrmCusparty.Check1.Checked = True Then withtax = 1
        SK_FrmCusparty.Close()
        SK_FrmCusparty.Close()
        ' The new DispRecord row stores the title, form, connection string, both date forms, the
        ' product list and the tax flag, which is all RG_MonthlySaleview needs to rebuild the
        ' report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Sale Summary Report|PMS|" & 5
        DispRecord(DispStack, 1) = Form11
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = repdate
        DispRecord(DispStack, 4) = repdate1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = srcondition
        DispRecord(DispStack, 8) = CStr(withtax)
        Call RG_MonthlySaleview(Form11, constring, repdate, repdate1, cdt1, cdt2, srcondition, withtax, LoginOperator)
        ' retval11 returns the incremented index under "1" because DispStack is passed ByVal and
        ' the increment would not otherwise reach the caller.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn1.Close()
        Return retval11
    End Function
End Class
