' Builds a salesman commission report for a date range and writes it into a form's MSHFlexGrid. It
' assembles Jet-style SQL from several UNIONed join queries over sale and transfer-out lines, one
' per kind of commission rule, then groups the result per company, salesman, product and
' commission percentage. The grid fill relies on rows arriving sorted by salesman: a change of
' salesman inserts a yellow heading, closes the previous group with a bold subtotal and rolls its
' figures into grand totals written at the end. A non-zero TDS percentage adds deduction and net
' columns, and the method ends by showing or hiding the form, setting its captions and writing a
' user log entry.
Partial Public Class EvneVex

    ''' <summary>
    ''' Expects myform to expose MSHFlexGrid1 and Label3, and constring to open an ADO connection.
    ''' p_Dt1 and p_Dt2 are pasted between # delimiters in the SQL, while cdt1 and cdt2 only feed
    ''' the captions. P_RTYPE picks sales (1), transfers out (2) or both (3). M_PARA selects which
    ''' salesman column the salesman block joins on. P_Type, P_group and PROD_LEVEL are comma lists
    ''' placed as-is inside IN(...), so names in P_Type must arrive already quoted, for example
    ''' 'A','B'.
    ''' </summary>
    Function SK_SalesCoMMissionPartyWise_Original12102020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_RT As String, ByVal P_Type As Object, ByVal P_TParty As Object, ByVal P_Tds As Object, ByVal P_Qtype As Object, ByVal PROD_LEVEL As String, ByVal M_PARA As Integer, ByVal P_group As String, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error from here on is skipped and execution resumes at the next statement. A
        ' failed query, grid call or field read therefore does not stop the method, and later
        ' steps run with whatever state the failed step left.
        On Error Resume Next
        Dim PL As clsPmsErrorLog = New clsPmsErrorLog
        Dim mycon As New ADODB.Connection
        ' The connection stays open for the whole method. It is closed near the end, after the
        ' user log entry has been written.
        mycon.Open(constring)
        Dim AmtStr As String
        Dim pstr As String
        Dim tstr As String
        Dim pcstr As String
        Dim costring As String = ""
        ' costring1 and costring receive the sale and transfer-out unions of the salesman block,
        ' and every final query uses them. msstr and dstr receive the same unions from the
        ' account-group block, and they are added only when that block ran. The other strings hold
        ' the individual UNION parts or the key-list subqueries.
        Dim costring1 As String
        Dim msstr, dstr, gstr, bpstr, tstr1, tstr2, tstr3, tstr4, tpstr1, tpstr2, gbpstr1, gbpstr2, tgbpstr1, tgbpstr2, bpstr1, bpstr2 As String
        Dim xstr As String
        Dim plvl As String
        Dim ptitle As String
        Dim M_comp, g_mcomp As String
        ' gqty, gcomp, mqty and mqm are the running group totals of quantity, amount, commission
        ' and TDS. m_qm1, mcomp, gmqty and gmcomp carry the same four figures across the whole
        ' report. All of them start at 0 as VB locals.
        Dim gqty, gcomp, mqty, mqm As Double
        Dim m_qm1, mcomp, gmqty, gmcomp As Double
        Dim m_rate, g_mqty As Double
        Dim xcount As Integer
        Dim ans As Integer
        ' brcnt counts the product rows written since the last salesman heading. The subtotal
        ' logic uses it to decide whether a group needs a total row.
        Dim brcnt As Integer
        Dim maxval As Integer


        ' PROD_LEVEL is a comma-separated list of product numbers inserted unchanged. For "3,7",
        ' plvl becomes " AND Product.Pno1 IN(3,7)". It is appended to the end of every UNION part,
        ' so each part is restricted on its own. An empty value adds no filter at all.
        If PROD_LEVEL <> "" Then
            plvl = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            plvl = ""
        End If

        Dim rsrec1 As New ADODB.Recordset

        ' Clearing the grid and setting Rows to 2 leaves header row 0 and an empty row 1. Every
        ' later row is added by reading Rows and growing it by one, so report data begins at row
        ' 2.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        ' A non-zero TDS percentage gives the grid two extra columns, for TDS and net commission.
        ' Every later write to columns 6 and 7 sits under the same test, so those columns are only
        ' addressed when they exist.
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.Cols = 8
        Else
            myform.MSHFlexGrid1.Cols = 6
        End If

        ' Only the first header cell depends on the report type. For any P_RT other than these
        ' three exact texts, the cell stays blank after the Clear above.
        If P_RT = "REFBY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "REFBY / PRODUCT NAME"
        End If
        If P_RT = "SALESMAN COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN / PRODUCT NAME"
        End If
        If P_RT = "PARTY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY / PRODUCT NAME"
        End If

        ' Alignment value 1 is the grid's left-centre setting and 7 its right-centre setting. Text
        ' columns 0 and 1 read from the left and the numeric columns from the right, in both the
        ' fixed header row and the data rows.
        myform.MSHFlexGrid1.ColWidth(0) = 3000
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 1) = "COMPANY"
        myform.MSHFlexGrid1.ColWidth(1) = 2200
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 2) = "QTY"
        myform.MSHFlexGrid1.ColWidth(2) = 1000
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 3) = "AMT"
        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColAlignment(3) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 4) = "COMM %"
        myform.MSHFlexGrid1.ColWidth(4) = 1000
        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 5) = "COMM AMT"
        myform.MSHFlexGrid1.ColWidth(5) = 1500
        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7

        If P_Tds <> 0 Then
            ' Val turns the TDS argument into a number for the heading text. With 10 the column
            ' heading reads TDS(10%).
            myform.MSHFlexGrid1.TextMatrix(0, 6) = "TDS(" & Val(P_Tds) & "%)"
            myform.MSHFlexGrid1.ColWidth(6) = 1000
            myform.MSHFlexGrid1.ColAlignment(6) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7

            myform.MSHFlexGrid1.TextMatrix(0, 7) = "NET COMM"
            myform.MSHFlexGrid1.ColWidth(7) = 1500
            myform.MSHFlexGrid1.ColAlignment(7) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7

        End If


        ' These five subqueries list every key that has a rule of a given kind in
        ' COMMISSIONDETAIL: companies, product groups (non-null GNO), products, parties, and
        ' products reached through a product level via LevelProducts. None of them filters by
        ' scheme, date or salesman. A key that appears in any rule row anywhere is therefore
        ' treated as covered by that kind. The UNION parts below use these lists in NOT IN filters
        ' to keep the rule kinds apart.
        tstr = "SELECT COMPANY FROM COMMISSIONDETAIL "
        gstr = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        pstr = "SELECT PNO1 FROM COMMISSIONDETAIL "
        pcstr = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
        bpstr = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"

        ' The M_PARA = 2 branch and the other branch build the same six-part queries. The
        ' account-group block is identical in both. Only the salesman block differs: here it finds
        ' the seller through the per-line SalesPersonNo of saledetail or transferoutdetail, while
        ' the other branch uses the invoice header's SalesPersonNo.
        If M_PARA = 2 Then
            ' Queries are built only for the salesman report type. For any other P_RT value,
            ' costring stays empty and costring1, msstr and dstr are left unassigned when the
            ' final query is assembled.
            If P_RT = "SALESMAN COMMISSION" Then

                ' The account-group block matches rules keyed by account group. The selling
                ' party's accounttype must equal CoMMission.acGroup, and acGroup must be in
                ' P_group. Its sale parts end up in msstr and its transfer parts in dstr.
                If P_group <> "" Then
                    ' Party rule: the detail row's Partycode must be the invoice customer,
                    ' sale.pcode. The date test keeps any scheme whose Fromdate to Todate span
                    ' overlaps the report range. For example, a scheme valid on days 1 to 90 is
                    ' kept for a report covering days 75 to 105, because 1 <= 105 and 90 >= 75.
                    ' Products covered by the company, product and level lists are filtered out of
                    ' this part.
                    tstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    ' This is the transfer-out twin of the party rule, with the same joins and
                    ' filters applied to transferout and transferoutdetail. Sale and transfer
                    ' parts are collected separately so that P_RTYPE can choose either set or
                    ' both.
                    tstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")  AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    ' Product rule: CoMMissiondetail.Pno1 must equal the line's product. Invoices
                    ' whose customer appears in the party list are excluded here. The party part
                    ' in turn excludes products in the product list, so one sale line cannot be
                    ' priced by both parts.
                    tpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    ' This is the transfer-out twin of the product rule. It keys the customer
                    ' exclusion on transferout.pcode.
                    tpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    ' Company rule: CoMMissiondetail.Company must equal the product's company.
                    ' This part has no company exclusion of its own. It drops customers in the
                    ' party list, products in the product list and products reachable through a
                    ' level.
                    gbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    ' This is the transfer-out twin of the company rule, with the same exclusions
                    ' keyed on transferout.pcode.
                    gbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")  AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    ' Group rule: CoMMissiondetail.Gno must equal the product's groupname. Unlike
                    ' its siblings this part carries no group filter. It drops companies,
                    ' products, customers and level products that have rules of their own kind.
                    tgbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    ' This is the transfer-out twin of the group rule.
                    tgbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    ' Level rule: LevelProducts links the rule's ProdLevel4 level number to every
                    ' product in that level, and the join requires the sold product to be one of
                    ' them. LevelProducts sits outermost in the join tree. Its ON clause ties both
                    ' saledetail.pno1 and product.pno1 to the level's Pno1, along with the level
                    ' number.
                    bpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND sale.pcode NOT IN(" & pcstr & ")" & plvl

                    ' This is the transfer-out twin of the level rule. The join tree is the same,
                    ' with transferoutdetail in place of saledetail.
                    bpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                    ' xstr selects the percentages of group-wide rows. These are rows with a
                    ' non-zero acGroup, no salesman, and every specific key zero or null. It is
                    ' not limited to one scheme, so it gathers such percentages across all
                    ' schemes.
                    xstr = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                    ' General group rule: the join uses only the account group, so every detail
                    ' row of a matching scheme joins each sale line. The NOT IN filters against
                    ' all five key lists and the percentage test against xstr narrow this to the
                    ' fallback case. Consider a scheme with a group-wide row at 2% and a product
                    ' row at 5%. A product in the product list is dropped here, and any other
                    ' product passes only with the 2% row, unless some group-wide row in any
                    ' scheme also carries 5%.
                    tstr3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND sale.pcode NOT IN(" & pcstr & ")and CoMMissiondetail.CoMMissionper in( " & xstr & ")" & plvl

                    ' This is the transfer-out twin of the general group rule, with the same xstr
                    ' percentage test.
                    tstr4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")  AND transferout.pcode NOT IN(" & pcstr & ") and CoMMissiondetail.CoMMissionper in( " & xstr & ")" & plvl


                    ' The six sale parts of the account-group block are joined into msstr. UNION
                    ' keeps only distinct rows, so two sale lines with equal company, salesman,
                    ' product, quantity, rate, discount and percentage count once in the sums
                    ' below.
                    msstr = tstr1 & " UNION " & tpstr1 & " UNION " & gbpstr1 & " UNION " & tgbpstr1 & " UNION " & bpstr1 & " UNION " & tstr3

                    ' The transfer-out counterparts are joined into dstr. msstr and dstr are
                    ' always assigned together, which the P_RTYPE 3 test relies on.
                    dstr = tstr2 & " UNION " & tpstr2 & " UNION " & gbpstr2 & " UNION " & tgbpstr2 & " UNION " & bpstr2 & " UNION " & tstr4
                End If


                ' Salesman block, party rule: this block runs for the salesman report type whether
                ' or not a group list was given. CoMMission.Salesman must be the selling party's
                ' pcode, and that party's name must be in P_Type. The detail row's Partycode must
                ' still match the invoice customer.
                tstr1 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' This is the transfer-out twin of the salesman party rule. The string is split
                ' across two concatenations, but the filters are the same as the sale version.
                tstr2 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "')" & " AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' Salesman product rule: the commission tables are joined first and tied to the
                ' sale tables through both the salesman and the product number. Because every join
                ' is INNER, the order of the join tree does not change which rows qualify.
                ' Customers in the party list are excluded here.
                tpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' This is the transfer-out twin of the salesman product rule.
                tpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND transferout.pcode NOT IN(" & pcstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' Salesman company rule: the join requires CoMMission.Salesman to be the line's
                ' salesman and CoMMissiondetail.Company to be the product's company. It excludes
                ' customers with party rules and products covered by the product and level lists.
                gbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' This is the transfer-out twin of the salesman company rule.
                gbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' Salesman group rule: CoMMissiondetail.Gno must match the product's groupname for
                ' the line's salesman. As in the account-group block, no group filter is applied
                ' to this part.
                tgbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' This is the transfer-out twin of the salesman group rule.
                tgbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") " & " AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' Salesman level rule: LevelProducts is joined last here. It ties the rule's
                ' ProdLevel4 level to the sold product, after the commission tables have been
                ' matched on salesman.
                bpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND sale.pcode NOT IN(" & pcstr & ")" & plvl

                ' This is the transfer-out twin of the salesman level rule.
                bpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                ' General salesman rule: the join uses only the salesman, so each detail row of
                ' that salesman's schemes joins each sale line. Unlike the account-group block,
                ' there is no percentage test against xstr. Only the NOT IN filters against the
                ' five key lists narrow the rows.
                tstr3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND sale.pcode NOT IN(" & pcstr & ")" & "" & plvl

                ' This is the transfer-out twin of the general salesman rule.
                tstr4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ")" & " AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                ' The six sale parts of the salesman block form costring1. Every final query with
                ' sales in it starts from this string.
                costring1 = tstr1 & " UNION " & tpstr1 & " UNION " & gbpstr1 & " UNION " & tgbpstr1 & " UNION " & bpstr1 & " UNION " & tstr3

                ' The six transfer parts form costring. Every final query that includes transfers
                ' uses it.
                costring = tstr2 & " UNION " & tpstr2 & " UNION " & gbpstr2 & " UNION " & tgbpstr2 & " UNION " & bpstr2 & " UNION " & tstr4

            End If
        Else
            ' This branch has the same structure as the M_PARA = 2 branch. Only the salesman block
            ' below differs, in which SalesPersonNo column identifies the seller.
            If P_RT = "SALESMAN COMMISSION" Then
                'sales

                If P_group <> "" Then
                    ' The account-group parts built here are identical to those built under M_PARA
                    ' = 2. Both branches rely on per-line SalesPersonNo for group matching.
                    tstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    tstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")  AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    tpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    tpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                    gbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    gbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")  AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    tgbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    tgbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                    bpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND sale.pcode NOT IN(" & pcstr & ")" & plvl

                    bpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                    ' This is the same group-wide percentage list as in the M_PARA = 2 branch. The
                    ' general group parts below use it.
                    xstr = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                    tstr3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND sale.pcode NOT IN(" & pcstr & ")and CoMMissiondetail.CoMMissionper in( " & xstr & ")" & plvl

                    tstr4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")  AND transferout.pcode NOT IN(" & pcstr & ") and CoMMissiondetail.CoMMissionper in( " & xstr & ")" & plvl


                    ' The sale and transfer unions of the account-group block are collected into
                    ' msstr and dstr, as in the other branch.
                    msstr = tstr1 & " UNION " & tpstr1 & " UNION " & gbpstr1 & " UNION " & tgbpstr1 & " UNION " & bpstr1 & " UNION " & tstr3

                    dstr = tstr2 & " UNION " & tpstr2 & " UNION " & gbpstr2 & " UNION " & tgbpstr2 & " UNION " & bpstr2 & " UNION " & tstr4
                End If


                ' Header-level salesman: party_1 joins on sale.SalesPersonNo. Every line of an
                ' invoice is credited to the invoice's salesman, whatever the line's own
                ' SalesPersonNo holds. The rest of the party rule matches the other branch.
                tstr1 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' This is the transfer-out twin, reading the seller from transferout.SalesPersonNo
                ' on the document header.
                tstr2 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "')" & " AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' Product rule with a header-level salesman: CoMMission.Salesman must equal the
                ' invoice's salesman, and CoMMissiondetail.Pno1 must equal the line's product.
                tpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                tpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND transferout.pcode NOT IN(" & pcstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ") " & plvl

                ' Company rule with a header-level salesman: the join ties sale.SalesPersonNo to
                ' CoMMission.Salesman and the product's company to CoMMissiondetail.Company.
                gbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                gbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferout.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' Group rule with a header-level salesman: the join ties CoMMissiondetail.Gno to
                ' the product's groupname for the invoice's salesman.
                tgbpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND sale.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                tgbpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") " & " AND transferout.pcode NOT IN(" & pcstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ")" & plvl

                ' Level rule with a header-level salesman: LevelProducts links the rule's level to
                ' the sold product after the salesman match.
                bpstr1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND sale.pcode NOT IN(" & pcstr & ")" & plvl

                bpstr2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN('" & gstr & "') AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                ' General fallback with a header-level salesman: the join uses only the invoice's
                ' salesman and is narrowed by the five exclusion lists. As in the other branch,
                ' there is no percentage test.
                tstr3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ") AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND sale.pcode NOT IN(" & pcstr & ")" & "" & plvl

                tstr4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & tstr & ") AND PRODUCT.PNO1 NOT IN(" & pstr & ") AND PRODUCT.GROUPNAME NOT IN(" & gstr & ")" & " AND PRODUCT.PNO1 NOT IN(" & bpstr & ") AND transferout.pcode NOT IN(" & pcstr & ")" & plvl

                ' The sale parts for header-level salesmen form costring1.
                costring1 = tstr1 & " UNION " & tpstr1 & " UNION " & gbpstr1 & " UNION " & tgbpstr1 & " UNION " & bpstr1 & " UNION " & tstr3

                ' The transfer parts for header-level salesmen form costring.
                costring = tstr2 & " UNION " & tpstr2 & " UNION " & gbpstr2 & " UNION " & tgbpstr2 & " UNION " & bpstr2 & " UNION " & tstr4

            End If
        End If

        ' The progress title names the salesman product-wise report regardless of P_RT. The dates
        ' appear as day/month/two-digit year.
        ptitle = "Commission Report SalesMan Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The progress display runs only for the on-screen format. Otherwise maxval stays 0, and
        ' that 0 is what pmsCloseProcess receives at the end.
        If LetterFormat = 0 Then
            maxval = pmsSetProcess("Please Wait !!! Preparing Report.....", ptitle)
        End If
        ' P_RTYPE 1 reads sales, 2 transfers out and 3 both, and for any other value AmtStr is
        ' left unset. The outer query groups by company, salesman, product and percentage, so a
        ' product sold under two percentages appears as two rows. Amount is quantity times rate
        ' minus the line discount: 10 units at 25 with discount 5 give 245. Ordering by salesman
        ' keeps each salesman's rows together, which the fill loop depends on.
        If P_RTYPE = 1 Then '[Sales]
            ' msstr is Nothing unless the account-group block ran. VB compares Nothing as equal to
            ' an empty string, so this test also covers the no-group case.
            If msstr = "" Then
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring1 & ") group by comp1,partyname,productname,commissionper order by partyname"
            Else
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring1 & " union " & msstr & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If
        ElseIf P_RTYPE = 2 Then
            ' dstr follows the same rule as msstr. It is added to the transfer query only when the
            ' account-group block built it.
            If dstr = "" Then
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring & " ) group by comp1,partyname,productname,commissionper order by partyname"
            Else
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring & " union " & dstr & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If
        ElseIf P_RTYPE = 3 Then
            ' With a group list, all four unions are combined. Testing msstr alone is enough
            ' because msstr and dstr are set together.
            If msstr = "" Then
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring1 & " union " & costring & " ) group by comp1,partyname,productname,commissionper order by partyname"
            Else
                AmtStr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & costring1 & " union " & msstr & " union " & costring & " union " & dstr & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If
        End If
        ' A fresh recordset object is created before the report query is opened.
        rsrec1 = Nothing
        rsrec1 = New ADODB.Recordset

        ' A static cursor gives a usable RecordCount, which the next line checks before moving to
        ' the first row.
        rsrec1.Open(AmtStr, mycon, ADODB.CursorTypeEnum.adOpenStatic)
        If rsrec1.RecordCount > 0 Then rsrec1.MoveFirst()
        xcount = 0
        ' This is a control-break loop over rows sorted by salesman. Each row either continues the
        ' current group or, on a new salesman name, closes the old group and opens a new one
        ' before the product row is written.
        Do While Not rsrec1.EOF
            ' g_mcomp starts as Nothing, which compares equal to an empty string. The first row
            ' with a non-empty salesman therefore opens a group.
            M_comp = rsrec1.Fields("salesman").Value
            If M_comp <> g_mcomp Then
                ' A subtotal row is written only when the closing group had two or more products.
                ' A single-product group gets no total row, because its one row already shows the
                ' figures. The group's figures still reach the grand totals below either way.
                If brcnt > 1 Then
                    ans = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = ans + 1
                    myform.MSHFlexGrid1.row = ans
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(ans, 0) = "TOTAL : "
                    myform.MSHFlexGrid1.row = ans
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' Column 2 of the subtotal shows quantity and column 3 shows amount. Column 4,
                    ' the percentage, is left blank.
                    myform.MSHFlexGrid1.TextMatrix(ans, 2) = Format(gqty, "######0.00")
                    myform.MSHFlexGrid1.row = ans
                    myform.MSHFlexGrid1.col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(ans, 3) = Format(gcomp, "######0.00")
                    myform.MSHFlexGrid1.row = ans
                    myform.MSHFlexGrid1.col = 5
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' Column 5 takes mqty, which holds the group's summed commission.
                    myform.MSHFlexGrid1.TextMatrix(ans, 5) = Format(mqty, "######0.00")
                    If P_Tds <> 0 Then
                        myform.MSHFlexGrid1.row = ans
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.TextMatrix(ans, 6) = Format(mqm, "########0.00")
                        myform.MSHFlexGrid1.row = ans
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.CellFontBold = True
                        ' Net subtotal is summed commission minus summed TDS, for example 9.80 -
                        ' 0.98 = 8.82.
                        myform.MSHFlexGrid1.TextMatrix(ans, 7) = Format(mqty - mqm, "########0.00")
                    End If
                End If
                ' The closing group is rolled into the grand totals, and the group accumulators
                ' are reset before the new salesman's heading is written. On the very first row
                ' the accumulators are still 0, so this adds nothing.
                m_qm1 = m_qm1 + gqty
                mcomp = mcomp + gcomp
                gmqty = gmqty + mqty
                gmcomp = gmcomp + mqm
                brcnt = 0
                gqty = 0
                gcomp = 0
                mqty = 0
                mqm = 0
                ans = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = ans + 1
                myform.MSHFlexGrid1.Row = ans
                myform.MSHFlexGrid1.Col = 0
                ' The salesman heading row fills only column 0. Its yellow background sets it
                ' apart from the product rows beneath it.
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(ans, 0) = rsrec1.Fields("salesman").Value
            End If

            ' The salesman name is remembered for the comparison on the next row.
            g_mcomp = rsrec1.Fields("salesman").Value
            ans = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = ans + 1
            ' Each product row shows product, company, quantity, amount, percentage and
            ' commission. Quantity and amount are also added to the group's running totals.
            myform.MSHFlexGrid1.TextMatrix(ans, 0) = rsrec1.Fields("PRODUCT").Value

            myform.MSHFlexGrid1.TextMatrix(ans, 1) = rsrec1.Fields("COMPANY").Value

            myform.MSHFlexGrid1.TextMatrix(ans, 2) = Format(rsrec1.Fields("QTY").Value, "#######0.00")
            gqty = gqty + rsrec1.Fields("QTY").Value
            myform.MSHFlexGrid1.TextMatrix(ans, 3) = Format(rsrec1.Fields("AMT").Value, "########0.00")

            gcomp = gcomp + rsrec1.Fields("amt").Value
            myform.MSHFlexGrid1.TextMatrix(ans, 4) = Format(rsrec1.Fields("comper").Value, "########0.00")
            m_rate = 0
            ' Commission is amount times percentage over 100, passed through Format so that m_rate
            ' holds it rounded to two decimals. An amount of 245 at 2% gives 4.90. This rounded
            ' value is shown, summed into mqty and used for TDS.
            m_rate = Format(((rsrec1.Fields("AMT").Value * rsrec1.Fields("comper").Value) / 100), "#######0.00")
            myform.MSHFlexGrid1.TextMatrix(ans, 5) = Format(m_rate, "########0.00")
            mqty = mqty + m_rate
            If P_Tds <> 0 Then
                g_mqty = 0
                ' TDS is taken on the rounded commission and summed without rounding. At 10%, a
                ' commission of 4.90 gives 0.49 TDS and 4.41 net.
                g_mqty = ((m_rate * P_Tds) / 100)
                myform.MSHFlexGrid1.TextMatrix(ans, 6) = Format(g_mqty, "########0.00")
                mqm = mqm + g_mqty
                myform.MSHFlexGrid1.TextMatrix(ans, 7) = Format(m_rate - g_mqty, "########0.00")
            End If

            ' brcnt counts rows since the last salesman change. The subtotal test uses it when the
            ' group closes.
            brcnt = brcnt + 1
            rsrec1.MoveNext()
        Loop
        ' After the loop, the last group has never met a salesman change. Its subtotal is written
        ' here under the same two-or-more-rows rule.
        If brcnt > 1 Then
            ans = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = ans + 1
            myform.MSHFlexGrid1.row = ans
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(ans, 0) = "TOTAL : "

            myform.MSHFlexGrid1.row = ans
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(ans, 2) = Format(gqty, "######0.00")


            myform.MSHFlexGrid1.row = ans
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(ans, 3) = Format(gcomp, "######0.00")


            myform.MSHFlexGrid1.row = ans
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(ans, 5) = Format(mqty, "######0.00")

            If P_Tds <> 0 Then

                myform.MSHFlexGrid1.row = ans
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(ans, 6) = Format(mqm, "########0.00")

                myform.MSHFlexGrid1.row = ans
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(ans, 7) = Format(mqty - mqm, "########0.00")
            End If

        End If

        ' The recordset is closed only if open (State 1) and then released. The totals written
        ' below live in local variables, not in the recordset.
        If Not IsNothing(rsrec1) Then
            If rsrec1.State = 1 Then
                rsrec1.Close()
            End If
            rsrec1 = Nothing
        End If

        ' One empty row separates the last group from the grand total.
        ans = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = ans + 1
        ' The last group is added to the grand totals here, because the loop rolls a group over
        ' only when the next salesman starts.
        m_qm1 = m_qm1 + gqty
        mcomp = mcomp + gcomp
        gmqty = gmqty + mqty
        gmcomp = gmcomp + mqm
        brcnt = 0
        gqty = 0
        gcomp = 0
        mqty = 0
        mqm = 0
        ans = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = ans + 1
        myform.MSHFlexGrid1.Row = ans
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Grand total cells are highlighted in yellow rather than bold. Column 4 is again left
        ' empty.
        myform.MSHFlexGrid1.TextMatrix(ans, 0) = "GRAND TOTAL : "
        myform.MSHFlexGrid1.Row = ans
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(ans, 2) = Format(m_qm1, "######0.00")
        myform.MSHFlexGrid1.Row = ans
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(ans, 3) = Format(mcomp, "######0.00")
        myform.MSHFlexGrid1.Row = ans
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(ans, 5) = Format(gmqty, "######0.00")
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.Row = ans
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(ans, 6) = Format(gmcomp, "########0.00")

            myform.MSHFlexGrid1.Row = ans
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            ' Grand net commission is total commission minus total TDS, using the same unrounded
            ' TDS sum.
            myform.MSHFlexGrid1.TextMatrix(ans, 7) = Format(gmqty - gmcomp, "########0.00")
        End If

        ' LetterFormat 0 shows the form. Any other value keeps it hidden, although the grid is
        ' still filled.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Label3 keeps its font family and size but becomes bold. Its text names the report type
        ' from P_RT, unlike the fixed window caption.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Label3.Text = "Product Wise " & P_RT & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Commission Report SalesMan Product Wise (Other Report) ||"
        ' A final blank row is appended. FixedRows = 1 keeps only the header fixed, and the
        ' current cell is moved to row 1, column 1.
        ans = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = ans + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1

        ' The log entry receives the form caption and at most the first 200 characters of the
        ' label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The progress display is closed with maxval, which is 0 when none was opened, and then
        ' the connection is closed.
        pmsCloseProcess(maxval)
        mycon.Close()
        rsrec1 = Nothing
        ' A garbage collection is forced after the ADO objects have been released.
        GC.Collect()

    End Function

End Class
