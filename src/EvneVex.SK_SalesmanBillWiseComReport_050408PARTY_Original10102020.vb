' Fills a form's MSHFlexGrid with a salesman commission report for a date range: one row per
' invoice, customer, salesman and commission rate, with the collected amount and the commission, a
' subtotal per salesman and a grand total. The method first builds Access-style SQL text: six
' UNION-ed selects for each document kind (sale or transfer-out) and each rule source (the
' salesman's own Commission rows, or his account group). Each select matches one rule kind: party,
' product, company, product group, product level or a general rate. P_RTYPE chooses which strings
' feed an outer GROUP BY that sums quantity and net value. A control-break loop then walks that
' result, queries each invoice's collections and writes grid rows, keeping running totals that are
' flushed on every change of salesman and once after the loop.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex


    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced between # delimiters as date literals, so they must already be
    ''' text the database reads as dates; cdt1 and cdt2 only feed the captions. P_TParty and P_group
    ''' are placed raw inside IN (...), so they must be ready-made SQL lists: quoted salesman names,
    ''' and account group values. M_PARA = 2 makes the salesman-specific selects take the salesman
    ''' from each detail line, and any other value takes him from the invoice header. P_RTYPE 1, 2
    ''' or 3 picks sales, transfer-outs or both. LetterFormat 0 shows the form and a progress
    ''' window.
    ''' </summary>
    Sub SK_SalesmanBillWiseComReport_050408PARTY_Original10102020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String _
   , ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TParty As Object, ByVal C_TYPE As Object _
   , ByVal M_PARA As Integer, ByVal P_group As String _
   , ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)


        ' From here on every runtime error is skipped and execution carries on with the next
        ' statement. A failed query, a null field or a bad conversion therefore shows up as blank
        ' cells, zero totals or missing rows, and never as an exception raised to the caller.
        On Error Resume Next

        Dim clsErrorLog As New clsPmsErrorLog
        ' All queries in the method share this single ADODB connection, opened from the caller's
        ' connection string and closed near the end, after every recordset on it has been closed.
        Dim myConnection As New ADODB.Connection

        myConnection.Open(constring)

        Dim billno As Object
        ' The object argument is converted to String once here; every salesman-source select
        ' splices this text into party_1.pname In (...), so the salesman filter is by name, not by
        ' code.
        Dim P_Party As String = P_TParty
        Dim queryString, SaleWord, ToutWord As String
        Dim commandStringcom, commandStringgro, commandStringpro, commandStringparty, commandStringpr05 As String
        Dim commandString, commandString1, selectstring, selectstring1 As String
        Dim Commsiondetailstring, Commsiondetailstring1, Commsiondetailstring2, Commsiondetailstring3, Commsiondetailstring4, Commsiondetailstring5 As String
        Dim commandStringpro1, commandStringpro2, commandStringpro3, commandStringpro4, commandStringper, commandStringpro5, commandStringpro6 As String
        Dim GroupSaleString, GroupToutString, SalesmanSaleString, SalesmanToutString As String
        Dim labelcaptionheading As String
        Dim salesman, OldSalesMan As String

        ' SO_CNT counts the invoice rows written for the current salesman and decides whether a
        ' TOTAL row is drawn for him. Rcnt always holds the index of the row most recently
        ' appended to the grid.
        Dim proCount, billseriessize, SO_CNT, Rcnt As Integer

        ' The c-prefixed totals belong to the current salesman and go back to 0 at each change of
        ' salesman. cTOTDisc and the GR-prefixed totals cover the whole report. By what the loop
        ' adds into them, cTOTPRODDisc holds collected amounts (column 4), cTOTDIST net line
        ' values (column 6) and CTCOMMISSIONAMT rounded commissions (column 7).
        Dim cTOTGROSS, cTOTPRODDisc, cTOTDIST, cTOTDisc, GRDIST, GRCommAmt, GRCommPer, cTOTCOMMISSIONper, GRGross, cCOMMAMT, CTCOMMISSIONAMT As Double

        ' With As New on a list, each of the three names gets its own new Recordset. Each is still
        ' set to Nothing and created again before it is opened, so no recordset is reused while
        ' open.
        Dim myrst1, comrst2, rs As New ADODB.Recordset

        ' The parameter table is read through rs, which stays open until after the report loop;
        ' only its first row is looked at.
        queryString = "select * from parameter"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(queryString, myConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        billseriessize = CInt(rs.Fields("billseriessize").Value)

        ' Clear empties the grid. Setting Rows to 2 leaves header row 0 and one blank row 1. Every
        ' later row is appended at index Rows, so data starts at row 2 and row 1 stays empty.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        ' The eight columns are: 0 salesman name or invoice number, 1 invoice date, 2 customer, 3
        ' invoice gross, 4 collected amount, 5 commission percentage, 6 net line value and 7
        ' commission amount. The three text columns share alignment 1 and the five amount columns
        ' share alignment 7.
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / INV NO")
        myform.MSHFlexGrid1.set_ColWidth(0, 2200)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "COLL AMT")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "COMM %")
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "COMM VALUE")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "COMM AMT")
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

        ' comrst2 first reads the parameter table for the two report words. It is closed again
        ' before being reopened with the report query.
        comrst2 = Nothing
        comrst2 = New ADODB.Recordset
        comrst2.Open("Select * From Parameter", myConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A non-empty setting is wrapped as a quoted SQL literal ending in a hyphen. An empty
        ' setting falls back to the fixed word in the same quoted form.
        If comrst2.Fields("SaleReportWord").Value <> "" Then
            SaleWord = "'" & comrst2.Fields("SaleReportWord").Value & "-'"
        Else
            SaleWord = "'SALE-'"
        End If
        If comrst2.Fields("ToutReportWord").Value <> "" Then
            ToutWord = "'" & comrst2.Fields("ToutReportWord").Value & "-'"
        Else
            ToutWord = "'TOUT-'"
        End If
        comrst2.Close()

        ' These five subqueries list the keys that some CommissionDetail row already names:
        ' companies, product groups, products, customers, and the products of a named level. The
        ' rule selects below splice them into NOT IN conditions, so that a select for one rule
        ' kind can leave out lines that another rule kind's select covers.
        commandStringcom = "SELECT COMPANY FROM COMMISSIONDETAIL "
        ' GNO IS NOT NULL matters wherever this text runs as a real subquery. A NOT IN list
        ' containing a NULL makes the condition unknown for every row, which would drop all rows.
        commandStringgro = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        commandStringpro = "SELECT PNO1 FROM COMMISSIONDETAIL "
        commandStringparty = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
        ' Turns level rules into product numbers: each CommissionDetail.ProdLevel4 is joined to
        ' LevelProducts to get the Pno1 values of that level. DISTINCT removes products listed
        ' under several rules.
        commandStringpr05 = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"

        ' A second copy of PARTY, aliased P_NAME, is joined on the document's PCODE to get the
        ' customer name. Here party is the product's company (comp1) and party_1 is the salesman,
        ' so three roles share one table.
        commandString = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
        commandString1 = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "
        ' INV is TYPE, a hyphen and INVNO, followed by INVDATE and the header GROSS. Every select
        ' in the UNIONs below must give the same eleven columns in the same order (these three,
        ' then customer, company, salesman, product, quantity, rate, discount and CommissionPer),
        ' or the UNION fails.
        selectstring = "SALE.TYPE+'-'+SALE.INVNO AS INV,INVDATE,SALE.GROSS AS GROSSAMT,"
        selectstring1 = "TRANSFEROUT.TYPE+'-'+TRANSFEROUT.INVNO AS INV,INVDATE,TRANSFEROUT.GROSS AS GROSSAMT,"


        ' The M_PARA = 2 branch and the Else branch build the same group selects. They differ only
        ' in the salesman-source selects: here the salesman is linked through
        ' saledetail.SalesPersonNo, one per line, and in the Else branch through
        ' sale.SalesPersonNo, one per invoice.
        If M_PARA = 2 Then

            ' Group selects are built only when account groups were passed. Otherwise
            ' GroupSaleString and GroupToutString stay Nothing, which VB treats as equal to "",
            ' and the outer query falls back to the salesman selects alone.
            If P_group <> "" Then

                ' Group source, party rule. A sale line qualifies when its salesman's accounttype
                ' is a Commission.acGroup listed in P_group and the invoice customer has a
                ' CommissionDetail row under that Commission (same Sno). The date test keeps any
                ' Commission whose validity overlaps the report range at all. For example, with a
                ' report from 1 to 31 March, a rule valid from 20 March to 30 April applies to
                ' every March invoice, including those before the 20th. The line is also held out
                ' when its company, product number or level product is named by any
                ' CommissionDetail row.
                Commsiondetailstring = "SELECT " & selectstring & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                "INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) " & _
                "INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                "INNER JOIN party ON product.company = party.pcode)" & commandString & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "')AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Transfer-out twin of the previous select, with the same joins and filters on
                ' transferout and transferoutdetail and with commandString1 supplying the customer
                ' name. Each sale select and its twin must be kept in step, because P_RTYPE 3
                ' unions them into one grouped query.
                Commsiondetailstring1 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                "INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) " & _
                "INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN " & _
                "party ON product.company = party.pcode) " & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ")  AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Group source, product rule: CommissionDetail.Pno1 equals the line's product, and
                ' the Commission's acGroup equals the salesman's account type. The customer,
                ' company and level-product exclusions apply. The product-number exclusion does
                ' not, since it would remove every row this select exists to find.
                Commsiondetailstring2 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                "ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                "INNER JOIN party ON product.company = party.pcode) " & commandString & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Transfer-out twin of the product-rule select, matching CommissionDetail.Pno1 to
                ' transferoutdetail.pno1 with the same exclusions.
                Commsiondetailstring3 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) " & _
                "AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Group source, company rule: CommissionDetail.Company equals the product's
                ' company, the same party.pcode whose name becomes comp1. The company exclusion is
                ' left out here, while the customer, product-number and level-product exclusions
                ' stay.
                Commsiondetailstring4 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                   "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                   "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                   "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND " & _
                   "(party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & commandString & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                   " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                   " AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Transfer-out twin of the company-rule select.
                Commsiondetailstring5 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                   " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                   "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                   "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND " & _
                   "(party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString1 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                   " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                   " AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ")  AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Group source, product-group rule: CommissionDetail.Gno matches
                ' product.groupname. This select has no group-name condition. It holds out lines
                ' whose company, product, customer or level product has its own CommissionDetail
                ' row.
                commandStringpro1 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                "(party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Transfer-out twin of the product-group select.
                commandStringpro2 = "SELECT " & selectstring1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                "(party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Group source, level rule: LevelProducts ties CommissionDetail.ProdLevel4 to the
                ' products of that level, and the line's product must be one of them. The FROM
                ' clause nests every join pair in parentheses, as Access-style SQL requires when
                ' more than two tables are joined. The level-product exclusion is the one left
                ' out, while company, product-number and customer exclusions stay.
                commandStringpro3 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) " & _
                "INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) " & _
                "AND (LevelProducts.Pno1 = product.pno1))" & commandString & _
                " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND sale.pcode NOT IN(" & commandStringparty & ")"

                ' Transfer-out twin of the level-rule select, joining LevelProducts through
                ' transferoutdetail.pno1.
                commandStringpro4 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) " & _
                "INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) " & _
                "AND (LevelProducts.Pno1 = product.pno1))" & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND transferout.pcode NOT IN(" & commandStringparty & ")"

                ' Rates of general rules: CommissionPer from detail rows that carry an account
                ' group but no salesman, and whose level, party, product and company are all 0 and
                ' whose Gno is null. Only the two general selects that follow read this list.
                commandStringper = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                ' Group source, general rule. The Commission is joined through the salesman's
                ' account group alone, with no CommissionDetail key matched to the line, so every
                ' detail row of that Commission pairs with the line. The IN filter then keeps only
                ' pairs whose CommissionPer equals one of the general rates. Here the group list
                ' is used unquoted, as a subquery, so all five exclusions (company, product,
                ' group, level product and customer) apply.
                commandStringpro5 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode)" & commandString & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND sale.pcode NOT IN(" & commandStringparty & ")" & _
                " and CoMMissiondetail.CoMMissionper in( " & commandStringper & ")"

                ' Transfer-out twin of the general-rule select, with the same rate filter and all
                ' five exclusions.
                commandStringpro6 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode) " & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND transferout.pcode NOT IN(" & commandStringparty & ")" & _
                " and CoMMissiondetail.CoMMissionper in( " & commandStringper & ")"

                ' The six group selects per document kind are joined with UNION, not UNION ALL, so
                ' rows identical in all eleven columns collapse into one. Two detail lines of one
                ' invoice with the same product, quantity, rate, discount and percentage are
                ' therefore counted once.
                GroupSaleString = Commsiondetailstring & " UNION " & Commsiondetailstring2 & " UNION " & Commsiondetailstring4 & " UNION " & commandStringpro1 & " UNION " & commandStringpro3 & " UNION " & commandStringpro5
                GroupToutString = Commsiondetailstring1 & " UNION " & Commsiondetailstring3 & " UNION " & Commsiondetailstring5 & " UNION " & commandStringpro2 & " UNION " & commandStringpro4 & " UNION " & commandStringpro6

            End If


            ' Salesman source, party rule (M_PARA = 2): Commission.Salesman must be the pcode of
            ' the line's salesman, taken from saledetail.SalesPersonNo, and his name must appear
            ' in P_Party. Otherwise it mirrors the group party select, with the same date-overlap
            ' test and exclusions.
            Commsiondetailstring = "SELECT " & selectstring & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
            " FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
            " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
            " INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode)" & _
            " INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
            " INNER JOIN party ON product.company = party.pcode) " & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
            " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "')AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Transfer-out twin of the salesman party select, with the salesman taken from
            ' transferoutdetail.SalesPersonNo.
            Commsiondetailstring1 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
               " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
               " INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode)" & _
               " INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
               " INNER JOIN party ON product.company = party.pcode) " & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Salesman source, product rule. The FROM starts with the CommissionDetail–Commission
            ' pair and joins the document side to it in one ON clause that matches both the
            ' salesman pcode and the detail's Pno1. Exclusions are customer, company and level
            ' product.
            Commsiondetailstring2 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
             " FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
             " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
             " INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
             " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
             " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Transfer-out twin of the salesman product select.
            Commsiondetailstring3 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
             " FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
             " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
             " INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
             " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
             " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Salesman source, company rule. The salesman is matched through
            ' saledetail.SalesPersonNo = Commission.Salesman directly. This is the same key as
            ' party_1.pcode because of the earlier join. Exclusions are customer, product number
            ' and level product.
            Commsiondetailstring4 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
               " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
               " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
               " ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & commandString & "Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Transfer-out twin of the salesman company select, matching through
            ' transferoutdetail.SalesPersonNo.
            Commsiondetailstring5 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
               " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
               " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
               " ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Salesman source, product-group rule: CommissionDetail.Gno equals product.groupname
            ' for the line's salesman. Exclusions are company, product number, customer and level
            ' product.
            commandStringpro1 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
               " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
               " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
               " ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman))" & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Transfer-out twin of the salesman group select.
            commandStringpro2 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ")" & _
                "  AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Salesman source, level rule: LevelProducts is joined last, on both the detail's
            ' ProdLevel4 and the line's product. A product that belongs to several levels named by
            ' this salesman's rules can pair with each of them.
            commandStringpro3 = "SELECT " & selectstring & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (product.pno1 = LevelProducts.Pno1))" & commandString & "Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND sale.pcode NOT IN(" & commandStringparty & ")"

            ' Transfer-out twin of the salesman level select.
            commandStringpro4 = "SELECT " & selectstring1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (product.pno1 = LevelProducts.Pno1))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND transferout.pcode NOT IN(" & commandStringparty & ")"

            ' Salesman source, general rule. Only Commission.Salesman is matched, and no
            ' CommissionPer filter follows, unlike the group general select. Every detail row of
            ' each matching Commission therefore pairs with the line, and each distinct percentage
            ' becomes its own grouped row, after the five exclusions are applied.
            commandStringpro5 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON saledetail.SalesPersonNo = CoMMission.Salesman) " & commandString & "  Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND sale.pcode NOT IN(" & commandStringparty & ")"

            ' Transfer-out twin of the salesman general select.
            commandStringpro6 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON transferoutdetail.SalesPersonNo = CoMMission.Salesman)" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND transferout.pcode NOT IN(" & commandStringparty & ")"

            ' The salesman strings are built whatever P_group holds. The P_RTYPE block adds the
            ' group strings to them only when those strings are non-empty.
            SalesmanSaleString = Commsiondetailstring & " UNION " & Commsiondetailstring2 & " UNION " & Commsiondetailstring4 & " UNION " & commandStringpro1 & " UNION " & commandStringpro3 & " UNION " & commandStringpro5
            SalesmanToutString = Commsiondetailstring1 & " UNION " & Commsiondetailstring3 & " UNION " & Commsiondetailstring5 & " UNION " & commandStringpro2 & " UNION " & commandStringpro4 & " UNION " & commandStringpro6

        Else

            ' These group selects repeat the M_PARA = 2 ones almost word for word. The salesman
            ' still comes from the detail line's SalesPersonNo, even though this branch's salesman
            ' selects use the header.
            If P_group <> "" Then

                ' Group source, party rule, with the same joins, date-overlap test and exclusions
                ' as in the M_PARA = 2 branch.
                Commsiondetailstring = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode)" & _
                " INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
                " INNER JOIN party ON product.company = party.pcode) " & commandString & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Transfer-out twin of the group party select.
                Commsiondetailstring1 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode)" & _
                " INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
                " INNER JOIN party ON product.company = party.pcode)" & commandString1 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Group source, product rule, with the product-number exclusion left out.
                Commsiondetailstring2 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup))" & _
                " INNER JOIN party ON product.company = party.pcode)" & commandString & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Transfer-out twin of the group product select.
                Commsiondetailstring3 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1)" & _
                " AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

                ' Group source, company rule, with the company exclusion left out.
                Commsiondetailstring4 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND" & _
                " (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & commandString & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Transfer-out twin of the group company select.
                Commsiondetailstring5 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND" & _
                " (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ")  AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Group source, product-group rule, with no group-name condition.
                commandStringpro1 = "SELECT " & selectstring & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND" & _
                " (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & commandString & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Transfer-out twin of the group product-group select.
                commandStringpro2 = "SELECT " & selectstring1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND" & _
                " (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

                ' Group source, level rule through LevelProducts, with the level-product exclusion
                ' left out.
                commandStringpro3 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (LevelProducts.Pno1 = product.pno1))" & commandString & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND sale.pcode NOT IN(" & commandStringparty & ")"

                ' Transfer-out twin of the group level select.
                commandStringpro4 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (LevelProducts.Pno1 = product.pno1))" & commandString1 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND transferout.pcode NOT IN(" & commandStringparty & ")"

                ' The same general-rate list as in the M_PARA = 2 branch, which the two general
                ' selects below use.
                commandStringper = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                ' Group source, general rule: rows pass only when their CommissionPer is one of
                ' the general rates. The text joins the closing parenthesis directly to "and",
                ' which SQL still parses.
                commandStringpro5 = "SELECT " & selectstring & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode)" & commandString & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND sale.pcode NOT IN(" & commandStringparty & ")" & _
                "and CoMMissiondetail.CoMMissionper in( " & commandStringper & ")"

                ' Transfer-out twin of the group general select.
                commandStringpro6 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo)" & _
                " INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup)" & _
                " INNER JOIN party ON product.company = party.pcode)" & commandString1 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND transferout.pcode NOT IN(" & commandStringparty & ")" & _
                " and CoMMissiondetail.CoMMissionper in( " & commandStringper & ")"

                ' UNION of the six group selects per document kind, with the same duplicate
                ' collapsing as in the other branch.
                GroupSaleString = Commsiondetailstring & " UNION " & Commsiondetailstring2 & " UNION " & Commsiondetailstring4 & " UNION " & commandStringpro1 & " UNION " & commandStringpro3 & " UNION " & commandStringpro5
                GroupToutString = Commsiondetailstring1 & " UNION " & Commsiondetailstring3 & " UNION " & Commsiondetailstring5 & " UNION " & commandStringpro2 & " UNION " & commandStringpro4 & " UNION " & commandStringpro6

            End If

            ' Else branch, salesman source, party rule: party_1 is joined on sale.SalesPersonNo,
            ' the invoice header. Every line of an invoice therefore goes to one salesman,
            ' whatever each detail line records, and Commission.Salesman must be that header
            ' salesman.
            Commsiondetailstring = "SELECT " & selectstring & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
            " FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
            " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
            " INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode)" & _
            " INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
            " INNER JOIN party ON product.company = party.pcode)" & commandString & "  Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
            " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Transfer-out twin, with the salesman taken from the transferout header.
            Commsiondetailstring1 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
               " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo)" & _
               " INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode)" & _
               " INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno))" & _
               " INNER JOIN party ON product.company = party.pcode)" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Salesman source, product rule through the header salesman, with the product-number
            ' exclusion left out.
            Commsiondetailstring2 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
             " FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
             " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
             " INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
             " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
             " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Transfer-out twin of the header-salesman product select.
            Commsiondetailstring3 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
             " FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
             " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo)" & _
             " INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
             " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
             " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND transferout.pcode NOT IN(" & commandStringparty & ")AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") "

            ' Salesman source, company rule: sale.SalesPersonNo is matched straight to
            ' Commission.Salesman.
            Commsiondetailstring4 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
               " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
               " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
               " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
               " ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Transfer-out twin of the header-salesman company select. Its table names are written
            ' in different letter case, which makes no difference because table and column names
            ' are not case-sensitive here.
            Commsiondetailstring5 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
              " And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "# " & _
              " AND TRANSFEROUT.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Salesman source, product-group rule through the header salesman.
            commandStringpro1 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
               " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
               " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
               " ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman))" & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
               " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
               " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND sale.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Transfer-out twin of the header-salesman group select.
            commandStringpro2 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman))" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ")" & _
                "  AND transferout.pcode NOT IN(" & commandStringparty & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ")"

            ' Salesman source, level rule, with LevelProducts joined last on level and product.
            commandStringpro3 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (product.pno1 = LevelProducts.Pno1))" & commandString & "Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND sale.pcode NOT IN(" & commandStringparty & ")"

            ' Transfer-out twin of the header-salesman level select.
            commandStringpro4 = "SELECT " & selectstring1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4)" & _
                " AND (product.pno1 = LevelProducts.Pno1))" & commandString1 & "Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN('" & commandStringgro & "') AND transferout.pcode NOT IN(" & commandStringparty & ")"

            ' Salesman source, general rule through the header salesman. As in the other branch,
            ' every detail row of a matching Commission pairs with the line, with no rate filter.
            commandStringpro5 = "SELECT " & selectstring & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                " INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON sale.SalesPersonNo = CoMMission.Salesman) " & commandString & " Where party_1.pname In (" & P_Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND sale.pcode NOT IN(" & commandStringparty & ")"

            ' Transfer-out twin of the header-salesman general select.
            commandStringpro6 = "SELECT " & selectstring1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper" & _
                " FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo)" & _
                " INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno)" & _
                " ON transferout.SalesPersonNo = CoMMission.Salesman)" & commandString1 & " Where party_1.pname In (" & P_Party & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                " AND PRODUCT.COMPANY NOT IN(" & commandStringcom & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpro & ") AND PRODUCT.GROUPNAME NOT IN(" & commandStringgro & ") AND PRODUCT.PNO1 NOT IN(" & commandStringpr05 & ") AND transferout.pcode NOT IN(" & commandStringparty & ")"

            ' The header-salesman selects are combined the same way as in the M_PARA = 2 branch,
            ' so the P_RTYPE block below needs no knowledge of which branch ran.
            SalesmanSaleString = Commsiondetailstring & " UNION " & Commsiondetailstring2 & " UNION " & Commsiondetailstring4 & " UNION " & commandStringpro1 & " UNION " & commandStringpro3 & " UNION " & commandStringpro5
            SalesmanToutString = Commsiondetailstring1 & " UNION " & Commsiondetailstring3 & " UNION " & Commsiondetailstring5 & " UNION " & commandStringpro2 & " UNION " & commandStringpro4 & " UNION " & commandStringpro6

        End If

        ' The outer query gives one row per invoice, customer, salesman, rate and gross. qty sums
        ' the quantities and amt sums quantity*rate - discount. For example, lines of 10 x 5.00
        ' less 2.00 and 4 x 10.00 less 0 at 2% give amt 88.00. Ordering by partyname first keeps
        ' each salesman's rows together, which the control-break loop depends on. Any P_RTYPE
        ' other than 1, 2 or 3 leaves queryString holding the parameter query.
        If P_RTYPE = 1 Then
            ' P_RTYPE 1 reports sales. Without group strings, the derived table holds the salesman
            ' selects alone.
            If GroupSaleString = "" Then
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanSaleString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            Else
                ' A salesman row and a group row with identical columns collapse in this UNION. If
                ' they differ only in the rate, they stay as separate grouped rows.
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanSaleString & " union " & GroupSaleString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            End If

        ElseIf P_RTYPE = 2 Then

            ' P_RTYPE 2 reports transfer-outs, with the same fallback when no group string was
            ' built.
            If GroupToutString = "" Then
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanToutString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            Else
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanToutString & " union " & GroupToutString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            End If

        ElseIf P_RTYPE = 3 Then

            ' P_RTYPE 3 puts sales and transfer-outs in one derived table. The check looks only at
            ' GroupSaleString, which is set together with GroupToutString.
            If GroupSaleString = "" Then
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanSaleString & "  union " & SalesmanToutString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            Else
                queryString = "select INV,INVDATE,PNAME,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SalesmanSaleString & " union " & GroupSaleString & " union " & SalesmanToutString & " union " & GroupToutString & ") group by INV,INVDATE,PNAME,partyname,commissionper,GROSSAMT order by partyname,PNAME,INV,INVDATE"
            End If
        End If

        ' Reopens comrst2 with the report query. The static cursor supports the EOF test and
        ' MoveNext used by the loop.
        comrst2 = Nothing
        comrst2 = New ADODB.Recordset
        comrst2.Open(queryString, myConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Both dates are shown as dd/MM/yy. This heading goes to the progress window, and a
        ' near-identical text is written to Label3 at the end.
        labelcaptionheading = "Salesman CoMMission Party Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")


        ' The progress window opens only when LetterFormat is 0. Otherwise proCount stays 0, and
        ' that 0 is what pmsCloseProcess receives at the end.
        If LetterFormat = 0 Then proCount = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", labelcaptionheading)

        ' Control-break loop over the grouped rows. A change in the salesman column closes the
        ' previous salesman's block and opens a new one before the row itself is written.
        Do While Not comrst2.EOF

            salesman = comrst2.Fields("salesman").Value
            ' OldSalesMan starts as Nothing, so the first row always counts as a change and writes
            ' the first yellow salesman row.
            If salesman <> OldSalesMan Then
                ' A TOTAL row is drawn only when the finished salesman had at least two invoice
                ' rows. With a single row his figures are not repeated, but they still go into the
                ' grand totals just below.
                If SO_CNT > 1 Then
                    Rcnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Rcnt + 1
                    myform.MSHFlexGrid1.row = Rcnt
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.cellfontbold = True
                    ' Each cell is selected through row and col before its text is set, so that
                    ' cellfontbold applies to that single cell. Columns 0, 3, 4, 6 and 7 are set,
                    ' and the percentage column gets no total.
                    myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "TOTAL : ")

                    myform.MSHFlexGrid1.row = Rcnt
                    myform.MSHFlexGrid1.col = 3
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 3, Format(cTOTGROSS, "######0.00"))

                    myform.MSHFlexGrid1.row = Rcnt
                    myform.MSHFlexGrid1.col = 4
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 4, Format(cTOTPRODDisc, "######0.00"))

                    myform.MSHFlexGrid1.row = Rcnt
                    myform.MSHFlexGrid1.col = 6
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 6, Format(cTOTDIST, "######0.00"))

                    myform.MSHFlexGrid1.row = Rcnt
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 7, Format(CTCOMMISSIONAMT, "######0.00"))
                End If
                ' The finished salesman is added to the grand totals on every change, including
                ' the first row. At that point all per-salesman totals are still 0, so nothing is
                ' added.
                cTOTDisc = cTOTDisc + cTOTPRODDisc
                GRDIST = GRDIST + cTOTDIST
                GRCommAmt = GRCommAmt + CTCOMMISSIONAMT
                GRCommPer = GRCommPer + cTOTCOMMISSIONper
                GRGross = GRGross + cTOTGROSS

                ' The per-salesman totals are reset only after they have been written and added to
                ' the grand totals. Resetting them earlier would lose that salesman's figures.
                SO_CNT = 0
                cTOTPRODDisc = 0
                cTOTDIST = 0
                CTCOMMISSIONAMT = 0
                cTOTCOMMISSIONper = 0
                cTOTGROSS = 0

                ' A yellow row with only the salesman's name in column 0 heads his block. His
                ' invoice rows follow beneath it.
                Rcnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Rcnt + 1
                myform.MSHFlexGrid1.Row = Rcnt
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 0, comrst2.Fields("salesman").Value)
            End If
            OldSalesMan = comrst2.Fields("salesman").Value

            ' One grid row is appended per grouped row. Column 0 gets the INV text, for example a
            ' document type, a hyphen and the invoice number.
            Rcnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = Rcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 0, comrst2.Fields("INV").Value)

            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 1, Format(comrst2.Fields("INVDATE").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 2, comrst2.Fields("PNAME").Value)

            ' GROSS is the invoice header total and is repeated on every grouped row of that
            ' invoice. An invoice split into two rows by two commission rates therefore adds its
            ' gross twice to cTOTGROSS.
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 3, Format(comrst2.Fields("GROSS").Value, "#######0.00"))
            cTOTGROSS = cTOTGROSS + comrst2.Fields("GROSS").Value

            ' INV texts starting with SALE- are matched against adjustments of totype
            ' Distribution, and all others against Transferout. Mid from position 6 drops the
            ' first five characters, so SALE-1045 gives 1045. Only a four-character type plus
            ' hyphen leaves exactly the invoice number.
            If Left(comrst2.Fields("INV").Value, 5) = "SALE-" Then
                billno = Mid(comrst2.Fields("INV").Value, 6, Len(comrst2.Fields("INV").Value))
                ' The collected amount is the sum of adjustvalue rows of type 15 whose money date
                ' lies in the report range and whose TONO is this invoice number. Single quotes in
                ' billno are doubled so the string literal stays intact. Collections dated outside
                ' the range are not counted.
                queryString = "SELECT SUM(adjustvalue.amount) AS AMT FROM adjustvalue LEFT JOIN [money] ON [money].mno=adjustvalue.fromno WHERE adjustvalue.[type]=15 AND [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND ADJUSTVALUE.TONO ='" & Replace(billno, "'", "''") & "' and adjustvalue.totype='Distribution'"
            Else
                billno = Mid(comrst2.Fields("INV").Value, 6, Len(comrst2.Fields("INV").Value))
                queryString = "SELECT SUM(adjustvalue.amount) AS AMT FROM adjustvalue LEFT JOIN [money] ON [money].mno=adjustvalue.fromno WHERE adjustvalue.[type]=15 AND [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND ADJUSTVALUE.TONO ='" & Replace(billno, "'", "''") & "' and adjustvalue.totype='Transferout'"
            End If
            ' A fresh recordset is opened for every grid row, so the report runs one extra query
            ' per invoice row. It is closed again before the next row.
            myrst1 = Nothing
            myrst1 = New ADODB.Recordset
            myrst1.Open(queryString, myConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' SUM over no matching rows returns NULL. An invoice with nothing collected therefore
            ' leaves column 4 blank and adds nothing to the collected totals. Val turns the value
            ' into a Double before it is formatted and added.
            If IsDBNull(myrst1.Fields("amt").Value) = False Then

                myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 4, Format(Val(myrst1.Fields("amt").Value), "########0.00"))

                cTOTPRODDisc = cTOTPRODDisc + Val(myrst1.Fields("amt").Value)

            End If
            If IsNothing(myrst1) = False Then
                If myrst1.State = 1 Then myrst1.Close()
                myrst1 = Nothing
            End If

            ' The rate is shown with two decimals. No percentage is totalled at subtotal or
            ' grand-total level.
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 5, Format(comrst2.Fields("comper").Value, "########0.00"))

            ' Column 6 shows amt, the summed net line value for this grouped row, and it is also
            ' added to the salesman's net total.
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 6, Format(comrst2.Fields("AMT").Value, "########0.00"))
            cTOTDIST = cTOTDIST + comrst2.Fields("amt").Value
            cCOMMAMT = 0
            ' The commission is rounded through Format: amt * rate / 100 becomes two-decimal text,
            ' which is converted back to Double on assignment. For example, amt 123.45 at 2% is
            ' 2.469, stored as 2.47. Because the totals add these rounded values, every subtotal
            ' equals the sum of the amounts shown above it.
            cCOMMAMT = Format((comrst2.Fields("AMT").Value * comrst2.Fields("comper").Value) / 100, "#######0.00")

            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 7, Format(cCOMMAMT, "########0.00"))
            CTCOMMISSIONAMT = CTCOMMISSIONAMT + cCOMMAMT
            ' SO_CNT counts grouped rows, not distinct invoices, so an invoice split by rate
            ' counts twice toward the two-row threshold for a TOTAL row.
            SO_CNT = SO_CNT + 1
            comrst2.MoveNext()

        Loop

        ' The last salesman never meets a change of name inside the loop, so his TOTAL row is
        ' written here, under the same two-row rule.
        If SO_CNT > 1 Then
            Rcnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = Rcnt + 1
            myform.MSHFlexGrid1.row = Rcnt
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "TOTAL : ")

            myform.MSHFlexGrid1.row = Rcnt
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 3, Format(cTOTGROSS, "######0.00"))

            myform.MSHFlexGrid1.row = Rcnt
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 4, Format(cTOTPRODDisc, "######0.00"))

            myform.MSHFlexGrid1.row = Rcnt
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 6, Format(cTOTDIST, "######0.00"))

            myform.MSHFlexGrid1.row = Rcnt
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 7, Format(CTCOMMISSIONAMT, "######0.00"))
        End If
        ' The parameter recordset opened at the start is closed here. State 1 means open, and
        ' closing a recordset that is already closed would raise an error.
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' The last salesman's totals are added to the grand totals and then cleared, in the same
        ' order as on a change of salesman. With an empty result every value is still 0, so the
        ' grand totals come out as 0.00.
        cTOTDisc = cTOTDisc + cTOTPRODDisc
        GRDIST = GRDIST + cTOTDIST
        GRCommAmt = GRCommAmt + CTCOMMISSIONAMT
        GRCommPer = GRCommPer + cTOTCOMMISSIONper
        GRGross = GRGross + cTOTGROSS

        SO_CNT = 0
        cTOTPRODDisc = 0
        cTOTDIST = 0
        CTCOMMISSIONAMT = 0
        cTOTCOMMISSIONper = 0
        cTOTGROSS = 0

        ' An empty spacer row separates the last block from the grand-total row.
        Rcnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = Rcnt + 1

        ' The GRAND TOTAL row fills columns 0, 3, 4, 6 and 7 with a yellow background. cTOTDisc
        ' carries the collected amounts across all salesmen.
        Rcnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = Rcnt + 1
        myform.MSHFlexGrid1.Row = Rcnt
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 0, "GRAND TOTAL : ")

        myform.MSHFlexGrid1.Row = Rcnt
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 3, Format(GRGross, "######0.00"))

        myform.MSHFlexGrid1.Row = Rcnt
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 4, Format(cTOTDisc, "######0.00"))

        myform.MSHFlexGrid1.Row = Rcnt
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 6, Format(GRDIST, "######0.00"))

        myform.MSHFlexGrid1.Row = Rcnt
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Rcnt, 7, Format(GRCommAmt, "######0.00"))

        ' The report recordset is closed only after the loop and all totals have finished reading
        ' from it.
        If IsNothing(comrst2) = False Then
            If comrst2.State = 1 Then comrst2.Close()
            comrst2 = Nothing
        End If
        ' Builds a new Font from Label3's current name and size to make the caption bold, since a
        ' Font's style cannot be changed in place.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "SalesMan Commission Party Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| SalesMan Commission Party Wise (Other Report) ||"

        ' One more blank row goes at the bottom. FixedRows = 1 keeps the header fixed when
        ' scrolling, and Row and Col are set to 1 to place the current cell just below the header.
        Rcnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = Rcnt + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1

        ' When LetterFormat is not 0 the grid is still filled but the form is hidden, leaving the
        ' finished grid for the caller to use.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        ' Logs the form title with at most the first 200 characters of the caption, using the
        ' caller's connection string and operator name.
        Call SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes the progress window. It receives 0 when no window was opened.
        Call SK_ModGlobal.pmsCloseProcess(proCount)

        ' myform and M_PARA are ByVal parameters, so clearing them changes only this method's
        ' copies. The caller's form reference and argument are unaffected.
        myform = Nothing

        ' The connection is closed only after every recordset on it has been closed.
        myConnection.Close()
        comrst2 = Nothing
        M_PARA = 0
        rs = Nothing

        ' Forces a garbage collection once all the local ADODB references have been dropped.
        GC.Collect()


    End Sub

End Class
