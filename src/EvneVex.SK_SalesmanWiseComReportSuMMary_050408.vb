' Builds a salesman-wise commission summary for a date range and writes it into the grid of the
' form it is given. The method puts together Access SQL text for six kinds of commission rule:
' customer, product, company, product group, product level and a general rate. It builds them once
' for salesmen picked by account group and once for salesmen picked by name, unions them, and
' groups the detail lines per invoice and commission percentage. It then walks the grouped rows in
' salesman order, summing gross, net value and commission for each salesman. When asked, it
' deducts credit-note and return amounts matched to each invoice, then writes one grid row per
' salesman and a yellow grand-total row. The form passed in must expose MSHFlexGrid1 and Label3,
' and the connection string must reach a database that accepts Access syntax such as #date#
' literals, isnull and ucase.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
    ''' <summary>
    ''' Fills myform's grid for the period p_Dt1..p_Dt2; these two strings go straight into #...#
    ''' date literals, so they must be in a form the database parses as dates, while cdt1 and cdt2
    ''' are used only for the headings. P_RTYPE 1 reports sales, 2 transfer-outs and 3 both.
    ''' P_TParty and P_group are pasted inside SQL IN (...) lists, so they must already be
    ''' comma-separated and quoted as the columns need. M_PARA = 2 takes the salesman from the
    ''' detail line in every query; other values take it from the invoice header in most queries.
    ''' W_CHECK = 1 turns on credit adjustment, and LetterFormat = 0 shows the form and a progress
    ''' indicator.
    ''' </summary>
    Public Sub SK_SalesmanWiseComReportSuMMary_050408(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TParty As Object, ByVal C_TYPE As Object, ByVal M_PARA As Integer, ByVal PROD_LEVEL As Object, ByVal W_CHECK As Integer, ByVal P_group As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' From here on any failing statement is skipped and execution carries on with the next
        ' one. Only the main recordset Open further down tests Err, so a failure anywhere else,
        ' for example in the credit lookup inside the loop, shows up only as missing or zero
        ' figures in the grid, never as an error.
        On Error Resume Next
        Dim er As New clsPmsErrorLog
        ' One connection serves the main query and every per-invoice credit lookup. It is closed
        ' on the early exit after a failed main query and again at the end of the method.
        Dim objCon1 As ADODB.Connection
        ' Commission for the salesman currently being summed: the sum of each row's rounded
        ' commission minus the commission on any credit for that row. It is written to column 3
        ' and reset at each change of salesman.
        Dim TOT_COMM As Double
        ' In VB.NET all three names here are Double. TOTAMT is the current salesman's net line
        ' value after credits, shown in column 2. NEWTAMT3 holds the commission on the current
        ' row's credit amount.
        Dim TOTDIS, NEWTAMT3, TOTAMT As Double
        ' TOTAMT1 adds up the invoice GROSS values for the current salesman (column 1). TOTFAMT
        ' carries the grand total of those per-salesman gross sums for the last row.
        Dim TOTAMT1 As Double, TOTFAMT As Double
        ' Grand total of column 2: each salesman's TOTAMT is added to it at the change of salesman
        ' and again after the loop.
        Dim TOTFreeAMT As Double
        ' Grand total of commission (column 3), built from each salesman's TOT_COMM when that
        ' salesman's row is written.
        Dim TOTAMT3 As Double
        Dim TOTDIS1 As Double
        Dim TOT_COMM1 As Double
        ' Credit or return amount found for the current invoice row. It stays 0 for every row when
        ' W_CHECK is not 1, because only the credit branch ever assigns it.
        Dim Cr_Amt As Double
        ' Commission percentage of the current grouped row, read again from the main recordset
        ' when a credit is found.
        Dim C_RATE As Double
        ' Commission for a single grouped row, rounded to two decimals by passing it through
        ' Format.
        Dim NEWTOT As Double
        Dim TOTQTY As Integer
        ' PQR4 holds the salesman whose totals are being built and PQR5 the salesman of the row
        ' just read. A difference between them is the signal to write out a grid row.
        Dim PQR4 As String, PQR5 As String
        ' Invoice key in the form TYPE-INVNO, taken from the INV column and matched against
        ' adjustment records in the credit lookup.
        Dim CR_NO As String
        ' Index of the grid row about to be filled. It is always taken from the current Rows count
        ' just before Rows is increased by one.
        Dim total_party As Integer
        Dim total_records As Long
        Dim ProcessBarIndex As Integer
        Dim HeadingofReport As String
        Dim Party As String
        Dim ProdLevel4 As String
        ' In VB.NET all four are String. They hold the join to the customer party (P_NAME) and the
        ' leading select columns, one version for sales and one for transfer-outs.
        Dim PartyName, PartyName1, Partyname2, Partyname3 As String
        ' Query1 to Query5 are subqueries listing the keys used by commission detail rows. Query7
        ' is reused: first for the main grouped query and later for each credit lookup.
        Dim Query1, Query2, Query3, Query4, Query5 As String
        Dim Query7 As String
        Dim Query8, Query9, Query10, Query11, Query12, Query13 As String
        Dim Query14, Query15, Query16, Query17, Query18, Query19 As String
        Dim ComPer As String
        ' SaleGroupQuery and ToutGroupQuery stay empty unless P_group is given. The P_RTYPE block
        ' below uses that emptiness to decide whether the group unions are added.
        Dim SaleGroupQuery, ToutGroupQuery, SaleQuery, ToutQuery As String
        objCon1 = New ADODB.Connection
        ' Opens the connection before any SQL is built, so a bad connection string only comes to
        ' light when the main query fails.
        objCon1.Open(constring)
        Dim objRs1 As New ADODB.Recordset
        Dim objRs2 As New ADODB.Recordset
        ' Option Strict Off lets the Object argument be assigned to a String without an explicit
        ' conversion. The result is pasted unchanged into every salesman-name IN list.
        Party = P_TParty
        With myform
        ' With PROD_LEVEL set to "12,15", every rule query gets " AND Product.Pno1 IN(12,15)" on
        ' its end, which limits the report to those product numbers. An empty value adds nothing.
        If PROD_LEVEL <> "" Then
            ProdLevel4 = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            ProdLevel4 = ""
        End If
        ' Clear also wipes the header captions, so they are written again below. Rows = 1 leaves
        ' only the header row before the data rows are added.
        .MSHFlexGrid1.Clear()
        .MSHFlexGrid1.Rows = 1
        .MSHFlexGrid1.set_Cols(4)
        .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN NAME")
        .MSHFlexGrid1.set_ColWidth(0, 2500)
        ' Alignment code 1 is the grid's left-centre setting. The numeric columns below use 7,
        ' right-centre, so the amounts line up on the decimal point.
        .MSHFlexGrid1.set_ColAlignment(0, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        .MSHFlexGrid1.set_TextMatrix(0, 1, "GROSS")
        .MSHFlexGrid1.set_ColWidth(1, 1500)
        .MSHFlexGrid1.set_ColAlignment(1, 7)
        .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

        .MSHFlexGrid1.set_TextMatrix(0, 2, "COMM VALUE")
        .MSHFlexGrid1.set_ColWidth(2, 1500)
        .MSHFlexGrid1.set_ColAlignment(2, 7)
        .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        .MSHFlexGrid1.set_TextMatrix(0, 3, "COMM AMT")
        .MSHFlexGrid1.set_ColWidth(3, 1500)
        .MSHFlexGrid1.set_ColAlignment(3, 7)
        .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        ' Query1, Query3 and Query4 list the company, product and customer keys found in
        ' Commissiondetail. The rule queries use them in NOT IN tests, which check the sale line
        ' against the other rule kinds' keys.
        Query1 = "SELECT COMPANY FROM COMMISSIONDETAIL "
        ' GNO IS NOT NULL keeps nulls out of this list. In SQL, a NOT IN test against a list that
        ' holds a NULL matches no row at all.
        Query2 = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
        Query3 = "SELECT PNO1 FROM COMMISSIONDETAIL "
        Query4 = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
        ' Product-level rules point at a level number, not a product, so this subquery turns each
        ' such level into its product numbers through LevelProducts. The NOT IN tests can then
        ' compare it with PRODUCT.PNO1.
        Query5 = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"
        ' Three roles of the party table appear in every rule query: party_1 is the salesman,
        ' plain party is the product's company (comp1), and P_NAME is the customer on the invoice
        ' header. Only the salesman name, as partyname, and the line figures are used later on.
        PartyName = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
        PartyName1 = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "

        ' INV is built as TYPE-INVNO, so a SALE invoice numbered 105 becomes "SALE-105". The
        ' credit lookup rebuilds the same shape as 'SALE-'+tono or 'TOUT-'+tono to match it.
        ' GROSSAMT is the invoice header's gross, repeated on every detail line.
        Partyname2 = "SALE.TYPE+'-'+SALE.INVNO AS INV,INVDATE,SALE.GROSS AS GROSSAMT,"
        Partyname3 = "TRANSFEROUT.TYPE+'-'+TRANSFEROUT.INVNO AS INV,INVDATE,TRANSFEROUT.GROSS AS GROSSAMT,"
        ' With M_PARA = 2, every query in this branch joins the salesman through the detail line's
        ' SalesPersonNo, so one invoice can be split between several salesmen line by line.
        If M_PARA = 2 Then
            ' Group queries are built only when account groups are given. In them a salesman
            ' qualifies through party_1.accounttype = Commission.acGroup, not by name.
            If P_group <> "" Then
                ' Customer rule for sales: the commission detail row must name the invoice's
                ' customer (Partycode = sale.pcode) inside a scheme for the salesman's account
                ' group. Lines whose product company, product number or product level appear in
                ' other rule rows are excluded by the NOT IN tests. The commission date test only
                ' asks that the scheme overlaps the report range, so a scheme that ends inside the
                ' range still applies to every invoice in the range.
                Query8 = "SELECT " & Partyname2 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, " & _
                            "product.pname AS productname, saledetail.quantity, saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper " & _
                            "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                            "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN Commissiondetail ON sale.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON (party_1.accounttype = Commission.acGroup) " & _
                            "AND (Commissiondetail.Sno = Commission.Sno)) INNER JOIN party ON product.company = party.pcode)" & PartyName & " " & _
                     " Where Commission.acGroup In (" & P_group & ") " & _
                     "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                     "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                     "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "')AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
                'CR1
                Query9 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN Commissiondetail ON transferout.pcode = Commissiondetail.Partycode) " & _
                            "INNER JOIN Commission ON (party_1.accounttype = Commission.acGroup) AND " & _
                            "(Commissiondetail.Sno = Commission.Sno)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName1 & " " & _
                    "Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ")  AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
                'CR2
                ' 2nd condition.
                Query10 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON " & _
                            "Commissiondetail.Sno = Commission.Sno) ON (saledetail.pno1 = Commissiondetail.Pno1) AND " & _
                            "(party_1.accounttype = Commission.acGroup)) INNER JOIN party ON product.company = " & _
                            "party.pcode) " & PartyName & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
                'CR3
                ' 2nd condition.
                Query11 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((" & _
                            "party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                            "Commission.Sno) ON (transferoutdetail.pno1 = Commissiondetail.Pno1) AND " & _
                            "(party_1.accounttype = Commission.acGroup)) INNER JOIN party ON product.company = " & _
                            "party.pcode) " & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""

                'CR4
                ' 3rd condition.
                Query12 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (product.company = Commissiondetail.Company) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName & _
                             "Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
                'CR5
                ' 3rd condition.
                Query13 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                            "Commission.Sno) ON (product.company = Commissiondetail.Company) " & _
                            "AND (party_1.accounttype = Commission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & PartyName1 & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    " AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""

                'CR6
                ' 4th Condition.
                Query14 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (Commissiondetail.Gno = product.groupname) AND " & _
                            "(party_1.accounttype = Commission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & PartyName & "Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") AND sale.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
                'CR7
                ' 4th Condition.
                Query15 = "SELECT " & Partyname3 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (Commissiondetail " & _
                            "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (Commissiondetail.Gno = product.groupname) AND " & _
                            "(party_1.accounttype = Commission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") AND transferout.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
                'CR8 NEW as on 15 MAR 12
                Query16 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                          "saledetail.rate, saledetail.discount, " & _
                          "Commissiondetail.Commissionper FROM (LevelProducts INNER JOIN (((party AS party_1 " & _
                          "INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN " & _
                          "product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                          "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                          "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party ON " & _
                          "product.company = party.pcode) ON (saledetail.pno1 = LevelProducts.Pno1) " & _
                          "AND (LevelProducts.Levelno = Commissiondetail.ProdLevel4) AND " & _
                          "(LevelProducts.Pno1 = product.pno1))" & PartyName & " Where Commission.acGroup In (" & P_group & ") " & _
                          "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                          "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') " & _
                          "AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4 & ""
                'CR9 NEW as on 15 MAR 12
                Query17 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                          "transferoutdetail.rate, transferoutdetail.discount, " & _
                          "Commissiondetail.Commissionper FROM (LevelProducts INNER JOIN (((party AS party_1 " & _
                          "INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                          "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                          "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (Commissiondetail " & _
                          "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON " & _
                          "party_1.accounttype = Commission.acGroup) INNER JOIN party ON product.company = " & _
                          "party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = " & _
                          "Commissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                          "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                          "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4
                'Condition to find only one % value..
                ComPer = "SELECT  Commissiondetail.Commissionper FROM (Commission INNER JOIN " & _
                         "Commissiondetail ON Commission.Sno = Commissiondetail.Sno) Where " & _
                         "(Commission.acGroup <> 0) And (Commission.Salesman = 0) And " & _
                         "(Commissiondetail.ProdLevel4 = 0)  And (Commissiondetail.PartyCode = 0) And (Commissiondetail.Pno1 = 0) " & _
                         "and  (Commissiondetail.Company = 0) And isnull(Commissiondetail.Gno)"
                'CR10
                Query18 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                          "saledetail.rate, saledetail.discount, " & _
                          "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                          "INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                          "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                          "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                          "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party ON " & _
                          "product.company = party.pcode)" & PartyName & " Where Commission.acGroup In (" & P_group & ") " & _
                          "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                          "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                          "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                          "AND sale.pcode NOT IN(" & Query4 & ") and Commissiondetail.Commissionper in( " & ComPer & ")" & ProdLevel4
                'CR11
                Query19 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                          "transferoutdetail.rate, transferoutdetail.discount, " & _
                          "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                          "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                          "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                          "ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                          "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                          "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party ON product.company = " & _
                          "party.pcode) " & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                          "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                          "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                          "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                          "AND transferout.pcode NOT IN(" & Query4 & ") and Commissiondetail.Commissionper in( " & ComPer & ")" & ProdLevel4

                ' Joins the six sale rule kinds by group: customer, product, company, product
                ' group, product level and the general group rate. Plain UNION, not UNION ALL,
                ' removes identical rows, so two lines of one invoice with the same product,
                ' quantity, rate, discount and percentage merge into one and are counted once.
                SaleGroupQuery = Query8 & " UNION " & Query10 & " UNION " & Query12 & " UNION " & Query14 & " UNION " & _
                Query16 & " UNION " & Query18
                ' Same six rule kinds for transfer-out documents. The column list matches the sale
                ' version, so the two can be unioned when P_RTYPE is 3.
                ToutGroupQuery = Query9 & " UNION " & Query11 & " UNION " & Query13 & " UNION " & Query15 & " UNION " & _
                Query17 & " UNION " & Query19

            End If
            ' Customer rule picked by salesman name. The scheme is tied to the salesman directly
            ' through Commission.Salesman = party_1.pcode, and party_1.pname must appear in the
            ' Party list. It is built whether or not P_group is set, so named salesmen are
            ' reported alongside any group selection.
            Query8 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, " & _
                           "saledetail.rate, saledetail.discount, " & _
                           "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((sale " & _
                           "INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
                           "ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN Commissiondetail ON sale.pcode = Commissiondetail.Partycode) " & _
                           "INNER JOIN Commission ON (Commission.Salesman = party_1.pcode) " & _
                           "AND (Commissiondetail.Sno = Commission.Sno)) INNER JOIN party ON product.company = party.pcode) " & PartyName & _
                           " Where party_1.pname In (" & Party & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "')AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
            'CR12
            Query9 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, " & _
                         "transferoutdetail.rate, transferoutdetail.discount, " & _
                         "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                         "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                         "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                         "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN Commissiondetail ON " & _
                         "transferout.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON " & _
                         "(Commission.Salesman = party_1.pcode) AND (Commissiondetail.Sno = Commission.Sno)) " & _
                         "INNER JOIN party ON product.company = party.pcode) " & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
            'CR13
            Query10 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((Commissiondetail INNER JOIN Commission " & _
                        "ON Commissiondetail.Sno = Commission.Sno) INNER JOIN ((party AS party_1 " & _
                        "INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN " & _
                        "product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) ON " & _
                        "(Commission.Salesman = party_1.pcode) AND (Commissiondetail.Pno1 = saledetail.pno1))" & PartyName & " Where party_1.pname In (" & Party & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND sale.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') " & _
                    "AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
            'CR14
            Query11 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((Commissiondetail INNER JOIN Commission " & _
                        "ON Commissiondetail.Sno = Commission.Sno) INNER JOIN ((party AS party_1 INNER JOIN " & _
                        "((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                        "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = " & _
                        "product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN " & _
                        "party ON product.company = party.pcode) ON (Commission.Salesman = party_1.pcode) AND " & _
                        "(Commissiondetail.Pno1 = transferoutdetail.pno1))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND transferout.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4 & ""
            'CR15
            Query12 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (saledetail.SalesPersonNo = Commission.Salesman) AND (product.company = " & _
                        "Commissiondetail.Company))" & PartyName & "Where party_1.pname In (" & Party & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
            'CR16
            Query13 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON " & _
                        "party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON " & _
                        "product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON " & _
                        "Commissiondetail.Sno = Commission.Sno) ON (transferoutdetail.SalesPersonNo = Commission.Salesman) AND (product.company = " & _
                        "Commissiondetail.Company))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') " & _
                    "AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
            'CR17
            Query14 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (Commissiondetail.Gno = product.groupname) AND " & _
                        "(saledetail.SalesPersonNo = Commission.Salesman))" & PartyName & " Where party_1.pname In (" & Party & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
            ' Group rule for transfer-outs picked by salesman: the commission detail's Gno must
            ' equal the product's groupname. Lines whose company, product, customer or product
            ' level appear in other rule rows are excluded.
            Query15 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON " & _
                        "party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON " & _
                        "product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON " & _
                        "Commissiondetail.Sno = Commission.Sno) ON (Commissiondetail.Gno = product.groupname) AND (transferoutdetail.SalesPersonNo = " & _
                        "Commission.Salesman))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    " AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4 & ""
            'CR18
            Query16 = "SELECT " & Partyname2 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON saledetail.SalesPersonNo = Commission.Salesman) " & _
                        "INNER JOIN LevelProducts ON (LevelProducts.Levelno = Commissiondetail.ProdLevel4) AND (product.pno1 = " & _
                        "LevelProducts.Pno1))" & PartyName & "Where party_1.pname In (" & Party & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4 & ""
            ' Product-level rule for transfer-outs picked by salesman: LevelProducts links the
            ' detail row's level number to the line's product. Lines whose company, product, group
            ' or customer appear in other rule rows are excluded.
            Query17 = "SELECT " & Partyname3 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                        "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = " & _
                        "party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON " & _
                        "transferoutdetail.SalesPersonNo = Commission.Salesman) INNER JOIN LevelProducts ON (LevelProducts.Levelno = " & _
                        "Commissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4 & ""
            'CR110
            Query18 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON saledetail.SalesPersonNo = " & _
                        "Commission.Salesman) " & PartyName & "  Where party_1.pname In (" & Party & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                     "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                    "AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            'CR111
            Query19 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON " & _
                        "party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN party ON " & _
                        "product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON " & _
                        "Commissiondetail.Sno = Commission.Sno) ON transferoutdetail.SalesPersonNo = Commission.Salesman)" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & _
                    "And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            ' The six salesman-name rule kinds for sales, combined. The UNION collapses identical
            ' rows across them in the same way as the group set.
            SaleQuery = Query8 & " UNION " & Query10 & " UNION " & Query12 & " UNION " & Query14 & " UNION " & Query16 & " UNION " & Query18
            ' Transfer-out counterpart of the line above. It feeds the P_RTYPE 2 and 3 reports.
            ToutQuery = Query9 & " UNION " & Query11 & " UNION " & Query13 & " UNION " & Query15 & " UNION " & Query17 & " UNION " & Query19
        Else
            ' Branch for M_PARA other than 2. In most queries below the salesman comes from the
            ' invoice header's SalesPersonNo, but several join the detail line's SalesPersonNo
            ' instead. Each comment names the column used.
            If P_group <> "" Then
                ' Customer rule by account group for sales, with the salesman taken from
                ' sale.SalesPersonNo. Every line of an invoice is therefore credited to the header
                ' salesman.
                Query8 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                            "INNER JOIN Commissiondetail ON sale.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON " & _
                            "(party_1.accounttype = Commission.acGroup) AND (Commissiondetail.Sno = Commission.Sno)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PartyName & "Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
                ' Customer rule by account group for transfer-outs, with the salesman taken from
                ' the transferout header.
                Query9 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutDETAIL.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                            "INNER JOIN Commissiondetail ON transferout.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON " & _
                            "(party_1.accounttype = Commission.acGroup) AND (Commissiondetail.Sno = Commission.Sno)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName1 & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
                ' Product rule by account group for sales: the commission detail's Pno1 must equal
                ' the line's product. The salesman comes from the sale header. Lines whose
                ' company, customer, group or product level appear in other rule rows are
                ' excluded.
                Query10 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (saledetail.pno1 = Commissiondetail.Pno1) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND sale.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
                ' Product rule by account group for transfer-outs, with the salesman taken from
                ' the transferout header.
                Query11 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutDETAIL.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (transferoutdetail.pno1 = Commissiondetail.Pno1) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND transferout.pcode NOT IN(" & Query4 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
                ' Company rule by account group for sales: the detail row's Company must equal the
                ' product's company. The salesman comes from the sale header. Lines whose
                ' customer, product, group or product level appear in other rule rows are
                ' excluded.
                Query12 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (product.company = Commissiondetail.Company) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
                ' Company rule by account group for transfer-outs. Here the salesman is joined
                ' through transferoutdetail.SalesPersonNo, not the header.
                Query13 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (product.company = Commissiondetail.Company) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ")  " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
                ' Product-group rule by account group for sales. This one joins the salesman
                ' through saledetail.SalesPersonNo. Lines whose company, product, customer or
                ' level appear in other rule rows are excluded.
                Query14 = "SELECT " & Partyname2 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (Commissiondetail.Gno = product.groupname) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PartyName & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
                ' Product-group rule by account group for transfer-outs, with the salesman taken
                ' from the transferout header.
                Query15 = "SELECT " & Partyname3 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                            "ON (Commissiondetail.Gno = product.groupname) AND (party_1.accounttype = Commission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
                ' Product-level rule by account group for sales: the line's product must belong,
                ' through LevelProducts, to the level named on the detail row. The salesman comes
                ' from the sale header.
                Query16 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (LevelProducts INNER JOIN (((party AS party_1 " & _
                            "INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN " & _
                            "product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                            "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party ON product.company = party.pcode) ON " & _
                            "(saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = Commissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = " & _
                            "product.pno1))" & PartyName & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4
                ' Product-level rule by account group for transfer-outs. This one joins the
                ' salesman through transferoutdetail.SalesPersonNo.
                Query17 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (LevelProducts INNER JOIN (((party AS party_1 " & _
                            "INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                            "transferoutdetail.invno) INNER JOIN product ON transferoutDETAIL.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (Commissiondetail " & _
                            "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON " & _
                            "party_1.accounttype = Commission.acGroup) INNER JOIN party ON product.company = " & _
                            "party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = " & _
                            "Commissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & PartyName1 & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4
                'Condition to find only one % value..
                ComPer = "SELECT  Commissiondetail.Commissionper FROM (Commission INNER JOIN " & _
                         "Commissiondetail ON Commission.Sno = Commissiondetail.Sno) Where " & _
                         "(Commission.acGroup <> 0) And (Commission.Salesman = 0) And " & _
                         "(Commissiondetail.ProdLevel4 = 0)  And (Commissiondetail.PartyCode = 0) And (Commissiondetail.Pno1 = 0) " & _
                         "and  (Commissiondetail.Company = 0) And isnull(Commissiondetail.Gno)"
                ' General group rate for sales. The scheme is joined on the account group alone,
                ' and Commissionper must be one of the ComPer values. ComPer holds the percentages
                ' of group schemes whose salesman and all detail keys are 0 and whose Gno is null.
                ' The salesman comes from the sale header.
                Query18 = "SELECT " & Partyname2 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                            "saledetail.rate, saledetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                            "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                            "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                            "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party " & _
                            "ON product.company = party.pcode)" & PartyName & " Where Commission.acGroup In (" & P_group & ") " & _
                    "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                    "AND sale.pcode NOT IN(" & Query4 & ")and Commissiondetail.Commissionper in( " & ComPer & ")" & ProdLevel4
                ' General group rate for transfer-outs, limited to the ComPer percentages in the
                ' same way, with the salesman taken from the transferout header.
                Query19 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                            "transferoutdetail.rate, transferoutdetail.discount, " & _
                            "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                            "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                            "INNER JOIN (Commissiondetail INNER JOIN Commission ON Commissiondetail.Sno = " & _
                            "Commission.Sno) ON party_1.accounttype = Commission.acGroup) INNER JOIN party " & _
                            "ON product.company = party.pcode)" & PartyName1 & "  Where Commission.acGroup In (" & P_group & ") " & _
                    "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                    "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                    "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                    "AND transferout.pcode NOT IN(" & Query4 & ") and Commissiondetail.Commissionper in( " & ComPer & ")"
                ' Combined sale group set for this branch. It is assigned together with
                ' ToutGroupQuery, so both strings are either empty or filled.
                SaleGroupQuery = Query8 & " UNION " & Query10 & " UNION " & Query12 & " UNION " & Query14 & " UNION " & Query16 & " UNION " & Query18
                ' Transfer-out group set. Being assigned together with the sale set lets the
                ' P_RTYPE 3 branch test only this string.
                ToutGroupQuery = Query9 & " UNION " & Query11 & " UNION " & Query13 & " UNION " & Query15 & " UNION " & Query17 & " UNION " & Query19
            End If
            ' Customer rule by salesman name for sales, with the scheme tied through
            ' Commission.Salesman and the salesman read from the sale header.
            Query8 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN Commissiondetail ON sale.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON " & _
                        "(Commission.Salesman = party_1.pcode) AND (Commissiondetail.Sno = Commission.Sno)) " & _
                        "INNER JOIN party ON product.company = party.pcode)" & PartyName & "  Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
            ' Customer rule by salesman name for transfer-outs, with the salesman taken from the
            ' transferout header.
            Query9 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN Commissiondetail ON transferout.pcode = Commissiondetail.Partycode) INNER JOIN Commission ON " & _
                        "(Commission.Salesman = party_1.pcode) AND (Commissiondetail.Sno = Commission.Sno)) " & _
                        "INNER JOIN party ON product.company = party.pcode)" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
            ' Product rule by salesman name for sales: the detail row's Pno1 must equal the line's
            ' product, and the scheme's Salesman must be the header salesman.
            Query10 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((Commissiondetail INNER JOIN Commission " & _
                        "ON Commissiondetail.Sno = Commission.Sno) INNER JOIN ((party AS party_1 " & _
                        "INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN " & _
                        "product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) ON " & _
                        "(Commission.Salesman = party_1.pcode) AND (Commissiondetail.Pno1 = saledetail.pno1))" & PartyName & " Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND sale.pcode NOT IN(" & Query4 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
            ' Product rule by salesman name for transfer-outs, with the salesman taken from the
            ' transferout header.
            Query11 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((Commissiondetail INNER JOIN Commission " & _
                        "ON Commissiondetail.Sno = Commission.Sno) INNER JOIN ((party AS party_1 INNER JOIN " & _
                        "((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                        "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = " & _
                        "product.pno1) ON party_1.pcode = transferout.SalesPersonNo) INNER JOIN " & _
                        "party ON product.company = party.pcode) ON (Commission.Salesman = party_1.pcode) AND " & _
                        "(Commissiondetail.Pno1 = transferoutdetail.pno1))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND transferout.pcode NOT IN(" & Query4 & ")" & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & ProdLevel4
            ' Company rule by salesman name for sales. Both the salesman join and the scheme match
            ' use sale.SalesPersonNo.
            Query12 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (sale.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & PartyName & " Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
            ' Company rule by salesman name for transfer-outs, keyed on the transferout header
            ' salesman.
            Query13 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (transferout.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company) " & PartyName1 & "  Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
            ' Company rule by salesman name for transfer-outs. This assignment is the one that
            ' reaches ToutQuery at the end of this branch.
            Query13 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, " & _
                        "TRANSFEROUTdetail.rate, TRANSFEROUTdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT " & _
                        "INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) " & _
                        "INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND (product.company = Commissiondetail.Company))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                "AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND TRANSFEROUT.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
            ' Product-group rule by salesman name for sales: Gno must equal the product's
            ' groupname. Lines whose company, product, customer or product level appear in other
            ' rule rows are excluded.
            Query14 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (Commissiondetail.Gno = product.groupname) AND (sale.SalesPersonNo = Commission.Salesman))" & PartyName & " Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND sale.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
            ' Product-group rule by salesman name for transfer-outs, keyed on the transferout
            ' header salesman.
            Query15 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) " & _
                        "ON (Commissiondetail.Gno = product.groupname) AND (transferout.SalesPersonNo = Commission.Salesman))" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ")  " & _
                "AND transferout.pcode NOT IN(" & Query4 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ")" & ProdLevel4
            ' Product-level rule by salesman name for sales. LevelProducts connects the detail
            ' row's level to the line's product.
            Query16 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON sale.SalesPersonNo = Commission.Salesman) " & _
                        "INNER JOIN LevelProducts ON (LevelProducts.Levelno = Commissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & PartyName & "Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            ' Product-level rule by salesman name for transfer-outs, keyed on the transferout
            ' header salesman.
            Query17 = "SELECT " & Partyname3 & "P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM ((((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON transferout.SalesPersonNo = Commission.Salesman) " & _
                        "INNER JOIN LevelProducts ON (LevelProducts.Levelno = Commissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & PartyName1 & "Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN('" & Query2 & "') AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            ' General rule by salesman name for sales. The scheme is joined on the salesman alone,
            ' with no ComPer limit, so each distinct Commissionper among that salesman's detail
            ' rows yields its own line once the other rule kinds' keys are excluded.
            Query18 = "SELECT " & Partyname2 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, " & _
                        "saledetail.rate, saledetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((sale " & _
                        "INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product " & _
                        "ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON sale.SalesPersonNo = Commission.Salesman) " & PartyName & " Where party_1.pname In (" & Party & ") " & _
                "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                "AND sale.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            ' General rule by salesman name for transfer-outs, built in the same way as the sale
            ' version above.
            Query19 = "SELECT " & Partyname3 & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, " & _
                        "transferoutdetail.rate, transferoutdetail.discount, " & _
                        "Commissiondetail.Commissionper FROM (((party AS party_1 INNER JOIN ((transferout " & _
                        "INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail " & _
                        "INNER JOIN Commission ON Commissiondetail.Sno = Commission.Sno) ON transferout.SalesPersonNo = Commission.Salesman)" & PartyName1 & " Where party_1.pname In (" & Party & ") " & _
                "AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "#  " & _
                "AND PRODUCT.COMPANY NOT IN(" & Query1 & ") AND PRODUCT.PNO1 NOT IN(" & Query3 & ") " & _
                "AND PRODUCT.GROUPNAME NOT IN(" & Query2 & ") AND PRODUCT.PNO1 NOT IN(" & Query5 & ") " & _
                "AND transferout.pcode NOT IN(" & Query4 & ")" & ProdLevel4
            ' Sale set by salesman name for the header-salesman branch. It is used by P_RTYPE 1
            ' and 3.
            SaleQuery = Query8 & " UNION " & Query10 & " UNION " & Query12 & " UNION " & Query14 & " UNION " & Query16 & " UNION " & Query18
            ' Transfer-out set by salesman name. It is used by P_RTYPE 2 and 3.
            ToutQuery = Query9 & " UNION " & Query11 & " UNION " & Query13 & " UNION " & Query15 & " UNION " & Query17 & " UNION " & Query19
        End If

        'End Of Modificaiton.


        If P_RTYPE = 1 Then
            ' No account groups given, so only the salesman-name set is read. Any P_RTYPE other
            ' than 1, 2 or 3 leaves Query7 unset for the Open below.
            If SaleGroupQuery = "" Then
                ' Rolls the detail lines up per invoice, salesman, percentage and gross. amt is
                ' the sum of quantity*rate less discount, so the discount is treated as an amount
                ' per line. Lines of 10 at 25 with discount 5 and 4 at 50 at the same rate give
                ' qty 14 and amt 245 + 200 = 445. Ordering by partyname keeps each salesman's rows
                ' together, and the loop below depends on that.
                Query7 = " select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SaleQuery & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                ' Name-based and group-based rows are unioned before grouping. A line found both
                ' ways with identical values therefore appears only once.
                Query7 = " select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & SaleQuery & " union " & SaleGroupQuery & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If
        ElseIf P_RTYPE = 2 Then
            ' Transfer-out only report without groups.
            If ToutGroupQuery = "" Then
                ' Same grouping as the sales report, applied to transfer-out lines.
                Query7 = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & ToutQuery & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                ' Transfer-out name and group sets are unioned before grouping, as for sales.
                Query7 = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                " from ( " & ToutQuery & " union " & ToutGroupQuery & ") group by INV,INVDATE,partyname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If
        ElseIf P_RTYPE = 3 Then
            ' Combined report. Testing only ToutGroupQuery is enough because the sale and
            ' transfer-out group strings are always filled together.
            If ToutGroupQuery = "" Then
                ' productname is added to the GROUP BY here, so an invoice with several products
                ' gives one grouped row per product and percentage, not one per percentage.
                Query7 = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
            " from ( " & SaleQuery & " union " & ToutQuery & ") group by INV,INVDATE,partyname,productname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            Else
                ' All four sets are unioned before grouping. A sale line and a transfer-out line
                ' can never merge, because their INV prefixes differ.
                Query7 = "select INV,INVDATE,partyname as salesman,GROSSAMT AS GROSS,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
            " from ( " & SaleQuery & " union " & SaleGroupQuery & " union " & ToutQuery & " union " & ToutGroupQuery & ") group by INV,INVDATE,partyname,productname,commissionper,GROSSAMT order by partyname,INV,INVDATE"
            End If

        End If

        ' A fresh recordset object is used for the main query.
        objRs2 = Nothing
        objRs2 = New ADODB.Recordset()

        ' Clearing Err first means the check below sees only a failure of this Open.
        Err.Clear()
        ' A static cursor gives a usable RecordCount, which the test below and total_records rely
        ' on.
        objRs2.Open(Query7, objCon1, ADODB.CursorTypeEnum.adOpenStatic)
        ' If the SQL cannot run, the message is shown, the connection is closed and the method
        ' returns. The grid then holds only its header row.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If objCon1.State = 1 Then objCon1.Close()
            Exit Sub
        End If
        ' MoveFirst is called only when rows exist, since an empty recordset has no first row to
        ' move to.
        If (objRs2.RecordCount > 0) Then
            objRs2.MoveFirst()
        End If
        ' Seeds the current salesman from the first row, so the first pass of the loop does not
        ' trigger a change of salesman and write an empty row.
        PQR4 = objRs2.Fields("salesman").Value
        total_records = objRs2.RecordCount
        ' The heading uses the Date parameters in day/month/two-digit-year form. The same wording
        ' is reused in Label3 below.
        HeadingofReport = "Commission Report Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The progress indicator is opened only for on-screen output. For LetterFormat other than
        ' 0, ProcessBarIndex stays 0 when it is closed at the end.
        If LetterFormat = 0 Then ProcessBarIndex = pmsSetProcess("Please Wait !!! Preparing Report.....", HeadingofReport)

        ' Control-break loop: rows arrive sorted by salesman, so all of one salesman's rows come
        ' together. Changing the ORDER BY would split a salesman across several grid rows.
        While objRs2.EOF = False
            'IN THIS IF STATEMENT WE ARE CHECKING CONDITION FOR THE NEW SALESMAN AND PUTTING VALUE OF THE
            'OLD SALESMAN IN THE GRID.
            PQR5 = objRs2.Fields("salesman").Value
            ' A new salesman has been reached, so the finished totals of the previous one, PQR4,
            ' are written before this row's figures are added.
            If PQR5 <> PQR4 Then
                ' The new row index equals the old Rows count. With the header and two salesmen
                ' already written, Rows is 3, the row goes at index 3 and Rows becomes 4.
                total_party = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = total_party + 1
                .MSHFlexGrid1.set_TextMatrix(total_party, 0, PQR4)
                ' The "######0.00" format gives two decimals and no thousands separator, so 1234.5
                ' is shown as 1234.50.
                .MSHFlexGrid1.set_TextMatrix(total_party, 1, Format(TOTAMT1, "######0.00"))
                .MSHFlexGrid1.set_TextMatrix(total_party, 2, Format(TOTAMT, "######0.00"))
                .MSHFlexGrid1.set_TextMatrix(total_party, 3, Format(TOT_COMM, "######0.00"))
                TOT_COMM1 = TOT_COMM1 + TOT_COMM1
                ' Rolls the finished salesman's totals into the grand totals shown on the yellow
                ' row. Column 2 goes to TOTFreeAMT, column 3 to TOTAMT3 and gross to TOTFAMT.
                TOTFreeAMT = TOTFreeAMT + TOTAMT
                TOTAMT3 = TOTAMT3 + TOT_COMM
                TOTDIS1 = TOTDIS1 + TOTDIS
                TOTFAMT = TOTFAMT + TOTAMT1
                ' Per-salesman counters are zeroed, so the current row starts the new salesman's
                ' totals.
                TOTQTY = 0
                TOT_COMM1 = 0
                TOTAMT = 0
                TOT_COMM = 0
                TOTDIS = 0
                TOTAMT1 = 0
            End If
            ' The current salesman becomes the one being summed, which the next change-of-salesman
            ' test compares against.
            PQR4 = objRs2.Fields("salesman").Value
            ' GROSS is the invoice header total and is added once for each grouped row of the
            ' invoice.
            TOTAMT1 = TOTAMT1 + objRs2.Fields("GROSS").Value
            ' Credit adjustment: for each grouped row, credit notes and returns tied to the same
            ' invoice are looked up and their value is deducted.
            If W_CHECK = 1 Then ' FOR CREDIT NOTE ADJUSTMENT
                ' When INV is null, CR_NO keeps the previous row's invoice key.
                If Not IsDBNull(objRs2.Fields("INV").Value) Then
                    CR_NO = objRs2.Fields("INV").Value
                End If
                ' The credit's salesman is joined through creditdetail.salespersonno when M_PARA
                ' is 2 and through credit.salespersonno otherwise. This mirrors the detail-line or
                ' header salesman used by the main queries.
                If M_PARA = 2 Then
                    ' Picks credit detail amounts dated within the report range and adjusted
                    ' against this invoice (type 3, target DISTRIBUTION or TRANSFEROUT in any
                    ' case). tono 105 matches CR_NO "SALE-105" or "TOUT-105". The salesman must be
                    ' one of the names in Party.
                    Query7 = "SELECT (creditdetail.amount) AS amt1 FROM ((creditdetail LEFT JOIN credit ON credit.creditno=creditdetail.creditno) LEFT JOIN party ON party.pcode=creditdetail.salespersonno)LEFT JOIN adjustvalue ON adjustvalue.fromno=credit.creditno where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") and ('SALE-'+adjustvalue.tono='" & CR_NO & "' OR 'TOUT-'+adjustvalue.tono='" & CR_NO & "')and adjustvalue.type=3 and (ucase(totype)='DISTRIBUTION' OR ucase(totype)='TRANSFEROUT') "
                Else
                    Query7 = "SELECT (creditdetail.amount) AS amt1 FROM ((creditdetail LEFT JOIN credit ON credit.creditno=creditdetail.creditno) LEFT JOIN party ON party.pcode=credit.salespersonno) LEFT JOIN adjustvalue ON adjustvalue.fromno=credit.creditno where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") " & _
                    "and ('SALE-'+adjustvalue.tono='" & CR_NO & "' OR 'TOUT-'+adjustvalue.tono='" & CR_NO & "') and adjustvalue.type=3 and (ucase(totype)='DISTRIBUTION' OR ucase(totype)='TRANSFEROUT')"
                End If

                ' Adds sales returns booked against the invoice. Their value is (quantity +
                ' quantityfree) * rate1, so 3 paid and 1 free at 20 give 80.
                If P_RTYPE = 1 Then
                    Query7 = Query7 & " UNION SELECT ((salesreturndetail.quantity+salesreturndetail.quantityfree)*salesreturndetail.rate1) as amt1 FROM (salesreturndetail LEFT JOIN sale ON sale.invno=salesreturndetail.creditno) LEFT JOIN " & _
                            "party ON party.pcode=salesreturndetail.salesmanno where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") and 'SALE-'+ SALESRETURNDETAIL.CREDITNO='" & CR_NO & "'"
                ElseIf P_RTYPE = 2 Then
                    ' Adds transfer-out returns whose CREDITNO, with "TOUT-" in front, matches the
                    ' invoice key.
                    Query7 = Query7 & " UNION SELECT ((toutreturndetail.quantity+toutreturndetail.quantityfree)*toutreturndetail.rate1) as amt1 FROM (toutreturndetail LEFT JOIN sale ON sale.invno=toutreturndetail.creditno) LEFT JOIN party ON party.pcode=toutreturndetail.salesmanno where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") and 'TOUT-'+toutreturndetail.CREDITNO='" & CR_NO & "'"
                ElseIf P_RTYPE = 3 Then
                    ' Combined report: both sale returns and, on the next line, transfer-out
                    ' returns are added to the credit lookup.
                    Query7 = Query7 & " UNION SELECT ((salesreturndetail.quantity+salesreturndetail.quantityfree)*salesreturndetail.rate1) as amt1 FROM (salesreturndetail LEFT JOIN sale ON sale.invno=salesreturndetail.creditno) LEFT JOIN " & _
                            "party ON party.pcode=salesreturndetail.salesmanno where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") and 'SALE-'+ SALESRETURNDETAIL.CREDITNO ='" & CR_NO & "'"
                    Query7 = Query7 & " UNION SELECT ((toutreturndetail.quantity+toutreturndetail.quantityfree)*toutreturndetail.rate1) as amt1 FROM (toutreturndetail LEFT JOIN sale ON sale.invno=toutreturndetail.creditno) LEFT JOIN party ON party.pcode=toutreturndetail.salesmanno where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.pname IN (" & Party & ") and 'TOUT-'+toutreturndetail.CREDITNO='" & CR_NO & "' "
                End If

                ' Each row gets a new recordset for its credit lookup. It is closed and released
                ' again a few lines further down.
                objRs1 = Nothing
                objRs1 = New ADODB.Recordset()

                ' No error check follows this Open. If it fails, RecordCount cannot be read, and
                ' Cr_Amt and NEWTAMT3 keep the zeros set just below.
                objRs1.Open(Query7, objCon1, ADODB.CursorTypeEnum.adOpenStatic)
                ' Both are reset for every row, so a credit found for one invoice is never
                ' deducted again from the next.
                Cr_Amt = 0
                NEWTAMT3 = 0
                ' Only the first record's AMT1 is used. When the UNION returns several amounts,
                ' the rest are not added.
                If (objRs1.RecordCount > 0) Then
                    Cr_Amt = 0
                    If IsDBNull(objRs1.Fields("AMT1").Value) = False Then
                        Cr_Amt = CDbl(objRs1.Fields("AMT1").Value)
                    End If
                    NEWTAMT3 = 0
                    ' The credit is charged at the same percentage as the grouped row it belongs
                    ' to.
                    C_RATE = objRs2.Fields("comper").Value
                    If Val(C_RATE) > 0 Then
                        ' A credit of 150 at 2 percent gives 150 * 2 / 100 = 3, which is later
                        ' taken off this row's commission.
                        NEWTAMT3 = (Val(Cr_Amt) * Val(C_RATE)) / 100
                    End If
                End If
                ' The lookup recordset is closed only if it actually opened.
                If Not IsNothing(objRs1) Then
                    If objRs1.State = 1 Then
                        objRs1.Close()
                    End If
                    objRs1 = Nothing
                End If
            End If
            ' Net value: the row's amt less any credit found. amt 445 with a credit of 150 adds
            ' 295, and without W_CHECK Cr_Amt is 0, so the full 445 is added.
            TOTAMT = (TOTAMT + objRs2.Fields("amt").Value) - Val(Cr_Amt)
            NEWTOT = 0
            ' Commission is worked out on the amt before credit and rounded to two decimals by
            ' Format, then turned back into a Double under Option Strict Off. amt 445 at 2 percent
            ' gives 8.90.
            NEWTOT = Format(((objRs2.Fields("AMT").Value) * (objRs2.Fields("comper").Value)) / 100, "#######0.00")
            ' The credit's own commission is taken off separately. Using the figures above, 8.90 -
            ' 3.00 adds 5.90 to the salesman's commission.
            TOT_COMM = TOT_COMM + NEWTOT - Val(NEWTAMT3)
            TOTQTY = TOTQTY + 1
            ' Moves to the next grouped row. After the last row EOF ends the loop, leaving the
            ' last salesman's totals still unwritten.
            objRs2.MoveNext()
        End While

        ' THE DATA OF LAST PARTY IS PRINTING WHERE AS IT
        total_party = .MSHFlexGrid1.Rows
        ' After the loop the last salesman has no following row to trigger a break, so that
        ' salesman's totals are written here using PQR5, the last name read.
        .MSHFlexGrid1.Rows = total_party + 1
        .MSHFlexGrid1.set_TextMatrix(total_party, 0, PQR5)
        .MSHFlexGrid1.set_TextMatrix(total_party, 1, Format(TOTAMT1, "######0.00"))
        .MSHFlexGrid1.set_TextMatrix(total_party, 2, Format(TOTAMT, "######0.00"))
        .MSHFlexGrid1.set_TextMatrix(total_party, 3, Format(TOT_COMM, "######0.00"))
        ' The last salesman's figures go into the grand totals in the same way as at each change
        ' of salesman.
        TOT_COMM1 = TOT_COMM1 + TOT_COMM1
        TOTFreeAMT = TOTFreeAMT + TOTAMT
        TOTAMT3 = TOTAMT3 + TOT_COMM
        TOTDIS1 = TOTDIS1 + TOTDIS
        TOTFAMT = TOTFAMT + TOTAMT1
        TOTQTY = 0
        TOT_COMM1 = 0
        TOTAMT = 0
        TOT_COMM = 0
        TOTDIS = 0
        TOTAMT1 = 0

        ' This adds a blank row between the salesmen and the totals. With the header and three
        ' salesmen, Rows goes from 4 to 5, leaving row 4 empty, and the total then lands in row 5
        ' with Rows set to 6.
        total_party = .MSHFlexGrid1.Rows
        .MSHFlexGrid1.Rows = total_party + 1
        total_party = .MSHFlexGrid1.Rows
        .MSHFlexGrid1.Rows = total_party + 1
        ' CellBackColor applies only to the current cell, so Row and Col are set before each
        ' colour change.
        .MSHFlexGrid1.Row = total_party
        .MSHFlexGrid1.Col = 0
        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        .MSHFlexGrid1.set_TextMatrix(total_party, 0, "GRAND TOTAL : ")
        .MSHFlexGrid1.Row = total_party
        .MSHFlexGrid1.Col = 1
        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Grand gross: the sum of each salesman's gross total.
        .MSHFlexGrid1.set_TextMatrix(total_party, 1, Format(TOTFAMT, "######0.00"))

        .MSHFlexGrid1.Row = total_party
        .MSHFlexGrid1.Col = 2
        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Grand net value: the sum of column 2 over all salesmen.
        .MSHFlexGrid1.set_TextMatrix(total_party, 2, Format(TOTFreeAMT, "######0.00"))
        .MSHFlexGrid1.Row = total_party
        .MSHFlexGrid1.Col = 3
        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Grand commission: the sum of column 3 over all salesmen.
        .MSHFlexGrid1.set_TextMatrix(total_party, 3, Format(TOTAMT3, "######0.00"))

        ' The main recordset is closed only if it is still open, then released.
        If Not IsNothing(objRs2) Then
            If objRs2.State = 1 Then
                objRs2.Close()
            End If
            objRs2 = Nothing
        End If

        ' A new Font is built from the label's own name and size, because a font's style cannot be
        ' changed on the existing font object.
        .Label3.Font = New Font(.Label3.Font.name.ToString, CSng(.Label3.Font.size), System.Drawing.FontStyle.Bold)
        .Label3.Text = "SalesMan Commission Report Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & ""

        ' The window caption written here is also the report name passed to the user log below.
        .Text = "|| SalesMan Commission Report Summary (Other Report) ||"
        ' Adds one more empty row after the grand total.
        total_party = .MSHFlexGrid1.Rows
        .MSHFlexGrid1.Rows = total_party + 1
        ' Keeps the header row fixed while scrolling. Row 1, column 1 then places the cursor on
        ' the first salesman's gross.
        .MSHFlexGrid1.FixedRows = 1
        .MSHFlexGrid1.Row = 1
        .MSHFlexGrid1.Col = 1
        ' LetterFormat other than 0 keeps the form hidden, so the filled grid can be used without
        ' being shown.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Logs the report caption and at most the first 200 characters of the heading under the
        ' login operator.
        WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)  'Write User Report Log
        ' Closed whether or not it was opened. Without LetterFormat = 0, ProcessBarIndex is still
        ' 0 here.
        pmsCloseProcess(ProcessBarIndex)
        End With
        ' Closes the shared connection once the grid is complete.
        objCon1.Close()
        objRs2 = Nothing
        objRs1 = Nothing
        ' Forces a garbage collection, so that the released ADO objects are finalized now.
        GC.Collect()
    End Sub
End Class
