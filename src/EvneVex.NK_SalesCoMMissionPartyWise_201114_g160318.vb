' Fills a caller's form grid with a commission report: for each invoice party, the products sold
' in a date range with quantity, amount, commission percentage and commission, and optionally a
' TDS deduction and net commission. The one function lays out the grid columns first. It then
' builds SQL strings in which each union joins six SELECTs, each attaching a commission rule by a
' different key: invoice party, product, company, product group, product level, or salesman or
' account group alone. These run over the sale tables or the transfer-out tables. P_RTYPE decides
' which unions feed one grouped outer query, opened through ADO on a connection made from
' constring. A single ordered pass over the result writes yellow party header rows, detail rows,
' per-party subtotals and a final grand-total row, with every runtime error suppressed.
Imports System.Drawing
Imports ADODB
Imports MSHierarchicalFlexGridLib.AlignmentSettings

Partial Public Class EvneVex
    ''' <summary>
    ''' The form passed in has MSHFlexGrid1, Label3 and Text written to it. constring opens the ADO
    ''' connection, and p_Dt1 and p_Dt2 are pasted between # delimiters as SQL date literals, while
    ''' cdt1 and cdt2 only feed the captions. P_RT picks the first heading and caption wording, and
    ''' P_RTYPE picks the source tables. P_Type is a ready-made SQL list of salesperson names such
    ''' as 'A','B', and P_group a list of account groups. PROD_LEVEL is a list of product numbers,
    ''' P_Tds a percentage, M_PARA the salesperson source, and LetterFormat whether the form is
    ''' shown.
    ''' </summary>
    Function NK_SalesCoMMissionPartyWise_201114_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                                 ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_RT As Object, ByVal P_Type As Object, ByVal P_TParty As Object, _
                                                 ByVal P_Tds As Object, ByVal P_Qtype As Object, ByVal PROD_LEVEL As Object, ByVal M_PARA As Object, ByVal P_group As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)


        ' From here on every runtime error is ignored and execution continues with the next
        ' statement. A malformed query therefore leaves rssales closed, and the State test on the
        ' loop below skips all detail rows, while the grand-total row of zeros and the captions
        ' are still written. A failing grid property assignment is likewise skipped without
        ' notice, so mistakes in this function show up only as missing output.
        On Error Resume Next


        ' Despite its name, cmd is the ADO connection. The final query is opened on it, and it is
        ' closed at the very end only if it is still open.
        Dim cmd As New ADODB.Connection
        cmd.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        Dim prodlevel1con As String
        ' PROD_LEVEL is inserted unchanged between IN( and ), so it must already be a
        ' comma-separated list of product numbers. For example "3,7" yields " AND Product.Pno1
        ' IN(3,7)", while an empty string adds no filter at all. The fragment is appended as the
        ' last condition of the rule queries built below.
        If PROD_LEVEL <> "" Then
            prodlevel1con = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            prodlevel1con = ""
        End If

        Dim rssales As New ADODB.Recordset
        Dim rsSALESpo As New ADODB.Recordset
        Dim rsCREDITNOTE As New ADODB.Recordset
        Dim rsDEBITNOTE As New ADODB.Recordset

        ' Clear empties the cell text. Rows = 2 leaves row 0 for the headings and row 1, which
        ' stays blank because the report loop always appends after the current last row, so data
        ' starts at row 2.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        ' A nonzero TDS percentage adds column 6 (TDS) and column 7 (net commission). Every later
        ' write to those two columns is guarded by the same P_Tds <> 0 test, so the column count
        ' and those writes stay in step.
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.Cols = 8
        Else
            myform.MSHFlexGrid1.Cols = 6
        End If

        ' Only these three P_RT values set the heading of column 0, and any other value leaves
        ' that heading blank after the Clear above. Column 0 holds both the party names on yellow
        ' header rows and the product names on detail rows, which is why each heading names two
        ' things.
        If P_RT = "REFBY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "REFBY / PRODUCT NAME"
        End If

        If P_RT = "SALESMAN COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN / PRODUCT NAME"
        End If
        If P_RT = "PARTY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY / PRODUCT NAME"
        End If
        ' Widths are given in twips, the unit of the MSHFlexGrid control. Text columns align left
        ' and numeric columns align right, while every fixed heading cell is aligned left.
        myform.MSHFlexGrid1.ColWidth(0) = 3500
        myform.MSHFlexGrid1.ColAlignment(0) = flexAlignLeftCenter
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = flexAlignLeftCenter
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "COMPANY"
        myform.MSHFlexGrid1.ColWidth(1) = 2500
        myform.MSHFlexGrid1.ColAlignment(1) = flexAlignLeftCenter
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = flexAlignLeftCenter
        myform.MSHFlexGrid1.TextMatrix(0, 2) = "QTY"
        myform.MSHFlexGrid1.ColWidth(2) = 1000
        myform.MSHFlexGrid1.ColAlignment(2) = flexAlignRightCenter
        myform.mshflexgrid1.ColAlignmentFixed(2) = flexAlignLeftCenter
        myform.MSHFlexGrid1.TextMatrix(0, 3) = "AMT"
        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColAlignment(3) = flexAlignRightCenter
        myform.mshflexgrid1.ColAlignmentFixed(3) = flexAlignLeftCenter
        myform.MSHFlexGrid1.TextMatrix(0, 4) = "COMM%"
        myform.MSHFlexGrid1.ColWidth(4) = 1000
        myform.MSHFlexGrid1.ColAlignment(4) = flexAlignRightCenter
        myform.mshflexgrid1.ColAlignmentFixed(4) = flexAlignLeftCenter
        myform.MSHFlexGrid1.TextMatrix(0, 5) = "COMM AMT"
        myform.MSHFlexGrid1.ColWidth(5) = 1500
        myform.MSHFlexGrid1.ColAlignment(5) = flexAlignRightCenter
        myform.mshflexgrid1.ColAlignmentFixed(5) = flexAlignLeftCenter
        If P_Tds <> 0 Then
            ' The heading carries the rate, so P_Tds = 10 gives "TDS(10%)".
            myform.MSHFlexGrid1.TextMatrix(0, 6) = "TDS(" & Val(P_Tds) & "%)"
            myform.MSHFlexGrid1.ColWidth(6) = 1000
            myform.MSHFlexGrid1.ColAlignment(6) = flexAlignRightCenter
            myform.mshflexgrid1.ColAlignmentFixed(6) = flexAlignLeftCenter

            myform.MSHFlexGrid1.TextMatrix(0, 7) = "NET COMM"
            myform.MSHFlexGrid1.ColWidth(7) = 1500
            myform.MSHFlexGrid1.ColAlignment(7) = flexAlignRightCenter
            myform.mshflexgrid1.ColAlignmentFixed(7) = flexAlignLeftCenter
        End If


        Dim commissionsql As String
        Dim alertgno As String
        Dim Pnonconsider As String
        Dim NCOMCON As String
        Dim NCOMCON2 As String
        Dim transj As String
        Dim transq As String
        Dim commissionsqlPG As String
        Dim commissionsqlD As String
        Dim commissionsqlP As String
        Dim commissionsqlPG1 As String
        Dim commissionsqlPG2 As String
        Dim commissionsqlPG3 As String
        Dim commissionsqlPG4 As String
        Dim commissionsqlPG5 As String
        Dim commissionsqlPG6 As String
        Dim commissionsqlPG7 As String
        Dim sql As String
        Dim Sql2 As String
        Dim Sql3 As String
        Dim commissionsqlTOTALPARA As String
        Dim commissionsqlTOTALPARAP As String
        Dim commissionsqlTOTAL As String
        Dim commissionsqlTOTALP As String
        Dim NCOMMISSIONSQLQFINAL As String

        Dim FLDSTR


        ' commissionsql, Pnonconsider, NCOMCON and NCOMCON2 list every company, product number,
        ' party code and level-linked product that appears in any COMMISSIONDETAIL row, with no
        ' filter on salesman, group or date. Each rule query below adds NOT IN conditions on these
        ' lists for the kinds of rule other than the one it joins on. For example, the
        ' product-keyed query tests the party list but not the product list. alertgno returns the
        ' non-null group numbers and is spliced into the queries in two different ways below.
        commissionsql = "SELECT COMPANY FROM COMMISSIONDETAIL "
        alertgno = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        Pnonconsider = "SELECT PNO1 FROM COMMISSIONDETAIL "
        NCOMCON = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
        ' NCOMCON2 maps each product-level rule, through ProdLevel4 and LevelProducts, to the
        ' product numbers in that level. Level rules are therefore excluded product by product
        ' rather than by level number.
        NCOMCON2 = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"
        ' Both fragments join the party table a second time as P_NAME, on the invoice's party
        ' code. Its PNAME becomes the first, unaliased column of every SELECT and therefore the
        ' per-party grouping key of the report. Within the queries, party_1 is the salesperson and
        ' party is the product's company.
        transj = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
        transq = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "
        ' With M_PARA = 2 the salesman queries take the salesperson from each detail line
        ' (saledetail or transferoutdetail.SalesPersonNo). Any other value takes it from the
        ' invoice header instead. The account-group queries use the detail-line salesperson in
        ' both branches.
        If M_PARA = 2 Then

            ' Account-group queries are built only when a group list is supplied. Otherwise
            ' commissionsqlTOTALPARA and commissionsqlTOTALPARAP stay unassigned, which compares
            ' equal to an empty string. The P_RTYPE selection below tests exactly that to leave
            ' them out of the outer UNION.
            If P_group <> "" Then

                ' This is the account-group rule keyed by invoice party. The salesperson's
                ' accounttype must equal CoMMission.acGroup, that group must be in P_group, and
                ' CoMMissiondetail.Partycode must be the invoice party. Every SELECT in this
                ' function returns the same eight columns in the same order, as UNION requires:
                ' party name, company, salesperson, product, quantity, rate, discount and
                ' percentage.
                commissionsqlPG = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & transj & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                ' This is the transfer-out twin of the query above, with the same joins and
                ' filters over transferout and transferoutdetail. Each rule query only tests that
                ' the rule period overlaps the report range (Fromdate <= end, Todate >= start),
                ' not the invoice date. So a rule valid from the 1st to the 15th, in a report from
                ' the 10th to the 31st, also applies to an invoice dated the 20th.
                commissionsqlD = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con


                ' This is the account-group rule keyed by product: CoMMissiondetail.Pno1 must
                ' equal the line's product. It excludes companies and parties that have rules of
                ' their own, but it does not test Pnonconsider, since the product is the key it
                ' joins on.
                commissionsqlP = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "')" & " AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

                ' Transfer-out version of the product-keyed account-group query.
                commissionsqlPG1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND transferout.pcode NOT IN(" & NCOMCON & ") " & "AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con


                ' This is the company-keyed account-group rule: the product's company must equal
                ' CoMMissiondetail.Company. The company list commissionsql is the one exclusion
                ' left out here.
                commissionsqlPG2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                ' This is the group-keyed account-group rule: CoMMissiondetail.Gno must equal
                ' product.groupname. The group-number exclusion is the one left out.
                commissionsqlPG4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ")" & " AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                ' This is the product-level account-group rule. LevelProducts links the rule's
                ' ProdLevel4 to every product number in that level, so one rule covers many
                ' products. NCOMCON2 is left out because it lists exactly these products.
                commissionsqlPG6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

                commissionsqlPG7 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

                ' sql returns the percentages of rules that name an account group but no salesman,
                ' with zero party, product, company and level keys and a null group number. Sql2
                ' and Sql3 keep only joined rules whose CoMMissionper is among these values. The
                ' test compares the percentage values themselves, not the rule rows.
                sql = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0) " & _
" And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and " & _
" (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                ' This is the account-group fallback for lines that no keyed rule covers. The rule
                ' joins on account group alone, and the line must pass all five exclusion lists as
                ' well as the percentage test above. Here alertgno is spliced in as a subquery, so
                ' products whose group number appears in any rule are dropped.
                Sql2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & " AND sale.pcode NOT IN(" & NCOMCON & ") and CoMMissiondetail.CoMMissionper in( " & sql & ")" & prodlevel1con
                ' Transfer-out counterpart of the account-group fallback.
                Sql3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND transferout.pcode NOT IN(" & NCOMCON & ") and CoMMissiondetail.CoMMissionper in( " & sql & ")"

                ' UNION, not UNION ALL, merges rows that are identical in all eight columns before
                ' the outer SUM sees them. The sale-side and transfer-out-side group unions are
                ' built in the same branch, so they are either both filled or both unassigned.
                commissionsqlTOTALPARA = commissionsqlPG & " UNION " & commissionsqlP & " UNION " & commissionsqlPG2 & " UNION " & commissionsqlPG4 & " UNION " & commissionsqlPG6 & " UNION " & Sql2
                commissionsqlTOTALPARAP = commissionsqlD & " UNION " & commissionsqlPG1 & " UNION " & commissionsqlPG3 & " UNION " & commissionsqlPG5 & " UNION " & commissionsqlPG7 & " UNION " & Sql3
            End If

            ' This is the salesman rule keyed by invoice party: CoMMission.Salesman must be the
            ' salesperson's party code, and P_Type filters salesperson names. The salesman queries
            ' are built whatever P_group holds, so commissionsqlTOTAL and commissionsqlTOTALP are
            ' always available to the outer query.
            commissionsqlPG = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "')" & "AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            commissionsqlD = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            ' This is the salesman rule keyed by product. The rule tables come first in the join,
            ' but the conditions match the group version, with CoMMission.Salesman in place of
            ' acGroup.
            commissionsqlP = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con
            commissionsqlPG1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND transferout.pcode NOT IN(" & NCOMCON & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            ' This is the company-keyed salesman rule, matching the detail-line salesperson to
            ' CoMMission.Salesman and the product's company to CoMMissiondetail.Company.
            commissionsqlPG2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            commissionsqlPG3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            ' Group-keyed salesman rule, joining CoMMissiondetail.Gno to product.groupname and
            ' dropping companies, products, parties and level products that have rules of their
            ' own.
            commissionsqlPG4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            commissionsqlPG5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman))" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") " & " AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            ' This is the level-keyed salesman rule. LevelProducts is joined last, on the rule's
            ' level number and the line's product.
            commissionsqlPG6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & transj & "Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            commissionsqlPG7 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & transq & "Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            ' This is the salesman fallback. It joins every rule of the salesperson without a key
            ' or a percentage filter and relies only on the five exclusion lists. A line that
            ' passes them therefore yields one row for each such rule whose period overlaps the
            ' range, each row carrying that rule's percentage.
            Sql2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) " & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con
            Sql3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) " & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ")" & " AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            ' Sale-side union of the six salesman queries. The next statement builds the matching
            ' transfer-out union from the transfer-out variants.
            commissionsqlTOTAL = commissionsqlPG & " UNION " & commissionsqlP & " UNION " & commissionsqlPG2 & " UNION " & commissionsqlPG4 & " UNION " & commissionsqlPG6 & " UNION " & Sql2

            commissionsqlTOTALP = commissionsqlD & " UNION " & commissionsqlPG1 & " UNION " & commissionsqlPG3 & " UNION " & commissionsqlPG5 & " UNION " & commissionsqlPG7 & " UNION " & Sql3
        Else


            ' These are the same account-group queries as in the M_PARA = 2 branch, again taking
            ' the salesperson from the detail line.
            If P_group <> "" Then

                commissionsqlPG = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & transj & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

                commissionsqlD = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & transq & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

                commissionsqlP = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & transj & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con
                commissionsqlPG1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

                commissionsqlPG2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & transj & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & transj & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ")" & " AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

                commissionsqlPG6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con
                commissionsqlPG7 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & transq & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con
                sql = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0) " & _
" And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and " & _
" (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                Sql2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & transj & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND sale.pcode NOT IN(" & NCOMCON & ")and CoMMissiondetail.CoMMissionper in( " & sql & ")" & prodlevel1con
                Sql3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & transq & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND transferout.pcode NOT IN(" & NCOMCON & ") and CoMMissiondetail.CoMMissionper in( " & sql & ")"

                commissionsqlTOTALPARA = commissionsqlPG & " UNION " & commissionsqlP & " UNION " & commissionsqlPG2 & " UNION " & commissionsqlPG4 & " UNION " & commissionsqlPG6 & " UNION " & Sql2

                commissionsqlTOTALPARAP = commissionsqlD & " UNION " & commissionsqlPG1 & " UNION " & commissionsqlPG3 & " UNION " & commissionsqlPG5 & " UNION " & commissionsqlPG7 & " UNION " & Sql3
            End If
            ' From here on the salesman queries match the salesperson on the invoice header
            ' (sale.SalesPersonNo or transferout.SalesPersonNo). All lines of one invoice
            ' therefore count for the same salesperson.
            commissionsqlPG = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & transj & "  Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            commissionsqlD = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            commissionsqlP = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con
            commissionsqlPG1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND transferout.pcode NOT IN(" & NCOMCON & ")AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") " & prodlevel1con

            commissionsqlPG2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            commissionsqlPG3 = "SELECT " & FLDSTR & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & transq & " Where party_1.pname In (" & P_Type & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  AND TRANSFEROUT.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            ' Group-keyed salesman rule using the header salesperson. Like every group-keyed
            ' query, it tests no group-number exclusion.
            commissionsqlPG4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman))" & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND sale.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            commissionsqlPG5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman))" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") " & " AND transferout.pcode NOT IN(" & NCOMCON & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ")" & prodlevel1con

            commissionsqlPG6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & transj & "Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            commissionsqlPG7 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & transq & "Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN('" & alertgno & "') AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            ' This is the header-salesperson fallback. As in the other branch, it has no
            ' percentage filter, and alertgno is spliced in as a subquery.
            Sql2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) " & transj & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ") AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND sale.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con
            Sql3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman)" & transq & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & commissionsql & ") AND PRODUCT.PNO1 NOT IN(" & Pnonconsider & ") AND PRODUCT.GROUPNAME NOT IN(" & alertgno & ")" & " AND PRODUCT.PNO1 NOT IN(" & NCOMCON2 & ") AND transferout.pcode NOT IN(" & NCOMCON & ")" & prodlevel1con

            ' Sale-side and transfer-out unions for the header-salesperson branch. They have the
            ' same shape as in the M_PARA = 2 branch, so the selection below works the same for
            ' both.
            commissionsqlTOTAL = commissionsqlPG & " UNION " & commissionsqlP & " UNION " & commissionsqlPG2 & " UNION " & commissionsqlPG4 & " UNION " & commissionsqlPG6 & " UNION " & Sql2

            commissionsqlTOTALP = commissionsqlD & " UNION " & commissionsqlPG1 & " UNION " & commissionsqlPG3 & " UNION " & commissionsqlPG5 & " UNION " & commissionsqlPG7 & " UNION " & Sql3
        End If

        ' P_RTYPE picks the source: 1 for sale lines, 2 for transfer-out lines, 3 for both. The
        ' outer query groups by party, company, salesperson, product and percentage, summing
        ' quantity and quantity × rate − discount. For example, a line of 10 at rate 50 with
        ' discount 20 adds 480 to amt. ORDER BY party first keeps each party's rows together,
        ' which the grid loop depends on.
        If P_RTYPE = 1 Then
            If commissionsqlTOTALPARA = "" Then
                NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTAL & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
            Else
                ' The group union is joined with a further UNION, which again merges rows
                ' identical in all eight columns. A line matched by a salesman rule and by a group
                ' rule with the same percentage is therefore counted once.
                NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTAL & " union " & commissionsqlTOTALPARA & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
            End If
        Else
            If P_RTYPE = 2 Then
                If commissionsqlTOTALPARAP = "" Then
                    NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTALP & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTALP & " union " & commissionsqlTOTALPARAP & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            Else
                ' With both sources, only the transfer-out group union is tested, because the two
                ' group unions are filled or left empty together. Any P_RTYPE other than 1, 2 or 3
                ' leaves NCOMMISSIONSQLQFINAL unset, and the Open below then fails without a
                ' message.
                If P_RTYPE = 3 Then
                    If commissionsqlTOTALPARAP <> "" Then
                        NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTAL & " union " & commissionsqlTOTALPARA & " union " & commissionsqlTOTALP & " union " & commissionsqlTOTALPARAP & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                    Else
                        NCOMMISSIONSQLQFINAL = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & commissionsqlTOTAL & "  union " & commissionsqlTOTALP & " ) group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                    End If
                End If
            End If
        End If
        ' A static cursor gives a usable RecordCount for the check below and lets the loop walk
        ' the records with MoveNext.
        rssales.Open(NCOMMISSIONSQLQFINAL, cmd, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Dim ReportSqlMainTitle As String
        ReportSqlMainTitle = "COMMISSION REPORT PARTY WISE FROM " & cdt1 & " TO " & cdt2


        ' MoveFirst runs only when there are records. An empty result goes straight to the totals,
        ' giving a grid whose only data is the G TOTAL row of zeros.
        If rssales.RecordCount > 0 Then
            rssales.MoveFirst()
        End If

        Dim I As Integer
        I = 0

        Dim NRPTPNAME, NRPPNAME As String
        Dim QTY, AMT As Double
        Dim TCOMMAMT As Double
        Dim NCOPARARTY As Double
        Dim TTDSAMT, TTDSAMT1 As Double
        Dim CNT As Integer
        Dim TTQTY, TTAMT, TTCOMMAMT, TTTDS As Double

        ' State = 1 is adStateOpen. When the Open failed, the loop does not run at all.
        Do While rssales.State = 1 AndAlso Not rssales.EOF
            NRPTPNAME = rssales.Fields("PNAME").Value
            ' A change of party name closes the previous block and opens a new one. This relies on
            ' the outer ORDER BY putting each party's rows next to each other; unsorted input
            ' would give the same party several blocks.
            If NRPTPNAME <> NRPPNAME Then
                ' A subtotal row is written only when the closing party had more than one detail
                ' row, since a single row already shows its own figures. On the first record CNT
                ' is 0, so nothing is written.
                If CNT > 1 Then
                    I = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = I + 1
                    myform.MSHFlexGrid1.TextMatrix(I, 0) = "TOTAL "
                    myform.MSHFlexGrid1.TextMatrix(I, 2) = Format(QTY, "######0.00")
                    myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(AMT, "######0.00")
                    myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(TCOMMAMT, "######0.00")
                    If P_Tds <> 0 Then
                        myform.MSHFlexGrid1.TextMatrix(I, 6) = Format(TTDSAMT, "########0.00")
                        myform.MSHFlexGrid1.TextMatrix(I, 7) = Format(TCOMMAMT - TTDSAMT, "########0.00")
                    End If
                End If
                ' The closing party's totals are added to the grand totals and then reset. On the
                ' first record they are still zero, so this adds nothing.
                TTQTY = TTQTY + QTY
                TTAMT = TTAMT + AMT
                TTCOMMAMT = TTCOMMAMT + TCOMMAMT
                TTTDS = TTTDS + TTDSAMT
                CNT = 0
                QTY = 0
                AMT = 0
                TCOMMAMT = 0
                TTDSAMT = 0
                ' The new party header is one appended row with the party name in column 0,
                ' coloured yellow. CellBackColor acts on the current cell, which is why Row and
                ' Col are set first.
                I = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = I + 1
                myform.MSHFlexGrid1.Row = I
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(I, 0) = rssales.Fields("PNAME").Value
            End If
            NRPPNAME = rssales.Fields("PNAME").Value
            ' Each record becomes one detail row appended after the last row. The salesperson
            ' column is grouped on but never shown, so one product can fill two rows under a
            ' party. Example for party A with products x and y, then B with z: row 2 A header, 3
            ' x, 4 y, 5 A TOTAL, 6 B header, 7 z, 8 G TOTAL, 9 blank.
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = I + 1
            myform.MSHFlexGrid1.TextMatrix(I, 0) = rssales.Fields("PRODUCT").Value
            myform.MSHFlexGrid1.TextMatrix(I, 1) = rssales.Fields("COMPANY").Value

            myform.MSHFlexGrid1.TextMatrix(I, 2) = Format(rssales.Fields("QTY").Value, "#######0.00")
            ' QTY and AMT arrive already summed by the outer query, so each detail row is an
            ' aggregate of all matching lines, and these statements add it to the party totals.
            QTY = QTY + rssales.Fields("QTY").Value
            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(rssales.Fields("AMT").Value, "########0.00")
            AMT = AMT + rssales.Fields("amt").Value
            ' comper is the rule percentage as a plain number, so 2.5 means 2.5%.
            myform.MSHFlexGrid1.TextMatrix(I, 4) = Format(rssales.Fields("comper").Value, "########0.00")
            NCOPARARTY = 0
            ' The commission is rounded to two decimals by formatting it and assigning the text
            ' back to the Double. The rounded value is shown and added to TCOMMAMT. For example,
            ' amt 333.33 at 1.5% gives 4.99995, stored as 5.00, so the commission subtotal matches
            ' the sum of the displayed line values.
            NCOPARARTY = Format((rssales.Fields("AMT").Value * rssales.Fields("comper").Value) / 100, "#######0.00")
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(NCOPARARTY, "########0.00")
            TCOMMAMT = TCOMMAMT + NCOPARARTY

            ' TDS per line is NCOPARARTY × P_Tds / 100 and is added to TTDSAMT unrounded. A
            ' commission of 5.00 at 10% gives 0.50 TDS and 4.50 net. Only the displayed text is
            ' rounded, so the party's TDS subtotal can differ in the last digit from the sum of
            ' the shown line values.
            If P_Tds <> 0 Then
                TTDSAMT1 = 0
                TTDSAMT1 = (NCOPARARTY * P_Tds) / 100
                myform.MSHFlexGrid1.TextMatrix(I, 6) = Format(TTDSAMT1, "########0.00")
                TTDSAMT = TTDSAMT + TTDSAMT1
                myform.MSHFlexGrid1.TextMatrix(I, 7) = Format(NCOPARARTY - TTDSAMT1, "########0.00")
            End If


            ' CNT feeds the more-than-one-row subtotal test. MoveNext advances, and EOF after the
            ' last record ends the loop.
            CNT = CNT + 1
            rssales.MoveNext()
        Loop
        ' The loop only closes a block when the next party starts, so the last party's subtotal is
        ' written here under the same more-than-one-row rule.
        If CNT > 1 Then
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = I + 1
            myform.MSHFlexGrid1.TextMatrix(I, 0) = "TOTAL "
            myform.MSHFlexGrid1.TextMatrix(I, 2) = Format(QTY, "######0.00")
            myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(AMT, "######0.00")
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(TCOMMAMT, "######0.00")
            If P_Tds <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(I, 6) = Format(TTDSAMT, "########0.00")
                myform.MSHFlexGrid1.TextMatrix(I, 7) = Format(TCOMMAMT - TTDSAMT, "########0.00")
            End If
        End If
        ' Adds the last party into the grand totals. This also holds when no record was read,
        ' since every party total is then zero.
        TTQTY = TTQTY + QTY
        TTAMT = TTAMT + AMT
        TTCOMMAMT = TTCOMMAMT + TCOMMAMT
        TTTDS = TTTDS + TTDSAMT
        CNT = 0
        QTY = 0
        AMT = 0
        TCOMMAMT = 0
        TTDSAMT = 0
        ' The grand-total row sets the label, quantity, amount and commission cells one at a time,
        ' selecting each cell before colouring it because CellBackColor affects only the current
        ' cell. Column 4 stays empty, since percentages are not summed.
        I = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(I, 0) = "G TOTAL "
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(I, 2) = Format(TTQTY, "######0.00")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(I, 3) = Format(TTAMT, "######0.00")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(TTCOMMAMT, "######0.00")
        ' Net grand commission is the summed commission less the summed TDS, for example 120.00 −
        ' 12.00 = 108.00 at 10%.
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 6) = Format(TTTDS, "########0.00")
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(I, 7) = Format(TTCOMMAMT - TTTDS, "########0.00")
        End If
        ' LetterFormat 0 shows the form. Any other value still fills the grid but keeps the form
        ' hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        ' The caption and window title are built from P_RT, with both report dates written in
        ' day/month/year form.
        myform.Label3.Text = "PRODUCT WISE " & P_RT & " FROM " & Format(cdt1, "dd/MM/yyyy") & " TO " & Format(cdt2, "dd/MM/yyyy")
        myform.Text = "PRODUCT WISE " & P_RT
        ' One blank row is appended after the grand total. Row 0 is then made the only fixed row,
        ' so it stays as the heading when scrolling, and the current cell moves to row 1, column
        ' 1, the blank row above the data.
        I = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1
        ' Closes the connection opened at the start, and only when it is still open.
        If cmd.State = ADODB.ObjectStateEnum.adStateOpen Then cmd.Close()
    End Function

End Class
