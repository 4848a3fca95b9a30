' Builds a "top party" net-sales report in the form's MSHFlexGrid, ranking customers by net amount
' within one dimension: product company, salesperson, district, product, or one of four
' product-level tiers. tblType and groupType pick a pair of Jet SQL queries with the same four
' columns, one over sale lines and one over transferout lines. FromTbl and isGroup then decide how
' those queries are wrapped in an outer query that sums each customer and sorts by amount. The
' result is read through a static ADO recordset into at most Record rows, counted per group when
' grouped, plus subtotal and grand-total rows, and the caption and title label are set along the
' way. A wait dialog opened through pmsSetProcess stays up until the run has been written by
' WriteUserlog, and then it is closed through pmsCloseProcess.
Partial Public Class EvneVex


    Private Sub AS_PrepairReport_031211(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
    ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal tblType As Long, ByVal groupType As Long, _
    ByVal isGroup As Boolean, ByVal FromTbl As Long, ByVal Record As Long, ByVal Item1Name As String, ByVal LoginOperator As String)
        ' Under On Error Resume Next any statement that raises an error is skipped and the next
        ' one runs. The method therefore returns normally even when the connection or the report
        ' query fails, and it still reaches the log and dialog-closing calls.
        On Error Resume Next
        Dim clsErr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection carries the report query and is closed near the end of the method,
        ' after the recordset.
        cn.Open(constring)
        ' isPrint gets no assignment in this method, so it keeps the Integer default of 0. That
        ' value selects showing the form and opening the wait dialog below.
        Dim isPrint As Integer
        Dim i As Long
        Dim pro As String
        Dim gSale As Double, gTout As Double
        Dim Cnt As Long, Tcount As Long
        Dim tmpProg As Long, GroupCount As Long
        Dim GROUPBYCLAUSE1 As String, GROUPBYCLAUSE2 As String, OrderClause As String
        Dim grpHead As String
        Dim rs As New ADODB.Recordset, RSBRAND As New ADODB.Recordset, rssqlcmdPrd As String
        Dim flg As Boolean
        Dim varItem() As Object

        ' WaitVal holds what pmsSetProcess returns so the same value can be handed to
        ' pmsCloseProcess at the end. It stays 0 when the dialog branch is not taken.
        Dim WaitVal As Integer = 0
        ' Reportname is built up in stages: the dimension label, " Top Party Analysis", the source
        ' suffix, an optional " [Grouped]", then the date range. Only after that is it shown in
        ' Label3.
        Dim Reportname As String = ""
        If isPrint = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A new Font is built from Label3's own name and size with Bold style, since the style of
        ' an existing System.Drawing.Font cannot be changed.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Top Party Analysis (Special Report) ||"
        ' Reportname is still empty here, so this clears the title until the full text is assigned
        ' after the queries are chosen.
        myform.Label3.Text = Reportname

        With myform
            With .MSHFlexGrid1
                ' Setting Rows to 0 first discards rows left from an earlier run; the next line
                ' adds the single header row at index 0.
                .Cols = 3
                .Rows = 0
                .Rows = .Rows + 1
                .TextMatrix(.Rows - 1, 0) = "PARTY"
                .ColWidth(0) = 4500
                ' Alignment 1 is left-centre for the text columns, while column 2 uses 7
                ' (right-centre) so amounts line up on their decimals.
                .ColAlignment(0) = 1
                .ColAlignmentFixed(0) = 1
                .TextMatrix(.Rows - 1, 1) = "HQtr NAME"
                .ColWidth(1) = 1500
                .ColAlignment(1) = 1
                .ColAlignmentFixed(1) = 1
                .TextMatrix(.Rows - 1, 2) = "NET SALE"
                .ColWidth(2) = 1500
                .ColAlignment(2) = 7
                .ColAlignmentFixed(2) = 7
                ' In grouped mode an empty row follows the header. That is why the row selected at
                ' the end is 2 instead of 1.
                If isGroup = True Then
                    .Rows = .Rows + 1
                End If

                ' The dialog text shows the range as dd/MM/yy. The SQL below uses MM/dd/yyyy for
                ' the same two dates.
                If isPrint = 0 Then
                    pro = "Top Party Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    WaitVal = pmsSetProcess("Please Wait !!! Preparing Report.....", pro)
                End If

                Dim sqlCMD1str As String, sqlCMD2str As String
                ' Every branch returns GroupName, CustName, HqtrName and NetAmt2 so the outer
                ' query can wrap any of them unchanged. NetAmt2 is the sum of quantity×rate minus
                ' discount per line; a line of 10 × 12.50 with discount 5 adds 120. Item1Code is
                ' pasted into IN (...) as it stands, so it must already be a comma-separated list
                ' of literals for the filtered column. Dates use the #MM/dd/yyyy# literal form,
                ' and BETWEEN includes both end dates.
                If tblType = 1 Then
                    ' Company grouping: the product's company code is joined back to party under
                    ' the alias CMP to fetch a name. IIF turns a missing name into 'BLANK' so
                    ' those lines still form a group.
                    sqlCMD1str = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                                 "sum((saledetail.quantity*saledetail.rate)-saledetail.discount) as NetAmt2 " & _
                                 "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                                 "where [product].[company] in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                 "group by CMP.pname, party.pname, district.districtname"
                    ' This query has the same shape as sqlCMD1str but reads transferout and
                    ' transferoutdetail. Either one can then be used alone or stacked with UNION
                    ' ALL.
                    sqlCMD2str = "SELECT IIF(CMP.pname IS NULL,'BLANK',CMP.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName," & _
                                 "sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) as NetAmt2 " & _
                                 "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS CMP ON [product].[company] = CMP.pcode " & _
                                 "where [product].[company] in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                                 "group by CMP.pname, party.pname, district.districtname"
                    ' Reportname gets only the dimension label here; the rest of the title is
                    ' appended after the branch.
                    Reportname = "Company Wise"
                ElseIf tblType = 2 Then
                    ' Salesperson grouping: salespersonno on the invoice header is looked up in
                    ' party as SM. No product join is needed because both the filter and the group
                    ' come from the header.
                    sqlCMD1str = "SELECT IIF(SM.pname IS NULL,'BLANK',SM.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                 "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                 "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode " & _
                                 "where sale.saleSpersonno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SM.pname, party.pname, district.districtname"
                    sqlCMD2str = "SELECT IIF(SM.pname IS NULL,'BLANK',SM.pname) AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                 "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                 "FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode " & _
                                 "where transferout.saleSpersonno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SM.pname, party.pname, district.districtname"
                    Reportname = "SalesMan Wise"
                ElseIf tblType = 3 Then
                    ' District grouping: the district is itself the group, so HqtrName is an empty
                    ' string instead of repeating the district name on every row.
                    sqlCMD1str = "SELECT IIF(district.districtname IS NULL,'BLANK',district.districtname) AS GroupName, party.pname AS CustName, '' AS HqtrName, " & _
                                 "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                 "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                 "where party.partydistrict in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, district.districtname"
                    sqlCMD2str = "SELECT IIF(district.districtname IS NULL,'BLANK',district.districtname) AS GroupName, party.pname AS CustName, '' AS HqtrName, " & _
                                 "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                 "FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                 "where party.partydistrict in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY party.pname, district.districtname"
                    Reportname = "HQtr Wise"
                ElseIf tblType = 4 Then
                    ' Product grouping filters on pno1 and uses the product name from the INNER
                    ' JOIN as GroupName. Unlike the other branches there is no IIF, so the name
                    ' appears exactly as stored.
                    sqlCMD1str = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                 "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                 "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON saledetail.pno1 = [product].[pno1] " & _
                                 "where saledetail.pno1 in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname"
                    sqlCMD2str = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                 "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                 "FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] " & _
                                 "where transferoutdetail.pno1 in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname"
                    Reportname = "Product Wise"
                ElseIf tblType = 5 Then
                    ' Product-level grouping goes from LevelProducts to ProdLevel4 and then up
                    ' through ProdLevel3, 2 and 1 only as far as groupType needs. groupType 1
                    ' groups by ProdLevel1 and 4 by ProdLevel4. All of these joins are INNER, so a
                    ' product not mapped through the chain drops out. For a groupType outside 1–4,
                    ' and for a tblType outside 1–5, neither query string is assigned.
                    If groupType = 1 Then
                        sqlCMD1str = "SELECT ProdLevel1.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                     "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel1.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel1.Sname, party.pname, district.districtname"
                        sqlCMD2str = "SELECT ProdLevel1.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                     "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON ProdLevel2.Level1no = ProdLevel1.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel1.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel1.Sname, party.pname, district.districtname"
                        Reportname = "Product Criteria (Brand Wise)"
                    ElseIf groupType = 2 Then
                        sqlCMD1str = "SELECT ProdLevel2.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                     "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel2.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel2.Sname, party.pname, district.districtname"
                        sqlCMD2str = "SELECT ProdLevel2.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                     "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel2.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel2.Sname, party.pname, district.districtname"
                        Reportname = "Product Criteria (Sub-Brand Wise)"
                    ElseIf groupType = 3 Then
                        sqlCMD1str = "SELECT ProdLevel3.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                     "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel3.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel3.Sname, party.pname, district.districtname"
                        sqlCMD2str = "SELECT ProdLevel3.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                     "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel3.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel3.Sname, party.pname, district.districtname"
                        Reportname = "Product Criteria (Group Wise)"
                    ElseIf groupType = 4 Then
                        sqlCMD1str = "SELECT ProdLevel4.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 " & _
                                     "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel4.sno in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel4.Sname, party.pname, district.districtname"
                        sqlCMD2str = "SELECT ProdLevel4.Sname AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, " & _
                                     "Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 " & _
                                     "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno " & _
                                     "where prodlevel4.sno in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY ProdLevel4.Sname, party.pname, district.districtname"
                        Reportname = "Product Criteria (Sub-Group Wise)"
                    End If
                End If
                ' This suffix is appended whichever branch ran, including none.
                Reportname = Reportname & " Top Party Analysis"
                ' With isGroup, GroupName stays in the outer GROUP BY, so a party can appear once
                ' under each group. Without it, a party's amounts across all selected groups
                ' merge: 300 under A plus 200 under B gives one row of 500. Sorting by amount
                ' descending is what makes the first Record rows the top parties.
                If isGroup = True Then
                    GROUPBYCLAUSE1 = " Group By GroupName,CustName,HqtrName "
                    OrderClause = " Order by groupname,netamt DESC "
                    grpHead = " groupname, "
                Else
                    GROUPBYCLAUSE1 = " Group By CustName,HqtrName "
                    OrderClause = " Order by netamt DESC"
                    grpHead = " "
                End If

                Dim strSqlCMDsalevTout As String, groupStr As String
                ' FromTbl 1 reads sale only, 2 reads transferout only, and any other value stacks
                ' both with UNION ALL. The outer SUM then merges a party's two sources: 400 of
                ' sale plus 100 of transferout makes one row of 500. UNION ALL keeps rows that
                ' happen to be identical in both sources.
                If FromTbl = 1 Then
                    strSqlCMDsalevTout = "Select " & grpHead & " custname,hqtrname,sum(netamt2) as netamt from (" & sqlCMD1str & ")" & GROUPBYCLAUSE1
                    groupStr = "Select distinct groupname from (" & sqlCMD1str & ")"
                    Reportname = Reportname & " (Sale)"
                ElseIf FromTbl = 2 Then
                    strSqlCMDsalevTout = "Select " & grpHead & " custname,hqtrname,sum(netamt2) as netamt from (" & sqlCMD2str & ")" & GROUPBYCLAUSE1
                    groupStr = "Select distinct groupname from (" & sqlCMD2str & ")"
                    Reportname = Reportname & " (Tout)"
                Else
                    strSqlCMDsalevTout = "Select " & grpHead & " custname,hqtrname,sum(netamt2) as netamt from (" & sqlCMD1str & " union all " & sqlCMD2str & ")" & GROUPBYCLAUSE1
                    groupStr = "Select distinct groupname from (" & sqlCMD1str & " union all " & sqlCMD2str & ")"
                    Reportname = Reportname & " (Sale/Tout)"
                End If
                ' The sort is applied in an outer SELECT over the grouped query, where the summed
                ' column is available under the name netamt.
                Dim sqlCMD As String = "select * from (" & strSqlCMDsalevTout & ") " & OrderClause

                If isGroup = True Then
                    groupStr = "Select distinct groupname from (" & strSqlCMDsalevTout & ")"
                    Reportname = Reportname & " [Grouped]"
                End If

                ' The title ends with the range in dd/MM/yy, and this finished text is what the
                ' user log receives later.
                Reportname = Reportname & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                myform.Label3.Text = Reportname

                rs = Nothing
                rs = New ADODB.Recordset
                ' Cursor type 3 is ADO's static cursor, which gives RecordCount a real count for
                ' the check below.
                rs.Open(sqlCMD, cn, 3)
                ' PgTotal collects the current group's amount and is reset after each group.
                ' GrTotal collects every amount written. GCount counts parties in the current
                ' group, PCount counts all parties written, and GPCount counts groups that
                ' produced rows.
                Dim PgTotal As Double = 0.0, GrTotal As Double = 0.0, GPCount As Long = 0
                Dim PCount As Long = 0, GCount As Long = 0

                ' Item1Name is split on commas into group names. In grouped mode these names, not
                ' the query result, decide which groups appear and in what order. Each name must
                ' equal a GroupName value exactly, including 'BLANK' for unnamed groups.
                varItem = Split(Item1Name, ",")
                If isGroup = False Then

                    If rs.RecordCount > 0 Then
                        Dim grplstr As String = ""
                        Do Until rs.EOF
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = rs![custname]
                            ' A party with no matching district row shows an empty HQtr cell
                            ' instead of a null.
                            .TextMatrix(.Rows - 1, 1) = IIf(IsDBNull(rs![hqtrname]) = True, "", rs![hqtrname])
                            .TextMatrix(.Rows - 1, 2) = Format(rs![netamt], "#0.00")
                            PgTotal = Val(PgTotal) + rs!netamt
                            GrTotal = Val(GrTotal) + rs!netamt
                            GCount = GCount + 1
                            PCount = PCount + 1
                            ' PCount is raised before this test, so the loop stops right after the
                            ' Record-th row. With Record 10 and 25 results, the ten largest are
                            ' listed. When Record is 0 or negative the test never matches, so
                            ' every row is listed.
                            If PCount = Record Then
                                Exit Do
                            End If
                            rs.MoveNext()
                        Loop
                        ' A grand-total row is added only when more than one party was listed.
                        ' Adding three rows and writing at Rows − 2 leaves a blank row on each
                        ' side. With 5 parties in rows 1–5 (Rows = 6), Rows becomes 9 and the
                        ' total lands in row 7.
                        If PCount > 1 Then
                            'GRAND TOTAL NO OF CUSTOMER AND TOTAL AMNT
                            .Rows = .Rows + 3
                            .TextMatrix(.Rows - 2, 0) = "GRAND TOTAL : " & PCount
                            .TextMatrix(.Rows - 2, 2) = Format(Val(GrTotal), "#0.00")

                            ' CellFontBold and CellBackColor affect only the current cell, so Row
                            ' and Col are moved onto each cell before they are set.
                            .Row = .Rows - 2
                            .Col = 0
                            .CellFontBold = True
                            .CellBackColor = System.Drawing.Color.Yellow
                            .Col = 2
                            .CellFontBold = True
                            .CellBackColor = System.Drawing.Color.Yellow
                        End If
                    End If
                Else
                    Dim iu As Long
                    Dim rs1 As ADODB.Recordset
                    For iu = LBound(varItem) To UBound(varItem)
                        rs1 = New ADODB.Recordset
                        ' The one result set is filtered per name instead of running a query per
                        ' group. Single quotes in a name are doubled to keep the filter expression
                        ' valid. Setting Filter moves ADO's position to the first matching record,
                        ' so each group is read from its largest amount.
                        rs.Filter = " groupname='" & Replace(varItem(iu), "'", "''") & "'"
                        ' rs1 now refers to the same recordset as rs, so the filter just set
                        ' applies to it. The Recordset created on the line before goes unused.
                        rs1 = rs
                        ' A name with no matching rows is skipped entirely: it gets no heading and
                        ' does not count toward GPCount.
                        If rs1.RecordCount > 0 Then
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = varItem(iu) & " "
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True
                            .CellBackColor = System.Drawing.Color.Yellow
                            ' Cnt restarts for each group, so in grouped mode Record limits
                            ' parties per group rather than overall. As above, 0 or a negative
                            ' value lists the whole group.
                            Cnt = 0
                            Do Until rs1.EOF
                                .Rows = .Rows + 1
                                .TextMatrix(.Rows - 1, 0) = rs1![custname]
                                .TextMatrix(.Rows - 1, 1) = IIf(IsDBNull(rs1![hqtrname]) = True, "", rs1![hqtrname])
                                .TextMatrix(.Rows - 1, 2) = Format(rs1!netamt, "#0.00")
                                PgTotal = Val(PgTotal) + rs1!netamt
                                GrTotal = Val(GrTotal) + rs1!netamt
                                GCount = GCount + 1
                                PCount = PCount + 1
                                Cnt = Cnt + 1
                                If Cnt = Record Then
                                    Exit Do
                                End If
                                rs1.MoveNext()
                            Loop

                            ' The "TOTAL : n" row is written only when the group listed more than
                            ' one party, and it is bold without the yellow fill. After it the
                            ' group counters reset, and a blank row separates this group from the
                            ' next.
                            If GCount > 1 Then
                                .Rows = .Rows + 1
                                .TextMatrix(.Rows - 1, 0) = "TOTAL : " & GCount
                                .TextMatrix(.Rows - 1, 2) = Format(Val(PgTotal), "#0.00")

                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                                .Col = 2
                                .CellFontBold = True
                            End If
                            PgTotal = 0
                            GCount = 0
                            GPCount = GPCount + 1
                            .rows = .Rows + 1
                        End If
                    Next
                    ' "G TOTAL" shows the number of groups, not parties, and appears only when at
                    ' least two groups had rows. It uses the same blank padding as the ungrouped
                    ' grand total.
                    If GPCount > 1 Then
                        .Rows = .Rows + 3
                        .TextMatrix(.Rows - 2, 0) = "G TOTAL : " & GPCount
                        .TextMatrix(.Rows - 2, 2) = Format(Val(GrTotal), "#0.00")

                        .Row = .Rows - 2
                        .Col = 0
                        .CellFontBold = True
                        .CellBackColor = System.Drawing.Color.Yellow
                        .Col = 2
                        .CellFontBold = True
                        .CellBackColor = System.Drawing.Color.Yellow
                    End If
                End If

                ' When nothing was listed, one blank row is added so the grid has a row below the
                ' header before FixedRows is set to 1.
                If PCount = 0 Then
                    .Rows = .Rows + 1
                End If
                .FixedRows = 1
                .Col = 0
                ' Selection lands on the first data row, which is row 2 in grouped mode because
                ' row 1 is the spacer added after the header.
                If isGroup = True Then
                    .Row = 2
                Else
                    .Row = 1
                End If
            End With
            If Not IsNothing(rs) Then
                ' State 1 is ADO's open state; the recordset is closed only in that state, then
                ' released.
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            ' The log entry receives the form caption and at most the first 200 characters of the
            ' title. It is written before the wait dialog is closed.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            Call pmsCloseProcess(WaitVal)
        End With
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
