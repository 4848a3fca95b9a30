' Builds a return report in the form's MSHFlexGrid1, one salesman at a time, from three kinds of
' documents: credit notes, sale returns and transfer-out returns. For each salesman code it gets a
' product list and a party list from as_ReturnProductForSM_060411 and as_ReturnPartyForSM_060411,
' builds Jet SQL from the Tag (status F, B, E) and rptx (source C, S, T) selectors, and reads one
' recordset over a single ADODB connection. With rptType "PWise" the rows are grouped by salesman,
' party, status and product; any other rptType groups them by salesman, HQtr and invoice. Running
' totals are kept at three levels, reset at each group break, and written as bold rows only when a
' group holds more than one member.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Partial Public Class EvneVex

    ''' <summary>
    ''' SalesManCode and SalesManName are parallel comma lists read by the same index, so they must
    ''' have the same count and order. PartyCode, ProductCode and hqtrCode are pasted into SQL IN
    ''' (...) clauses, and p_Dt1 and p_Dt2 go between # delimiters, while cdt1 and cdt2 only feed
    ''' the heading text. Tag picks which statuses are read and rptx picks which document sources
    ''' are read.
    ''' </summary>
    Public Sub AS_SalesManWiseSalesReport_030411(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal rptType As String, ByVal PartyCode As String, ByVal PartyName As String, ByVal ProductCode As String, ByVal ProductName As String, ByVal hqtrCode As String, ByVal hqtrName As String, ByVal Tag As String, ByVal rptx As String, ByVal SalesManCode As String, ByVal SalesManName As String, ByVal BillSeries As String, ByVal loginoperator As String)
        ' Party, salesman and grand running totals. In the product-wise branch SMTotal holds a row
        ' count, while in the other branch it holds an amount.
        Dim PartyCount As Double, GrandAmt As Double, SMTotalAmt As Double, SMSR As Double, GrandEX As Double, GrandBR As Double, GrandSR As Double, SMEX As Double, SMBR As Double, GrpCount As Double, PartyTotAmt As Double, PartyTotQty As Double
        Dim rWordSql As String, SeriesSql As String
        Dim SMRowCount As Integer, Proc_Stats As Integer
        Dim GrandCount As Double, GrandQty As Double
        Dim rsqlStr As String
        ' klm, klp and klr hold the HQtr's sale-return, breakage and expired line counts, klj
        ' holds its amount, and barcod counts its invoice rows. All five are cleared at every HQtr
        ' break.
        Dim klm As Double, klp As Double, klr As Double, barcod As Double, klj As Double
        ' Any statement that fails is skipped and execution resumes at the next one, so a failed
        ' query or a missing field leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim ErrLog As New clsPmsErrorLog
        ' One connection serves every query in the report. It is closed at the end of the sub, or
        ' before the early exit that follows a progress check.
        Dim cnnEss As New ADODB.Connection
        cnnEss.Open(constring)
        Dim SMTotal As Double, SMTotalQty As Double, pyr As Double, GrandWeight As Double, SMWeight As Double
        Dim saleRetF As String, Pnames As String, saleRetBr As String, creditF As String, WeightcaseSql As String, pcode As String, creditBr As String, creditE As String, ToutRetF As String, ToutRetBr As String
        Dim LastDist As String, NewCheckStr As String, LastParty As String, StrPQ As String, rsqlStr1 As String, ToutRetE As String, CreditSql As String, SReturnSql As String, ToutReturnSql As String
        Dim rCreditSql As String, rSReturnSql As String, rToutReturnSql As String, saleRetE As String
        Dim AbsPos As Integer, tRow As Integer
        Dim Cat1TotAmt As Double, bqty As Double, Lp As Double, i2 As Double, Lcse As Double, PartyWeight As Double, Cat1CaseQty As Double
        Dim Rpt As String, RptStatus As String, sSql As String
        Dim Ft_AbsPos As Long
        Dim blnSkip As Boolean
        Dim totQty As Double
        Dim SMStr() As String
        Dim SMCode() As String
        Dim PartyCodeArr() As String
        Dim PartyNameArr() As String
        ' Index i2 in the salesman loop reads code and name from these arrays together, so a name
        ' list shorter than the code list leaves later salesmen without a heading.
        SMCode = Split(SalesManCode, ",")
        SMStr = Split(SalesManName, ",")
        PartyCodeArr = Split(PartyCode, ",")
        PartyNameArr = Split(PartyName, ",")
        ' These accumulators start at zero because they carry across salesmen until each group's
        ' total row resets them.
        pyr = 0
        GrandWeight = 0
        SMTotal = 0
        SMTotalQty = 0
        pcode = ""
        Pnames = ""
        CreditSql = ""
        SReturnSql = ""
        ToutReturnSql = ""
        SMWeight = 0
        LastParty = ""
        Dim rSQLx As New ADODB.Recordset
        Dim rSQLx1 As New ADODB.Recordset
        ' Rebuilds the label font from its own name and size with only the style changed to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The heading shows both dates as dd/MM/yy and the current time as hh:mm:ss. For example,
        ' 5 March 2012 to 31 March 2012 gives "From : 05/03/12 To 31/03/12".
        If rptType = "BWise" Then
            myform.Text = "|| Sales Return Report [Bill Wise] Special Report ||"
            myform.Label3.text = " Sales Return Report [Bill Wise] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   TIME " & Format(TimeOfDay, "hh:mm:ss")
        Else
            myform.Text = "|| Sales Return Report [Product Wise] Special Report ||"
            myform.Label3.text = " Sales Return Report [Product Wise] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   TIME " & Format(TimeOfDay, "hh:mm:ss")
        End If
        ' The form is shown before the grid is filled.
        myform.Show()

        ''''PARTY WISE --- STARTED
        If rptType = "PWise" Then
            ' Party-wise layout: column 0 holds the salesman, party, status or product name, and
            ' columns 1 to 6 hold MRP, quantity, rate, amount, cases and weight.
            With myform.MSHFlexGrid1
                ' Two rows leave the header at row 0 and an empty row 1. Every later line is
                ' appended after them, which is why the checks at the end test for more than 2
                ' rows.
                .set_Cols(7) : .rows = 2
                .set_TextMatrix(0, 0, "SALESMAN / PARTY / PRODUCT")
                ' Widths are in twips. Alignment 1 is left-centre and 7 is right-centre, so the
                ' name and cases columns are left-aligned and the figures right-aligned.
                .set_ColWidth(0, "3000") : .set_ColAlignment(0, 1) : .set_ColAlignmentFixed(0, 1)
                .set_TextMatrix(0, 1, "MRP") : .set_ColWidth(1, "1200") : .set_ColAlignment(1, 7) : .set_ColAlignmentFixed(1, 7)
                .set_TextMatrix(0, 2, "QTY") : .set_ColWidth(2, "1000") : .set_ColAlignment(2, 7) : .set_ColAlignmentFixed(2, 7)
                .set_TextMatrix(0, 3, "RATE") : .set_ColWidth(3, "1000") : .set_ColAlignment(3, 7) : .set_ColAlignmentFixed(3, 7)
                .set_TextMatrix(0, 4, "AMT") : .set_ColWidth(4, "1500") : .set_ColAlignment(4, 7) : .set_ColAlignmentFixed(4, 7)
                .set_TextMatrix(0, 5, "CASES") : .set_ColWidth(5, "1000") : .set_ColAlignment(5, 1) : .set_ColAlignmentFixed(5, 1)
                .set_TextMatrix(0, 6, "WEIGHT") : .set_ColWidth(6, "1200") : .set_ColAlignment(6, 7) : .set_ColAlignmentFixed(6, 7)
                SMCode = Split(SalesManCode, ",")
                SMStr = Split(SalesManName, ",")
                PartyCodeArr = Split(PartyCode, ",")
                PartyNameArr = Split(PartyName, ",")
                ' Each salesman is processed on its own pass: his lists are fetched, his queries
                ' are built and run, and his rows and totals are written before the next code is
                ' read.
                For i2 = LBound(SMCode) To UBound(SMCode)
                    blnSkip = False
                    ' GrpCount counts this salesman's party groups and decides whether an SM TOTAL
                    ' row is written, so it starts from zero for each salesman.
                    GrpCount = 0
                    ' Both results are placed inside IN (...) clauses in every query below. An
                    ' empty product or party result skips the salesman entirely through the Again
                    ' label, so he gets no heading row.
                    pcode = as_ReturnProductForSM_060411(constring, ProductCode, Val(SMCode(i2)), rptx, p_Dt1, p_Dt2)
                    Pnames = as_ReturnPartyForSM_060411(constring, PartyCode, Val(SMCode(i2)), rptx, p_Dt1, p_Dt2)
                    If pcode = "" Then GoTo Again
                    If Pnames = "" Then GoTo Again
                    ' Credit-note lines with status F for this salesman, filtered by date range,
                    ' party, HQtr and product. Grouping by both party name and code keeps two
                    ' parties apart here, even when they share a name.
                    creditF = "SELECT [product].[pname], creditdetail.pno1, creditdetail.mrp, SUM(creditdetail.quantity) AS qty,SUM(creditdetail.quantityfree) AS qfree, creditdetail.rate1, " & _
                                "SUM(creditdetail.amount) AS amt, creditdetail.status, party.pname as partyname FROM (((credit INNER JOIN creditdetail ON credit.creditno= creditdetail.creditno) INNER JOIN product ON " & _
                                "creditdetail.pno1 = [product].[pno1]) INNER JOIN party ON credit.pcode = party.pcode) WHERE (credit.creditdate >= #" & p_Dt1 & "#) AND (credit.creditdate<= #" & p_Dt2 & "#) " & _
                                "AND (credit.pcode in(" & Pnames & "))  AND (party.partydistrict IN ( " & hqtrCode & ")) " & _
                                "AND (creditdetail.pno1 IN (" & pcode & ")) and creditdetail.status='F' and credit.salespersonno=" & SMCode(i2) & " GROUP BY [product].[pname], creditdetail.pno1, creditdetail.mrp, creditdetail.rate1, creditdetail.status, party.pname, party.pcode"

                    ' The same credit-note query for status B lines. Only the status literal
                    ' differs from the F query.
                    creditBr = "SELECT [product].[pname], creditdetail.pno1, creditdetail.mrp, SUM(creditdetail.quantity) AS qty,SUM(creditdetail.quantityfree) AS qfree, creditdetail.rate1, " & _
                                "SUM(creditdetail.amount) AS amt, creditdetail.status, party.pname as partyname FROM (((credit INNER JOIN creditdetail ON credit.creditno= creditdetail.creditno) INNER JOIN product ON " & _
                                "creditdetail.pno1 = [product].[pno1]) INNER JOIN party ON credit.pcode = party.pcode) WHERE (credit.creditdate >= #" & p_Dt1 & "#) AND (credit.creditdate<= #" & p_Dt2 & "#) " & _
                                "AND (credit.pcode in(" & Pnames & "))  AND (party.partydistrict IN ( " & hqtrCode & ")) " & _
                                "AND (creditdetail.pno1 IN (" & pcode & ")) and creditdetail.status='B' and credit.salespersonno=" & SMCode(i2) & " GROUP BY [product].[pname], creditdetail.pno1, creditdetail.mrp, creditdetail.rate1, creditdetail.status, party.pname, party.pcode"

                    ' The same credit-note query for status E lines.
                    creditE = "SELECT [product].[pname], creditdetail.pno1, creditdetail.mrp,SUM(creditdetail.quantity) AS qty,SUM(creditdetail.quantityfree) AS qfree, creditdetail.rate1, " & _
                                "SUM(creditdetail.amount) AS amt, creditdetail.status, party.pname as partyname FROM (((credit INNER JOIN creditdetail ON credit.creditno= creditdetail.creditno) INNER JOIN product ON " & _
                                "creditdetail.pno1 = [product].[pno1]) INNER JOIN party ON credit.pcode = party.pcode) WHERE (credit.creditdate >= #" & p_Dt1 & "#) AND (credit.creditdate <= #" & p_Dt2 & "#) " & _
                                "AND (credit.pcode in(" & Pnames & "))  AND (party.partydistrict IN ( " & hqtrCode & ")) " & _
                                "AND (creditdetail.pno1 IN (" & pcode & ")) and creditdetail.status='E' and credit.salespersonno=" & SMCode(i2) & " GROUP BY [product].[pname], creditdetail.pno1, creditdetail.mrp, creditdetail.rate1, creditdetail.status, party.pname, party.pcode"

                    ' Sale-return lines are joined from sale.invno to salesreturndetail.creditno
                    ' and filtered on the sale's invoice date and salesperson, not on any date of
                    ' the return detail.
                    saleRetF = "SELECT [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, SUM(salesreturndetail.quantity) AS qty, SUM(salesreturndetail.quantityfree) AS qfree, salesreturndetail.rate1, " & _
                                "SUM(salesreturndetail.amount) AS amt, salesreturndetail.status, party.pname as partyname FROM (((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON " & _
                                "salesreturndetail.pno1 = [product].[pno1]) INNER JOIN party ON sale.pcode = party.pcode) " & _
                                "WHERE (sale.invdate >= #" & p_Dt1 & "#) AND (sale.invdate <= #" & p_Dt2 & "#) AND (sale.pcode in(" & Pnames & ")) " & _
                                " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (salesreturndetail.pno1 IN (" & pcode & ")) and salesreturndetail.status='F' " & SeriesSql & " and sale.salespersonno=" & SMCode(i2) & _
                                " GROUP BY [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, salesreturndetail.rate1, salesreturndetail.status, party.pname, party.pcode"

                    saleRetBr = "SELECT [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, SUM(salesreturndetail.quantity) AS qty, SUM(salesreturndetail.quantityfree) AS qfree,salesreturndetail.rate1, " & _
                                "SUM(salesreturndetail.amount) AS amt, salesreturndetail.status, party.pname as partyname FROM (((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN product ON " & _
                                "salesreturndetail.pno1 = [product].[pno1]) INNER JOIN party ON sale.pcode = party.pcode) " & _
                                "WHERE (sale.invdate >= #" & p_Dt1 & "#) AND (sale.invdate <= #" & p_Dt2 & "#) AND (sale.pcode in(" & Pnames & ")) " & _
                                " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (salesreturndetail.pno1 IN (" & pcode & ")) and salesreturndetail.status='B' " & SeriesSql & " and sale.salespersonno=" & SMCode(i2) & _
                                " GROUP BY [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, salesreturndetail.rate1, salesreturndetail.status, party.pname, party.pcode"

                    saleRetE = "SELECT [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, SUM(salesreturndetail.quantity) AS qty,SUM(salesreturndetail.quantityfree) AS qfree,salesreturndetail.rate1,SUM(salesreturndetail.amount) AS amt, " & _
                                "salesreturndetail.status, party.pname as partyname FROM (((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) INNER JOIN   product ON salesreturndetail.pno1 = [" & _
                                "product].[pno1]) INNER JOIN party ON sale.pcode = party.pcode) WHERE (sale.invdate >= #" & p_Dt1 & "#) AND (sale.invdate <= #" & p_Dt2 & "#) AND (sale.pcode in(" & Pnames & ")) " & _
                                " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (salesreturndetail.pno1 IN (" & pcode & ")) and salesreturndetail.status='E' " & SeriesSql & " and sale.salespersonno=" & SMCode(i2) & _
                                " GROUP BY [product].[pname], salesreturndetail.pno1, salesreturndetail.mrp, salesreturndetail.rate1, salesreturndetail.status, party.pname, party.pcode"

                    ' Transfer-out return lines use the same shape as the sale-return queries,
                    ' joined through transferout.invno and filtered by the transfer's date and
                    ' salesperson.
                    ToutRetF = "SELECT [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp, SUM(toutreturndetail.quantity) AS qty, SUM(toutreturndetail.quantityfree) AS qfree,toutreturndetail.rate1, " & _
                               "SUM(toutreturndetail.amount) AS amt, toutreturndetail.status, party.pname as partyname FROM (((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) INNER JOIN product ON " & _
                               "toutreturndetail.pno1 = [product].[pno1]) INNER JOIN party ON transferout.pcode = party.pcode) " & _
                               "WHERE (transferout.invdate >= #" & p_Dt1 & "#) AND (transferout.invdate <= #" & p_Dt2 & "#) AND (transferout.pcode in(" & Pnames & ")) " & _
                               " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (toutreturndetail.pno1 IN (" & pcode & ")) and toutreturndetail.status='F' and transferout.salespersonno=" & SMCode(i2) & _
                               " GROUP BY [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp, toutreturndetail.rate1, toutreturndetail.status, party.pname, party.pcode"

                    ToutRetBr = "SELECT [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp, SUM(toutreturndetail.quantity) AS qty, SUM(toutreturndetail.quantityfree) AS qfree,toutreturndetail.rate1, " & _
                                "SUM(toutreturndetail.amount) AS amt, toutreturndetail.status, party.pname as partyname FROM (((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) INNER JOIN product ON " & _
                                "toutreturndetail.pno1 = [product].[pno1]) INNER JOIN party ON transferout.pcode = party.pcode) " & _
                                "WHERE (transferout.invdate >= #" & p_Dt1 & "#) AND (transferout.invdate <= #" & p_Dt2 & "#) AND (transferout.pcode in(" & Pnames & ")) " & _
                                " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (toutreturndetail.pno1 IN (" & pcode & ")) and toutreturndetail.status='B' and transferout.salespersonno=" & SMCode(i2) & _
                                " GROUP BY [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp, toutreturndetail.rate1, toutreturndetail.status, party.pname, party.pcode"

                    ToutRetE = "SELECT [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp,SUM(toutreturndetail.quantity) AS qty, SUM(toutreturndetail.quantityfree) AS qfree,toutreturndetail.rate1, " & _
                               "SUM(toutreturndetail.amount) AS amt, toutreturndetail.status, party.pname as partyname FROM (((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) INNER JOIN product ON " & _
                               "toutreturndetail.pno1 = [product].[pno1]) INNER JOIN party ON transferout.pcode = party.pcode) " & _
                               "WHERE (transferout.invdate >= #" & p_Dt1 & "#) AND (transferout.invdate <= #" & p_Dt2 & "#) AND (transferout.pcode in(" & Pnames & ")) " & _
                               " AND (party.partydistrict IN ( " & hqtrCode & ")) AND (toutreturndetail.pno1 IN (" & pcode & ")) and toutreturndetail.status='E' and transferout.salespersonno=" & SMCode(i2) & _
                               " GROUP BY [product].[pname], toutreturndetail.pno1, toutreturndetail.mrp, toutreturndetail.rate1, toutreturndetail.status, party.pname, party.pcode"

                    ' Each Tag position is a status letter or #. "###" and "FBE" both take all
                    ' three statuses. union all keeps rows that are identical in every column, so
                    ' no quantities are lost before the sums below. Any other Tag value leaves the
                    ' three strings as they were on the previous pass.
                    If Tag = "###" Or Tag = "FBE" Then
                        CreditSql = creditF & " union all " & creditBr & " union all " & creditE
                        SReturnSql = saleRetF & " union all " & saleRetBr & " union all " & saleRetE
                        ToutReturnSql = ToutRetF & " union all " & ToutRetBr & " union all " & ToutRetE
                    ElseIf Tag = "F##" Then
                        CreditSql = creditF
                        SReturnSql = saleRetF
                        ToutReturnSql = ToutRetF
                    ElseIf Tag = "#B#" Then
                        CreditSql = creditBr
                        SReturnSql = saleRetBr
                        ToutReturnSql = ToutRetBr
                    ElseIf Tag = "##E" Then
                        CreditSql = creditE
                        SReturnSql = saleRetE
                        ToutReturnSql = ToutRetE
                    ElseIf Tag = "FB#" Then
                        CreditSql = creditF & " union all " & creditBr
                        SReturnSql = saleRetF & " union all " & saleRetBr
                        ToutReturnSql = ToutRetF & " union all " & ToutRetBr
                    ElseIf Tag = "F#E" Then
                        CreditSql = creditF & " union all " & creditE
                        SReturnSql = saleRetF & " union all " & saleRetE
                        ToutReturnSql = ToutRetF & " union all " & ToutRetE
                    ElseIf Tag = "#BE" Then
                        CreditSql = creditBr & " union all " & creditE
                        SReturnSql = saleRetBr & " union all " & saleRetE
                        ToutReturnSql = ToutRetBr & " union all " & ToutRetE
                    End If

                    ' Each source is re-summed without party.pcode. For example, two parties both
                    ' named "ABC" with 10 and 5 of one product at the same MRP, rate and status
                    ' become one row with quantity 15.
                    rCreditSql = "Select pname, pno1, mrp,sum(qty) as TotQty, sum(qfree) as totQfree, rate1,sum(amt) as Amount,status, partyname from (" & CreditSql & ")" & _
                                  " group by pname,pno1,mrp,rate1,status, partyname"

                    rSReturnSql = "Select pname, pno1, mrp,sum(qty) as TotQty,sum(qfree) as totQfree,rate1,sum(amt) as Amount,status, partyname from (" & SReturnSql & ")" & _
                                    " group by pname,pno1,mrp,rate1,status, partyname"

                    rToutReturnSql = "Select pname, pno1, mrp,sum(qty) as TotQty,sum(qfree) as totQfree,rate1,sum(amt) as Amount,status, partyname from (" & ToutReturnSql & ")" & _
                                    " group by pname,pno1,mrp,rate1,status, partyname"

                    ' Each rptx position is a source letter or #: C for credit notes, S for sale
                    ' returns, T for transfer-out returns. "CST" and "###" both take all three
                    ' sources.
                    If rptx = "CST" Or rptx = "###" Then
                        rWordSql = rCreditSql & " union all " & rSReturnSql & " union all " & rToutReturnSql
                    ElseIf rptx = "C##" Then
                        rWordSql = rCreditSql
                    ElseIf rptx = "#S#" Then
                        rWordSql = rSReturnSql
                    ElseIf rptx = "##T" Then
                        rWordSql = rToutReturnSql
                    ElseIf rptx = "CS#" Then
                        rWordSql = rCreditSql & " union all " & rSReturnSql
                    ElseIf rptx = "C#T" Then
                        rWordSql = rCreditSql & " union all " & rToutReturnSql
                    ElseIf rptx = "#ST" Then
                        rWordSql = rSReturnSql & " union all " & rToutReturnSql
                    End If
                    ' The outer query merges the sources into one row per party, status, product,
                    ' MRP and rate. Ordering by party name, then status, then product name is what
                    ' makes the party and status breaks below work, because each one must arrive
                    ' as a single unbroken run.
                    rsqlStr1 = "Select pname as ProductName, pno1 as ProductCode, mrp,sum(TotQty) as Qty,sum(totqfree) as freeQty,rate1, sum(Amount) as Amt,Status, partyname" & _
                               " from (" & rWordSql & ")" & _
                               " group by pname,pno1,mrp,rate1,status, partyname" & _
                               " order by partyname,status, pname"
                    ' A fresh recordset is made for each salesman. The static cursor gives a
                    ' usable RecordCount, which the checks below rely on.
                    rSQLx = Nothing
                    rSQLx = New ADODB.Recordset
                    rSQLx.Open(rsqlStr1, cnnEss, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    If rSQLx.RecordCount > 0 Then
                        ' pyr counts salesmen who produced rows. The GRAND TOTAL is written only
                        ' when it exceeds 1.
                        pyr = pyr + 1

                        .rows = .rows + 1
                        ' The salesman heading takes the name at the same index as the code used
                        ' in the query.
                        .set_TextMatrix(.Rows - 1, 0, SMStr(i2))

                        .row = .rows - 1 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        ' Rpt holds the last status printed, and tRow counts product rows written
                        ' for the current party.
                        Rpt = "" : tRow = 0 : PartyWeight = 0
                        LastParty = ""
                        While Not rSQLx.EOF
                            ' A change of party name, or the first record, starts a new party
                            ' block.
                            If LastParty = "" Or LastParty <> rSQLx.Fields("partyname").value Then
                                GrpCount = GrpCount + 1
                                ' The previous party's total is written here only if it had more
                                ' than one product row. Its counters are then cleared in either
                                ' case.
                                If tRow > 1 Then
                                    If rSQLx.RecordCount > 1 Then
                                        .rows = .rows + 1
                                        .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & PartyCount)
                                        .Row = .Rows - 1 : .Col = 0 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 2, PartyTotQty) : .Row = .Rows - 1 : .Col = 2 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 4, Format(Val(PartyTotAmt), "#0.00")) : .Row = .Rows - 1 : .Col = 4 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 6, Format(Val(PartyWeight), "#0.00")) : .Row = .Rows - 1 : .Col = 6 : .CellFontBold = True
                                        PartyCount = 0 : PartyTotQty = 0 : PartyTotAmt = 0 : tRow = 0 : PartyWeight = 0
                                    End If

                                    PartyCount = 0 : PartyTotQty = 0 : PartyTotAmt = 0 : tRow = 0 : PartyWeight = 0
                                End If
                                ' The new party name is written as a yellow bold row. Rpt is then
                                ' cleared so the first status heading repeats under every party,
                                ' even when the status is the same as the last one printed.
                                LastParty = ""
                                .rows = .rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rSQLx.Fields("partyname").value) : .row = .rows - 1 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                                PartyCount = 0 : PartyTotQty = 0 : PartyTotAmt = 0 : tRow = 0 : PartyWeight = 0
                                LastParty = rSQLx.Fields("partyname").value : Rpt = ""
                            End If
                            ' A status heading row is added whenever the status changes within a
                            ' party. For example, F rows followed by B rows give "SALE RETURN" and
                            ' then "BREAKAGE". A status with no mapping here reuses whatever label
                            ' rsqlStr last held.
                            If Rpt = "" Or Rpt <> rSQLx.Fields("status").value Then
                                RptStatus = rSQLx.Fields("Status").value
                                If RptStatus = "E" Then
                                    rsqlStr = "EXPIRED"
                                End If
                                If RptStatus = "B" Then
                                    rsqlStr = "BREAKAGE"
                                End If
                                If RptStatus = "F" Then
                                    rsqlStr = "SALE RETURN"
                                End If
                                If RptStatus = "P" Then
                                    rsqlStr = "PRICE DIFF"
                                End If

                                sSql = 0
                                .rows = .rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsqlStr) : .row = .rows - 1 : .col = 0 : .CellFontBold = True
                                Rpt = rSQLx.Fields("status").value
                            End If

                            .rows = .rows + 1
                            ' Each product row shows product name, MRP, quantity, rate and amount.
                            ' Cases and weight are filled below only when product data allows.
                            .set_TextMatrix(.Rows - 1, 0, rSQLx.Fields("ProductName").value)
                            .set_TextMatrix(.Rows - 1, 1, rSQLx.Fields("mrp").value)

                            totQty = 0
                            ' Free quantity is counted with sold quantity. For example, 10 paid
                            ' and 2 free gives 12, and that is the figure used for cases, weight
                            ' and every total.
                            totQty = rSQLx.Fields("qty").value + rSQLx.Fields("freeqty").value
                            .set_TextMatrix(.Rows - 1, 2, Val(totQty))
                            .set_TextMatrix(.Rows - 1, 3, rSQLx.Fields("rate1").value)
                            .set_TextMatrix(.Rows - 1, 4, rSQLx.Fields("amt").value)

                            tRow = tRow + 1
                            ' Weight and units per case come from a separate product lookup, one
                            ' query per product row.
                            WeightcaseSql = "Select weight,noofcase from product where pno1=" & rSQLx.Fields("ProductCode").value
                            rSQLx1 = Nothing
                            rSQLx1 = New ADODB.Recordset
                            rSQLx1.Open(WeightcaseSql, cnnEss, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If rSQLx1.RecordCount > 0 Then
                                ' Both the cases and the weight columns are written only when the
                                ' product's noofcase is above zero. A product with a weight but no
                                ' case size gets neither column.
                                If rSQLx1.Fields("noofcase").value > 0 Then
                                    Lcse = 0 : Lp = 0
                                    If Not IsDBNull(rSQLx1.Fields("noofcase").value) Then
                                        If rSQLx1.Fields("noofcase").value <> 0 Then
                                            ' Integer division gives whole cases and Mod gives the
                                            ' loose units. For example, a total of 50 with 12 per
                                            ' case shows "4-2".
                                            Lcse = totQty \ rSQLx1.Fields("noofcase").value
                                        End If
                                        Lp = totQty Mod rSQLx1.Fields("noofcase").value
                                    End If
                                    .set_TextMatrix(.Rows - 1, 5, Lcse & "-" & Lp)
                                    bqty = 0
                                    If Not IsDBNull(rSQLx1.Fields("weight").value) Then
                                        If rSQLx1.Fields("weight").value <> 0 Then
                                            ' Weight is quantity times unit weight. For example,
                                            ' 50 units at 0.2 each gives 10, shown as "10.00". A
                                            ' weight of zero or less leaves the cell blank.
                                            bqty = Val(totQty) * (rSQLx1.Fields("weight").value)
                                        End If
                                    End If

                                    If Not IsDBNull(rSQLx1.Fields("weight").value) Then
                                        If rSQLx1.Fields("weight").value > 0 Then
                                            .set_TextMatrix(.Rows - 1, 6, IIf(bqty > 0, Format(Val(bqty), "#0.00"), ""))
                                        End If
                                    End If
                                End If
                            End If
                            ''''Getting Total
                            PartyWeight = Val(PartyWeight) + Val(.get_TextMatrix(.Rows - 1, 6))
                            ' Weights are summed from the grid text of column 6 rather than from
                            ' bqty. A blank cell reads as 0 through Val, so rows without a weight
                            ' add nothing.
                            SMWeight = Val(SMWeight) + Val(.get_TextMatrix(.Rows - 1, 6))
                            GrandWeight = Val(GrandWeight) + Val(.get_TextMatrix(.Rows - 1, 6))

                            ' The same row adds to the party, salesman and grand totals.
                            ' PartyCount, SMTotal and GrandCount count rows, while the others sum
                            ' quantity and amount.
                            PartyCount = PartyCount + 1
                            PartyTotQty = Val(PartyTotQty + totQty)
                            PartyTotAmt = Val(PartyTotAmt) + rSQLx.Fields("amt").value 'amount

                            SMTotal = SMTotal + 1
                            SMTotalQty = Val(SMTotalQty + totQty) 'qty
                            SMTotalAmt = Val(SMTotalAmt) + rSQLx.Fields("amt").value 'amount

                            GrandCount = GrandCount + 1
                            GrandQty = Val(GrandQty) + Val(totQty)
                            GrandAmt = Val(GrandAmt) + rSQLx.Fields("amt").value 'amount

                            rSQLx.MoveNext()
                        End While
                        ' The last party's total is written after the loop, because no further
                        ' party change occurs to trigger it. The same rule applies: more than one
                        ' product row is needed.
                        If PartyCount > 1 Then
                            .rows = .rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & PartyCount)
                            .Row = .Rows - 1 : .Col = 0 : .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 2, CStr(PartyTotQty)) : .Row = .Rows - 1 : .Col = 2 : .CellFontBold = True
                            ' The "#00.00" format pads the whole part to two digits, so 5.5 shows
                            ' as "05.50".
                            .set_TextMatrix(.Rows - 1, 4, Format(Val(PartyTotAmt), "#00.00")) : .Row = .Rows - 1 : .Col = 4 : .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 6, Format(Val(PartyWeight), "#0.00")) : .Row = .Rows - 1 : .Col = 6 : .CellFontBold = True
                        End If
                        PartyCount = 0 : PartyTotQty = 0 : PartyTotAmt = 0 : PartyWeight = 0
                    End If
                    ' A salesman's total row appears only when he has more than one party block.
                    ' GrpCount stays 0 when his query returned no rows.
                    If GrpCount > 1 Then
                        .rows = .rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "SM TOTAL : " & SMTotal)
                        .Row = .Rows - 1 : .Col = 0 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 2, CStr(SMTotalQty)) : .Row = .Rows - 1 : .Col = 2 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 4, Format(Val(SMTotalAmt), "#00.00")) : .Row = .Rows - 1 : .Col = 4 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 6, Format(Val(SMWeight), "#0.00")) : .Row = .Rows - 1 : .Col = 6 : .CellFontBold = True
                    End If
                    ' Salesman totals are cleared here so the next salesman starts from zero. A
                    ' salesman skipped through Again jumps past this line, but these totals are
                    ' already zero at that point.
                    SMTotal = 0 : SMTotalQty = 0 : SMTotalAmt = 0 : SMWeight = 0
Again:
                Next i2
                ' More than 2 rows means at least one line was added below the empty row 1.
                If .rows > 2 Then
                    If pyr > 1 Then
                        ' Three rows are added and the total goes on the middle one, leaving a
                        ' blank row on each side. For example, 20 rows become 23, with the total
                        ' on row 21.
                        .rows = .rows + 3
                        .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & GrandCount)
                        .Row = .Rows - 2 : .Col = 0 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 2, 2, GrandQty) : .Row = .Rows - 2 : .Col = 2 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 2, 4, Format(Val(GrandAmt), "#0.00")) : .Row = .Rows - 2 : .Col = 0 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 2, 6, Format(Val(GrandWeight), "#00.00")) : .Row = .Rows - 2 : .Col = 0 : .CellFontBold = True
                        '------
                        .row = .rows - 2 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 2 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 4 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 6 : .CellBackColor = Color.Yellow : .CellFontBold = True
                    End If
                End If
                '--------
                If .rows > 2 Then
                    ' Row 0 stays fixed as the header, and the current cell moves to row 2, the
                    ' first added line, or to row 1 when nothing was added.
                    .FixedRows = 1 : .col = 0 : .row = 2
                Else
                    .FixedRows = 1 : .col = 0 : .row = 1
                End If
            End With
            ''''PARTY WISE --- ENDED
        Else
            ''''PRODUCT WISE --- STARTED
            With myform.MSHFlexGrid1
                ' Invoice-wise layout: column 0 holds the salesman, HQtr or invoice number, then
                ' date, party, the three status counts, their sum and the amount.
                .set_Cols(8) : .Rows = 2
                .set_TextMatrix(0, 0, "SALESMAN / HQtr / INVNO")
                .set_ColWidth(0, "3000") : .set_ColAlignment(0, 1) : .set_ColAlignmentFixed(0, 1)
                .set_TextMatrix(0, 1, "DATE") : .set_ColWidth(1, "1100") : .set_ColAlignment(1, 1) : .set_ColAlignmentFixed(1, 1)
                .set_TextMatrix(0, 2, "PARTY") : .set_ColWidth(2, "2500") : .set_ColAlignment(2, 1) : .set_ColAlignmentFixed(2, 1)
                .set_TextMatrix(0, 3, "SALE RET") : .set_ColWidth(3, "1200") : .set_ColAlignment(3, 7) : .set_ColAlignmentFixed(3, 7)
                .set_TextMatrix(0, 4, "BREAKAGE") : .set_ColWidth(4, "1400") : .set_ColAlignment(4, 7) : .set_ColAlignmentFixed(4, 7)
                .set_TextMatrix(0, 5, "EXPIRED") : .set_ColWidth(5, "1000") : .set_ColAlignment(5, 7) : .set_ColAlignmentFixed(5, 7)
                .set_TextMatrix(0, 6, "TOTAL") : .set_ColWidth(6, "1000") : .set_ColAlignment(6, 7) : .set_ColAlignmentFixed(6, 7)
                .set_TextMatrix(0, 7, "AMT") : .set_ColWidth(7, "1700") : .set_ColAlignment(7, 7) : .set_ColAlignmentFixed(7, 7)
                ' These arrays are split on their own here. SMNameList must line up with
                ' SMCodeList by index, just as in the party-wise branch.
                Dim SMCodeList() As String = Split(SalesManCode, ",")
                Dim SMNameList() As String = Split(SalesManName, ",")
                Dim HqCodeArr() As String = Split(hqtrCode, ",")
                Dim HqNameArr() As String = Split(hqtrName, ",")
                ' These are the prefixes put in front of sale and transfer-out invoice numbers.
                ' They default to "SALE" and "TOUT" when the parameter table has no row or holds a
                ' null or blank word.
                Dim SaleWord As String = "SALE", ToutWord As String = "TOUT"
                rSQLx = Nothing : rSQLx = New ADODB.Recordset
                rSQLx.Open("Select ToutReportWord, SaleReportWord from parameter", cnnEss, ADODB.CursorTypeEnum.adOpenStatic)
                If rSQLx.RecordCount > 0 Then
                    If IsDBNull(rSQLx.Fields("salereportword").value) Then
                        SaleWord = "SALE"
                    Else
                        If Trim(rSQLx.Fields("salereportword").value) = "" Then
                            SaleWord = "SALE"
                        Else
                            SaleWord = rSQLx.Fields("salereportword").value
                        End If
                    End If
                    If IsDBNull(rSQLx.Fields("ToutReportWord").value) Then
                        ToutWord = "TOUT"
                    Else
                        If Trim(rSQLx.Fields("ToutReportWord").value) = "" Then
                            ToutWord = "TOUT"
                        Else
                            ToutWord = rSQLx.Fields("ToutReportWord").value
                        End If
                    End If
                End If
                ' jamt is the grand amount across all salesmen, and SMCount counts salesmen whose
                ' query returned rows. It decides whether a GRAND TOTAL row is written.
                Dim jamt As Double = 0
                Dim SMCount As Double = 0
                For i2 = LBound(SMCodeList) To UBound(SMCodeList)
                    blnSkip = False
                    Dim SR_TotalAmt As Double = 0
                    pcode = ""
                    Pnames = ""
                    ' An empty party or product list skips the salesman through Again1, so he gets
                    ' no heading row and no totals.
                    Dim ProdList As String = as_ReturnProductForSM_060411(constring, ProductCode, Val(SMCodeList(i2)), rptx, p_Dt1, p_Dt2)
                    Dim PartyList As String = as_ReturnPartyForSM_060411(constring, PartyCode, Val(SMCodeList(i2)), rptx, p_Dt1, p_Dt2)
                    If PartyList = "" Then GoTo Again1
                    If ProdList = "" Then GoTo Again1
                    ' One row per credit note holding status F lines. COUNT gives the number of
                    ' detail lines, not the quantity, and SUM gives their amount. The "CDT-"
                    ' prefix keeps credit-note numbers apart from sale and transfer-out invoice
                    ' numbers that share the same value.
                    creditF = "SELECT 'CDT-' +''" & " + credit.creditno" & " as ino, credit.creditdate as Dt, COUNT(creditdetail.status) AS SaleReturn, " & _
                              " SUM(creditdetail.amount) AS TotalSaleReturnAmt, 0 AS Breakage, 0 AS TotalBRAmt, 0 AS Expired, " & _
                              " 0 AS TotalExpireAmt, party.pname, district.districtname " & _
                              " FROM (((credit LEFT OUTER JOIN party ON credit.pcode = party.pcode) LEFT OUTER JOIN creditdetail" & _
                              " creditdetail ON credit.creditno = creditdetail.creditno) " & _
                              " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno) " & _
                              " WHERE (creditdetail.status = 'F') AND (credit.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                              " (credit.pcode IN (" & PartyList & ")) AND (creditdetail.pno1 IN (" & ProdList & ")) AND " & _
                              " (party.partydistrict in(" & hqtrCode & ")) AND (credit.creditdate >= #" & p_Dt1 & "#)" & _
                              " AND (credit.creditdate <= #" & p_Dt2 & "#) GROUP BY credit.creditno, credit.creditdate, creditdetail.status," & _
                              " party.pname, district.districtname"

                    ' Status B version. The count and amount go into the Breakage columns and the
                    ' other status columns are 0, so the rows line up for the union below.
                    creditBr = "SELECT 'CDT-' +''" & " + credit.creditno" & " as ino, credit.creditdate as Dt, 0 AS SaleReturn," & _
                               " 0 AS TotalSaleReturnAmt, COUNT(creditdetail.status) AS Breakage, SUM(creditdetail.amount) AS TotalBRAmt," & _
                               " 0 AS Expired, 0 AS TotalExpireAmt, party.pname, district.districtname" & _
                               " FROM (((credit LEFT OUTER JOIN party ON credit.pcode = party.pcode) LEFT OUTER JOIN creditdetail" & _
                               " creditdetail ON credit.creditno = creditdetail.creditno)" & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (creditdetail.status = 'B') AND (credit.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (credit.pcode IN (" & PartyList & ")) AND (creditdetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (credit.creditdate >= #" & p_Dt1 & "#)" & _
                               " AND (credit.creditdate <= #" & p_Dt2 & "#) GROUP BY credit.creditno, credit.creditdate, creditdetail.status," & _
                               " party.pname, district.districtname"

                    ' Status E version, with its count and amount in the Expired columns.
                    creditE = "SELECT 'CDT-' +''" & " + credit.creditno" & " as ino, credit.creditdate as Dt, 0 AS SaleReturn," & _
                               " 0 AS TotalSaleReturnAmt, 0 AS Breakage, 0 AS TotalBRAmt, COUNT(creditdetail.status) AS Expired," & _
                               " SUM(creditdetail.amount) AS TotalExpireAmt, party.pname, district.districtname" & _
                               " FROM (((credit LEFT OUTER JOIN party ON credit.pcode = party.pcode) LEFT OUTER JOIN creditdetail" & _
                               " creditdetail ON credit.creditno = creditdetail.creditno)" & _
                               "LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (creditdetail.status = 'E') AND (credit.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (credit.pcode IN (" & PartyList & ")) AND (creditdetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (credit.creditdate >= #" & p_Dt1 & "#)" & _
                               " AND (credit.creditdate <= #" & p_Dt2 & "#)  GROUP BY credit.creditno, credit.creditdate, creditdetail.status," & _
                               " party.pname, district.districtname"

                    ' The WHERE tests on salesreturndetail and party columns drop any sale that
                    ' has no matching detail or party row. These LEFT OUTER JOINs therefore return
                    ' only matched rows.
                    saleRetF = "SELECT '" & SaleWord & "-' + ''" & " + sale.invno" & " AS ino, sale.invdate AS DT," & _
                               " COUNT(salesreturndetail.status) AS SaleReturn, SUM(salesreturndetail.amount) AS TotalSaleReturnAmt," & _
                               " 0 AS Breakage, 0 AS TotalBRAmt, 0 AS Expired, 0 AS TotalExpireAmt, party.pname, district.districtname " & _
                               " FROM (((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN salesreturndetail" & _
                               " salesreturndetail ON sale.invno = salesreturndetail.creditno) " & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (salesreturndetail.status = 'F') AND (sale.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (sale.pcode IN (" & PartyList & ")) AND (salesreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (sale.invdate>= #" & p_Dt1 & "#) AND (sale.invdate<= #" & p_Dt2 & "#) " & SeriesSql & " GROUP BY sale.invno, sale.invdate, salesreturndetail.status," & _
                               " party.pname, district.districtname"

                    saleRetBr = "SELECT '" & SaleWord & "-' + ''" & " + sale.invno" & " AS ino, sale.invdate AS DT, 0 AS SaleReturn," & _
                               " 0 AS TotalSaleReturnAmt, COUNT(salesreturndetail.status) AS Breakage, SUM(salesreturndetail.amount) AS TotalBRAmt," & _
                               " 0 AS Expired, 0 AS TotalExpireAmt, party.pname, district.districtname " & _
                               " FROM (((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN salesreturndetail" & _
                               " salesreturndetail ON sale.invno = salesreturndetail.creditno) " & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (salesreturndetail.status = 'B') AND (sale.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (sale.pcode IN (" & PartyList & ")) AND (salesreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (sale.invdate>= #" & p_Dt1 & "#) AND (sale.invdate<= #" & p_Dt2 & "#) " & SeriesSql & " GROUP BY sale.invno, sale.invdate, salesreturndetail.status," & _
                               " party.pname, district.districtname"

                    saleRetE = "SELECT '" & SaleWord & "-' + ''" & " + sale.invno" & " AS ino, sale.invdate AS DT, 0 AS SaleReturn," & _
                               " 0 AS TotalSaleReturnAmt, 0 AS Breakage, 0 AS TotalBRAmt, COUNT(salesreturndetail.status) AS Expired," & _
                               " SUM(salesreturndetail.amount) AS TotalExpireAmt, party.pname, district.districtname " & _
                               " FROM (((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN salesreturndetail" & _
                               " salesreturndetail ON sale.invno = salesreturndetail.creditno)" & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (salesreturndetail.status = 'E') AND (sale.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (sale.pcode IN (" & PartyList & ")) AND (salesreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (sale.invdate>= #" & p_Dt1 & "#) AND (sale.invdate<= #" & p_Dt2 & "#) " & SeriesSql & "  GROUP BY sale.invno, sale.invdate, salesreturndetail.status," & _
                               " party.pname, district.districtname"

                    ' Transfer-out returns are prefixed with ToutWord. For example, invoice 57
                    ' shows as "TOUT-57" with the default word.
                    ToutRetF = "SELECT '" & ToutWord & "-' + ''" & " + transferout.invno" & " AS ino, transferout.invdate AS DT," & _
                               " COUNT(toutreturndetail.status) AS SaleReturn, SUM(toutreturndetail.amount) AS TotalSaleReturnAmt," & _
                               " 0 AS Breakage, 0 AS TotalBRAmt, 0 AS Expired, 0 AS TotalExpireAmt, party.pname, district.districtname" & _
                               " FROM (((transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) LEFT OUTER JOIN toutreturndetail" & _
                               " toutreturndetail ON transferout.invno = toutreturndetail.creditno) " & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (toutreturndetail.status = 'F') AND (transferout.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (transferout.pcode IN (" & PartyList & ")) AND (toutreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (transferout.invdate>= #" & p_Dt1 & "#)" & _
                               " AND (transferout.invdate<= #" & p_Dt2 & "#) GROUP BY transferout.invno, transferout.invdate," & _
                               " toutreturndetail.status, party.pname, district.districtname"

                    ToutRetBr = "SELECT '" & ToutWord & "-' + ''" & " + transferout.invno" & " AS ino, transferout.invdate AS DT," & _
                                " 0 AS SaleReturn, 0 AS TotalSaleReturnAmt, COUNT(toutreturndetail.status) AS Breakage," & _
                                " SUM(toutreturndetail.amount) AS TotalBRAmt, 0 AS Expired, 0 AS TotalExpireAmt, party.pname, district.districtname " & _
                                " FROM (((transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) LEFT OUTER JOIN toutreturndetail" & _
                                " toutreturndetail ON transferout.invno = toutreturndetail.creditno) " & _
                                " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                                " WHERE (toutreturndetail.status = 'B') AND (transferout.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                                " (transferout.pcode IN (" & PartyList & ")) AND (toutreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                                " (party.partydistrict in(" & hqtrCode & ")) AND (transferout.invdate>= #" & p_Dt1 & "#)" & _
                                " AND (transferout.invdate<= #" & p_Dt2 & "#) GROUP BY transferout.invno, transferout.invdate," & _
                                " toutreturndetail.status, party.pname, district.districtname"

                    ToutRetE = "SELECT '" & ToutWord & "-' + ''" & " + transferout.invno" & " AS ino, transferout.invdate AS DT," & _
                               " 0 AS SaleReturn, 0 AS TotalSaleReturnAmt, 0 AS Breakage, 0 AS TotalBRAmt, COUNT(toutreturndetail.status) AS Expired," & _
                               " SUM(toutreturndetail.amount) AS TotalExpireAmt, party.pname, district.districtname " & _
                               " FROM (((transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) LEFT OUTER JOIN toutreturndetail" & _
                               " toutreturndetail ON transferout.invno = toutreturndetail.creditno) " & _
                               " LEFT OUTER JOIN district district ON party.partydistrict = district.districtno)" & _
                               " WHERE (toutreturndetail.status = 'E') AND (transferout.salespersonno = " & Val(SMCodeList(i2)) & ") AND " & _
                               " (transferout.pcode IN (" & PartyList & ")) AND (toutreturndetail.pno1 IN (" & ProdList & ")) AND " & _
                               " (party.partydistrict in(" & hqtrCode & ")) AND (transferout.invdate>= #" & p_Dt1 & "#)" & _
                               " AND (transferout.invdate<= #" & p_Dt2 & "#) GROUP BY transferout.invno, transferout.invdate," & _
                               " toutreturndetail.status, party.pname, district.districtname"

                    ' A plain union drops rows that are identical in every column. Each status
                    ' writes its count into its own column, so rows from different statuses never
                    ' match each other. The Tag letters mean the same as in the party-wise branch.
                    If Tag = "###" Or Tag = "FBE" Then
                        CreditSql = creditF & " union " & creditBr & " union " & creditE
                        SReturnSql = saleRetF & " union " & saleRetBr & " union " & saleRetE
                        ToutReturnSql = ToutRetF & " union " & ToutRetBr & " union " & ToutRetE
                    ElseIf Tag = "F##" Then
                        CreditSql = creditF
                        SReturnSql = saleRetF
                        ToutReturnSql = ToutRetF
                    ElseIf Tag = "#B#" Then
                        CreditSql = creditBr
                        SReturnSql = saleRetBr
                        ToutReturnSql = ToutRetBr
                    ElseIf Tag = "##E" Then
                        CreditSql = creditE
                        SReturnSql = saleRetE
                        ToutReturnSql = ToutRetE
                    ElseIf Tag = "FB#" Then
                        CreditSql = creditF & " union " & creditBr
                        SReturnSql = saleRetF & " union " & saleRetBr
                        ToutReturnSql = ToutRetF & " union " & ToutRetBr
                    ElseIf Tag = "F#E" Then
                        CreditSql = creditF & " union " & creditE
                        SReturnSql = saleRetF & " union " & saleRetE
                        ToutReturnSql = ToutRetF & " union " & ToutRetE
                    ElseIf Tag = "#BE" Then
                        CreditSql = creditBr & " union " & creditE
                        SReturnSql = saleRetBr & " union " & saleRetE
                        ToutReturnSql = ToutRetBr & " union " & ToutRetE
                    End If
                    ' Summing per invoice merges the F, B and E rows of one document into a single
                    ' row. For example, CDT-12 with 3 F lines worth 300 and 1 B line worth 50
                    ' becomes SR 3, SAmt 300, BR 1, BRAmt 50.
                    rCreditSql = "Select ino, dt, sum(SaleReturn) as SReturn, sum(TotalSaleReturnAmt) as TotalSReturnAmt, sum(Breakage) as TotalBR," & _
                                 "sum(TotalBRAmt) as TotalBRAmt,sum(Expired) as TotalExp, sum(TotalExpireAmt) as TotalExpAmt, pname as PartyName," & _
                                 " districtname as DistName" & _
                                 " from (" & CreditSql & ") group by ino, dt, pname,districtname "
                    rSReturnSql = "Select ino, dt, sum(SaleReturn) as SReturn, sum(TotalSaleReturnAmt) as TotalSReturnAmt, sum(Breakage) as TotalBR," & _
                                  "sum(TotalBRAmt) as TotalBRAmt,sum(Expired) as TotalExp, sum(TotalExpireAmt) as TotalExpAmt, pname as PartyName," & _
                                  " districtname as DistName" & _
                                  " from (" & SReturnSql & ") group by ino, dt, pname,districtname "
                    rToutReturnSql = "Select ino, dt, sum(SaleReturn) as SReturn, sum(TotalSaleReturnAmt) as TotalSReturnAmt, sum(Breakage) as TotalBR," & _
                                  "sum(TotalBRAmt) as TotalBRAmt,sum(Expired) as TotalExp, sum(TotalExpireAmt) as TotalExpAmt, pname as PartyName," & _
                                  " districtname as DistName" & _
                                  " from (" & ToutReturnSql & ") group by ino, dt, pname,districtname "
                    ' Sources are chosen by rptx exactly as in the party-wise branch, but joined
                    ' with union instead of union all.
                    If rptx = "CST" Or rptx = "###" Then
                        rWordSql = rCreditSql & " union " & rSReturnSql & " union " & rToutReturnSql
                    ElseIf rptx = "C##" Then
                        rWordSql = rCreditSql
                    ElseIf rptx = "#S#" Then
                        rWordSql = rSReturnSql
                    ElseIf rptx = "##T" Then
                        rWordSql = rToutReturnSql
                    ElseIf rptx = "CS#" Then
                        rWordSql = rCreditSql & " union " & rSReturnSql
                    ElseIf rptx = "C#T" Then
                        rWordSql = rCreditSql & " union " & rToutReturnSql
                    ElseIf rptx = "#ST" Then
                        rWordSql = rSReturnSql & " union " & rToutReturnSql
                    End If

                    ' Ordering by district first is what lets the HQtr break below treat each
                    ' district as one unbroken block. Within a district, rows follow party name
                    ' and then invoice number.
                    rsqlStr1 = "Select ino as InvNo, dt as InvDate, SReturn as SR, TotalSReturnAmt as SAmt,TotalBr as BR," & _
                               " TotalBRAmt as BRAmt,TotalExp as EX, TotalExpAmt as ExAmt, PartyName as PName, DistName " & _
                               " from (" & rWordSql & ") order by distname, partyname,ino asc"

                    rSQLx = Nothing : rSQLx = New ADODB.Recordset
                    rSQLx.Open(rsqlStr1, cnnEss, ADODB.CursorTypeEnum.adOpenStatic)

                    ''''Report generator
                    If rSQLx.RecordCount > 0 Then
                        ' SMCount is raised only for salesmen whose query returned rows.
                        .rows = .rows + 1
                        .set_TextMatrix(.Rows - 1, 0, SMNameList(i2))
                        .row = .rows - 1 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        SMCount = SMCount + 1
                        LastDist = ""
                        While Not rSQLx.EOF
                            ' The first record starts a progress display through pmsSetProcess. On
                            ' later records, a True result from pmsProcessStatus closes both
                            ' recordsets and the connection and leaves the sub, with the rows
                            ' built so far still in the grid.
                            AbsPos = rSQLx.AbsolutePosition
                            Ft_AbsPos = AbsPos
                            NewCheckStr = "Sales Return Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                            If Val(Ft_AbsPos) = 1 Then
                                Proc_Stats = pmsSetProcess("Please Wait !!! Preparing Report.....", NewCheckStr)
                            Else
                                If pmsProcessStatus(Proc_Stats, "") Then
                                    rSQLx.Close() : rSQLx = Nothing
                                    If Not IsNothing(rSQLx1) Then
                                        If rSQLx1.State = 1 Then rSQLx1.Close()
                                    End If
                                    cnnEss.Close()
                                    Exit Sub
                                End If
                            End If
                            StrPQ = "Gathering Information....."

                            ' A new district name, or the first record, starts an HQtr block. The
                            ' previous block's total is written first, but only if it held more
                            ' than one invoice.
                            If LastDist = "" Or LastDist <> rSQLx.Fields("DistName").value Then
                                GrpCount = GrpCount + 1
                                If barcod > 1 Then
                                    If rSQLx.RecordCount > 1 Then
                                        .rows = .rows + 1
                                        .set_TextMatrix(.Rows - 1, 0, "HQtr TOTAL : " & barcod)
                                        .row = .rows - 1 : .col = 0 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 3, CStr(klm)) : .row = .rows - 1 : .col = 3 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 4, CStr(klp)) : .row = .rows - 1 : .col = 4 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 5, Val(klr)) : .row = .rows - 1 : .col = 5 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 6, Val(klm) + Val(klp) + Val(klr)) : .row = .rows - 1 : .col = 6 : .CellFontBold = True
                                        .set_TextMatrix(.Rows - 1, 7, Format(Val(klj), "#00.00")) : .row = .rows - 1 : .col = 7 : .CellFontBold = True
                                        klm = 0 : klp = 0 : klr = 0 : klj = 0 : barcod = 0
                                    End If
                                    klm = 0 : klp = 0 : klr = 0 : klj = 0 : barcod = 0
                                End If
                                LastDist = ""
                                .rows = .rows + 1
                                ' The district name is written as a yellow bold heading. Every
                                ' HQtr counter is cleared so the new block counts from zero.
                                .set_TextMatrix(.Rows - 1, 0, rSQLx.Fields("DistName").value) : .row = .rows - 1 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                                klm = 0 : klp = 0 : klr = 0 : klj = 0 : barcod = 0
                                LastDist = rSQLx.Fields("DistName").value
                            End If
                            .rows = .rows + 1
                            Cat1CaseQty = 0 : Cat1TotAmt = 0
                            ' The row's total count and total amount are the sums of the three
                            ' status columns. For example, SR 3, BR 1 and EX 0 with amounts 300,
                            ' 50 and 0 give 4 and 350.
                            Cat1CaseQty = rSQLx.Fields("sr").value + rSQLx.Fields("br").value + rSQLx.Fields("ex").value
                            Cat1TotAmt = rSQLx.Fields("samt").value + rSQLx.Fields("bramt").value + rSQLx.Fields("examt").value
                            .set_TextMatrix(.Rows - 1, 0, rSQLx.Fields("Invno").value)
                            ' The date is written only when it is present and parses as a date.
                            ' Otherwise the cell stays empty.
                            If Not IsDBNull(rSQLx.Fields("Invdate").value) And IsDate(rSQLx.Fields("Invdate").value) Then
                                .set_TextMatrix(.Rows - 1, 1, Format(rSQLx.Fields("Invdate").value, "dd/MM/yy"))
                            End If
                            .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rSQLx.Fields("PName").value), "", rSQLx.Fields("PName").value))
                            ' Zero counts and amounts are shown as blank cells. The total count is
                            ' formatted like money, so 4 shows as "04.00".
                            .set_TextMatrix(.Rows - 1, 3, IIf(rSQLx.Fields("sr").value > 0, rSQLx.Fields("sr").value, ""))
                            .set_TextMatrix(.Rows - 1, 4, IIf(rSQLx.Fields("br").value > 0, rSQLx.Fields("br").value, ""))
                            .set_TextMatrix(.Rows - 1, 5, IIf(rSQLx.Fields("ex").value > 0, rSQLx.Fields("ex").value, ""))
                            .set_TextMatrix(.Rows - 1, 6, IIf(Cat1CaseQty > 0, Format(Val(Cat1CaseQty), "#00.00"), ""))
                            .set_TextMatrix(.Rows - 1, 7, IIf(Cat1TotAmt > 0, Format(Val(Cat1TotAmt), "#00.00"), ""))
                            ' Each invoice row adds to the HQtr, salesman and grand totals at the
                            ' same time. jamt and SMTotal take the combined amount, and barcod and
                            ' SMRowCount count rows.
                            klm = Val(klm) + rSQLx.Fields("sr").value
                            klp = Val(klp) + rSQLx.Fields("br").value
                            klr = Val(klr) + rSQLx.Fields("ex").value
                            klj = Val(klj) + Val(Cat1TotAmt)
                            barcod = barcod + 1
                            SMSR = Val(SMSR) + rSQLx.Fields("sr").value
                            SMBR = Val(SMBR) + rSQLx.Fields("br").value
                            SMEX = Val(SMEX) + rSQLx.Fields("ex").value
                            SMTotal = Val(SMTotal) + Val(Cat1TotAmt)
                            GrandSR = Val(GrandSR) + rSQLx.Fields("sr").value
                            GrandBR = Val(GrandBR) + rSQLx.Fields("br").value
                            GrandEX = Val(GrandEX) + rSQLx.Fields("ex").value
                            jamt = Val(jamt) + Val(Cat1TotAmt)
                            SMRowCount = SMRowCount + 1
                            rSQLx.MoveNext()
                        End While
                        ' The progress display is closed once this salesman's rows are done. The
                        ' next salesman's first record opens a new one.
                        pmsCloseProcess(Proc_Stats)
                        ' The grand count adds this salesman's invoice rows, taken from the
                        ' recordset's own count.
                        GrandCount = Val(GrandCount) + rSQLx.RecordCount
                        ' The final HQtr block gets its total here, because the loop only writes a
                        ' total when the district changes.
                        If barcod > 1 Then
                            If rSQLx.RecordCount > 1 Then
                                .rows = .rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "HQtr TOTAL : " & barcod)
                                .row = .rows - 1 : .col = 0 : .CellFontBold = True
                                .set_TextMatrix(.Rows - 1, 3, CStr(klm)) : .row = .rows - 1 : .col = 3 : .CellFontBold = True
                                .set_TextMatrix(.Rows - 1, 4, CStr(klp)) : .row = .rows - 1 : .col = 4 : .CellFontBold = True
                                .set_TextMatrix(.Rows - 1, 5, CStr(klr)) : .row = .rows - 1 : .col = 5 : .CellFontBold = True
                                .set_TextMatrix(.Rows - 1, 6, Val(klm) + Val(klp) + Val(klr)) : .row = .rows - 1 : .col = 6 : .CellFontBold = True
                                .set_TextMatrix(.Rows - 1, 7, Format(Val(klj), "#00.00")) : .row = .rows - 1 : .col = 7 : .CellFontBold = True
                                klm = 0 : klp = 0 : klr = 0 : klj = 0 : barcod = 0
                            End If
                            klm = 0 : klp = 0 : klr = 0 : klj = 0 : barcod = 0
                        End If
                    End If
                    '''''SMWISE

                    If GrpCount > 1 Then
                        ' A salesman's total row appears only when his rows span more than one
                        ' HQtr block. Its count is the number of invoice rows, and its amount is
                        ' SMTotal.
                        .rows = .rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "SM TOTAL : " & SMRowCount)
                        .row = .rows - 1 : .col = 0 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 3, CStr(SMSR)) : .row = .rows - 1 : .col = 3 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 4, CStr(SMBR)) : .row = .rows - 1 : .col = 4 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 5, CStr(SMEX)) : .row = .rows - 1 : .col = 5 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 6, Val(SMSR) + Val(SMBR) + Val(SMEX)) : .row = .rows - 1 : .col = 6 : .CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 7, Format(Val(SMTotal), "#00.00")) : .row = .rows - 1 : .col = 7 : .CellFontBold = True
                        SMSR = 0 : SMBR = 0 : SMEX = 0 : SMTotal = 0 : SMRowCount = 0 : GrpCount = 0
                    End If
                    ' Salesman totals and the HQtr group count are cleared after every salesman,
                    ' whether or not his total row was written.
                    SMSR = 0 : SMBR = 0 : SMEX = 0 : SMTotal = 0 : SMRowCount = 0 : GrpCount = 0

Again1:
                Next i2
                ' The grand total goes on the middle of three added rows, with the count in column
                ' 0, the status counts in columns 3 to 5, their sum in column 6 and jamt in column
                ' 7. It is written only when more than one salesman produced rows.
                If .rows > 2 Then
                    If SMCount > 1 Then
                        .rows = .rows + 3
                        .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & GrandCount)
                        .set_TextMatrix(.Rows - 2, 3, CStr(GrandSR))
                        .set_TextMatrix(.Rows - 2, 4, CStr(GrandBR))
                        .set_TextMatrix(.Rows - 2, 5, CStr(GrandEX))
                        .set_TextMatrix(.Rows - 2, 6, Val(GrandSR) + Val(GrandBR) + Val(GrandEX))
                        .set_TextMatrix(.Rows - 2, 7, Format(Val(jamt), "#00.00"))

                        '------
                        .Row = .Rows - 2 : .col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 3 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 4 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 5 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 6 : .CellBackColor = Color.Yellow : .CellFontBold = True
                        .col = 7 : .CellBackColor = Color.Yellow : .CellFontBold = True

                    End If
                End If
                ' The header is fixed and the cursor is placed on the first added line, or on row
                ' 1 when the grid is still empty.
                If .rows > 2 Then
                    .FixedRows = 1 : .col = 0 : .row = 2
                Else
                    .FixedRows = 1 : .col = 0 : .row = 1
                End If

                ' The last salesman's recordset is closed here if it is still open. A state of 1
                ' means open.
                If Not IsNothing(rSQLx) Then
                    If rSQLx.State = 1 Then rSQLx.Close()
                    rSQLx = Nothing
                End If
                pmsCloseProcess(Proc_Stats)
                ''''PRODUCT WISE --- ENDED
            End With
            ' Only this branch writes the user-log entry. It passes the window title and at most
            ' the first 200 characters of the heading.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        End If
        '--------------------
        cnnEss.Close() : rSQLx = Nothing : rSQLx1 = Nothing : GC.Collect()
    End Sub

End Class
