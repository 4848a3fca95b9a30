' Builds a commission report in myform's MSHFlexGrid1. Sale and/or transfer-out lines between
' p_Dt1 and p_Dt2 are matched to commission schemes, summed per customer, company, salesman,
' product and rate, and listed with commission and optional TDS. For each source the function
' writes six SELECT variants, each matching one kind of CoMMissiondetail rule (customer, product,
' company, product group, LevelProducts list, or none of these). It joins them with UNION, wraps
' them in one GROUP BY query chosen by P_RTYPE, and runs that query once. M_PARA decides whether
' salesman schemes read the line's or the invoice's salesperson, and a non-empty P_group adds
' account-group schemes. The rows, ordered by customer, are then written as a yellow header per
' customer, detail rows, subtotals and a grand total.
Imports System.Math
Imports System.Drawing.Printing
Imports ADODB
Imports System.Data.SqlClient

Partial Public Class EvneVex


    ''' <summary>
    ''' P_RTYPE 1 reports sales, 2 transfer-outs and 3 both. P_Type and P_group are pasted raw into
    ''' IN lists, so they must arrive as comma-separated SQL values: quoted salesman names such as
    ''' 'A','B', and account-group values in the form CoMMission.acGroup holds them. PROD_LEVEL is
    ''' an optional product-number list. P_Tds is a TDS percentage, where 0 means no TDS columns.
    ''' P_RT is matched against three fixed captions and repeated in the form caption. p_Dt1 and
    ''' p_Dt2 go between # delimiters in every query; cdt1 and cdt2 appear only in captions.
    ''' </summary>
    Function NK_SalesCoMMissionPartyWise_201114(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_RT As Object, ByVal P_Type As Object, ByVal P_TParty As Object, ByVal P_Tds As Object, ByVal P_Qtype As Object, ByVal PROD_LEVEL As Object, ByVal M_PARA As Object, ByVal P_group As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' A failing statement is skipped and the next one runs; the main report query is the only
        ' place where Err is inspected.
        On Error Resume Next
        Dim OBJERR As New clsPmsErrorLog
        ' Each name here is a String holding SQL text: prolist1 is the optional product filter,
        ' sup1-sup4 and cat2 are subqueries, Acccode and PardCont are join clauses, each QRY
        ' string is one SELECT, and STRQRY is the final query.
        Dim prolist1, sup1, sup2, sup3, sup4, cat2, Acccode, PardCont As String
        Dim QRY1, QRY2, QRY3, QRY4, QRY5, QRY6, QRY9, QRY10, QRY11, QRY12, QRY13, QRY14, qry17, STRQRY, prec As String
        Dim qrygrp, qrygrp1, qrytype, qrytype1 As String
        Dim fcaption, partyname, col0pname As String
        ' qty1, amt1, comper1 and tdsamt hold the current customer block's quantity, amount,
        ' commission and TDS. G_TOTAL, Cnt, COMPANY_TOTAL and tfree hold the same four grand
        ' totals, and scnt counts the rows in the current block.
        Dim qty1, amt1, comper1, tdsamt, G_TOTAL, Cnt, COMPANY_TOTAL, tfree As Double
        Dim i, scnt, j As Integer
        Dim CN As ADODB.Connection
        ' One connection serves the single report query; it is closed on the error exit and at the
        ' end.
        CN = New ADODB.Connection
        CN.Open(constring)
        ' PROD_LEVEL narrows most variants to chosen products: '12,15' becomes ' AND Product.Pno1
        ' IN(12,15)', and an empty value adds nothing.
        If PROD_LEVEL <> "" Then
            prolist1 = " AND Product.Pno1 IN(" & PROD_LEVEL & ")"
        Else
            prolist1 = ""
        End If
        ' Hold the commission and TDS of one detail row, recomputed for each row.
        Dim tdsamt1, comamt1 As Double
        ' Every call inside this block goes late-bound through myform, so a missing member only
        ' shows up at run time, where On Error Resume Next skips it.
        With myform
            Dim RS9 As ADODB.Recordset
            Dim RS10 As ADODB.Recordset
            Dim RS11 As ADODB.Recordset
            Dim RS12 As ADODB.Recordset
            RS9 = New ADODB.Recordset
            RS10 = New ADODB.Recordset
            RS11 = New ADODB.Recordset
            RS12 = New ADODB.Recordset
            ' Clear wipes old text, and Rows = 2 leaves the heading row plus an empty row 1. Every
            ' later row is appended at index Rows, so row 1 stays blank above the first customer.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' Columns 6 and 7 exist only when P_Tds is non-zero, and every later write to them
            ' sits behind the same test.
            If P_Tds <> 0 Then
                .MSHFlexGrid1.set_Cols(8)
            Else
                .MSHFlexGrid1.set_Cols(6)
            End If
            ' The column 0 heading depends on P_RT; any other text leaves it blank after Clear.
            If P_RT = "REFBY COMMISSION" Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "REFBY / PRODUCT NAME")
            End If

            If P_RT = "SALESMAN COMMISSION" Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / PRODUCT NAME")
            End If
            If P_RT = "PARTY COMMISSION" Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / PRODUCT NAME")
            End If


            ' Alignment 1 is left-centre and 7 is right-centre among the MSHFlexGrid alignment
            ' values, so names sit left and figures sit right.
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "QTY")
            .MSHFlexGrid1.set_ColWidth(2, 1000)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "COMM%")
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "COMM AMT")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            ' The TDS heading shows the rate; e.g. P_Tds 10 gives 'TDS(10%)'.
            If P_Tds <> 0 Then
                .MSHFlexGrid1.set_TextMatrix(0, 6, "TDS(" & Val(P_Tds) & "%)")
                .MSHFlexGrid1.set_ColWidth(6, 1000)
                .MSHFlexGrid1.set_ColAlignment(6, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 7, "NET COMM")
                .MSHFlexGrid1.set_ColWidth(7, 1500)
                .MSHFlexGrid1.set_ColAlignment(7, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            End If

            ' sup1, sup3 and sup4 are subquery texts that list every company, product and customer
            ' code named anywhere in COMMISSIONDETAIL, across all schemes and dates. The variants
            ' paste them into NOT IN tests, so a line named by one rule kind is not priced again
            ' by another kind.
            sup1 = "SELECT COMPANY FROM COMMISSIONDETAIL "
            ' GNO IS NOT NULL keeps Nulls out of this list. Detail rows with no group leave Gno
            ' Null, as the ISNULL(Gno) test in qry17 shows, and a single Null in a NOT IN list
            ' makes the test match no rows.
            sup2 = "SELECT GNO FROM COMMISSIONDETAIL WHERE GNO IS NOT NULL "
            sup3 = "SELECT PNO1 FROM COMMISSIONDETAIL "
            sup4 = "SELECT PARTYCODE FROM COMMISSIONDETAIL "
            ' cat2 lists the product numbers of every LevelProducts list that some detail row
            ' points to through ProdLevel4.
            cat2 = "SELECT DISTINCT LevelProducts.Pno1 FROM COMMISSIONDETAIL INNER JOIN LevelProducts ON COMMISSIONDETAIL.ProdLevel4 = LevelProducts.Levelno"

            ' Acccode and PardCont join a second copy of PARTY, aliased P_NAME, on the invoice's
            ' customer code; this supplies the PNAME column the report groups by. As an INNER
            ' JOIN, it drops invoices whose customer code has no PARTY row.
            Acccode = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=SALE.PCODE "
            PardCont = " INNER JOIN PARTY AS P_NAME ON P_NAME.PCODE=TRANSFEROUT.PCODE "

            ' With M_PARA 2, salesman schemes take the salesperson from each detail line's
            ' SalesPersonNo; any other value takes it from the invoice header. The account-group
            ' variants read the line's salesperson in both branches.
            If (M_PARA = 2) Then
                'REfBy
                If P_group <> "" Then
                    ' Customer rule under account-group schemes. Each sale line is joined to its
                    ' product, to its salesperson as party_1, and to detail rows whose Partycode
                    ' is the invoice's customer. It is then joined to the scheme of the same Sno
                    ' whose acGroup equals the salesperson's accounttype and is in P_group, and to
                    ' the company's PARTY row for comp1. A scheme counts if its Fromdate-Todate
                    ' window overlaps the report range at all; invoice dates are not compared with
                    ' it, so a scheme valid January to March still prices April lines in a March
                    ' to April report.
                    QRY1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                            "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                            "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                            "INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) " & _
                            "INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & Acccode & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Transfer-out copy of QRY1, using TRANSFEROUT dates and PardCont. Every
                    ' variant returns the same eight columns in the same order, which UNION needs
                    ' because it lines columns up by position.
                    QRY9 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND " & _
                            "(CoMMissiondetail.Sno = CoMMission.Sno)) INNER JOIN party ON product.company = party.pcode)" & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ") " & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Product rule: detail rows are joined by Pno1 to the line's product. Lines
                    ' whose company is in sup1, whose customer is in sup4 or whose product is in
                    ' cat2 are left to those rule kinds' variants.
                    QRY2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) INNER JOIN (CoMMissiondetail " & _
                           "INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND " & _
                           "(party_1.accounttype = CoMMission.acGroup)) INNER JOIN party ON product.company = party.pcode) " & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Transfer-out copy of QRY2, matching transferoutdetail.pno1 to the rule's
                    ' Pno1 and testing the transfer's customer against sup4.
                    QRY10 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                            "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = " & _
                            "transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = " & _
                            "CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ") " & _
                            "AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Company rule: a detail row matches when its Company equals the product's
                    ' company. Customers in sup4 and products in sup3 or cat2 are excluded, and
                    ' there is no sup1 test because this variant matches exactly those companies.
                    QRY3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                           "INNER JOIN party ON product.company = party.pcode)" & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Transfer-out copy of QRY3, keyed on the company of the transferred product.
                    QRY11 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ") " & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Group rule: CoMMissiondetail.Gno is compared with product.groupname, and no
                    ' GROUPNAME exclusion applies. Lines whose company, product, customer or level
                    ' product appears in sup1, sup3, sup4 or cat2 are excluded.
                    QRY4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                           "INNER JOIN party ON product.company = party.pcode) " & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Transfer-out copy of QRY4, with the customer test made against
                    ' transferout.pcode.
                    QRY12 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Level rule: LevelProducts must list the line's product under a Levelno equal
                    ' to the rule's ProdLevel4, so a product in several referenced lists yields
                    ' one row per list before UNION merges identical ones. No cat2 test applies
                    ' here, but the sup1, sup3 and sup4 exclusions do.
                    QRY5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON " & _
                           "(saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND " & _
                           "(LevelProducts.Pno1 = product.pno1))" & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & prolist1

                    ' Transfer-out copy of QRY5, linking transferoutdetail.pno1 to the
                    ' LevelProducts entry.
                    QRY13 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON " & _
                            "transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission " & _
                            "ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) " & _
                            "INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) " & _
                            "AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                    ' Lists the rates of generic account-group rules: schemes with an acGroup and
                    ' no salesman whose detail row has zero ProdLevel4, PartyCode, Pno1 and
                    ' Company and a Null Gno.
                    qry17 = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON " & _
                        "CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And " & _
                        "(CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) " & _
                        "and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                    ' Generic account-group rule. The scheme is joined only through the
                    ' salesperson's accounttype, so every detail row of that scheme joins, and the
                    ' IN(qry17) test then keeps rows whose rate equals some generic rate. That
                    ' test compares percentages, not detail rows. All five exclusion tests apply.
                    QRY6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ") and CoMMissiondetail.CoMMissionper in( " & qry17 & ")" & prolist1

                    ' Transfer-out copy of QRY6, with the same five exclusions and the same qry17
                    ' rate test.
                    QRY14 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ") and CoMMissiondetail.CoMMissionper in( " & qry17 & ")"

                    ' UNION drops rows that are identical in all eight columns, so a line matched
                    ' by two variants at the same rate counts once.
                    qrygrp = QRY1 & " UNION " & QRY2 & " UNION " & QRY3 & " UNION " & QRY4 & " UNION " & QRY5 & " UNION " & QRY6
                    ' qrygrp and qrygrp1 are assigned only inside the P_group blocks, so both stay
                    ' unset when P_group is empty.
                    qrygrp1 = QRY9 & " UNION " & QRY10 & " UNION " & QRY11 & " UNION " & QRY12 & " UNION " & QRY13 & " UNION " & QRY14
                End If

                ' Salesman schemes with the line-level salesperson. The scheme's Salesman must
                ' equal the party_1 code read from saledetail.SalesPersonNo, and P_Type filters by
                ' that salesperson's name. These variants are built whether or not P_group is set.
                ' QRY1 here is the customer rule, with detail rows matched by Partycode to the
                ' invoice's customer.
                QRY1 = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) " & _
                       "INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                       "INNER JOIN party ON product.company = party.pcode) " & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       "AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Transfer-out copy, with the salesperson read from
                ' transferoutdetail.SalesPersonNo.
                QRY9 = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                       "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                       "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                       "INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) " & _
                       "INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                       "INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Product rule for salesman schemes: the FROM starts at the scheme tables and
                ' attaches the sale side through Salesman and Pno1 in a single ON clause.
                QRY2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                       "INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) " & _
                       "AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Transfer-out copy of the salesman product rule, matching transferoutdetail.pno1.
                QRY10 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                        "INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                        "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = " & _
                        "transferoutdetail.SalesPersonNo) INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = " & _
                        "party_1.pcode) AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Company rule: the scheme is reached through saledetail.SalesPersonNo = Salesman
                ' plus product.company = Company, which is the same salesperson party_1 is joined
                ' on.
                QRY3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON (saledetail.SalesPersonNo = CoMMission.Salesman) AND " & _
                       "(product.company = CoMMissiondetail.Company))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Transfer-out copy of the salesman company rule, with
                ' transferoutdetail.SalesPersonNo matched to Salesman.
                QRY11 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON (transferoutdetail.SalesPersonNo = CoMMission.Salesman) AND " & _
                        "(product.company = CoMMissiondetail.Company))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Group rule: Gno is compared with product.groupname and the scheme is found by
                ' the line's salesperson; no GROUPNAME exclusion applies.
                QRY4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                       "(saledetail.SalesPersonNo = CoMMission.Salesman))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Transfer-out copy of the salesman group rule.
                QRY12 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                        "(transferoutdetail.SalesPersonNo = CoMMission.Salesman))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ") " & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Level rule: LevelProducts is joined last, on the rule's ProdLevel4 and on the
                ' line's product.
                QRY5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) " & _
                       "INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & _
                       Acccode & "Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & prolist1

                ' Transfer-out copy of the salesman level rule.
                QRY13 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman) " & _
                        "INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & _
                        PardCont & "Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                ' Generic salesman rule: the scheme is matched by salesperson alone, and all five
                ' exclusion tests apply.
                QRY6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON saledetail.SalesPersonNo = CoMMission.Salesman) " & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & "" & prolist1

                ' Transfer-out copy of the generic salesman rule.
                QRY14 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON transferoutdetail.SalesPersonNo = CoMMission.Salesman)" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                ' qrytype and qrytype1 are always set and feed every outer query; the
                ' account-group unions are added only when they exist.
                qrytype = QRY1 & " UNION " & QRY2 & " UNION " & QRY3 & " UNION " & QRY4 & " UNION " & QRY5 & " UNION " & QRY6
                qrytype1 = QRY9 & " UNION " & QRY10 & " UNION " & QRY11 & " UNION " & QRY12 & " UNION " & QRY13 & " UNION " & QRY14

            Else

                ' Header-level branch. Its account-group block is built the same way as in the
                ' M_PARA 2 branch; only the salesman block below differs.
                If P_group <> "" Then

                    ' Account-group customer rule for sales, with the same joins, date-window test
                    ' and exclusions as the M_PARA 2 copy.
                    QRY1 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) " & _
                           "INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                           "INNER JOIN party ON product.company = party.pcode) " & Acccode & "Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Account-group customer rule for transfer-outs, matching Partycode to
                    ' transferout.pcode.
                    QRY9 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                           "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                           "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                           "INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) " & _
                           "INNER JOIN CoMMission ON (party_1.accounttype = CoMMission.acGroup) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                           "INNER JOIN party ON product.company = party.pcode)" & PardCont & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Account-group product rule for sales, matching saledetail.pno1 to the rule's
                    ' Pno1.
                    QRY2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON (saledetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                           "INNER JOIN party ON product.company = party.pcode)" & Acccode & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Account-group product rule for transfer-outs.
                    QRY10 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = " & _
                            "transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = " & _
                            "transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = " & _
                            "CoMMission.Sno) ON (transferoutdetail.pno1 = CoMMissiondetail.Pno1) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode) " & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                    ' Account-group company rule for sales; it has no sup1 test.
                    QRY3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                           "INNER JOIN party ON product.company = party.pcode)" & Acccode & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Account-group company rule for transfer-outs.
                    QRY11 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON (product.company = CoMMissiondetail.Company) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ") " & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Account-group product-group rule for sales; it has no GROUPNAME test.
                    QRY4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                           "INNER JOIN party ON product.company = party.pcode) " & Acccode & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Account-group product-group rule for transfer-outs.
                    QRY12 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON (CoMMissiondetail.Gno = product.groupname) AND (party_1.accounttype = CoMMission.acGroup)) " & _
                            "INNER JOIN party ON product.company = party.pcode)" & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                    ' Account-group level rule for sales; it has no cat2 test.
                    QRY5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode) ON " & _
                           "(saledetail.pno1 = LevelProducts.Pno1) AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND " & _
                           "(LevelProducts.Pno1 = product.pno1))" & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")" & prolist1

                    ' Account-group level rule for transfer-outs.
                    QRY13 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (LevelProducts INNER JOIN (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON " & _
                            "transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
                            "ON party_1.pcode = transferoutdetail.SalesPersonNo) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission " & _
                            "ON CoMMissiondetail.Sno = CoMMission.Sno) ON party_1.accounttype = CoMMission.acGroup) " & _
                            "INNER JOIN party ON product.company = party.pcode) ON (transferoutdetail.pno1 = LevelProducts.Pno1) " & _
                            "AND (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (LevelProducts.Pno1 = product.pno1))" & PardCont & " Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                    ' The same generic-rate list as in the M_PARA 2 branch.
                    qry17 = "SELECT  CoMMissiondetail.CoMMissionper FROM (CoMMission INNER JOIN CoMMissiondetail ON " & _
                        "CoMMission.Sno = CoMMissiondetail.Sno) Where (CoMMission.acGroup <> 0) And (CoMMission.Salesman = 0) And " & _
                        "(CoMMissiondetail.ProdLevel4 = 0)  And (CoMMissiondetail.PartyCode = 0) And (CoMMissiondetail.Pno1 = 0) " & _
                        "and  (CoMMissiondetail.Company = 0) And ISNULL(CoMMissiondetail.Gno)"

                    ' Generic account-group rule for sales, with rates limited to the qry17 list.
                    QRY6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                           "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                           "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                           "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = saledetail.SalesPersonNo) " & _
                           "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                           "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & Acccode & " Where CoMMission.acGroup In (" & P_group & ")" & _
                           " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                           " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                           " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                           " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                           " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                           " AND sale.pcode NOT IN(" & sup4 & ")and CoMMissiondetail.CoMMissionper in( " & qry17 & ")" & prolist1

                    ' Generic account-group rule for transfer-outs, with rates limited to the
                    ' qry17 list.
                    QRY14 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                            "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                            "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                            "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferoutdetail.SalesPersonNo) " & _
                            "INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                            "ON party_1.accounttype = CoMMission.acGroup) INNER JOIN party ON product.company = party.pcode)" & PardCont & "  Where CoMMission.acGroup In (" & P_group & ")" & _
                            " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                            " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                            " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                            " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                            " AND transferout.pcode NOT IN(" & sup4 & ") and CoMMissiondetail.CoMMissionper in( " & qry17 & ")"

                    ' Group unions for this branch, combined with the salesman unions in the outer
                    ' query.
                    qrygrp = QRY1 & " UNION " & QRY2 & " UNION " & QRY3 & " UNION " & QRY4 & " UNION " & QRY5 & " UNION " & QRY6
                    qrygrp1 = QRY9 & " UNION " & QRY10 & " UNION " & QRY11 & " UNION " & QRY12 & " UNION " & QRY13 & " UNION " & QRY14
                End If

                ' Salesman schemes with the header-level salesperson. party_1 is joined on
                ' sale.SalesPersonNo, so every line of an invoice is credited to the invoice's
                ' salesperson, whatever each line records. This is the customer rule, with detail
                ' rows matched by Partycode.
                QRY1 = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN CoMMissiondetail ON sale.pcode = CoMMissiondetail.Partycode) " & _
                       "INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                       "INNER JOIN party ON product.company = party.pcode)" & Acccode & "  Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Transfer-out customer rule, with the salesperson taken from the transferout
                ' header.
                QRY9 = "SELECT P_NAME.PNAME,party.pname as comp1, party_1.pname as partyname, product.pname as productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                       "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                       "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                       "INNER JOIN CoMMissiondetail ON transferout.pcode = CoMMissiondetail.Partycode) " & _
                       "INNER JOIN CoMMission ON (CoMMission.Salesman = party_1.pcode) AND (CoMMissiondetail.Sno = CoMMission.Sno)) " & _
                       "INNER JOIN party ON product.company = party.pcode)" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Product rule: the scheme tables come first and are joined through Salesman and
                ' Pno1, using the sale header's salesperson.
                QRY2 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                       "INNER JOIN ((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) " & _
                       "AND (CoMMissiondetail.Pno1 = saledetail.pno1))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Transfer-out product rule, with the salesperson from the transferout header.
                QRY10 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM ((CoMMissiondetail INNER JOIN CoMMission ON CoMMissiondetail.Sno = CoMMission.Sno) " & _
                        "INNER JOIN ((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) ON (CoMMission.Salesman = party_1.pcode) " & _
                        "AND (CoMMissiondetail.Pno1 = transferoutdetail.pno1))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                        "AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ") " & prolist1

                ' Company rule: sale.SalesPersonNo is matched to Salesman directly, and
                ' product.company is matched to the rule's Company.
                QRY3 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON (sale.SalesPersonNo = CoMMission.Salesman) AND " & _
                       "(product.company = CoMMissiondetail.Company))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Transfer-out company rule, with TRANSFEROUT.SalesPersonNo matched to Salesman.
                QRY11 = "SELECT " & prec & " P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, TRANSFEROUTdetail.quantity, TRANSFEROUTdetail.rate, " & _
                        "TRANSFEROUTdetail.discount, Commissiondetail.Commissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) " & _
                        "INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) ON party_1.pcode = TRANSFEROUT.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (Commissiondetail INNER JOIN Commission ON " & _
                        "Commissiondetail.Sno = Commission.Sno) ON (TRANSFEROUT.SalesPersonNo = Commission.Salesman) AND " & _
                        "(product.company = Commissiondetail.Company))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And Commission.Fromdate <= #" & p_Dt2 & "# And Commission.Todate >= #" & p_Dt1 & "# " & _
                        " AND TRANSFEROUT.pcode NOT IN(" & sup4 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Product-group rule for sales, with the scheme found by the header salesperson.
                QRY4 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                       "(sale.SalesPersonNo = CoMMission.Salesman))" & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Product-group rule for transfer-outs, with the scheme found by the header
                ' salesperson.
                QRY12 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON (CoMMissiondetail.Gno = product.groupname) AND " & _
                        "(transferout.SalesPersonNo = CoMMission.Salesman))" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ") " & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & prolist1

                ' Level rule for sales: LevelProducts is joined last, and the scheme is found by
                ' the header salesperson.
                QRY5 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM ((((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) " & _
                       "INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & _
                       Acccode & "Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & prolist1

                ' Level rule for transfer-outs, with the scheme found by the header salesperson.
                QRY13 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM ((((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman) " & _
                        "INNER JOIN LevelProducts ON (LevelProducts.Levelno = CoMMissiondetail.ProdLevel4) AND (product.pno1 = LevelProducts.Pno1))" & _
                        PardCont & "Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN('" & sup2 & "')" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                ' Generic salesman rule for sales: the scheme is matched by the header salesperson
                ' alone, and all five exclusions apply.
                QRY6 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, saledetail.quantity, saledetail.rate, " & _
                       "saledetail.discount, CoMMissiondetail.CoMMissionper " & _
                       "FROM (((party AS party_1 INNER JOIN ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                       "INNER JOIN product ON saledetail.pno1 = product.pno1) ON party_1.pcode = sale.SalesPersonNo) " & _
                       "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                       "CoMMissiondetail.Sno = CoMMission.Sno) ON sale.SalesPersonNo = CoMMission.Salesman) " & Acccode & " Where party_1.pname In (" & P_Type & ")" & _
                       " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                       " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                       " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                       " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                       " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                       " AND sale.pcode NOT IN(" & sup4 & ")" & prolist1

                ' Generic salesman rule for transfer-outs.
                QRY14 = "SELECT P_NAME.PNAME,party.pname AS comp1, party_1.pname AS partyname, product.pname AS productname, transferoutdetail.quantity, transferoutdetail.rate, " & _
                        "transferoutdetail.discount, CoMMissiondetail.CoMMissionper " & _
                        "FROM (((party AS party_1 INNER JOIN ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " & _
                        "INNER JOIN product ON transferoutdetail.pno1 = product.pno1) ON party_1.pcode = transferout.SalesPersonNo) " & _
                        "INNER JOIN party ON product.company = party.pcode) INNER JOIN (CoMMissiondetail INNER JOIN CoMMission ON " & _
                        "CoMMissiondetail.Sno = CoMMission.Sno) ON transferout.SalesPersonNo = CoMMission.Salesman)" & PardCont & " Where party_1.pname In (" & P_Type & ")" & _
                        " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        " And CoMMission.Fromdate <= #" & p_Dt2 & "# And CoMMission.Todate >= #" & p_Dt1 & "# " & _
                        " AND PRODUCT.COMPANY NOT IN(" & sup1 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & sup3 & ")" & _
                        " AND PRODUCT.GROUPNAME NOT IN(" & sup2 & ")" & _
                        " AND PRODUCT.PNO1 NOT IN(" & cat2 & ")" & _
                        " AND transferout.pcode NOT IN(" & sup4 & ")" & prolist1

                ' These unions feed the outer query for this branch.
                qrytype = QRY1 & " UNION " & QRY2 & " UNION " & QRY3 & " UNION " & QRY4 & " UNION " & QRY5 & " UNION " & QRY6
                qrytype1 = QRY9 & " UNION " & QRY10 & " UNION " & QRY11 & " UNION " & QRY12 & " UNION " & QRY13 & " UNION " & QRY14
            End If

            ' The outer query sums quantity and quantity*rate - discount per customer, company,
            ' salesman, product and rate, ordered by customer, product and salesman. E.g. lines of
            ' 10 at 5.00 less 2.00 and 4 at 5.00 give qty 14 and amt 68. A line priced under two
            ' overlapping schemes at different rates stays in two rows, one per rate.
            If P_RTYPE = 1 Then
                ' qrygrp is a String that is never assigned when P_group is empty, and VB compares
                ' Nothing as equal to "", so the group unions are left out.
                If qrygrp = "" Then
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype & " union " & qrygrp & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            ElseIf P_RTYPE = 2 Then
                If qrygrp1 = "" Then
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype1 & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype1 & " union " & qrygrp1 & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            ElseIf P_RTYPE = 3 Then
                ' qrygrp and qrygrp1 are assigned together, so testing one decides whether both
                ' group unions join the four-way UNION.
                If qrygrp1 = "" Then
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype & "  union " & qrytype1 & " ) group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                Else
                    STRQRY = "select PNAME,comp1 as company,partyname as salesman, productname as product,sum(quantity) as qty, sum((quantity*rate)-discount) as amt,commissionper as comper " & _
                             " from ( " & qrytype & " union " & qrygrp & " union " & qrytype1 & " union " & qrygrp1 & ") group by PNAME,comp1,partyname,productname,commissionper order by PNAME,productname,partyname"
                End If
            End If

            ' Err is cleared first so that only a failure of this Open triggers the message. On
            ' failure the connection is closed and the function returns with only the heading row
            ' filled.
            Err.Clear()
            RS9.Open(STRQRY, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If CN.State = 1 Then CN.Close()
                Exit Function
            End If

            fcaption = "COMMISSION REPORT PARTY WISE FROM " & cdt1 & " TO " & cdt2
            ' A static cursor reports RecordCount, so MoveFirst runs only when rows exist. An
            ' empty result skips the loop and leaves only a G TOTAL row of zeros.
            If RS9.RecordCount > 0 Then RS9.MoveFirst()
            j = 0
            ' Rows arrive sorted by PNAME, so each customer's rows form one contiguous block, and
            ' the loop closes a block whenever PNAME changes.
            While Not RS9.EOF
                partyname = RS9.Fields("PNAME").Value
                ' col0pname starts as Nothing, which VB treats as equal to an empty string, so the
                ' first row opens a block unless its PNAME is empty.
                If partyname = col0pname Then
                Else
                    ' A subtotal row is written only when the block had more than one row; a
                    ' one-row block already shows the same figures.
                    If scnt > 1 Then
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1

                        ' Subtotal row: the label goes in column 0 and the quantity, amount and
                        ' commission in columns 2, 3 and 5; column 4, the rate, stays empty.
                        .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL ")
                        .MSHFlexGrid1.set_TextMatrix(i, 2, Format(qty1, "######0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 3, Format(amt1, "######0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 5, Format(comper1, "######0.00"))
                        If P_Tds <> 0 Then
                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(tdsamt, "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Format(comper1 - tdsamt, "########0.00"))
                        End If
                    End If

                    ' Block totals go into the grand totals before the reset, one-row blocks
                    ' included; on the first row they are still zero.
                    G_TOTAL += qty1
                    Cnt += amt1
                    COMPANY_TOTAL += comper1
                    tfree += tdsamt
                    scnt = 0
                    qty1 = 0
                    amt1 = 0
                    comper1 = 0
                    tdsamt = 0
                    ' Row and Col pick the cell that CellBackColor paints, so only column 0 of the
                    ' customer header turns yellow.
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Column 0 of the header row carries the customer name, and the other columns
                    ' stay empty.
                    .MSHFlexGrid1.set_TextMatrix(i, 0, RS9.Fields("PNAME").Value)
                End If
                ' Remembers the current customer for the next row's block test.
                col0pname = RS9.Fields("PNAME").Value
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
                ' Detail row: the product goes in column 0 and the company in column 1, followed
                ' by quantity, amount, rate and commission.
                .MSHFlexGrid1.set_TextMatrix(i, 0, RS9.Fields("PRODUCT").Value)

                .MSHFlexGrid1.set_TextMatrix(i, 1, RS9.Fields("COMPANY").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 2, Format(RS9.Fields("QTY").Value, "#######0.00"))
                ' Block quantity and amount add the raw field values, not the formatted text.
                qty1 += RS9.Fields("QTY").Value
                .MSHFlexGrid1.set_TextMatrix(i, 3, Format(RS9.Fields("AMT").Value, "########0.00"))
                amt1 += RS9.Fields("amt").Value
                ' The rate column shows commissionper as grouped by the outer query.
                .MSHFlexGrid1.set_TextMatrix(i, 4, Format(RS9.Fields("comper").Value, "########0.00"))

                comamt1 = 0
                ' Formatting to two decimals and assigning the result back to a Double rounds the
                ' commission before it is shown and summed, so subtotals equal the sum of the
                ' shown cells. For example, amount 1234.56 at 3 % gives 37.0368, which is stored
                ' as 37.04.
                comamt1 = Format(RS9.Fields("AMT").Value * RS9.Fields("comper").Value / 100, "#######0.00")
                .MSHFlexGrid1.set_TextMatrix(i, 5, Format(comamt1, "########0.00"))
                ' comper1 accumulates the rounded commission amounts of the block.
                comper1 = comper1 + comamt1
                If P_Tds <> 0 Then
                    tdsamt1 = 0
                    ' TDS is P_Tds percent of the rounded commission and is not rounded itself.
                    ' For example, 37.04 at 5 % is 1.852, shown as 1.85 but added to tdsamt as
                    ' 1.852, and the net column shows 35.19.
                    tdsamt1 = comamt1 * P_Tds / 100
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(tdsamt1, "########0.00"))

                    tdsamt += tdsamt1

                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(comamt1 - tdsamt1, "########0.00"))

                End If
                ' scnt counts the rows of the current block for the subtotal test.
                scnt += 1
                RS9.MoveNext()
            End While


            ' The last block is closed here because no PNAME change follows it; the same
            ' more-than-one-row rule applies.
            If scnt > 1 Then
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
                .MSHFlexGrid1.set_TextMatrix(i, 2, Format(qty1, "######0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 3, Format(amt1, "######0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 5, Format(comper1, "######0.00"))
                If P_Tds <> 0 Then

                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(tdsamt, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(comper1 - tdsamt, "########0.00"))

                End If
            End If

            ' The last block joins the grand totals whether or not it got a subtotal row.
            G_TOTAL += qty1
            Cnt += amt1
            COMPANY_TOTAL += comper1
            tfree += tdsamt
            scnt = 0
            qty1 = 0
            amt1 = 0
            comper1 = 0
            tdsamt = 0


            ' The grand total row paints each filled cell yellow by selecting it through Row and
            ' Col before setting CellBackColor.
            i = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = i + 1
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 0, "G TOTAL ")

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 2, Format(G_TOTAL, "######0.00"))
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Cnt, "######0.00"))
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(COMPANY_TOTAL, "######0.00"))
            ' Grand TDS and net commission appear only when the TDS columns exist; net is total
            ' commission less total TDS.
            If P_Tds <> 0 Then
                .MSHFlexGrid1.Row = i
                .MSHFlexGrid1.Col = 6
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 6, Format(tfree, "########0.00"))
                .MSHFlexGrid1.Row = i
                .MSHFlexGrid1.Col = 7
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 7, Format(COMPANY_TOTAL - tfree, "########0.00"))
            End If


            ' LetterFormat 0 shows the form and any other value hides it; here this happens after
            ' the grid is filled.
            If LetterFormat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            ' The captions use cdt1 and cdt2 formatted as dd/MM/yyyy and repeat the P_RT text.
            .Label3.Text = "PRODUCT WISE " & P_RT & " FROM " & Format(cdt1, "dd/MM/yyyy") & " TO " & Format(cdt2, "dd/MM/yyyy")
            .Text = "PRODUCT WISE " & P_RT
            ' A trailing empty row is added, FixedRows 1 keeps only the heading fixed, and the
            ' selection is placed at row 1, column 1, the blank row above the first customer.
            i = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = i + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
        End With
        ' State 1 is adStateOpen, so the connection is closed only if it is still open.
        If CN.State = 1 Then CN.Close()
    End Function

End Class
