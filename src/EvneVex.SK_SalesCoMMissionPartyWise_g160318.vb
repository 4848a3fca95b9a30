' Builds a product-wise commission report for salespeople and draws it on the form's flex grid.
' The function builds Access/Jet SQL from many fragments. Each fragment covers one kind of
' commission rule (party, product, company, product group, product level, or a fallback) for
' either sales or transfer-outs. The fragments chosen by P_RTYPE are unioned and summed per
' company, salesperson, product and percent. The sorted result is then walked once to write a
' yellow header per salesperson, one row per product, subtotals and a yellow grand total. The form
' must expose MSHFlexGrid1, Label3, Text, Show and Hide, and the ADODB connection opened at the
' start is closed at the end.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced into #...# date literals, so they must already be in a form the
    ''' database parses. cdt1 and cdt2 only feed the captions. P_Type and P_group go straight into
    ''' IN lists, and P_Tds is a percentage. P_RTYPE picks sales (1), transfer-outs (2) or both (3).
    ''' M_PARA = 2 takes the salesperson from each detail line rather than from the invoice header.
    ''' A nonzero LetterFormat hides the form. No return value is assigned, so callers receive
    ''' Nothing.
    ''' </summary>
    Function SK_SalesCoMMissionPartyWise_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_RT As Object, ByVal P_Type As Object, ByVal P_TParty As Object, ByVal P_Tds As Object, ByVal P_Qtype As Object, ByVal PROD_LEVEL As Object, ByVal M_PARA As Object, ByVal P_group As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' PARAMETERS:  1 For SALES     & 2 For TRANSFEROUT AND 3 For BOTH;     

        On Error Resume Next
        Dim Sqlstr As String
        Dim OSqlstr1 As String
        Dim OSqlstr As String
        Dim oSql As String
        Dim PSqlstr As String
        Dim LSqlstr As String
        ' rss and rss1 hold the group-wise unions for sales and transfer-outs. They stay
        ' unassigned unless a salesman report is asked for with a nonempty P_group, and the final
        ' SQL checks them against the empty string.
        Dim rss As String
        Dim rss1 As String
        Dim PARA1 As String
        Dim p As String
        Dim p1 As String
        Dim p2 As String
        Dim p4 As String
        Dim PRLEVEL1 As String
        Dim P21 As String
        Dim PTMP2 As String
        Dim PTMP3 As String
        Dim PTMP4 As String
        Dim PTMP5 As String
        Dim PTMP6 As String
        Dim PTMP7 As String
        Dim PTMP8 As String
        Dim Sqlstr0 As String
        ' Sqlstr1 holds the union of the six sale fragments and Sqlstr2 the six transfer-out
        ' fragments for the named salespeople.
        Dim Sqlstr1 As String
        Dim Sqlstr2 As String
        Dim PartyName As String
        Dim i As Object
        ' X remembers the previous row's salesperson for the control break. XX counts product rows
        ' in the current salesperson's group, and R is the grid row being written.
        Dim X As String
        Dim XX As Object
        Dim R As Object
        ' These hold per-salesperson subtotals, reset at each break. TOT_NETAMT actually
        ' accumulates TDS amounts, and the net figure is computed from it at print time.
        Dim TOT_QTY As Double
        Dim TOT_AMT As Double
        Dim TOT_NETAMT As Double
        Dim TOT_Comm_AMT As Double
        ' These are grand totals. Each salesperson's subtotals are folded in at the next break and
        ' once more after the loop.
        Dim G_TOT_QTY As Double
        Dim G_TOT_AMT As Double
        Dim G_TOT_NETAMT As Double
        Dim G_TOT_Comm_AMT As Double
        ' MRR1 is the TDS on one row and TMRR is that row's commission after rounding to two
        ' decimals.
        Dim MRR1 As Double
        Dim TMRR As Double
        ' The connection is opened with the caller's string and closed only at the very end. If
        ' opening fails, the error is swallowed and the grid is still drawn with a zero grand
        ' total.
        Dim mcn As New ADODB.Connection
        mcn.Open(constring)


        ' Shrinking the grid to nothing drops any earlier report before it is cleared and rebuilt
        ' below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        ' PROD_LEVEL is spliced in unchanged, so it must be a comma-separated list of product
        ' numbers. For example, "12,15" yields " AND Product.Pno1 IN(12,15)". An empty string adds
        ' no restriction, and the clause is appended to the end of the branch queries.
        If PROD_LEVEL <> "" Then
            PRLEVEL1 = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            PRLEVEL1 = ""
        End If


        ' Only myrs5 is opened later; it receives the final grouped query.
        Dim myrs5 As New ADODB.Recordset
        Dim myrs6 As New ADODB.Recordset
        Dim myrs7 As New ADODB.Recordset
        Dim myrs8 As New ADODB.Recordset
        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the heading and row 1 stays blank. Every report row is appended by reading Rows
        ' and growing it by one.
        myform.MSHFlexGrid1.Rows = 2
        ' Two extra columns (TDS amount and net commission) appear only when a TDS rate is given.
        ' Every later write to columns 6 and 7 sits behind the same nonzero test, so those cells
        ' are never addressed on a six-column grid.
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.cols = 8


        Else
            myform.MSHFlexGrid1.cols = 6
        End If
        ' The heading of column 0 follows the report type. Only "SALESMAN COMMISSION" gets queries
        ' built below. For the other two, the final SQL has an empty derived table, the open fails
        ' silently, and only the zero grand-total row is drawn.
        If P_RT = "REFBY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "REFBY / PRODUCT NAME"
        End If
        If P_RT = "SALESMAN COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN / PRODUCT NAME"
        End If
        If P_RT = "PARTY COMMISSION" Then
            myform.MSHFlexGrid1.TextMatrix(0, 0) = "PARTY / PRODUCT NAME"
        End If
        ' Widths are in twips. In the flex grid's alignment constants, 1 aligns text left-centre
        ' and 7 right-centre, so names sit left and figures sit right.
        myform.MSHFlexGrid1.ColWidth(0) = 3500
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 1) = "COMPANY"
        myform.MSHFlexGrid1.ColWidth(1) = 2500
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 2) = "QTY"
        myform.MSHFlexGrid1.ColWidth(2) = 1000
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 3) = "AMT"
        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColAlignment(3) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 4) = "COMM%"
        myform.MSHFlexGrid1.ColWidth(4) = 1000
        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 5) = "COMM AMT"
        myform.MSHFlexGrid1.ColWidth(5) = 1500
        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 1
        If P_Tds <> 0 Then
            ' The heading shows the rate itself. For example, P_Tds = 10 gives "TDS(10%)".
            myform.MSHFlexGrid1.TextMatrix(0, 6) = "TDS(" & Val(P_Tds) & "%)"
            myform.MSHFlexGrid1.ColWidth(6) = 1000
            myform.MSHFlexGrid1.ColAlignment(6) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(6) = 1

            myform.MSHFlexGrid1.TextMatrix(0, 7) = "NET COMM"
            myform.MSHFlexGrid1.ColWidth(7) = 1500
            myform.MSHFlexGrid1.ColAlignment(7) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(7) = 1
        End If


        ' These five subqueries list every company, group, product, party and level key that any
        ' commission detail row names. They carry no salesman, account-group or date filter. A key
        ' named in any rule therefore removes a line from every other rule kind's query for every
        ' salesperson. This is how the kinds are kept apart.
        OSqlstr = "SELECT COMPANY FROM COMMISSIONDETAIL "
        ' Group numbers are limited to non-null values because a NULL inside a NOT IN list makes
        ' the test match nothing.
        OSqlstr1 = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        oSql = "SELECT PNO1 FROM COMMISSIONDETAIL "
        PSqlstr = "SELECT PARTYCODE FROM COMMISSIONDETAIL "

        ' Level rules name a level rather than products. Joining ProdLevel4 to
        ' LevelProducts.Levelno turns each level into its product numbers, and DISTINCT keeps a
        ' product listed once even if several rules name its level.
        LSqlstr = "SELECT DISTINCT LevelProducts.Pno1 " & _
        "FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON " & _
        "COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"

        ' M_PARA = 2 links the salesperson through the SalesPersonNo on each sale or transfer-out
        ' detail line. The Else branch uses the invoice header's SalesPersonNo. The group-wise
        ' fragments are written the same way in both branches.
        If M_PARA = 2 Then


            ' Only this report type builds queries. For any other P_RT, Sqlstr1, Sqlstr2, rss and
            ' rss1 are never assigned.
            If P_RT = "SALESMAN COMMISSION" Then
                ' In group-wise mode, P_group is a comma list of account-group codes. A rule
                ' applies when the salesperson's party account type equals CoMMission.acGroup,
                ' rather than when the rule names that salesperson. Every fragment selects the
                ' same seven columns in the same order, because UNION pairs columns by position.
                If P_group <> "" Then

                    'FOR GROUP WISE COMMISSION
                    p = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                    ' This is the transfer-out twin of the party-rule fragment. transferout.pcode
                    ' plays the customer's role against CoMMissiondetail.Partycode.
                    p1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                    ' This fragment handles product rules for sales. A detail row applies when its
                    ' Pno1 equals the line's product. Lines are excluded when the customer has a
                    ' party rule, or the product's company or level is named elsewhere. The
                    ' product-number list is not applied here because it is this kind's own key.
                    p2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                    ' This is the transfer-out twin of the product-rule fragment, matching
                    ' transferoutdetail.pno1 to the rule's Pno1.
                    PTMP3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ") " & "AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                    ' This fragment handles company rules for sales. A detail row applies when its
                    ' Company equals the product's company. Lines are dropped when the customer
                    ' has a party rule, or the product number or level is named by a rule. A
                    ' trailing space is missing before PRLEVEL1, but that clause begins with its
                    ' own space.
                    p4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                    ' This is the transfer-out twin of the company-rule fragment.
                    PTMP2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                    ' This fragment handles product-group rules for sales, matching
                    ' CoMMissiondetail.Gno to product.groupname. It excludes ruled companies,
                    ' products, customers and level products.
                    Sqlstr0 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                    ' This is the transfer-out twin of the group-rule fragment, with the same
                    ' exclusions applied to transferout.pcode.
                    PTMP4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ")" & " AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                    ' This fragment handles level rules for sales. LevelProducts connects the
                    ' rule's ProdLevel4 to the products in that level, so one rule can price many
                    ' products. Lines are excluded when their company, product number or customer
                    ' is named by another rule.
                    PTMP5 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND sale.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                    ' This is the transfer-out twin of the level-rule fragment.
                    PTMP6 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                    ' This collects the percentages of general group rules. Such a rule has a
                    ' group, no salesman, every key zero and no group number. The list is used as
                    ' a value filter on CoMMissionper, so any detail row whose percent equals one
                    ' of these values passes, whichever rule that row belongs to.
                    PARA1 = "SELECT  CoMMissiondetail.CoMMissionper " & _
                    "FROM (CoMMission INNER JOIN CoMMissiondetail ON " & _
                    "CoMMission.Sno = CoMMissiondetail.Sno) " & _
                    "Where (CoMMission.acGroup <> 0) And " & _
                    "(CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0) " & _
                    " And (CoMMissiondetail.PartyCode = 0) And " & _
                    "(CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0)" & _
                    " And ISNULL(CoMMissiondetail.Gno)"


                    ' This is the fallback fragment for sales. The detail rows are joined only
                    ' through their commission's account group, with no key match. Lines whose
                    ' company, product, group, level or customer is named by any rule are removed,
                    ' and the percent must appear in PARA1. This prices lines that no specific
                    ' rule covers.
                    PTMP7 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ")" & "and CoMMissiondetail.CoMMissionper in( " & PARA1 & ")" & PRLEVEL1

                    ' This is the transfer-out twin of the fallback fragment, with the same key
                    ' exclusions and PARA1 percent filter.
                    PTMP8 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & " AND transferout.pcode NOT IN(" & PSqlstr & ") and CoMMissiondetail.CoMMissionper in( " & PARA1 & ")"

                    ' The group-wise pieces are captured here, before the salesman block below
                    ' reuses the same variables p through PTMP8. Moving this concatenation after
                    ' those assignments would silently swap in the salesman fragments.
                    rss = p & " UNION " & p2 & " UNION " & p4 & " UNION " & Sqlstr0 & " UNION " & PTMP5 & " UNION " & PTMP7

                    ' The transfer-out group-wise pieces are captured in the same way. rss and
                    ' rss1 are always assigned together, which the P_RTYPE = 3 check relies on.
                    rss1 = p1 & " UNION " & PTMP3 & " UNION " & PTMP2 & " UNION " & PTMP4 & " UNION " & PTMP6 & " UNION " & PTMP8
                End If

                'salesman
                p = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                ' This is the transfer-out twin. The salesperson is taken from
                ' transferoutdetail.SalesPersonNo, and the rule is matched by the transfer-out's
                ' party.
                p1 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "')" & " AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                ' This is the salesman product-rule fragment. The commission tables are joined
                ' first and then tied to the sale through both the salesperson and the product
                ' number. Customers with party rules and ruled companies and levels are excluded.
                p2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                ' This is the transfer-out twin of the salesman product-rule fragment.
                PTMP3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                ' This is the salesman company-rule fragment. The line's SalesPersonNo must equal
                ' CoMMission.Salesman and the product's company must equal the rule's Company.
                p4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                ' This is the transfer-out twin of the salesman company-rule fragment.
                PTMP2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                ' This is the salesman group-rule fragment, matching the rule's Gno to the
                ' product's groupname for the line's salesperson.
                Sqlstr0 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                ' This is the transfer-out twin of the salesman group-rule fragment.
                PTMP4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                ' This is the salesman level-rule fragment. LevelProducts is joined last and must
                ' match both the rule's level and the line's product.
                PTMP5 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND sale.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                ' This is the transfer-out twin of the salesman level-rule fragment.
                PTMP6 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                ' This is the salesman fallback fragment. Each sale line is joined to every detail
                ' row of the salesperson's commissions whose window overlaps the range, with no
                ' key match and no PARA1 filter. After the key exclusions, UNION leaves one row
                ' per distinct percentage among those detail rows.
                PTMP7 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ")" & "" & PRLEVEL1

                ' This is the transfer-out twin of the salesman fallback fragment.
                PTMP8 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ")" & " AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                ' These are the salesman unions for sales and transfer-outs. The fragment order
                ' does not matter because the outer query regroups and sorts.
                Sqlstr1 = p & " UNION " & p2 & " UNION " & p4 & " UNION " & Sqlstr0 & " UNION " & PTMP5 & " UNION " & PTMP7
                Sqlstr2 = p1 & " UNION " & PTMP3 & " UNION " & PTMP2 & " UNION " & PTMP4 & " UNION " & PTMP6 & " UNION " & PTMP8
            End If

        Else

            ' Here the salesperson is read from the invoice header, so every line of an invoice is
            ' credited to that invoice's salesperson.
            If P_RT = "SALESMAN COMMISSION" Then
                ' The group-wise fragments in this branch match the M_PARA = 2 branch word for
                ' word, including the line-level SalesPersonNo join.
                If P_group <> "" Then

                    'FOR GROUP WISE COMMISSION
                    p = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                    ' This is its transfer-out twin.
                    p1 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                    ' This is the group-wise product-rule fragment for sales.
                    p2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                    ' This is its transfer-out twin.
                    PTMP3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ") " & "AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                    ' This is the group-wise company-rule fragment for sales.
                    p4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                    ' This is its transfer-out twin.
                    PTMP2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                    ' This is the group-wise product-group fragment for sales.
                    Sqlstr0 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                    ' This is its transfer-out twin.
                    PTMP4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ")" & " AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                    ' This is the group-wise level-rule fragment for sales.
                    PTMP5 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND sale.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1
                    ' This is its transfer-out twin.
                    PTMP6 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1) Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                    ' This repeats the general group-rule percentage list used by the fallback
                    ' fragments that follow.
                    PARA1 = "SELECT  CoMMissiondetail.CoMMissionper " & _
                    "FROM (CoMMission INNER JOIN CoMMissiondetail ON " & _
                    "CoMMission.Sno = CoMMissiondetail.Sno) " & _
                    "Where (CoMMission.acGroup <> 0) And " & _
                    "(CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0) " & _
                    " And (CoMMissiondetail.PartyCode = 0) And " & _
                    "(CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0)" & _
                    " And ISNULL(CoMMissiondetail.Gno)"

                    ' This is the group-wise fallback for sales, restricted to the PARA1
                    ' percentages.
                    PTMP7 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ")" & "and CoMMissiondetail.CoMMissionper in( " & PARA1 & ")" & PRLEVEL1

                    ' This is its transfer-out twin.
                    PTMP8 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & " AND transferout.pcode NOT IN(" & PSqlstr & ") and CoMMissiondetail.CoMMissionper in( " & PARA1 & ")"

                    ' As in the other branch, these must be captured before the salesman
                    ' assignments below overwrite the fragment variables.
                    rss = p & " UNION " & p2 & " UNION " & p4 & " UNION " & Sqlstr0 & " UNION " & PTMP5 & " UNION " & PTMP7

                    rss1 = p1 & " UNION " & PTMP3 & " UNION " & PTMP2 & " UNION " & PTMP4 & " UNION " & PTMP6 & " UNION " & PTMP8
                End If

                'salesman
                p = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                ' This is the transfer-out twin, joined on transferout.SalesPersonNo.
                p1 = "SELECT party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "')" & " AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                ' This is the salesman product-rule fragment with the header salesperson.
                p2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1
                ' This is its transfer-out twin.
                PTMP3 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ")" & " AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") " & PRLEVEL1

                ' This is the salesman company-rule fragment. Both the name lookup and the rule
                ' match use sale.SalesPersonNo.
                p4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                ' This is the transfer-out company-rule twin. Jet treats table and column names
                ' without regard to case, so the upper-case spellings refer to the same tables.
                PTMP2 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, Commissiondetail.Commissionper FROM ((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company)" & " Where party_1.pname In (" & P_Type & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  AND TRANSFEROUT.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                ' This is the salesman group-rule fragment with the header salesperson.
                Sqlstr0 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND sale.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1
                ' This is its transfer-out twin.
                PTMP4 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman) Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") " & " AND transferout.pcode NOT IN(" & PSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ")" & PRLEVEL1

                ' This is the salesman level-rule fragment with the header salesperson.
                PTMP5 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND sale.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1
                ' This is its transfer-out twin.
                PTMP6 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1)Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN('" & OSqlstr1 & "') AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                ' This is the salesman fallback for sales. It joins every detail row of the
                ' salesperson's active commissions, with no key match.
                PTMP7 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ") AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND sale.pcode NOT IN(" & PSqlstr & ")" & "" & PRLEVEL1

                ' This is its transfer-out twin.
                PTMP8 = "SELECT party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman Where party_1.pname In (" & P_Type & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & OSqlstr & ") AND PRODUCT.PNO1 NOT IN(" & oSql & ") AND PRODUCT.GROUPNAME NOT IN(" & OSqlstr1 & ")" & " AND PRODUCT.PNO1 NOT IN(" & LSqlstr & ") AND transferout.pcode NOT IN(" & PSqlstr & ")" & PRLEVEL1

                ' These are the salesman unions for this branch, consumed by the P_RTYPE choice
                ' below.
                Sqlstr1 = p & " UNION " & p2 & " UNION " & p4 & " UNION " & Sqlstr0 & " UNION " & PTMP5 & " UNION " & PTMP7
                Sqlstr2 = p1 & " UNION " & PTMP3 & " UNION " & PTMP2 & " UNION " & PTMP4 & " UNION " & PTMP6 & " UNION " & PTMP8
            End If


        End If
        P21 = "COMMISSION REPORT PARTY WISE FROM " & cdt1 & " TO " & cdt2
        ' The report type decides which unions feed the outer query. Any value other than 1, 2 or
        ' 3 leaves Sqlstr empty, so nothing opens and only the zero grand total appears.
        If P_RTYPE = 1 Then
            If rss = "" Then
                ' The outer query sums per company, salesperson, product and percentage, so a
                ' product priced at two percentages gives two rows. The amount is quantity times
                ' rate minus discount, with the discount taken as an amount; for example, 10 × 25
                ' − 15 = 235. Rows are ordered by salesperson name, which the control break below
                ' depends on.
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr1 & ") group by comp1,partyname,productname,commissionper order by partyname"
            Else
                ' Group-wise rows are unioned in as well. A line matched by both salesman and
                ' group rules at the same percentage counts once, while different percentages give
                ' separate rows.
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr1 & " union " & rss & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If
        ElseIf P_RTYPE = 2 Then
            ' Transfer-outs only; rss1 decides whether the group-wise transfer pieces join in.
            If rss1 = "" Then
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr2 & " ) group by comp1,partyname,productname,commissionper order by partyname"
            Else
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr2 & " union " & rss1 & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If


        ElseIf P_RTYPE = 3 Then
            ' Both sources are used. Only rss is tested because rss and rss1 are assigned
            ' together.
            If rss = "" Then
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr1 & " union " & Sqlstr2 & " ) group by comp1,partyname,productname,commissionper order by partyname"
            Else
                Sqlstr = "select comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Sqlstr1 & " union " & rss & " union " & Sqlstr2 & " union " & rss1 & ") group by comp1,partyname,productname,commissionper order by partyname"
            End If

        End If

        ' A static cursor is used so that RecordCount is available below. If the SQL is rejected,
        ' the error is skipped and the recordset stays closed.
        myrs5.Open(Sqlstr, mcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' MoveFirst is called only when rows exist, since moving on an empty set raises an error.
        If myrs5.RecordCount > 0 Then myrs5.MoveFirst()

        i = 0
        ' State = 1 means the recordset is open. AndAlso keeps EOF from being read on a recordset
        ' that never opened.
        Do While myrs5.State = 1 AndAlso Not myrs5.EOF
            PartyName = myrs5("salesman").Value
            ' A change of name starts a new salesperson group. X starts as Nothing, which VB
            ' compares equal to an empty string, so the first row opens a group unless its name is
            ' empty.
            If PartyName <> X Then
                ' A subtotal row is written only when the previous salesperson had two or more
                ' product rows. On the first break XX is still Nothing and compares as zero, so no
                ' subtotal is printed.
                If XX > 1 Then
                    R = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = R + 1
                    myform.MSHFlexGrid1.TextMatrix(R, 0) = "TOTAL "
                    myform.MSHFlexGrid1.TextMatrix(R, 2) = Format(TOT_QTY, "######0.00")
                    myform.MSHFlexGrid1.TextMatrix(R, 3) = Format(TOT_AMT, "######0.00")
                    myform.MSHFlexGrid1.TextMatrix(R, 5) = Format(TOT_Comm_AMT, "######0.00")
                    If P_Tds <> 0 Then
                        ' The TDS column gets the summed TDS, and the net column gets commission
                        ' minus TDS. For example, 100.00 commission with 10.00 TDS shows 10.00 and
                        ' 90.00.
                        myform.MSHFlexGrid1.TextMatrix(R, 6) = Format(TOT_NETAMT, "########0.00")
                        myform.MSHFlexGrid1.TextMatrix(R, 7) = Format(TOT_Comm_AMT - TOT_NETAMT, "########0.00")
                    End If
                End If
                ' The finished salesperson's figures go into the grand totals at every break,
                ' including single-row groups that printed no subtotal. At the first break all
                ' subtotals are still zero.
                G_TOT_QTY = G_TOT_QTY + TOT_QTY
                G_TOT_AMT = G_TOT_AMT + TOT_AMT
                G_TOT_Comm_AMT = G_TOT_Comm_AMT + TOT_Comm_AMT
                G_TOT_NETAMT = G_TOT_NETAMT + TOT_NETAMT
                ' The counters restart for the salesperson whose header is about to be written.
                XX = 0
                TOT_QTY = 0
                TOT_AMT = 0
                TOT_Comm_AMT = 0
                TOT_NETAMT = 0
                ' The header row gets a yellow name cell. CellBackColor paints the current cell,
                ' so row and col are set first.
                R = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = R + 1
                myform.MSHFlexGrid1.row = R
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(R, 0) = myrs5.Fields("salesman").Value
            End If
            ' X is refreshed on every row so that the next row compares against this one.
            X = myrs5("salesman").Value
            R = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = R + 1
            ' Each recordset row becomes one product line showing product, company, quantity and
            ' amount.
            myform.MSHFlexGrid1.TextMatrix(R, 0) = myrs5.Fields("PRODUCT").Value
            myform.MSHFlexGrid1.TextMatrix(R, 1) = myrs5.Fields("COMPANY").Value
            myform.MSHFlexGrid1.TextMatrix(R, 2) = Format(myrs5.Fields("QTY").Value, "#######0.00")
            ' Quantity and amount are totalled at full precision; only their display is rounded.
            TOT_QTY = TOT_QTY + myrs5.Fields("QTY").Value
            myform.MSHFlexGrid1.TextMatrix(R, 3) = Format(myrs5.Fields("AMT").Value, "########0.00")
            TOT_AMT = TOT_AMT + myrs5.Fields("amt").Value

            myform.MSHFlexGrid1.TextMatrix(R, 4) = Format(myrs5.Fields("comper").Value, "########0.00")
            ' TMRR is reset first so that if the next calculation fails (for example, a null
            ' percentage), the row shows 0 instead of the previous row's commission.
            TMRR = 0
            ' The commission is amount × percent / 100, rounded to two decimals through Format and
            ' converted back to a Double. For example, 235 × 2.5 / 100 = 5.875 becomes 5.88. The
            ' rounded value is what gets totalled, so the commission subtotal matches the
            ' displayed cells.
            TMRR = Format(((myrs5.Fields("AMT").Value * myrs5.Fields("comper").Value)) / 100, "#######0.00")
            myform.MSHFlexGrid1.TextMatrix(R, 5) = Format(TMRR, "########0.00")
            TOT_Comm_AMT = TOT_Comm_AMT + TMRR
            If P_Tds <> 0 Then
                ' MRR1 is reset for the same reason as TMRR, so a failed TDS calculation leaves 0
                ' behind.
                MRR1 = 0
                ' TDS is taken on the rounded commission and kept unrounded. For example, 5.88 ×
                ' 10 / 100 = 0.588 displays as 0.59, with net 5.29. The totals add the unrounded
                ' values, so they can differ from the sum of the displayed cells in the last
                ' digit.
                MRR1 = ((TMRR * P_Tds)) / 100
                myform.MSHFlexGrid1.TextMatrix(R, 6) = Format(MRR1, "########0.00")
                TOT_NETAMT = TOT_NETAMT + MRR1
                myform.MSHFlexGrid1.TextMatrix(R, 7) = Format(TMRR - MRR1, "########0.00")
            End If

            ' XX counts this salesperson's rows for the subtotal rule at the next break.
            XX = XX + 1
            myrs5.MoveNext()
        Loop
        ' The last salesperson has no following break, so its subtotal is written here under the
        ' same more-than-one-row rule.
        If XX > 1 Then
            R = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = R + 1
            myform.MSHFlexGrid1.TextMatrix(R, 0) = "TOTAL "
            myform.MSHFlexGrid1.TextMatrix(R, 2) = Format(TOT_QTY, "######0.00")
            myform.MSHFlexGrid1.TextMatrix(R, 3) = Format(TOT_AMT, "######0.00")
            myform.MSHFlexGrid1.TextMatrix(R, 5) = Format(TOT_Comm_AMT, "######0.00")
            If P_Tds <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(R, 6) = Format(TOT_NETAMT, "########0.00")
                myform.MSHFlexGrid1.TextMatrix(R, 7) = Format(TOT_Comm_AMT - TOT_NETAMT, "########0.00")
            End If
        End If


        ' The last group is folded into the grand totals. On an empty result everything here is
        ' still zero.
        G_TOT_QTY = G_TOT_QTY + TOT_QTY
        G_TOT_AMT = G_TOT_AMT + TOT_AMT
        G_TOT_Comm_AMT = G_TOT_Comm_AMT + TOT_Comm_AMT
        G_TOT_NETAMT = G_TOT_NETAMT + TOT_NETAMT
        XX = 0
        TOT_QTY = 0
        TOT_AMT = 0
        TOT_Comm_AMT = 0
        TOT_NETAMT = 0
        ' The grand-total row is always added, even when no rows were read. Each of its figure
        ' cells is painted yellow by making it current first.
        R = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = R + 1
        myform.MSHFlexGrid1.row = R
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(R, 0) = "G TOTAL "
        myform.MSHFlexGrid1.row = R
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The grand quantity is the sum of every salesperson's unrounded quantities.
        myform.MSHFlexGrid1.TextMatrix(R, 2) = Format(G_TOT_QTY, "######0.00")
        myform.MSHFlexGrid1.row = R
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(R, 3) = Format(G_TOT_AMT, "######0.00")
        myform.MSHFlexGrid1.row = R
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The grand commission is the sum of the per-row rounded commissions.
        myform.MSHFlexGrid1.TextMatrix(R, 5) = Format(G_TOT_Comm_AMT, "######0.00")
        If P_Tds <> 0 Then
            myform.MSHFlexGrid1.row = R
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The TDS grand total comes from the TDS accumulators, despite their NETAMT names.
            myform.MSHFlexGrid1.TextMatrix(R, 6) = Format(G_TOT_NETAMT, "########0.00")
            myform.MSHFlexGrid1.row = R
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The grand net commission is derived by subtraction, in the same way as the
            ' subtotals.
            myform.MSHFlexGrid1.TextMatrix(R, 7) = Format(G_TOT_Comm_AMT - G_TOT_NETAMT, "########0.00")
        End If


        ' A LetterFormat of 0 shows the form. Any other value keeps it hidden while the grid is
        ' still fully built.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The caption uses the Date parameters formatted day/month/year; the string dates were
        ' used only inside the SQL.
        myform.Label3.Text = "PRODUCT WISE " & P_RT & " FROM " & Format(cdt1, "dd/MM/yyyy") & " TO " & Format(cdt2, "dd/MM/yyyy")
        myform.Text = "PRODUCT WISE " & P_RT
        ' One empty row is left after the grand total.
        R = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = R + 1
        ' The heading row is frozen. The grid always has at least the heading, the blank row 1,
        ' the grand total and this trailing row, so one fixed row is valid.
        myform.MSHFlexGrid1.FixedRows = 1
        ' The current cell is moved to the top of the data area in the company column.
        myform.MSHFlexGrid1.row = 1
        myform.MSHFlexGrid1.col = 1
        ' The connection is closed only if it actually opened, so a failed open does not produce a
        ' second error here.
        If mcn.State = 1 Then mcn.Close()
    End Function


End Class
