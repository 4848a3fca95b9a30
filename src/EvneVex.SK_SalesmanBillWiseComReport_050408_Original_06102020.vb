' Builds a bill-wise salesman commission report into MSHFlexGrid1 on a late-bound form, reading
' sales and transfer-out invoices through ADODB. For each document table it first assembles six
' UNIONed SELECTs, one per commission rule kind: customer, product, company, product group,
' product level and default. There is a salesman-keyed set and, when account groups are given, a
' set keyed by the salesman's account type. P_RTYPE picks which sets feed an outer query that
' totals each invoice per salesman and percentage. The rows are then walked in salesman order,
' each getting gross, a looked-up collected amount, line value and commission, with bold subtotals
' and a yellow grand total.
Partial Public Class EvneVex
    ''' <summary>
    ''' Parameters as the body uses them. constring opens the connection. p_Dt1 and p_Dt2 are pasted
    ''' between # delimiters as the report period in every query, while cdt1 and cdt2 only feed the
    ''' captions. P_RTYPE selects sales (1), transfers (2) or both (3). P_TParty and P_group are
    ''' inserted verbatim inside IN (...), so each must already be a comma-separated list of SQL
    ''' literals. P_INVNO is used the same way, against the built INV column, when P_RTYPE is 1.
    ''' M_PARA picks where the salesman is read from. LetterFormat 0 shows the form with a progress
    ''' step.
    ''' </summary>
    Sub SK_SalesmanBillWiseComReport_050408_Original_06102020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TParty As Object, ByVal C_TYPE As Object, ByVal P_INVNO As Object, ByVal M_PARA As Integer, ByVal P_group As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With Resume Next every failing statement is skipped silently, so a bad query leaves its
        ' recordset closed and execution continues. The oRs.State checks further down are what
        ' keep the loop from reading a recordset that never opened.
        On Error Resume Next
        Dim Errlog As New clsPmsErrorLog

        ' One connection serves the main report query and every per-invoice collection lookup; it
        ' is closed only near the end of the method.
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Query text for the rule kinds. Odd numbers up to 9, plus 12, read SALE and SALEDETAIL;
        ' even numbers up to 10, plus 13, read TRANSFEROUT and TRANSFEROUTDETAIL. ccomm11 is a
        ' subquery of default percentages. In VB.NET every name in this Dim list is typed String.
        Dim ccomm1, ccomm2, ccomm3, ccomm4, ccomm5, ccomm6, ccomm7, ccomm8, ccomm9, ccomm10, ccomm11, ccomm12, ccomm13 As String
        ' Temp111 and Temp222 hold the account-group unions for sales and transfers; Temp333 and
        ' Temp444 hold the salesman unions. The group pair is assigned only when P_group is not
        ' empty. Otherwise it stays Nothing, which VB compares equal to "" in the tests that
        ' choose mView.
        Dim Temp111, Temp222, Temp333, Temp444 As String
        ' ss accumulates the current salesman's net line value (the amt column) and gg the current
        ' salesman's commission amount. Both are rolled into the grand totals and reset at each
        ' salesman break.
        Dim gg, ad, ss As Double
        ' Current salesman's sum of invoice gross amounts, printed in the GROSS cell of the
        ' subtotal row.
        Dim MyGross As Double
        ' Grand total of the per-salesman ss sums; it fills the COMM VALUE cell of the GRAND TOTAL
        ' row.
        Dim Profit As Double 'varible used for add value
        ' Grand total of the per-salesman BILLAMT sums, printed under COLL AMT in the GRAND TOTAL
        ' row.
        Dim Total_Av As Double 'varible used for add value
        ' Grand total of the per-salesman gg sums, printed under COMM AMT in the GRAND TOTAL row.
        Dim Total_Mc As Double 'varible used for add value
        Dim Total_Mp As Double 'varible used for add value
        ' Grand total of the per-salesman MyGross sums, printed under GROSS in the GRAND TOTAL
        ' row.
        Dim Total_Prof As Double 'varible used for add value
        ' Current salesman's collected amount, summed from the per-invoice adjustvalue lookups
        ' that return a non-null total.
        Dim BILLAMT As Double
        ' The list goes unchanged into the salesman queries as IN (...) against party_1.pname. For
        ' example, P_TParty = 'A','B' limits the salesman rows to those two names.
        Dim mParty As String = P_TParty
        ' Starts as Nothing, which VB treats as "" in the <> test, so the first record always
        ' opens a salesman header.
        Dim oldSalesman As String
        Dim mFilter As String
        Dim mView As String
        ' Index of the grid row being written. It is always read from Rows just before Rows is
        ' incremented, so each new row is appended at the bottom.
        Dim mRow As Integer
        ' Number of invoice rows written for the current salesman; a bold subtotal is emitted only
        ' when it exceeds 1.
        Dim cnt As Integer
        ' Value returned by pmsSetProcess and handed to pmsCloseProcess at the end. It stays 0
        ' when LetterFormat suppresses the progress call.
        Dim lPos As Integer
        ' Salesman column of the current record, compared with oldSalesman to detect a group
        ' change.
        Dim mycurrent_salesman As String
        Dim wchcl As String
        ' Subquery strings over COMMISSIONDETAIL that are spliced into the NOT IN filters of the
        ' rule queries.
        Dim lt_Grp, g_prd_myform, lt_prd, g_Party As String

        ' oRs carries the aggregated report rows; oRs1 is reopened for every invoice to fetch its
        ' collected amount.
        Dim oRs As New ADODB.Recordset
        Dim oRs1 As New ADODB.Recordset

        ' Clear empties the cell text. Rows = 2 then keeps header row 0 and a blank row 1. Data
        ' rows are appended from row 2 onward, and row 1 is selected again at the end.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        ' Six columns: salesman or invoice label, invoice date, gross, collected amount,
        ' commission value and commission amount.
        myform.MSHFlexGrid1.set_Cols(6)
        ' Column 0 carries the salesman name on header rows, the INV text on invoice rows, and the
        ' TOTAL and GRAND TOTAL labels.
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / INV NO")
        myform.MSHFlexGrid1.set_ColWidth(0, 2200)
        ' Alignment 1 is the flex grid's left-centre setting, used for the two text columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        ' The four figure columns share width 1500 and alignment 7, right-centre. Since every
        ' figure is formatted to two decimals, the values line up on the decimal point.
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "COLL AMT")
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "COMM VALUE")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "COMM AMT")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        ' These four subqueries list every company, product group, product code and customer named
        ' anywhere in COMMISSIONDETAIL, regardless of which rule row they belong to. The rule-kind
        ' queries use them to skip lines that another kind could claim. For example, the product
        ' rule drops a line whose customer, company or level appears in any detail row.
        lt_Grp = "SELECT COMPANY FROM COMMISSIONDETAIL "
        lt_prd = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        g_prd_myform = "SELECT PNO1 FROM COMMISSIONDETAIL "
        g_Party = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
        ' Products reachable from any ProdLevel4 in COMMISSIONDETAIL through LevelProducts.
        ' Queries for kinds other than level use this list to drop products that belong to a
        ' commissioned level.
        wchcl = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"
        Dim wchcl1 As String
        Dim wchcl2 As String

        Dim tmp As String
        Dim tmp1 As String
        ' PARTY is joined a third time under the alias P_NAME on the document's customer code.
        ' This lets every query select the customer name alongside the salesman (party_1) and the
        ' product's company (party).
        wchcl1 = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
        wchcl2 = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "
        ' Leading SELECT columns shared by all sale queries. INV joins TYPE and INVNO with a
        ' hyphen, and the loop later recovers the number by taking the text after the fifth
        ' character. The trailing comma lets each query continue the column list.
        tmp = "SALE.TYPE+'-'+SALE.INVNO AS INV," & _
        "INVDATE,SALE.GROSS AS GROSSAMT,"
        ' Same leading columns for transfer-out documents, so sale and transfer queries have
        ' identical column lists and can be UNIONed in the P_RTYPE 3 query.
        tmp1 = "TRANSFEROUT.TYPE+'-'+TRANSFEROUT.INVNO AS INV," & _
        "INVDATE,TRANSFEROUT.GROSS AS GROSSAMT,"

        ' M_PARA = 2 makes the salesman queries read SalesPersonNo from each detail line; any
        ' other value reads it from the document header. The account-group queries use the
        ' detail-line salesman in both branches.
        If M_PARA = 2 Then
            ' Account-group rules are added only when a group list is given. They match
            ' CoMMission.acGroup against the salesman's accounttype, instead of matching
            ' CoMMission.Salesman against the salesman code.
            If P_group <> "" Then
                'Commission on party
                ccomm1 = "SELECT " & tmp & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "')AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                ' Transfer-out twin of the customer rule: the same joins and filters, with
                ' TRANSFEROUT and TRANSFEROUTDETAIL substituted, producing the same columns for
                ' Temp222.
                ccomm2 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ")  AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                'Commission on product
                ccomm3 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl1 & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                ' Transfer-out product rule with the same matching and exclusions.
                ccomm4 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                'Commission on company
                ccomm5 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                ccomm6 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ")  AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                'Commission on group
                ccomm7 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl1 & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                ccomm8 = "SELECT " & tmp1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                'Commission on level
                ccomm9 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & wchcl1 & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
                ccomm10 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
                'Default commission
                ccomm11 = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                ' Default rule for sales: the CoMMission row is joined only by account type, and
                ' its percentage must be one of the ccomm11 default percentages. All five
                ' exclusion subqueries apply here, so the line's customer, company, product, group
                ' and level must not be named anywhere in COMMISSIONDETAIL.
                ccomm12 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND sale.pcode NOT IN(" & g_Party & ") and CoMMissiondetail.CoMMissionper in( " & ccomm11 & ")" & mFilter
                ' Transfer-out default rule, with the same ccomm11 percentage restriction.
                ccomm13 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND transferout.pcode NOT IN(" & g_Party & ") and CoMMissiondetail.CoMMissionper in( " & ccomm11 & ")"
                ' UNION, unlike UNION ALL, drops rows identical in every column. A line matched by
                ' two kinds at the same percentage therefore appears once. At different
                ' percentages it appears twice, and the outer GROUP BY keeps them as separate
                ' report rows.
                Temp111 = ccomm1 & " UNION " & ccomm3 & " UNION " & ccomm5 & " UNION " & ccomm7 & " UNION " & ccomm9 & " UNION " & ccomm12
                ' Account-group transfer union, read when P_RTYPE is 2 or 3.
                Temp222 = ccomm2 & " UNION " & ccomm4 & " UNION " & ccomm6 & " UNION " & ccomm8 & " UNION " & ccomm10 & " UNION " & ccomm13
            End If

            'Commission on party
            ccomm1 = "SELECT " & tmp & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "')AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            ' Transfer-out version of the salesman customer rule, keyed on
            ' TRANSFEROUTDETAIL.SalesPersonNo.
            ccomm2 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            'Commission on product
            ccomm3 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            ccomm4 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            'Commission on company
            ccomm5 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & wchcl1 & "Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            ccomm6 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            'Commission on group
            ccomm7 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (saledetail.SalesPersonNo = CoMMission.Salesman))" & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            ccomm8 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = CoMMission.Salesman))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ")  AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            'Commission on level
            ccomm9 = "SELECT " & tmp & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & wchcl1 & "Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
            ccomm10 = "SELECT " & tmp1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & wchcl2 & "Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
            'Default commission
            ccomm12 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) " & wchcl1 & "  Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
            ccomm13 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) " & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
            ' Temp333 and Temp444 are built on every call, so salesman-keyed rows feed every
            ' report type.
            Temp333 = ccomm1 & " UNION " & ccomm3 & " UNION " & ccomm5 & " UNION " & ccomm7 & " UNION " & ccomm9 & " UNION " & ccomm12
            Temp444 = ccomm2 & " UNION " & ccomm4 & " UNION " & ccomm6 & " UNION " & ccomm8 & " UNION " & ccomm10 & " UNION " & ccomm13
        Else
            ' This account-group block matches the one in the M_PARA = 2 branch and still joins
            ' the salesman through the detail line.
            If P_group <> "" Then
                'Commission on party
                ccomm1 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode) " & wchcl1 & "Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                ccomm2 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & wchcl2 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                'Commission on product
                ccomm3 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                ccomm4 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
                'Commission on company
                ccomm5 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                ccomm6 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ")  AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                'Commission on group
                ccomm7 = "SELECT " & tmp & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & wchcl1 & "  Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                ccomm8 = "SELECT " & tmp1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode)" & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
                'Commission on level
                ccomm9 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & wchcl1 & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
                ccomm10 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & wchcl2 & " Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
                'Default commission
                ccomm11 = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And (CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"
                ' Account-group default rule for sales, restricted to the ccomm11 percentages as
                ' before.
                ccomm12 = "SELECT " & tmp & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & " Where CoMMission.acGroup In (" & P_group & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND sale.pcode NOT IN(" & g_Party & ")and CoMMissiondetail.CoMMissionper in( " & ccomm11 & ")" & mFilter
                ccomm13 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & wchcl2 & "  Where CoMMission.acGroup In (" & P_group & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND transferout.pcode NOT IN(" & g_Party & ") and CoMMissiondetail.CoMMissionper in( " & ccomm11 & ")"
                ' Account-group unions, built only when P_group was supplied.
                Temp111 = ccomm1 & " UNION " & ccomm3 & " UNION " & ccomm5 & " UNION " & ccomm7 & " UNION " & ccomm9 & " UNION " & ccomm12
                Temp222 = ccomm2 & " UNION " & ccomm4 & " UNION " & ccomm6 & " UNION " & ccomm8 & " UNION " & ccomm10 & " UNION " & ccomm13
            End If

            'Commission on party
            ccomm1 = "SELECT " & tmp & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & wchcl1 & "  Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            ' Transfer-out header-keyed customer rule, reading TRANSFEROUT.SalesPersonNo.
            ccomm2 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            'Commission on product
            ccomm3 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            ccomm4 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND transferout.pcode NOT IN(" & g_Party & ")AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ") " & mFilter
            'Commission on company
            ccomm5 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND (product.company = CoMMissiondetail.Company))" & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            ' Transfer-out company rule. It is written in different letter case, but Access SQL
            ' identifiers are case-insensitive, so the same tables are read.
            ccomm6 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  AND TRANSFEROUT.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            'Commission on group
            ccomm7 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = CoMMission.Salesman))" & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND sale.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            ccomm8 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = CoMMission.Salesman))" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ")  AND transferout.pcode NOT IN(" & g_Party & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ")" & mFilter
            'Commission on level
            ccomm9 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & wchcl1 & "Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
            ccomm10 = "SELECT " & tmp1 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & wchcl2 & "Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN('" & lt_prd & "') AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
            'Default commission
            ccomm12 = "SELECT " & tmp & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) " & wchcl1 & " Where party_1.pname In (" & mParty & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND sale.pcode NOT IN(" & g_Party & ")" & mFilter
            ccomm13 = "SELECT " & tmp1 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, transferoutdetail.discount, CoMMissiondetail.CoMMissionper FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman)" & wchcl2 & " Where party_1.pname In (" & mParty & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "#  AND PRODUCT.COMPANY NOT IN(" & lt_Grp & ") AND PRODUCT.PNO1 NOT IN(" & g_prd_myform & ") AND PRODUCT.GROUPNAME NOT IN(" & lt_prd & ") AND PRODUCT.PNO1 NOT IN(" & wchcl & ") AND transferout.pcode NOT IN(" & g_Party & ")" & mFilter
            ' Header-keyed unions for sales and transfers.
            Temp333 = ccomm1 & " UNION " & ccomm3 & " UNION " & ccomm5 & " UNION " & ccomm7 & " UNION " & ccomm9 & " UNION " & ccomm12
            Temp444 = ccomm2 & " UNION " & ccomm4 & " UNION " & ccomm6 & " UNION " & ccomm8 & " UNION " & ccomm10 & " UNION " & ccomm13
        End If
        ' P_RTYPE 1 reports sales only, 2 transfers only and 3 both. Any other value builds no
        ' query, so the Open below fails under Resume Next. The grid then receives only a GRAND
        ' TOTAL row of zeros.
        If P_RTYPE = 1 Then
            If Temp111 = "" Then
                ' Outer query for sales only, limited to the invoices listed in P_INVNO. Grouping
                ' is by invoice, date, salesman, percentage and gross, so amt is the net line
                ' value. Lines of 10 × 50 less a 20 discount and 4 × 25 with no discount give 480
                ' + 100 = 580. An invoice whose lines carry two percentages yields two rows.
                mView = " select distinct INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp333 & ")where inv in(" & P_INVNO & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                ' With account groups, the two sale unions are merged before grouping; UNION again
                ' removes duplicate rows first.
                mView = " select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp333 & " union " & Temp111 & ")where inv in(" & P_INVNO & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If
        ElseIf P_RTYPE = 2 Then
            If Temp222 = "" Then
                ' Transfers only; this report type applies no invoice filter.
                mView = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp444 & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                mView = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp444 & " union " & Temp222 & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If
        ElseIf P_RTYPE = 3 Then
            If Temp222 = "" Then
                ' Both document types. The choice between the two forms depends only on Temp222,
                ' which is always assigned together with Temp111.
                mView = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp333 & " union " & Temp444 & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                mView = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper  from ( " & Temp333 & " union " & Temp111 & " union " & Temp444 & " union " & Temp222 & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If
        End If

        ' A fresh recordset for the report query. The static cursor makes RecordCount return the
        ' real row count, which the MoveFirst guard relies on.
        oRs = Nothing
        oRs = New ADODB.Recordset
        oRs.Open(mView, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' MoveFirst on an empty recordset would raise an error, so it is skipped when the query
        ' returned no rows.
        If oRs.RecordCount > 0 Then
            oRs.MoveFirst()
        End If
        Dim rcnt As Long = oRs.RecordCount
        Dim mhead As String
        ' Heading for the progress step, showing cdt1 and cdt2 as dd/MM/yy.
        mhead = "Commission Report Bill Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Only interactive runs (LetterFormat 0) call pmsSetProcess with the wait message and
        ' heading.
        If LetterFormat = 0 Then
            lPos = pmsSetProcess("Please Wait !!! Preparing Report.....", mhead)
        End If
        ' State 1 is adStateOpen, so a query that failed to open skips the loop entirely. Rows
        ' arrive ordered by salesman, and the break logic depends on that order. Rows for one
        ' salesman must be contiguous, or the same name would get several headers.
        While oRs.State = 1 AndAlso Not oRs.EOF
            mycurrent_salesman = oRs.Fields("salesman").Value
            ' Salesman break: close the previous group, roll its sums into the grand totals and
            ' start a new header.
            If mycurrent_salesman <> oldSalesman Then
                ' A group with a single invoice gets no subtotal, since that row already shows the
                ' totals. With three invoices of gross 100, 250 and 50, the bold TOTAL row shows
                ' 400.00.
                If cnt > 1 Then
                    mRow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = mRow + 1
                    myform.MSHFlexGrid1.row = mRow
                    myform.MSHFlexGrid1.col = 0
                    ' cellfontbold acts on the current cell, so row and col are set before each
                    ' bold cell is written.
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : ")
                    myform.MSHFlexGrid1.row = mRow
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(MyGross, "######0.00"))
                    myform.MSHFlexGrid1.row = mRow
                    myform.MSHFlexGrid1.col = 3
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(BILLAMT, "######0.00"))
                    myform.MSHFlexGrid1.row = mRow
                    myform.MSHFlexGrid1.col = 4
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(ss, "######0.00"))
                    myform.MSHFlexGrid1.row = mRow
                    myform.MSHFlexGrid1.col = 5
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(gg, "######0.00"))
                End If
                ' These sums are rolled in whether or not a subtotal was printed, so
                ' single-invoice salesmen still reach the grand total. On the first record every
                ' sum is still 0.
                Total_Av = Total_Av + BILLAMT
                Profit = Profit + ss ''Comm value add
                Total_Mc = Total_Mc + gg ''comm amt add
                Total_Mp = Total_Mp + ad
                Total_Prof = Total_Prof + MyGross
                ' Per-salesman sums are cleared before the new group's first invoice is added.
                cnt = 0
                BILLAMT = 0
                ss = 0
                gg = 0
                ad = 0
                MyGross = 0
                ' Header row for the new salesman. CellBackColor colours only the cell chosen by
                ' Row and Col, so only the name cell turns yellow.
                mRow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = mRow + 1
                myform.MSHFlexGrid1.Row = mRow
                myform.MSHFlexGrid1.Col = 0
                '---- Yellow 
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mRow, 0, oRs.Fields("salesman").Value)
            End If
            ' Stored after any header is written, so the next record's comparison sees this
            ' salesman.
            oldSalesman = oRs.Fields("salesman").Value
            ' Each aggregated record becomes one invoice row appended below the current group.
            mRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = mRow + 1
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 0, oRs.Fields("INV").Value)
            ' INVDATE is shown as dd/MM/yy, the same format as the captions.
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 1, Format(oRs.Fields("INVDATE").Value, "dd/MM/yy"))

            myform.MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(oRs.Fields("GROSS").Value, "#######0.00"))
            ' Running gross of the current salesman for the subtotal and grand total.
            MyGross = MyGross + oRs.Fields("GROSS").Value

            Dim m_vno As String
            ' INV starting with "SALE-" is treated as a sale, and anything else as a transfer.
            ' Both branches take the text from the sixth character on, so "SALE-1234" yields
            ' "1234" to match against ADJUSTVALUE.TONO.
            If Left(oRs.Fields("INV").Value, 5) = "SALE-" Then
                m_vno = Mid(oRs.Fields("INV").Value, 6, Len(oRs.Fields("INV").Value))
                ' Collected amount: the sum of adjustvalue.amount rows with [type] 15, whose
                ' [money] voucher is dated in the report period and which point at this number
                ' with totype 'Distribution'. The date test in WHERE requires a matching [money]
                ' row despite the LEFT JOIN.
                mView = "SELECT SUM(adjustvalue.amount) AS AMT FROM adjustvalue LEFT JOIN [money] ON [money].mno=adjustvalue.fromno WHERE adjustvalue.[type]=15 AND [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND ADJUSTVALUE.TONO ='" & m_vno & "' and adjustvalue.totype='Distribution'"
            Else
                m_vno = Mid(oRs.Fields("INV").Value, 6, Len(oRs.Fields("INV").Value))
                ' Same lookup for transfer documents, matching totype 'Transferout'.
                mView = "SELECT SUM(adjustvalue.amount) AS AMT FROM adjustvalue LEFT JOIN [money] ON [money].mno=adjustvalue.fromno WHERE adjustvalue.[type]=15 AND [money].mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND ADJUSTVALUE.TONO ='" & m_vno & "' and adjustvalue.totype='Transferout'"
            End If
            oRs1 = Nothing
            ' A new recordset for every invoice; it is closed and released right after the amount
            ' is read.
            oRs1 = New ADODB.Recordset
            oRs1.Open(mView, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' SUM over no matching rows returns Null. In that case the COLL AMT cell stays blank
            ' and BILLAMT is unchanged for an invoice with no collection in the period.
            If Not IsDBNull(oRs1.Fields("amt").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(oRs1.Fields("amt").Value), "########0.00"))
                BILLAMT = BILLAMT + oRs1.Fields("amt").Value
            End If
            ' oRs1 is closed only if it actually opened, then released before the next invoice
            ' creates it again.
            If Not IsNothing(oRs1) Then
                If oRs1.State = 1 Then oRs1.Close()
                oRs1 = Nothing
            End If
            ' COMM VALUE shows the aggregated net line value amt; Val turns the field into a
            ' number before formatting.
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(oRs.Fields("AMT").Value), "########0.00"))
            ss = ss + oRs.Fields("amt").Value
            Dim mvsc As Double : mvsc = 0
            ' Format rounds to two places and the string converts back to Double, so each row's
            ' commission is rounded before it is added to gg. The subtotal therefore equals the
            ' sum of the printed figures. For example, 333.33 × 1.5 / 100 = 4.99995 becomes 5.00.
            mvsc = Format(oRs.Fields("AMT").Value * oRs.Fields("comper").Value / 100, "#######0.00")
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(mvsc, "########0.00"))
            gg = gg + mvsc
            ' Counts invoice rows of the current salesman for the single-invoice subtotal rule.
            cnt = cnt + 1
            ' Advances the cursor; without it the loop would never reach EOF.
            oRs.MoveNext()
        End While
        ' Subtotal for the last salesman, since no break follows the final record. The same
        ' single-invoice rule applies as inside the loop.
        If cnt > 1 Then
            mRow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = mRow + 1
            myform.MSHFlexGrid1.row = mRow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : ")
            myform.MSHFlexGrid1.row = mRow
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(MyGross, "######0.00"))
            myform.MSHFlexGrid1.row = mRow
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(BILLAMT, "######0.00"))
            myform.MSHFlexGrid1.row = mRow
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(ss, "######0.00"))
            myform.MSHFlexGrid1.row = mRow
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(gg, "######0.00"))
        End If
        ' The last group's sums are rolled into the grand totals just as at each break inside the
        ' loop.
        Total_Av = Total_Av + BILLAMT
        BILLAMT = BILLAMT + BILLAMT
        Profit = Profit + ss
        Total_Mc = Total_Mc + gg
        Total_Mp = Total_Mp + ad
        Total_Prof = Total_Prof + MyGross
        cnt = 0
        BILLAMT = 0
        ss = 0
        gg = 0
        ad = 0
        MyGross = 0

        ' Add blank row
        mRow = myform.MSHFlexGrid1.Rows
        ' Blank separator row between the last salesman and the grand total.
        myform.MSHFlexGrid1.Rows = mRow + 1

        ' GRAND TOTAL row. The label cell and each of the four figure cells are coloured yellow
        ' one at a time, because CellBackColor applies only to the cell selected by Row and Col.
        mRow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = mRow + 1
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.Col = 0
        '---- Yellow 
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRow, 0, "GRAND TOTAL : ")
        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' GROSS grand total comes from Total_Prof, the rolled-up MyGross sums.
        myform.MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Total_Prof, "######0.00"))

        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' COLL AMT grand total comes from Total_Av, the rolled-up BILLAMT sums.
        myform.MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Total_Av, "######0.00"))

        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' COMM VALUE grand total comes from Profit, the rolled-up ss sums.
        myform.MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Profit, "######0.00"))

        myform.MSHFlexGrid1.Row = mRow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' COMM AMT grand total comes from Total_Mc, the rolled-up gg sums. It matches the printed
        ' rows because each commission was rounded before being added.
        myform.MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Total_Mc, "######0.00"))

        ' The report recordset is closed only if it reached the open state.
        If Not IsNothing(oRs) Then
            If oRs.State = 1 Then oRs.Close()
            oRs = Nothing
        End If

        ' The caption label is made bold, keeping its current font name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Caption text repeats the report period from cdt1 and cdt2 in dd/MM/yy form.
        myform.Label3.Text = "SalesMan CoMMission Bill Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| SalesMan CoMMission Bill Wise Report (Other Report) ||"
        ' One trailing row is added. FixedRows = 1 keeps only the header fixed, and the selection
        ' moves to row 1, column 1 at the top of the grid.
        mRow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = mRow + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1
        ' Interactive runs show the form; any other LetterFormat leaves it hidden with the grid
        ' already filled.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Log entry with the form title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")

        ' Closes the process step. When LetterFormat skipped pmsSetProcess, lPos is still 0 here.
        Call pmsCloseProcess(lPos)
        ' The connection is closed after all lookups; each oRs1 was already closed inside the
        ' loop.
        cn.Close()

        oRs = Nothing
        oRs1 = Nothing
        ' After the recordset references are dropped, a garbage collection is forced so the ADODB
        ' wrappers can be reclaimed.
        GC.Collect()
    End Sub

End Class
