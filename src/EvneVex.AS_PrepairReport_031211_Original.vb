' Builds a "top party" ranking report in a flex grid on a form passed in by the caller. Each row
' is one customer's net sale value, read through ADO from the sale and transfer-out tables,
' filtered by a date range and by a list of company, salesman, district, product or product-level
' codes, and ranked highest first. The single method picks a pair of SQL queries from the report
' type, then wraps them in an outer query that re-sums per customer and sets the order. It then
' writes either one flat ranked list or one block per selected group, with subtotals. A progress
' window is opened before the queries and closed at the end, after a user-log entry is written.
Partial Public Class EvneVex

    ''' <summary>
    ''' Item1Code must be a comma-separated list that is already valid inside an SQL IN (...)
    ''' clause, because it is pasted in as-is. Item1Name is the matching comma-separated list of
    ''' display names, used to pick groups in grouped mode. Record caps the rows shown: per group
    ''' when isGroup is True, overall otherwise. tblType 1-5 selects company, salesman, district,
    ''' product or product-level grouping, groupType picks the level for tblType 5, and FromTbl 1, 2
    ''' or anything else chooses sale, transfer-out or both.
    ''' </summary>
    Private Sub AS_PrepairReport_031211_Original(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal tblType As Long, ByVal groupType As Long, ByVal isGroup As Boolean, ByVal FromTbl As Long, ByVal Record As Long, ByVal Item1Name As String, ByVal LoginOperator As String)
        ' Under this handler a failing statement, such as a query error, is skipped and execution
        ' continues with the next line, so the report can come out partial instead of raising an
        ' error.
        On Error Resume Next

        ' One connection serves every query in the method and is closed only at the very end.
        Dim g As New ADODB.Connection
        g.Open(constring)
        Dim i As Integer
        Dim o As Long
        Dim s As String
        Dim SaleTotalAmount As Double
        Dim NewProcessID As Integer

        Dim GrandTotalAmount As Double
        ' CountRecord and SaleTotalAmount are per-group running values that are reset after each
        ' group, while GrandCountRecord and GrandTotalAmount accumulate across the whole report.
        Dim CountRecord, GrandCountRecord, CountGroup As Long

        ' Setting Rows to 0 clears any earlier report before the header row (row 0) is rebuilt
        ' with three columns.
        myform.MSHFlexGrid1.set_Cols(3)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "COMPANY / HQtr / SALESMAN / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(0, 4500)
        ' In the flex grid's alignment constants, 1 is left-centre and 7, used for the amount
        ' column, is right-centre.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)


        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, "HQtr NAME")
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, "NET SALE")
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        ' Grouped mode leaves an empty row 1 under the header, so the first group title lands on
        ' row 2, which is the row selected at the end.
        If isGroup = True Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If


        ' i has not been assigned by this point, so it is zero and the progress window opens on
        ' every call; its ID is kept for pmsCloseProcess at the end.
        If i = 0 Then
            s = "Top Party Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            NewProcessID = pmsSetProcess("Please Wait !!! Preparing Report.....", s)
        End If

        Dim SQlOver, SqlReturn As String
        Dim HeaderString As String

        If tblType = 1 Then
            ' Company names come from a second join to party, as CMP, on product.company; the LEFT
            ' JOIN plus IIF turns a missing company into the text BLANK. Dates are written
            ' MM/dd/yyyy inside # marks because Jet/Access SQL reads # literals month-first, and
            ' BETWEEN includes both end dates.
            SQlOver = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                           "sum((saledetail.quantity*saledetail.rate)-saledetail.discount) as NetAmt " & _
                           "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                           "where [product].[company] in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                           "group by CMP.pname, party.pname, district.districtname"

            SqlReturn = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                               "sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) as NetAmt " & _
                               "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                               "where [product].[company] in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                               "group by CMP.pname, party.pname, district.districtname"

            HeaderString = "Company Wise"
        ElseIf tblType = 2 Then
            ' Salesman mode filters on the salesperson number in the sale header and resolves the
            ' salesman name through a second join to party, as SM.
            SQlOver = "SELECT IIF(SM.pname IS NULL,'BLANK',SM.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                          "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                          "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode " & _
                          "where sale.saleSpersonno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                          "GROUP BY SM.pname, party.pname, district.districtname"

            SqlReturn = "SELECT IIF(SM.pname IS NULL,'BLANK',SM.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                              "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                              "FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode " & _
                              "where transferout.saleSpersonno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                              "GROUP BY SM.pname, party.pname, district.districtname"

            HeaderString = "SalesMan Wise"
        ElseIf tblType = 3 Then
            ' District mode groups by the customer's own district, so the HQ column is returned as
            ' an empty string; filled in, it would only repeat the group name.
            SQlOver = "SELECT IIF(district.districtname IS NULL,'BLANK',district.districtname) AS GroupName, party.pname AS CustName, '' AS HqtrName, " & _
                          "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                          "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                          "where party.partydistrict in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                          "GROUP BY party.pname, district.districtname"

            SqlReturn = "SELECT IIF(district.districtname IS NULL,'BLANK',district.districtname) AS GroupName, party.pname AS CustName, '' AS HqtrName, " & _
                              "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                              "FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                              "where party.partydistrict in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                              "GROUP BY party.pname, district.districtname"

            HeaderString = "HQtr Wise"
        ElseIf tblType = 4 Then
            ' Product mode uses an INNER JOIN to product, so detail lines with no product record
            ' are dropped and the group name is never BLANK.
            SQlOver = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                         "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                         "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON saledetail.pno1 = [product].[pno1] " & _
                         "where saledetail.pno1 in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                         "GROUP BY [product].[pname], party.pname, district.districtname"

            SqlReturn = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                         "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                         "FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] " & _
                         "where transferoutdetail.pno1 in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                         "GROUP BY [product].[pname], party.pname, district.districtname"

            HeaderString = "Product Wise"
        ElseIf tblType = 5 Then
            ' Product levels form a chain, LevelProducts to ProdLevel4 to 3 to 2 to 1. groupType 4
            ' joins only to level 4, and each lower groupType adds one more INNER JOIN up the
            ' chain, so a product missing any link is left out of the totals.
            If groupType = 1 Then
                SQlOver = "SELECT ProdLevel1.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                    "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel1.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel1.Sname, party.pname, district.districtname"

                SqlReturn = "SELECT ProdLevel1.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                    "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel1.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel1.Sname, party.pname, district.districtname"

                HeaderString = "Product Criteria (Brand Wise)"
            ElseIf groupType = 2 Then
                SQlOver = "SELECT ProdLevel2.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                    "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel2.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel2.Sname, party.pname, district.districtname"

                SqlReturn = "SELECT ProdLevel2.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                    "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel2.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel2.Sname, party.pname, district.districtname"

                HeaderString = "Product Criteria (Sub-Brand Wise)"
            ElseIf groupType = 3 Then
                SQlOver = "SELECT ProdLevel3.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                    "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel3.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel3.Sname, party.pname, district.districtname"

                SqlReturn = "SELECT ProdLevel3.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                    "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel3.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel3.Sname, party.pname, district.districtname"

                HeaderString = "Product Criteria (Group Wise)"
            ElseIf groupType = 4 Then
                SQlOver = "SELECT ProdLevel4.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt " & _
                    "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel4.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel4.Sname, party.pname, district.districtname"

                SqlReturn = "SELECT ProdLevel4.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                    "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt " & _
                    "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                    "where prodlevel4.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY ProdLevel4.Sname, party.pname, district.districtname"

                HeaderString = "Product Criteria (Sub-Group Wise)"
            End If
        End If

        ' With a tblType outside 1-5, both queries stay empty and the header is only this suffix.
        HeaderString = HeaderString & " Top Party Analysis"

        Dim FirstSQL, SQl4, groupBySql, orderbySql, Str1 As String

        ' Grouped mode keeps the group name as a key, so each customer is ranked within its group.
        ' Otherwise the group is dropped, and one customer's amounts from every selected group
        ' merge into a single row.
        If isGroup = True Then
            groupBySql = " Group By GroupName,CustName,HqtrName "
            orderbySql = " Order by groupname,netamt DESC "
            Str1 = " groupname, "
        Else
            groupBySql = " Group By CustName,HqtrName "
            orderbySql = " Order by netamt DESC"
            Str1 = " "
        End If

        ' FirstSQL re-sums netamt over the inner result, so a customer with 100 in sale and 40 in
        ' transfer-out shows 140 when FromTbl is neither 1 nor 2. UNION ALL matters there: a plain
        ' UNION would collapse two identical rows into one and lose an amount.
        If FromTbl = 1 Then
            FirstSQL = "Select " & Str1 & " custname,hqtrname,sum(netamt) as netamt from (" & SQlOver & ")" & groupBySql
            SQl4 = "Select distinct groupname from (" & SQlOver & ")"
            HeaderString = HeaderString & " (Sale)"
        ElseIf FromTbl = 2 Then
            FirstSQL = "Select " & Str1 & " custname,hqtrname,sum(netamt) as netamt from (" & SqlReturn & ")" & groupBySql
            SQl4 = "Select distinct groupname from (" & SqlReturn & ")"
            HeaderString = HeaderString & " (Tout)"
        Else
            FirstSQL = "Select " & Str1 & " custname,hqtrname,sum(netamt) as netamt from (" & SQlOver & " union all " & SqlReturn & ")" & groupBySql
            SQl4 = "Select distinct groupname from (" & SQlOver & " union all " & SqlReturn & ")"
            HeaderString = HeaderString & " (Sale/Tout)"
        End If

        Dim sqlTpOverNew As String
        ' The ordering is applied outside FirstSQL. Flat mode ranks all customers by net amount
        ' descending, and grouped mode sorts by group name and then by amount descending, which
        ' the per-group loop relies on to take the top rows of each group.
        sqlTpOverNew = "select * from (" & FirstSQL & ") " & orderbySql

        If isGroup = True Then
            SQl4 = "Select distinct groupname from (" & FirstSQL & ")"
            HeaderString = HeaderString & " [Grouped]"
        End If

        HeaderString = HeaderString & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")



        Dim rsTPold, rsTP3 As New ADODB.Recordset

        rsTPold = Nothing

        rsTPold = New ADODB.Recordset
        ' A static cursor gives a usable RecordCount and lets Filter be reapplied for each group
        ' in the loop below.
        rsTPold.Open(sqlTpOverNew, g, ADODB.CursorTypeEnum.adOpenStatic)
        SaleTotalAmount = 0
        GrandTotalAmount = 0
        CountGroup = 0
        CountRecord = 0
        GrandCountRecord = 0

        Dim TempArray() As Object
        ' Group blocks print in the order of the names in Item1Name, not in the SQL order, and a
        ' name with no matching rows prints nothing.
        TempArray = Split(Item1Name, ",")
        Dim ii As Long


        ' In flat mode, rows are written in ranked order until Record rows are written. The check
        ' runs after the increment, so with a Record of 0 or less it never matches and every row
        ' is shown.
        If isGroup = False Then
            If rsTPold.State = 1 AndAlso rsTPold.RecordCount > 0 Then
                Dim GroupRec As String
                GroupRec = ""
                With rsTPold
                    Do While Not .EOF
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        ' Column 0 takes the customer name, column 1 the HQ name with a database
                        ' null shown as empty, and column 2 the amount with two decimals.
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, rsTPold.Fields("custname").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rsTPold.Fields("hqtrname").Value) = True, "", rsTPold.Fields("hqtrname").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, Format(rsTPold.Fields("netamt").Value, "#0.00"))
                        SaleTotalAmount = Val(SaleTotalAmount) + rsTPold.Fields("netamt").Value
                        GrandTotalAmount = Val(GrandTotalAmount) + rsTPold.Fields("netamt").Value
                        CountRecord = CountRecord + 1
                        GrandCountRecord = GrandCountRecord + 1
                        If GrandCountRecord = Record Then
                            Exit Do
                        End If
                        .MoveNext()
                    Loop

                    ' A grand total appears only for two or more rows. Adding three rows and
                    ' writing at Rows - 2 leaves a blank row on each side of the total line, e.g.
                    ' with Rows at 11 it becomes 14 and the total goes on row 12.
                    If GrandCountRecord > 1 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & GrandCountRecord)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2, Format(Val(GrandTotalAmount), "#0.00"))

                        ' Row and Col must be set before CellFontBold and CellBackColor, because
                        ' those properties act on the current cell.
                        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If
                End With
            End If

        Else
            With rsTPold
                ' In grouped mode, the same recordset is filtered to each selected name in turn.
                ' rsitem refers to that same filtered recordset, so moving through rsitem also
                ' moves rsTPold.
                For ii = LBound(TempArray) To UBound(TempArray)
                    Dim rsitem As New ADODB.Recordset
                    ' Setting Filter also puts the cursor on the first matching record, so each
                    ' group starts from its top row. Single quotes in a name are doubled to keep
                    ' the filter string well formed, e.g. A'B becomes 'A''B', and the match
                    ' against groupname is on the full text.
                    rsTPold.Filter = " groupname='" & Replace(TempArray(ii), "'", "''") & "'"
                    rsitem = rsTPold
                    If rsitem.State = 1 AndAlso rsitem.RecordCount > 0 Then
                        '*********************for printing group name******************************
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, TempArray(ii) & " ")
                        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' o counts the rows printed for this group. With Record = 3 and a group of
                        ' five customers, only the three largest by amount print, because the rows
                        ' are already sorted descending within the group.
                        o = 0
                        While (Not rsitem.EOF)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, rsitem.Fields("custname").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rsitem.Fields("hqtrname").Value) = True, "", rsitem.Fields("hqtrname").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, Format(rsitem.Fields("netamt").Value, "#0.00"))
                            SaleTotalAmount = Val(SaleTotalAmount) + rsitem.Fields("netamt").Value
                            GrandTotalAmount = Val(GrandTotalAmount) + rsitem.Fields("netamt").Value
                            CountRecord = CountRecord + 1
                            GrandCountRecord = GrandCountRecord + 1
                            o = o + 1
                            If o = Record Then
                                Exit While
                            End If
                            rsitem.MoveNext()
                        End While
                        ' A subtotal row is added only when the group printed at least two rows;
                        ' its label shows the count and its amount is the group's running
                        ' SaleTotalAmount.
                        If CountRecord > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "TOTAL : " & CStr(CountRecord))
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, Format(Val(SaleTotalAmount), "#0.00"))

                            myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.Col = 2
                            myform.MSHFlexGrid1.CellFontBold = True
                        End If
                        ' The per-group counters are reset here, and a blank separator row is
                        ' added before the next group.
                        SaleTotalAmount = 0
                        CountRecord = 0
                        CountGroup = CountGroup + 1
                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.Rows + 1
                    End If


                Next
            End With


            ' In grouped mode the grand-total label shows the number of groups printed, not the
            ' number of rows, and appears only when more than one group printed. The amount still
            ' sums every printed row across all groups.
            If CountGroup > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & CountGroup)
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2, Format(Val(GrandTotalAmount), "#0.00"))

                myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
        End If

        ' When nothing was printed, an empty row is added so the grid has a row below the header
        ' before FixedRows is set to 1.
        If GrandCountRecord = 0 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' Freezing row 0 keeps the column titles in place as the grid scrolls.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Col = 0

        ' The current row goes to the first row after the header area, which is row 2 in grouped
        ' mode because of the spacer row added earlier.
        If isGroup = True Then
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Row = 1
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Top Party Analysis (Special Report) ||"
        myform.Label3.Text = HeaderString
        ' The recordset is closed only while it is still open; State 1 is adStateOpen.
        If IsNothing(rsTPold) = False Then
            If rsTPold.State = 1 Then
                rsTPold.Close()
            End If
            rsTPold = Nothing
        End If
        ' The log entry records the window title and at most the first 200 characters of the
        ' header text.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' This closes the progress window opened before the queries, using the ID kept from
        ' pmsSetProcess.
        Call pmsCloseProcess(NewProcessID)
        ' This clears only the local parameter; the caller's form and its grid keep the finished
        ' report.
        myform = Nothing
        g.Close()
        rsTPold = Nothing
        GC.Collect()
    End Sub


End Class
