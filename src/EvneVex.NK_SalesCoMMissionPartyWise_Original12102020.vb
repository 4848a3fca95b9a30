' Builds a party-wise commission report inside a form supplied by the caller. It opens an ADO
' connection and assembles Jet SQL from six kinds of commission rule matches: party, product,
' company, product group, product level and default. Each kind is built for sales and for
' transfer-outs, keyed by salesman name and optionally by account group. The chosen unions are
' summed per party, company, salesman, product and percentage, then read in party order. The grid
' is filled with detail lines, party subtotals and a grand total, with commission and optional TDS
' worked out in code. Running totals live in local variables, and the grid must be cleared and
' laid out before rows are appended, because every row is added at the current row count.
Partial Public Class EvneVex

    ''' <summary>
    ''' Results land in myform's MSHFlexGrid1 and Label3, and nothing is assigned to the return
    ''' value. myform is late bound, so any object exposing those members plus Text, Show and Hide
    ''' will work. p_Dt1 and p_Dt2 are pasted between Jet # date delimiters, while cdt1 and cdt2
    ''' only feed the displayed titles. P_Type, P_group and PROD_LEVEL are inserted verbatim inside
    ''' IN(...) lists, so callers must pass ready-formed list text, for example quoted names for
    ''' P_Type.
    ''' </summary>
    Public Function NK_SalesCoMMissionPartyWise_Original12102020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_RT As String, ByVal P_Type As Object, ByVal P_TParty As Object, ByVal P_Tds As Object, ByVal P_Qtype As Object, ByVal PROD_LEVEL As Object, ByVal M_PARA As Integer, ByVal P_group As String, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional LetterFormat As Integer = 0)
        ' With Resume Next in force, a failing statement is skipped and the next one runs, so
        ' connection, query or grid errors never reach the caller; the form may simply show fewer
        ' rows or zero totals.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        ' The same connection serves the single report query and stays open until the end of the
        ' method, where it is closed after logging.
        cn.Open(constring)
        Dim s As String
        ' PROD_LEVEL, when non-empty, becomes an extra filter limiting every query to the listed
        ' product numbers; s is appended as the last clause of each SELECT, so it must start with
        ' AND, which it does.
        If PROD_LEVEL <> "" Then
            s = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            s = ""
        End If

        Dim str As String, strgplg As String, Str1 As String, Str2 As String, Str3 As String
        Dim strparty As String, Str1party As String
        Dim StrQui As String, Str1Qui As String, bqty As String, mystr1 As String
        Dim StrQuiProd As String, Str1QuiProd As String, StrQuiComp As String, Str1QuiComp As String
        Dim StrQuiGrp As String, Str1QuiGrp As String, StrQuiLevel As String, Str1QuiLevel As String
        Dim StrDefPer As String, StrQuiDef As String, Str1QuiDef As String
        Dim qtypeO As String, qtypeI As String, strQtyO As String, strQtyI As String
        Dim title As String, TPname As String, fpname As String
        ' These four hold the running figures for the party currently being written; they are
        ' reset whenever the party name changes.
        Dim fqty As Double, famt As Double, totamt As Double, ftds As Double
        ' Grand totals are built by adding each party's running figures at the moment that party
        ' is closed, not row by row.
        Dim TOTAL_FQTY As Double, TOTAL_FAMT As Double, TOTAL_TOTAMT As Double, TOTAL_TTDS As Double
        ' K counts detail rows written for the current party; it decides whether a subtotal row is
        ' worth printing.
        Dim CNT1 As Integer, r As Integer, K As Integer, i2 As Integer
        Dim a3 As Double, a2 As Double
        Dim rs11 As ADODB.Recordset

        With myform
            ' Clearing then setting Rows to 2 leaves the header row plus one empty row, and every
            ' later row is appended at index Rows, so data starts at row 2 with row 1 left blank.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' Two extra columns, TDS and net commission, exist only when a TDS percentage is
            ' given; every later write to columns 6 and 7 is guarded by the same test.
            If P_Tds <> 0 Then
                .MSHFlexGrid1.set_Cols(8)
            Else
                .MSHFlexGrid1.set_Cols(6)
            End If
            ' Only these three P_RT values label the first column; any other value leaves that
            ' header blank after the Clear above.
            If (P_RT = "REFBY COMMISSION") Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "REFBY / PRODUCT NAME")
            End If
            If (P_RT = "SALESMAN COMMISSION") Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / PRODUCT NAME")
            End If
            If (P_RT = "PARTY COMMISSION") Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / PRODUCT NAME")
            End If
            ' Widths are in twips. Alignment 1 is left-centre for text columns and 7 is
            ' right-centre for the numeric columns that follow.
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "QTY")
            .MSHFlexGrid1.set_ColWidth(2, 1000)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "COMM %")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "COMM AMT")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            If P_Tds <> 0 Then
                ' The TDS header shows the rate given, for example a P_Tds of 10 reads "TDS(10%)".
                .MSHFlexGrid1.set_TextMatrix(0, 6, "TDS(" & Val(P_Tds) & "%)")
                .MSHFlexGrid1.set_ColWidth(6, 1000)
                .MSHFlexGrid1.set_ColAlignment(6, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 7, "NET COMM")
                .MSHFlexGrid1.set_ColWidth(7, 1500)
                .MSHFlexGrid1.set_ColAlignment(7, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            End If

            ' These subqueries read the whole COMMISSIONDETAIL table with no date or group filter.
            ' They list which companies, products, parties, groups and level products are covered
            ' by some rule anywhere, so a line matched by one rule kind can be kept out of the
            ' other kinds.
            str = "SELECT COMPANY FROM COMMISSIONDETAIL "
            ' Group numbers of group-based rules only; detail rows without a group are left out of
            ' this list.
            strgplg = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
            Str1 = "SELECT PNO1 FROM COMMISSIONDETAIL "
            Str2 = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
            ' Expands each level referenced by a rule into its member products, so level rules
            ' exclude individual products rather than level numbers.
            Str3 = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"

            ' A second copy of PARTY, aliased P_NAME, is joined on the document's own party code;
            ' its PNAME is the customer name the report groups and subtotals by.
            strparty = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
            ' Same customer-name join for transfer-out documents, which keep their party code on
            ' TRANSFEROUT.
            Str1party = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "

            ' Both branches build the same rule kinds. With M_PARA equal to 2, the salesman-name
            ' queries take the salesman from each detail line. Otherwise they take it from the
            ' document header, so a line's salesman field is ignored in that mode.
            If M_PARA = 2 Then
                ' Account-group queries are built only when groups are given; otherwise qtypeO and
                ' qtypeI stay empty and the report uses the salesman-name queries alone.
                If P_group <> "" Then
                    ' Party rule by group: the salesman's account type must equal the rule's
                    ' acGroup and the rule's Partycode must equal the customer. Lines whose
                    ' company, product, group or level has its own rule anywhere are excluded here
                    ' so those rule kinds take them instead.
                    StrQui = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & strparty & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    ' Transfer-out twin of the party rule above, with the same joins and
                    ' exclusions applied to TRANSFEROUT and its detail table.
                    Str1Qui = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ")  AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    ' Product rule by group: the rule's Pno1 equals the sold product. This kind
                    ' excludes customers with a party rule, companies with a company rule, grouped
                    ' products and level products, but not products that have their own product
                    ' rule.
                    StrQuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    Str1QuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    ' Company rule by group: matches the product's company to the rule's Company
                    ' and excludes parties, products, groups and level products that have more
                    ' specific rules.
                    StrQuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    Str1QuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ")  AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    ' Group rule by group: matches the rule's Gno to the product's group name and
                    ' excludes company, product, party and level matches.
                    StrQuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    Str1QuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    ' Level rule by group: LevelProducts links the rule's ProdLevel4 level to each
                    ' product it contains. Only company, product, group and party exclusions
                    ' apply, since the level itself is what is being matched.
                    StrQuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND sale.pcode NOT IN(" & Str2 & ")" & s
                    Str1QuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND transferout.pcode NOT IN(" & Str2 & ")" & s
                    ' Picks the percentages of group-wide default rules, meaning rules with a
                    ' group set, no salesman, and every detail key zero or empty. The default
                    ' query below keeps only rows carrying one of these percentages.
                    StrDefPer = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                    ' Default rule by group: joins on account type alone, so it pairs every line
                    ' with every rule of that group. It then drops anything covered by the five
                    ' specific kinds and keeps only default percentages, so specific-rule rows
                    ' from the same group do not leak in.
                    StrQuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND sale.pcode NOT IN(" & Str2 & ") and CoMMissiondetail.CoMMissionper in( " & StrDefPer & ")" & s
                    Str1QuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND transferout.pcode NOT IN(" & Str2 & ") and CoMMissiondetail.CoMMissionper in( " & StrDefPer & ")"
                    ' UNION, unlike UNION ALL, drops identical rows. Two lines that agree on
                    ' customer, company, salesman, product, quantity, rate, discount and
                    ' percentage are counted once when summed.
                    qtypeO = StrQui & " UNION " & StrQuiProd & " UNION " & StrQuiComp & " UNION " & StrQuiGrp & " UNION " & StrQuiLevel & " UNION " & StrQuiDef
                    qtypeI = Str1Qui & " UNION " & Str1QuiProd & " UNION " & Str1QuiComp & " UNION " & Str1QuiGrp & " UNION " & Str1QuiLevel & " UNION " & Str1QuiDef
                End If
                ' Salesman-name queries, built in every case: the salesman on the line must be
                ' named in P_Type and must be the Salesman of the rule sheet, with the party rule
                ' again matching the customer's Partycode.
                StrQui = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "')" & "AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                Str1Qui = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                ' Product rule per salesman: the rule's Pno1 must equal the sold product, with the
                ' same exclusions as the group version.
                StrQuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                Str1QuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND transferout.pcode NOT IN(" & Str2 & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                ' Company rule per salesman, joining the line's salesman number straight to
                ' CoMMission.Salesman.
                StrQuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                Str1QuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                ' Group rule per salesman, matching the rule's Gno to the product group.
                StrQuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                Str1QuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") " & " AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                ' Level rule per salesman, going through LevelProducts from the rule's ProdLevel4
                ' to the product.
                StrQuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & strparty & "Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND sale.pcode NOT IN(" & Str2 & ")" & s
                Str1QuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & Str1party & "Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND transferout.pcode NOT IN(" & Str2 & ")" & s
                ' Default per salesman: any rule sheet of that salesman applies to products not
                ' covered by the five specific kinds. Unlike the group default, no restriction on
                ' the percentage is added, so every detail row of the matching rule sheets can
                ' pair with the line.
                StrQuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) " & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND sale.pcode NOT IN(" & Str2 & ")" & "" & s
                Str1QuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) " & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ")" & " AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND transferout.pcode NOT IN(" & Str2 & ")" & s
                ' In every rule query, a rule counts when its validity period overlaps the report
                ' range (Fromdate <= end and Todate >= start), not when it covers the invoice
                ' date. A rule valid 1–31 January is applied to invoices of 10 February when the
                ' report spans 15 January to 15 February.
                strQtyO = StrQui & " UNION " & StrQuiProd & " UNION " & StrQuiComp & " UNION " & StrQuiGrp & " UNION " & StrQuiLevel & " UNION " & StrQuiDef
                strQtyI = Str1Qui & " UNION " & Str1QuiProd & " UNION " & Str1QuiComp & " UNION " & Str1QuiGrp & " UNION " & Str1QuiLevel & " UNION " & Str1QuiDef
            Else
                ' Same account-group queries as the M_PARA 2 branch; the group route always uses
                ' the detail-line salesman whatever M_PARA is.
                If P_group <> "" Then
                    ' Party rule by group for sales, identical in joins and exclusions to its
                    ' counterpart above.
                    StrQui = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & strparty & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    Str1Qui = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & Str1party & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    StrQuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & strparty & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    Str1QuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                    StrQuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & strparty & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    Str1QuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ")  AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    StrQuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & strparty & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    Str1QuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                    StrQuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND sale.pcode NOT IN(" & Str2 & ")" & s
                    Str1QuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & Str1party & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND transferout.pcode NOT IN(" & Str2 & ")" & s
                    ' Default percentages for group rules, built exactly as in the other branch.
                    StrDefPer = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                    ' Group default for sales, restricted to the default percentages chosen above.
                    StrQuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & strparty & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND sale.pcode NOT IN(" & Str2 & ")and CoMMissiondetail.CoMMissionper in( " & StrDefPer & ")" & s
                    Str1QuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & Str1party & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND transferout.pcode NOT IN(" & Str2 & ") and CoMMissiondetail.CoMMissionper in( " & StrDefPer & ")"
                    ' Outward (sales) group union, used only when P_group was given.
                    qtypeO = StrQui & " UNION " & StrQuiProd & " UNION " & StrQuiComp & " UNION " & StrQuiGrp & " UNION " & StrQuiLevel & " UNION " & StrQuiDef
                    qtypeI = Str1Qui & " UNION " & Str1QuiProd & " UNION " & Str1QuiComp & " UNION " & Str1QuiGrp & " UNION " & Str1QuiLevel & " UNION " & Str1QuiDef
                End If
                ' From here the salesman comes from the sale or transfer-out header (SalesPersonNo
                ' on SALE or TRANSFEROUT), so every line of a document is credited to the header's
                ' salesman.
                StrQui = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & strparty & "  Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                Str1Qui = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                ' Product rule per header salesman.
                StrQuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                Str1QuiProd = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND transferout.pcode NOT IN(" & Str2 & ")AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ") " & s
                ' Company rule per header salesman, joining the header's SalesPersonNo to the rule
                ' sheet's Salesman.
                StrQuiComp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                ' Transfer-out company rule per header salesman; the column list matches the other
                ' members so the UNION lines up by position.
                Str1QuiComp = "SELECT " & bqty & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  AND TRANSFEROUT.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                ' Group rule per header salesman.
                StrQuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman))" & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND sale.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                Str1QuiGrp = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman))" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") " & " AND transferout.pcode NOT IN(" & Str2 & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ")" & s
                ' Level rule per header salesman through LevelProducts.
                StrQuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & strparty & "Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND sale.pcode NOT IN(" & Str2 & ")" & s
                Str1QuiLevel = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & Str1party & "Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN('" & strgplg & "') AND transferout.pcode NOT IN(" & Str2 & ")" & s
                ' Default per header salesman, excluding everything the five specific kinds cover.
                StrQuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) " & strparty & " Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ") AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND sale.pcode NOT IN(" & Str2 & ")" & s
                Str1QuiDef = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman)" & Str1party & " Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & str & ") AND PRODUCT.PNO1 NOT IN(" & Str1 & ") AND PRODUCT.GROUPNAME NOT IN(" & strgplg & ")" & " AND PRODUCT.PNO1 NOT IN(" & Str3 & ") AND transferout.pcode NOT IN(" & Str2 & ")" & s
                ' strQtyO gathers sales rows and strQtyI gathers transfer-out rows; P_RTYPE below
                ' decides which of them feed the report.
                strQtyO = StrQui & " UNION " & StrQuiProd & " UNION " & StrQuiComp & " UNION " & StrQuiGrp & " UNION " & StrQuiLevel & " UNION " & StrQuiDef
                strQtyI = Str1Qui & " UNION " & Str1QuiProd & " UNION " & Str1QuiComp & " UNION " & Str1QuiGrp & " UNION " & Str1QuiLevel & " UNION " & Str1QuiDef
            End If

            ' P_RTYPE 1 reports sales only, 2 transfer-outs only and 3 both. Any other value
            ' builds no query text.
            If P_RTYPE = 1 Then
                If qtypeO = "" Then
                    ' Sums per customer, company, salesman, product and percentage, with amount as
                    ' quantity times rate minus discount. For example, lines of 10 at 25 with 5
                    ' discount and 4 at 25 with no discount give qty 14 and amt 245 + 100 = 345.
                    ' Rows are ordered by customer first, which the loop below relies on to detect
                    ' a change of party.
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyO & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    ' With groups given, the group rows are unioned in before the same
                    ' aggregation, again dropping exact duplicates across the two sets.
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyO & " union " & qtypeO & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            ElseIf P_RTYPE = 2 Then
                If qtypeI = "" Then
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyI & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    ' Transfer-out variant, choosing the group union for transfer-outs when it
                    ' exists.
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyI & " union " & qtypeI & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            ElseIf P_RTYPE = 3 Then
                If qtypeI = "" Then
                    ' Both directions together; the test is on the transfer-out group string,
                    ' which is filled whenever the sales one is, since both come from the same
                    ' P_group block.
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyO & "  union " & strQtyI & " ) group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    mystr1 = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & strQtyO & " union " & qtypeO & " union " & strQtyI & " union " & qtypeI & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            End If

            rs11 = Nothing
            rs11 = New ADODB.Recordset
            ' A static cursor is opened so RecordCount returns a real count for the test below.
            rs11.Open(mystr1, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Title for the progress window, with dates shown as dd/MM/yy, for example "From :
            ' 01/04/20 TO 30/04/20".
            title = "Commission Report Party Wise From : " & Format(cdt1, "dd/MM/yy") & " TO " & Format(cdt2, "dd/MM/yy")
            ' The progress window appears only for on-screen output; with LetterFormat set, CNT1
            ' stays 0 and that 0 is what is passed to pmsCloseProcess at the end.
            If LetterFormat = 0 Then
                CNT1 = pmsSetProcess("Please Wait !!! Preparing Report.....", title)
            End If

            ' Moving to the first record only when rows exist; on an empty result the loop below
            ' is skipped and only the grand total of zeros is written.
            If rs11.RecordCount > 0 Then
                rs11.MoveFirst()
            End If

            i2 = 0
            ' A single pass over the ordered rows writes a yellow party header, the party's
            ' product lines and, when warranted, a bold subtotal before the next party starts.
            Do While Not rs11.EOF
                TPname = rs11("PNAME").Value
                ' fpname is empty before the first row, so the first customer always opens a new
                ' header, and at that moment all running totals are still zero.
                If TPname <> fpname Then
                    ' A subtotal is printed only when the closing party had two or more lines; a
                    ' party with one line shows no TOTAL row, since its line already equals the
                    ' total.
                    If (K > 1) Then
                        ' Each grid write first appends a row at index Rows and then addresses it
                        ' as r, so rows are never overwritten.
                        r = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = r + 1
                        .MSHFlexGrid1.row = r
                        ' Row and col must be set before cellfontbold, because the bold style
                        ' applies to the currently selected cell only.
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL : ")
                        .MSHFlexGrid1.row = r
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.cellfontbold = True
                        ' Totals are shown with two decimals, for example 14 becomes "14.00".
                        .MSHFlexGrid1.set_TextMatrix(r, 2, Format(fqty, "######0.00"))
                        .MSHFlexGrid1.row = r
                        .MSHFlexGrid1.col = 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(r, 3, Format(famt, "######0.00"))
                        .MSHFlexGrid1.row = r
                        .MSHFlexGrid1.col = 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(r, 5, Format(totamt, "######0.00"))
                        If P_Tds <> 0 Then
                            .MSHFlexGrid1.row = r
                            .MSHFlexGrid1.col = 6
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(r, 6, Format(ftds, "########0.00"))
                            .MSHFlexGrid1.row = r
                            .MSHFlexGrid1.col = 7
                            .MSHFlexGrid1.cellfontbold = True
                            ' Net commission for the party is its commission total minus its TDS
                            ' total, for example 8.63 − 0.863 shown as "7.77".
                            .MSHFlexGrid1.set_TextMatrix(r, 7, Format(totamt - ftds, "########0.00"))
                        End If
                    End If
                    ' The closing party's figures are rolled into the grand totals before being
                    ' reset; on the first row these are zeros, so nothing is double counted.
                    TOTAL_FQTY = TOTAL_FQTY + fqty
                    TOTAL_FAMT = TOTAL_FAMT + famt
                    TOTAL_TOTAMT = TOTAL_TOTAMT + totamt
                    TOTAL_TTDS = TOTAL_TTDS + ftds
                    K = 0
                    fqty = 0
                    famt = 0
                    totamt = 0
                    ftds = 0
                    ' The yellow header row carries only the customer name in column 0; the
                    ' product lines for that customer follow beneath it.
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                    .MSHFlexGrid1.Row = r
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(r, 0, rs11("PNAME").Value)
                End If
                ' Remembered after every row, so the break test compares each row with the one
                ' just written.
                fpname = rs11("PNAME").Value
                r = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = r + 1
                ' Column 0 under a party header shows the product, not the customer, matching the
                ' "/ PRODUCT NAME" header.
                .MSHFlexGrid1.set_TextMatrix(r, 0, rs11("PRODUCT").Value)
                .MSHFlexGrid1.set_TextMatrix(r, 1, rs11("COMPANY").Value)
                .MSHFlexGrid1.set_TextMatrix(r, 2, Format(rs11("QTY").Value, "#######0.00"))
                ' The raw field value is added, not the formatted text, so subtotals keep full
                ' precision while cells show two decimals.
                fqty = fqty + rs11("QTY").Value
                .MSHFlexGrid1.set_TextMatrix(r, 3, Format(rs11("AMT").Value, "########0.00"))
                famt = famt + rs11("amt").Value
                .MSHFlexGrid1.set_TextMatrix(r, 4, Format(rs11("comper").Value, "########0.00"))
                a2 = 0
                ' Commission is amount times percentage over 100, rounded to two places by
                ' formatting and converting back to Double. For example, 345 at 2.5% gives 8.625,
                ' stored as 8.63, and that rounded value is what totamt accumulates.
                a2 = Format((rs11("AMT").Value * rs11("comper").Value) / 100, "#######0.00")
                .MSHFlexGrid1.set_TextMatrix(r, 5, Format(a2, "########0.00"))
                totamt = totamt + a2
                If P_Tds <> 0 Then
                    a3 = 0
                    ' TDS is taken on the rounded commission and is not rounded itself. For
                    ' example, 8.63 at 10% is 0.863, shown as "0.86" while ftds keeps 0.863.
                    a3 = a2 * P_Tds / 100
                    .MSHFlexGrid1.set_TextMatrix(r, 6, Format(a3, "########0.00"))
                    ftds = ftds + a3
                    ' Net per line is the rounded commission minus the unrounded TDS, for example
                    ' 8.63 − 0.863 shown as "7.77".
                    .MSHFlexGrid1.set_TextMatrix(r, 7, Format(a2 - a3, "########0.00"))
                End If
                ' K grows per written line so the next party break, or the final check after the
                ' loop, knows whether a subtotal is due.
                K = K + 1
                rs11.MoveNext()
            Loop

            ' The last party is never closed inside the loop, so its subtotal is written here
            ' under the same more-than-one-line rule.
            If (K > 1) Then
                r = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = r + 1
                .MSHFlexGrid1.row = r
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL : ")
                .MSHFlexGrid1.row = r
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(r, 2, Format(fqty, "######0.00"))
                .MSHFlexGrid1.row = r
                .MSHFlexGrid1.col = 3
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(r, 3, Format(famt, "######0.00"))
                .MSHFlexGrid1.row = r
                .MSHFlexGrid1.col = 5
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(r, 5, Format(totamt, "######0.00"))
                If P_Tds <> 0 Then
                    .MSHFlexGrid1.row = r
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(r, 6, Format(ftds, "########0.00"))
                    .MSHFlexGrid1.row = r
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(r, 7, Format(totamt - ftds, "########0.00"))
                End If
            End If

            ' The recordset is closed here because all rows are already in the grid; the grand
            ' total below uses only the local sums.
            If Not IsNothing(rs11) Then
                If rs11.State = 1 Then rs11.Close()
                rs11 = Nothing
            End If

            ' Appends an empty spacer row between the last party's lines and the grand total.
            r = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = r + 1
            ' Adds the last party's figures to the grand totals, which the loop only did when a
            ' new party began.
            TOTAL_FQTY = TOTAL_FQTY + fqty
            TOTAL_FAMT = TOTAL_FAMT + famt
            TOTAL_TOTAMT = TOTAL_TOTAMT + totamt
            TOTAL_TTDS = TOTAL_TTDS + ftds
            K = 0
            fqty = 0
            famt = 0
            totamt = 0
            ftds = 0
            ' The grand total row is highlighted yellow in every filled cell, not made bold like
            ' party subtotals.
            r = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = r + 1
            .MSHFlexGrid1.Row = r
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(r, 0, "GRAND TOTAL : ")
            .MSHFlexGrid1.Row = r
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(r, 2, Format(TOTAL_FQTY, "######0.00"))
            .MSHFlexGrid1.Row = r
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(r, 3, Format(TOTAL_FAMT, "######0.00"))
            .MSHFlexGrid1.Row = r
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The grand commission is the sum of the already rounded per-line commissions, so it
            ' can differ by a few paise from rounding the grand amount times an average rate.
            .MSHFlexGrid1.set_TextMatrix(r, 5, Format(TOTAL_TOTAMT, "######0.00"))
            If P_Tds <> 0 Then
                .MSHFlexGrid1.Row = r
                .MSHFlexGrid1.Col = 6
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(r, 6, Format(TOTAL_TTDS, "########0.00"))
                .MSHFlexGrid1.Row = r
                .MSHFlexGrid1.Col = 7
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                ' Grand net is grand commission minus grand TDS, both built from the per-party
                ' sums.
                .MSHFlexGrid1.set_TextMatrix(r, 7, Format(TOTAL_TOTAMT - TOTAL_TTDS, "########0.00"))
            End If

            ' LetterFormat non-zero keeps the form hidden, so the filled grid is available without
            ' being displayed.
            If LetterFormat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' Rebuilds the label font from its own name and size to make the caption bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The caption repeats the report type given in P_RT and the display dates; its first
            ' 200 characters go to the user log below.
            .Label3.Text = "Product Party Wise " & P_RT & " From : " & Format(cdt1, "dd/MM/yy") & " TO " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Commission Report Product Party Wise (Other Report)||"
            ' One more empty row is appended after the grand total, and only the header row is
            ' kept fixed when scrolling.
            r = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = r + 1
            .MSHFlexGrid1.FixedRows = 1
            ' Selects row 1, column 1, the blank row under the header, as the current cell.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
        End With
        ' Logs the form title and up to 200 characters of the caption for LoginOperator on the
        ' same database string.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress window opened earlier; when LetterFormat was set, CNT1 is still 0
        ' here.
        pmsCloseProcess(CNT1)
        ' The connection is closed only after logging, because WriteUserlog receives constring and
        ' the report no longer needs cn.
        cn.Close()
        rs11 = Nothing
        ' Forces a garbage collection so the released ADO COM objects are collected now rather
        ' than later.
        System.GC.Collect()

    End Function
End Class
