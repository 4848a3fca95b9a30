' Builds a report in the form's flex grid that groups sales-type figures by salesman, then
' company, then product, for a date range. Three query texts are assembled (sales, transfer-outs
' and credits), all filtered by salesman names and the date range, and optionally by company names
' and district names. P_RTYPE chooses which of them are joined with UNION and sorted by salesman,
' company and product. Rows are then read in that order and written with control breaks: yellow
' headers when the salesman or company changes, bold subtotal rows, and a final grand total.
' Running sums are kept at company, salesman and report level. A progress window is polled for
' each row and can end the run early, and a finished run is logged through WriteUserlog.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose Label3, Text, Show and MSHFlexGrid1. cdt1 and cdt2 are used only in the
    ''' titles. p_Dt1 and p_Dt2 are the strings placed into the SQL date filters, so the two pairs
    ''' should describe the same range.
    ''' </summary>
    Public Sub Sk_CompanySalesSalesmanWise(ByVal myform As Object, ByVal constring As String, ByVal P_RTYPE As Integer, ByVal P_TParty As String, ByVal P_THQR As String, ByVal P_TCOMP As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, ByVal RptMenuPath As Object, ByVal RptLegend As Object)
        ' With On Error Resume Next, a failing step such as a bad query, a field read or a grid
        ' write is skipped and the next line runs. A bad filter therefore leaves a partial or
        ' empty grid, and no exception reaches the caller.
        On Error Resume Next
        Dim objErrorLog As New clsPmsErrorLog
        Dim oconn As New ADODB.Connection
        oconn.Open(constring)
        ' fc counts product lines in the current company group. sc counts company groups under the
        ' current salesman. inc counts salesmen. nor holds the progress handle returned by
        ' pmsSetProcess.
        Dim fc As Integer, sc As Integer, cnt As Integer, nor As Integer, vc As Integer, inc As Integer, i As Integer
        ' Amt, Disc, Netamt, camt and Ext are the company-level sums and are reset at each company
        ' or salesman break.
        Dim Amt As Double, Disc As Double, Netamt As Double, camt As Double, Ext As Double
        ' The GT sums are salesman-level and are reset only when the salesman changes.
        Dim GTAmt As Double, GTDisc As Double, GTNetamt As Double, GTCAmt As Double, gtext As Double
        ' These report-wide sums are never reset. They feed the grand total row only.
        Dim GTQty As Double, GTOtheradd As Double, GrandNetamt As Double, GrandCAmt As Double, GrandExt As Double
        ' Tparty holds the previous row's salesman and tprod the previous row's company. tcomp
        ' holds the current row's company. A mismatch between current and previous values triggers
        ' a break.
        Dim Sql1 As String, tcomp As String, tprod As String, MainSql As String, Tparty As String
        Dim txtProcess As String, pname As String, tdesc As String, Sql_Out As String, Sql_credit As String
        Dim recno As Long
        Dim RsExec As New ADODB.Recordset
        With myform
            ' The font is rebuilt from the label's own name and size, so only the style changes to
            ' bold.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Company Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            .Text = "|| SalesMan Wise Company Wise Special Report ||"

            tdesc = "SalesMan Wise Company Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Show()
            .MSHFlexGrid1.Clear()
            ' Row 0 becomes the header and row 1 stays blank. Every data row below is appended at
            ' index Rows, so the first printed line lands at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(11)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / COMPANY / PRODUCT")
            ' ColWidth is in twips. Alignment 1 is left-centre and 7 is right-centre, so names sit
            ' left and figures sit right.
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "QTY")
            .MSHFlexGrid1.set_ColWidth(1, 800)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "FREE")
            .MSHFlexGrid1.set_ColWidth(2, 800)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "RPL")
            .MSHFlexGrid1.set_ColWidth(3, 800)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "DISC")
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "CDT QTY")
            .MSHFlexGrid1.set_ColWidth(7, 1000)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "CDT AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1700)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "NET QTY")
            .MSHFlexGrid1.set_ColWidth(9, 1000)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            ' The four branches cover the district filter given or not and the company filter
            ' given or not. The salesman filter and the date range appear in every branch. Lists
            ' are pasted inside IN (...) as received, so callers pass ready-quoted,
            ' comma-separated names such as 'A','B'.
            If LTrim(RTrim(P_THQR)) <> "" Then
                If LTrim(RTrim(P_TCOMP)) <> "" Then
                    ' A sale line reaches its salesman through Salespersonno, its company through
                    ' product.company, and a district through the sale's own party (Party_2).
                    ' CrQty and CrAmt are the constant '0', so this select has the same columns as
                    ' the credit query and can be combined with it by UNION.
                    Sql1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(saledetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    ' Dates are wrapped in # marks as Access-style date literals, so p_Dt1 and
                    ' p_Dt2 must be in a form the provider reads as dates. Between includes both
                    ' end dates.
                    Sql1 = Sql1 + "Where Party.Pname In (" & P_TParty & ") And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql1 = Sql1 + "GROUP BY party.pname, party_1.pname, product.pname"

                    ' This query has the same shape and joins as the sale query but reads
                    ' Transferout and Transferoutdetail, so its rows can be stacked with the
                    ' others.
                    Sql_Out = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno  "
                    Sql_Out = Sql_Out + "Where Party.Pname In (" & P_TParty & ") And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_Out = Sql_Out + "GROUP BY party.pname, party_1.pname, product.pname"

                    ' The credit query puts '0' in every sale column and carries its own figures
                    ' in CrQty and CrAmt. CrAmt subtracts each line's discount from quantity times
                    ' Rate1; for example, 4 × 25 − 10 = 90.
                    Sql_credit = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql_credit = Sql_credit + "Where Party.Pname In (" & P_TParty & ") And Party_1.Pname In (" & P_TCOMP & ") And district.districtname In (" & P_THQR & ") And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_credit = Sql_credit + "GROUP BY party.pname, party_1.pname, product.pname"

                Else
                    Sql1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql1 = Sql1 + "Where Party.Pname In (" & P_TParty & ") And district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql1 = Sql1 + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_Out = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno  "
                    Sql_Out = Sql_Out + "Where Party.Pname In (" & P_TParty & ") And district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_Out = Sql_Out + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_credit = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql_credit = Sql_credit + "Where Party.Pname In (" & P_TParty & ") And district.districtname In (" & P_THQR & ") And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_credit = Sql_credit + "GROUP BY party.pname, party_1.pname, product.pname"

                End If

            Else
                ' Without a district filter, the district join stays in the FROM clause but no
                ' condition uses it.
                If LTrim(RTrim(P_TCOMP)) <> "" Then
                    Sql1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql1 = Sql1 + "Where Party.Pname In (" & P_TParty & ") And " & "Party_1.Pname In (" & P_TCOMP & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql1 = Sql1 + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_Out = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno  "
                    Sql_Out = Sql_Out + "Where Party.Pname In (" & P_TParty & ") And " & "Party_1.Pname In (" & P_TCOMP & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_Out = Sql_Out + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_credit = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql_credit = Sql_credit + "Where Party.Pname In (" & P_TParty & ") And " & "Party_1.Pname In (" & P_TCOMP & ") And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_credit = Sql_credit + "GROUP BY party.pname, party_1.pname, product.pname"
                Else
                    Sql1 = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl,Sum(Saledetail.Quantity*Saledetail.Rate) As Amt,Sum(Saledetail.discount) As discount,Sum(Saledetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((sale LEFT JOIN party ON sale.Salespersonno = party.pcode) LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON saledetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Sale.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql1 = Sql1 + "Where Party.Pname In (" & P_TParty & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql1 = Sql1 + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_Out = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl,Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) As Amt,Sum(Transferoutdetail.discount) As discount,Sum(Transferoutdetail.NetAmount) As NetAmt,'0' As CrQty,'0' As CrAmt FROM ((((Transferout LEFT JOIN party ON Transferout.Salespersonno = party.pcode) LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Transferout.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno  "
                    Sql_Out = Sql_Out + "Where Party.Pname In (" & P_TParty & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_Out = Sql_Out + "GROUP BY party.pname, party_1.pname, product.pname"

                    Sql_credit = "SELECT party.pname As Salesman, party_1.pname As Company, product.pname As Product, '0' AS Qty, '0' AS Free, '0' AS Rpl,'0' As Amt,'0' As discount,'0' As NetAmt,Sum(Creditdetail.Quantity) As CrQty,Sum(Creditdetail.Quantity*Creditdetail.Rate1-Creditdetail.discount) As CrAmt FROM ((((Credit LEFT JOIN party ON Credit.Salespersonno = party.pcode) LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN (product LEFT JOIN party AS party_1 ON product.company = party_1.pcode) ON Creditdetail.pno1 = product.pno1) LEFT JOIN Party As Party_2 On Credit.Pcode = Party_2.Pcode) LEFT JOIN district On Party_2.Partydistrict = district.districtno "
                    Sql_credit = Sql_credit + "Where Party.Pname In (" & P_TParty & ") And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# "
                    Sql_credit = Sql_credit + "GROUP BY party.pname, party_1.pname, product.pname"
                End If

            End If
            ' Type 1 combines sales with credits, type 2 transfer-outs with credits, and type 3
            ' all three. Only these values assign MainSql. A credit row carries zeros in the sale
            ' columns, so a product with both sales and credits prints as two lines.
            If P_RTYPE = 1 Then
                ' ORDER BY applies to the combined result. The break logic below depends on this,
                ' because all rows of one salesman and one company must be adjacent.
                MainSql = Sql1 & " UNION " & Sql_credit & " Order By Salesman,Company,Product"

            ElseIf P_RTYPE = 2 Then
                MainSql = Sql_Out & " UNION " & Sql_credit & " Order By Salesman,Company,Product"

            ElseIf P_RTYPE = 3 Then
                ' UNION drops rows identical in every column. With type 3, a sale row and a
                ' transfer-out row for the same product with equal figures appear once.
                MainSql = Sql1 & " UNION " & Sql_Out & " UNION " & Sql_credit & " Order By Salesman,Company,Product"

            End If
            RsExec = Nothing
            RsExec = New ADODB.Recordset
            ' A static cursor is opened so RecordCount and AbsolutePosition return real values; a
            ' forward-only cursor reports -1 for both.
            RsExec.Open(MainSql, oconn, ADODB.CursorTypeEnum.adOpenStatic)

            cnt = RsExec.RecordCount
            ' When the query returns no rows, no data, totals or progress window are produced, and
            ' only the trailing blank row and the log entry follow.
            If cnt > 0 Then

                Do While Not RsExec.EOF
                    ' AbsolutePosition is 1 for the first record, and that value opens the
                    ' progress window.
                    vc = RsExec.AbsolutePosition
                    recno = vc
                    tdesc = "SalesMan Wise Company Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(recno) = 1 Then
                        nor = pmsSetProcess("Please Wait !!! Preparing Report.....", tdesc)
                    Else
                        ' Every later record polls the progress window. A True result closes the
                        ' recordset, the connection and the window, then leaves with the grid as
                        ' filled so far. This exit skips the user-log entry.
                        If pmsProcessStatus(nor, "") Then
                            RsExec.Close()
                            oconn.Close()
                            Call pmsCloseProcess(nor)
                            Exit Sub
                        End If
                    End If

                    txtProcess = "Gathering Information....."
                    pname = RsExec.Fields("Salesman").Value
                    ' This is the salesman break. Tparty starts as Nothing, which compares equal
                    ' only to an empty string, so the first record opens a salesman header unless
                    ' its name is empty.
                    If pname <> Tparty Then
                        ' This closes the last company of the previous salesman. A TOTAL row is
                        ' written only when that company had two or more product lines.
                        If fc > 1 Then

                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            ' CellFontBold acts on the currently selected cell, so Row and Col are
                            ' set before each bold cell. The same pattern repeats for every total
                            ' cell.
                            .MSHFlexGrid1.CellFontBold = True

                            ' Money cells use the format ########0.00; for example, 1234.5 is
                            ' shown as 1234.50.
                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(Amt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(Disc), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(Netamt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(camt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(Ext), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True

                        End If
                        ' The row labelled COMPANY TOTAL holds the GT sums, which cover every
                        ' company of the previous salesman. It is written only when that salesman
                        ' had more than one company.
                        If sc > 1 Then
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "COMPANY TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(GTAmt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(GTDisc), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(GTNetamt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(GTCAmt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(gtext), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True

                        End If
                        ' A blank spacer row separates salesmen. It is skipped before the first
                        ' salesman because sc is still 0.
                        If sc > 0 Then
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                        End If
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        .MSHFlexGrid1.set_TextMatrix(i, 0, RsExec.Fields("Salesman").Value)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        ' Salesman header cells are coloured yellow, while company headers further
                        ' down are coloured yellow and also bolded.
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' All counters and the company- and salesman-level sums are reset here.
                        ' The company check below then sees fc = 0 and does not repeat the TOTAL
                        ' row just written.
                        fc = 0
                        sc = 0
                        inc = inc + 1
                        tcomp = ""
                        ' Clearing tprod makes the next comparison treat the new salesman's first
                        ' company as a change, so its header is written.
                        tprod = ""
                        Amt = 0
                        Disc = 0
                        Netamt = 0
                        camt = 0
                        Ext = 0
                        GTAmt = 0
                        GTDisc = 0
                        GTNetamt = 0
                        GTCAmt = 0
                        gtext = 0
                    End If

                    Tparty = RsExec.Fields("Salesman").Value
                    ' A null company is shown and compared as BLANK COMP, so all products without
                    ' a company form one group.
                    If Not IsDBNull(RsExec.Fields("Company").Value) Then
                        tcomp = RsExec.Fields("Company").Value
                    Else
                        tcomp = "BLANK COMP"
                    End If
                    ' This is the company break. It compares the current company with the previous
                    ' row's company, held in tprod.
                    If tcomp <> tprod Then
                        ' The same TOTAL rule applies as in the salesman break: a TOTAL row is
                        ' written only for a company with at least two product lines.
                        If fc > 1 Then

                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(Amt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(Disc), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(Netamt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(camt), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 8
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(Ext), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 10
                            .MSHFlexGrid1.CellFontBold = True

                        End If

                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        .MSHFlexGrid1.set_TextMatrix(i, 0, tcomp)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        fc = 0
                        Amt = 0
                        Disc = 0
                        Netamt = 0
                        camt = 0
                        Ext = 0
                        ' sc counts companies for the current salesman. It must reach 2 before a
                        ' COMPANY TOTAL row is written.
                        sc = sc + 1
                    End If
                    ' tprod is updated after the break check so the next row compares against this
                    ' row's company.
                    If Not IsDBNull(RsExec.Fields("Company").Value) Then
                        tprod = RsExec.Fields("Company").Value
                    Else
                        tprod = "BLANK COMP"
                    End If
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, RsExec.Fields("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 1, RsExec.Fields("Qty").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 2, RsExec.Fields("Free").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 3, RsExec.Fields("Rpl").Value)
                    ' Amounts are written rounded to two decimals and then read back from the grid
                    ' with Val, so every running sum adds the displayed figures. For example,
                    ' 10.004 twice sums to 20.00, where unrounded values would show 20.01.
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(RsExec.Fields("Amt").Value), "########0.00"))
                    Amt = Val(Amt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))
                    GTAmt = Val(GTAmt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))
                    ' GTQty adds the AMT column (column 4), and this sum is what the grand total
                    ' row shows under AMT.
                    GTQty = Val(GTQty) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))

                    ' The discount is written as returned by the query, without the two-decimal
                    ' format. GTOtheradd below sums this column for the grand total.
                    .MSHFlexGrid1.set_TextMatrix(i, 5, RsExec.Fields("discount").Value)
                    Disc = Val(Disc) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))
                    GTDisc = Val(GTDisc) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))
                    GTOtheradd = Val(GTOtheradd) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))

                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(RsExec.Fields("NetAmt").Value), "########0.00"))
                    Netamt = Val(Netamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 6))
                    GTNetamt = Val(GTNetamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 6))
                    GrandNetamt = Val(GrandNetamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 6))

                    ' For sale and transfer-out rows, CrQty and CrAmt are the literal '0' from the
                    ' query, so they add nothing to the credit sums.
                    .MSHFlexGrid1.set_TextMatrix(i, 7, RsExec.Fields("CrQty").Value)

                    .MSHFlexGrid1.set_TextMatrix(i, 8, RsExec.Fields("CrAmt").Value)
                    camt = Val(camt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 8))
                    GTCAmt = Val(GTCAmt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 8))
                    GrandCAmt = Val(GrandCAmt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 8))

                    ' NET QTY adds quantity, free and replacement quantities and subtracts the
                    ' credited quantity; for example, 10 + 2 + 1 − 3 = 10.
                    .MSHFlexGrid1.set_TextMatrix(i, 9, Val(.MSHFlexGrid1.get_TextMatrix(i, 1)) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2)) + Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 7)))
                    ' The NET AMT in column 10 is the column 6 net amount minus the credit amount;
                    ' for example, 500.00 − 120.00 = 380.00. The next line reformats it to two
                    ' decimals before it is summed.
                    .MSHFlexGrid1.set_TextMatrix(i, 10, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 8)))
                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 10)), "########0.00"))

                    Ext = Val(Ext) + Val(.MSHFlexGrid1.get_TextMatrix(i, 10))
                    gtext = Val(gtext) + Val(.MSHFlexGrid1.get_TextMatrix(i, 10))
                    GrandExt = Val(GrandExt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 10))
                    ' fc counts this line toward the current company group and decides whether
                    ' that group gets a TOTAL row.
                    fc = fc + 1

                    RsExec.MoveNext()
                Loop

                ' After the last record no further break fires, so the final company and salesman
                ' are closed here with the same rules used inside the loop.
                If fc > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(Amt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(Disc), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(Netamt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(camt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(Ext), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellFontBold = True

                End If
                If sc > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "COMPANY TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(GTAmt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(GTDisc), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(GTNetamt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(GTCAmt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(gtext), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellFontBold = True

                End If
                ' A grand total is written only when more than one salesman appeared. Two rows are
                ' added: the first is a blank spacer, and the second holds the yellow totals.
                If inc > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "COMPANY GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' The AMT and DISC cells show the report-wide sums of column 4 and column 5
                    ' built from every product line.
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(GTQty), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(GTOtheradd), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(GrandNetamt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Val(GrandCAmt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 8
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(GrandExt), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 10
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                End If
            End If
            ' State 1 means open. The recordset is closed only if it was opened and is still open.
            If Not IsNothing(RsExec) Then
                If RsExec.State = 1 Then
                    RsExec.Close()
                End If
                RsExec = Nothing
            End If


            ' One trailing empty row is added. FixedRows = 1 keeps the header row in place while
            ' scrolling, and the selection moves to row 1, column 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' The run is logged with the window title and at most the first 200 characters of the
            ' label text for LoginOperator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' nor stays 0 when no rows were read, because pmsSetProcess is then never called.
            Call pmsCloseProcess(nor)
        End With
        ' The connection opened at the start of the sub is closed here.
        oconn.Close()
        RsExec = Nothing
        GC.Collect()
    End Sub

End Class
