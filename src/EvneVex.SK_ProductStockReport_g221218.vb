' Builds a stock report in the passed form's grid. Each product gets one row with its opening
' stock and value, then one column per selected document type holding the period's quantities,
' then closing stock and value at the right. The SQL is assembled as Access-style text: a rate
' subquery, one period query per document type tagged with a numeric Type1 code, and count
' subqueries that, for the transacted report, limit the opening-stock query to products that
' moved. Rows are read sorted by product and placed by matching Type1 to column ColData, and
' ReturnOpeningStock supplies opening and closing quantities. A grand total, a fixed column order
' and the form's display follow.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' The late-bound myform must expose Label3, MSHFlexGrid1, text and Show. p_Dt1 and p_Dt2 go
    ''' verbatim between # delimiters in the period and count queries, so they must be strings the
    ''' database engine reads as dates. cdt1 and cdt2 feed the heading and the stock lookups. t_type
    ''' is read at indexes 0 to 20, and a non-empty slot selects that document type. P_Hd is both
    ''' the heading and the switch for the transacted filter. P_SRS1 is spliced in as the select
    ''' expression of the rate subquery.
    ''' </summary>
    Public Sub SK_ProductStockReport_g221218(ByVal myform As Object, ByVal constring As String, _
     ByVal p_Dt1 As String, _
     ByVal p_Dt2 As String, _
     ByVal cdt1 As Date, _
     ByVal cdt2 As Date, _
     ByVal t_type As Object, _
     ByVal P_Hd As String, _
     ByVal P_SRS1 As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As String)
        ' a3 is the index of five separate For loops (type filter, column build, row
        ' initialisation, column search and column reorder), and each loop sets it afresh.
        Dim a3 As Object
        Dim J As Object
        Dim sstr0 As String
        ' Magcm22 holds the correlated rate subquery that the opening query and every period query
        ' embed as their Rate column.
        Dim Magcm22 As String
        Dim ml6 As String
        Dim ml7 As String
        Dim ml8 As String
        Dim ml9 As String
        Dim ml10 As String
        Dim ml11 As String
        Dim ml12 As String
        Dim ml13 As String
        Dim ml14 As String
        Dim ml15 As String
        Dim ml16 As String
        Dim ml17 As String
        Dim ml18 As String
        Dim ml19 As String
        Dim ml20 As String
        Dim ml21 As String
        Dim ml22 As String
        Dim ml23 As String
        Dim ml24 As String
        Dim ml25 As String
        Dim ml26 As String
        Dim ml27 As String
        Dim SstrA As String
        Dim SstrB As String
        Dim SstrC As String
        Dim SstrD As String
        Dim SstrE As String
        Dim strcr As String
        Dim strck As String
        Dim strs As String
        Dim Sstr1 As String
        Dim Sstr12 As String
        Dim StrSq As String
        Dim Sstr2 As String
        Dim Sstr3 As String
        Dim Sstr4 As String
        Dim Sstr5 As String
        Dim Sstr6 As String
        Dim Sstr7 As String
        Dim Sstr9 As String
        Dim Sstr8 As String
        Dim Sstr10 As String
        Dim Sstr11 As String
        Dim Sstr13 As String
        Dim Sstr14 As String
        Dim Sstr15 As String
        Dim Sstr16 As String
        Dim Sstr17 As String
        Dim Sstr18 As String
        Dim Sstr19 As String
        Dim Sstr20 As String
        Dim Sstr21 As String
        Dim Sstr22 As String
        Dim Sstr23 As String
        Dim Sstr24 As String
        Dim Sstr25 As String
        Dim Sstr26 As String
        Dim Sstr27 As String
        Dim Sstr28 As String
        Dim Sstr29 As String
        Dim Sstr30 As String
        Dim Sstr31 As String
        Dim Sstr32 As String
        Dim Sstr33 As String
        ' Tprodx collects the Or-joined count conditions. It starts empty, and if it stays empty
        ' the opening query runs without a Where clause.
        Dim Tprodx As String
        ' SstrF starts as the opening-stock query and grows by one UNION part per selected type.
        ' It is the only SQL this sub opens itself.
        Dim SstrF As String
        ' sstr first holds the period query chosen for a slot, and later, in the reorder loop, a
        ' Type1 code as text.
        Dim sstr As String
        Dim Sdt1 As String
        Dim Sq1 As String
        ' xStrPrev1 remembers the product name of the previous record. Its empty start value means
        ' no product row has been finished yet.
        Dim xStrPrev1 As String
        Dim Sdt7 As String
        Dim Sdt8 As String
        ' record receives the recordset's 1-based AbsolutePosition and is used to tell the first
        ' record from later ones.
        Dim record As Long
        ' KQ1 is the handle returned by pmsSetProcess. It is still 0 when no record is read, and
        ' that 0 is what reaches pmsCloseProcess.
        Dim KQ1 As Integer
        ' I1 is the grid row being filled for the current product, and at the end it is the grand
        ' total row.
        Dim I1 As Integer
        Dim j3 As Integer
        Dim J2 As Integer
        Dim ColNo As Integer
        Dim Sub1 As Integer
        ' rowCount counts the product rows added. The grand total appears only when it exceeds 1.
        Dim rowCount As Integer
        Dim RecCount As Integer
        ' CF1 holds the current record's quantity after two-decimal rounding, and it is what the
        ' type columns add up.
        Dim CF1 As Double
        Dim Amt As Double
        Dim Amt1 As Double
        Dim Amt2 As Double
        ' Amt3 carries the current product's closing quantity and tcl11 its closing value until
        ' the product's row is finished.
        Dim Amt3 As Double
        Dim Openstock As Double
        Dim ClosingStock As Double
        Dim tcl11 As Double
        Dim t9 As Double
        ' Counter is the record's Type1 turned into a number so it can be compared with ColData.
        Dim Counter As Double
        ' Op_Stock and TrSale both sum the opening quantity column, and TotalValue and othr the
        ' opening amounts. stk and tlfgst sum closing quantities, and tool and tlftst closing
        ' values. The grand total row prints only TotalValue and tool.
        Dim Op_Stock As Double
        Dim TotalValue As Double
        Dim TrSale As Double
        Dim othr As Double
        Dim stk As Double
        Dim tool As Double
        Dim tlfgst As Double
        Dim tlftst As Double
        ' From here on, any failing statement (the connection, a query, a grid call or a
        ' conversion) is passed over and execution goes on with the next one. A failure therefore
        ' shows up as missing or zero data rather than as an exception.
        On Error Resume Next

        Dim mcon As New ADODB.Connection
        ' The connection stays open for the whole report and is closed on both exits: the early
        ' return inside the record loop and the end of the sub.
        mcon.Open(constring)
        ' This recordset is replaced by a fresh one just before the single Open call.
        Dim RecStk As New ADODB.Recordset

        ' The label keeps its font family and size and only becomes bold, because the new Font is
        ' built from the old one's name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "Comparative Analysis, Stock Report (Transacted Product)"

        ' The heading pairs P_Hd with the period taken from cdt1 and cdt2 in dd/MM/yy form, not
        ' from the SQL date strings.
        myform.Label3.text = P_Hd & " From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        With myform

            ' Finds the latest Stock entry date earlier than p_Dt2 for one product. Stock.Pno1
            ' here refers to the outer Stock row of Magcm22, while Sta is this inner query's own
            ' alias.
            sstr0 = "Select Max(Sta.Entdate) From Stock As Sta Where Sta.Pno1 = Stock.Pno1 And Sta.Entdate < #" & p_Dt2 & "#"
            ' P_SRS1 is evaluated over the product's Stock rows dated exactly at that latest date,
            ' correlated to Product.Pno1 of whichever query embeds it. If the product has no Stock
            ' entry before p_Dt2, Max gives Null, the equality matches nothing and Rate comes back
            ' Null, which the loop later turns into 0.
            Magcm22 = "Select " & P_SRS1 & " From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Entdate = (" & sstr0 & ")"

            ml7 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sale.Invdate As Sdate, Sum(saledetail.quantity + saledetail.freequantity) As Qty, Sum(saledetail.Amount - Saledetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN saledetail ON product.pno1 = saledetail.pno1) INNER JOIN sale ON saledetail.invno = sale.invno Where   Sale.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"
            ml8 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(Packdetail.quantity + Packdetail.freequantity) As Qty, Sum(Packdetail.quantity * Packdetail.rate - Packdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Packdetail ON product.pno1 = Packdetail.pno1) INNER JOIN Pack ON Packdetail.invno = Pack.invno Where Pack.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"
            ml9 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sample.Invdate As Sdate, Sum(Sampledetail.quantity + Sampledetail.freequantity) As Qty, Sum(Sampledetail.quantity * Sampledetail.rate - Sampledetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Sampledetail ON product.pno1 = Sampledetail.pno1) INNER JOIN Sample ON Sampledetail.invno = Sample.invno Where Sample.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sample.Invdate"
            ml10 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree) As Qty, Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno Where Purchase.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"
            ml11 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Challan.Sdate As Sdate, Sum(Challandetail.Qtybilled + Challandetail.qtyfree) As Qty, Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno Where Challan.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Challan.Sdate"
            ml12 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Credit.Creditdate As Sdate, Sum(creditdetail.quantity + creditdetail.quantityfree) As Qty, Sum(creditdetail.Amount - creditdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno Where Creditdetail.Status = 'F' And Credit.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Credit.Creditdate"
            ml13 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree) As Qty, Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno Where Transferin.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"
            ml14 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(Transferoutdetail.quantity + Transferoutdetail.freequantity) As Qty, Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferoutdetail ON product.pno1 = Transferoutdetail.pno1) INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno Where Transferout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"
            ml15 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replacein.Creditdate As Sdate, Sum(Replaceindetail.quantity + Replaceindetail.quantityfree) As Qty, Sum(Replaceindetail.quantity * Replaceindetail.rate1 - Replaceindetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno Where Replaceindetail.Status = 'F' And Replacein.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Replacein.Creditdate"
            ml16 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replaceout.Invdate As Sdate, Sum(Replaceoutdetail.quantity + Replaceoutdetail.freequantity) As Qty, Sum(Replaceoutdetail.quantity * Replaceoutdetail.rate - Replaceoutdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno Where Replaceout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Replaceout.Invdate"
            ml17 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Shortage.Invdate As Sdate, Sum(Shortagedetail.quantity + Shortagedetail.freequantity) As Qty, Sum(Shortagedetail.quantity * Shortagedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Shortagedetail ON product.pno1 = Shortagedetail.pno1) INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno Where Shortage.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Shortage.Invdate"
            ml18 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Surplus.Invdate As Sdate, Sum(Surplusdetail.quantity + Surplusdetail.freequantity) As Qty, Sum(Surplusdetail.quantity * Surplusdetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Surplusdetail ON product.pno1 = Surplusdetail.pno1) INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno Where Surplus.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Surplus.Invdate"
            ml19 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Breakage.Invdate As Sdate, Sum(Breakagedetail.quantity + Breakagedetail.freequantity) As Qty, Sum(Breakagedetail.quantity * Breakagedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Breakagedetail ON product.pno1 = Breakagedetail.pno1) INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno Where Breakage.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Breakage.Invdate"
            ml20 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Hold.Invdate As Sdate, Sum(Holddetail.quantity + Holddetail.freequantity) As Qty, Sum(Holddetail.quantity * Holddetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Holddetail ON product.pno1 = Holddetail.pno1) INNER JOIN Hold ON Holddetail.invno = Hold.invno Where Hold.Invdate < #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Hold.Invdate"
            ml21 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Release.Invdate As Sdate, Sum(Releasedetail.quantity + Releasedetail.freequantity) As Qty, Sum(Releasedetail.quantity * Releasedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Releasedetail ON product.pno1 = Releasedetail.pno1) INNER JOIN Release ON Releasedetail.invno = Release.invno Where Release.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Release.Invdate"
            ml22 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Debit.Creditdate As Sdate, Sum(Debitdetail.quantity + Debitdetail.quantityfree) As Qty, Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno Where Debitdetail.Status = 'F' And Debit.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Debit.Creditdate"
            ml23 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,Party.Pname As Company,Sale.Invdate As Sdate, Sum(Salesreturndetail.quantity+ Salesreturndetail.quantityfree) As Qty, Sum(Salesreturndetail.quantity * Salesreturndetail.rate1 - Salesreturndetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Salesreturndetail ON product.pno1 = Salesreturndetail.pno1) INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno Where Sale.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"
            ml24 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(PackReturndetail.quantity + PackReturndetail.quantityfree) As Qty, Sum(PackReturndetail.quantity * PackReturndetail.rate1 - PackReturndetail.discount ) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PackReturndetail ON product.pno1 = PackReturndetail.pno1) INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno Where Pack.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"
            ml25 = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, Sum(toutreturndetail.quantity * toutreturndetail.rate1 - toutreturndetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN toutreturndetail ON product.pno1 = toutreturndetail.pno1) INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno Where Transferout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"
            ml26 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(PurReturnDetail.quantity + PurReturnDetail.quantityfree) As Qty, Sum(PurReturnDetail.quantity * PurReturnDetail.rate1 - PurReturnDetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno Where Purchase.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate "
            ml27 = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(TinReturnDetail.quantity + TinReturnDetail.quantityfree) As Qty, Sum(TinReturnDetail.quantity * TinReturnDetail.rate1 - TinReturnDetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno Where Transferin.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"
            ml6 = ml7 & " UNION " & ml8 & " UNION " & ml9 & " UNION " & ml10 & " UNION " & ml11 & " UNION " & ml12 & " UNION " & ml13 & " UNION " & ml14 & " UNION " & ml15 & " UNION " & ml16 & " UNION " & ml17 & " UNION " & ml18 & " UNION " & ml19 & " UNION " & ml20 & " UNION " & ml21 & " UNION " & ml22 & " UNION " & ml23 & " UNION " & ml24 & " UNION " & ml25 & " UNION " & ml26 & " UNION " & ml27

            ' Each period query handles one document type. It sums quantity plus free quantity per
            ' product, company and date within the period, and Between includes both end dates.
            ' Its rows are tagged with a Type1 code and a Type letter. The inner joins leave out
            ' detail rows whose product, or whose product's company, has no match in Product or
            ' Party. All parts list the same nine columns in the same order, which UNION needs.
            SstrA = "SELECT '1' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sale.Invdate As Sdate, Sum(saledetail.quantity + saledetail.freequantity) As Qty, Sum(saledetail.Amount - Saledetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN saledetail ON product.pno1 = saledetail.pno1) INNER JOIN sale ON saledetail.invno = sale.invno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"
            ' Here Amount is quantity times rate less discount, whereas the sale query above takes
            ' the stored Amount less discount.
            SstrB = "SELECT '2' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(Packdetail.quantity + Packdetail.freequantity) As Qty, Sum(Packdetail.quantity * Packdetail.rate - Packdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Packdetail ON product.pno1 = Packdetail.pno1) INNER JOIN Pack ON Packdetail.invno = Pack.invno Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"
            SstrC = "SELECT '3' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sample.Invdate As Sdate, Sum(Sampledetail.quantity + Sampledetail.freequantity) As Qty, Sum(Sampledetail.quantity * Sampledetail.rate - Sampledetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Sampledetail ON product.pno1 = Sampledetail.pno1) INNER JOIN Sample ON Sampledetail.invno = Sample.invno Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sample.Invdate"
            ' Purchase amount adds the stored Total and ExciseCstAmt and subtracts the discount
            ' amount. Purchase and challan are dated by Sdate rather than Invdate.
            SstrD = "SELECT '4' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree) As Qty, Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"
            SstrE = "SELECT '5' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Challan.Sdate As Sdate, Sum(Challandetail.Qtybilled + Challandetail.qtyfree) As Qty, Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Challan.Sdate"
            ' Only credit detail rows with Status 'F' count, both here and in the matching count
            ' subquery.
            strcr = "SELECT '6' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Credit.Creditdate As Sdate, Sum(creditdetail.quantity + creditdetail.quantityfree) As Qty, Sum(creditdetail.Amount - creditdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Credit.Creditdate"
            strck = "SELECT '7' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree) As Qty, Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"
            strs = "SELECT '8' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(Transferoutdetail.quantity + Transferoutdetail.freequantity) As Qty, Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferoutdetail ON product.pno1 = Transferoutdetail.pno1) INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"
            Sstr1 = "SELECT '9' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replacein.Creditdate As Sdate, Sum(Replaceindetail.quantity + Replaceindetail.quantityfree) As Qty, Sum(Replaceindetail.quantity * Replaceindetail.rate1 - Replaceindetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno Where Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Replacein.Creditdate"
            ' After '9' the codes continue as '91' to '99' and then '991' to '993'. As text they
            ' still sort after the opening code '0', and as numbers they are what the grid's
            ' ColData holds.
            Sstr12 = "SELECT '91' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replaceout.Invdate As Sdate, Sum(Replaceoutdetail.quantity + Replaceoutdetail.freequantity) As Qty, Sum(Replaceoutdetail.quantity * Replaceoutdetail.rate - Replaceoutdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Replaceout.Invdate"
            StrSq = "SELECT '92' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Shortage.Invdate As Sdate, Sum(Shortagedetail.quantity + Shortagedetail.freequantity) As Qty, Sum(Shortagedetail.quantity * Shortagedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Shortagedetail ON product.pno1 = Shortagedetail.pno1) INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Shortage.Invdate"
            Sstr2 = "SELECT '93' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Surplus.Invdate As Sdate, Sum(Surplusdetail.quantity + Surplusdetail.freequantity) As Qty, Sum(Surplusdetail.quantity * Surplusdetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Surplusdetail ON product.pno1 = Surplusdetail.pno1) INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Surplus.Invdate"
            Sstr3 = "SELECT '94' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Breakage.Invdate As Sdate, Sum(Breakagedetail.quantity + Breakagedetail.freequantity) As Qty, Sum(Breakagedetail.quantity * Breakagedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Breakagedetail ON product.pno1 = Breakagedetail.pno1) INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Breakage.Invdate"
            Sstr4 = "SELECT '95' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Hold.Invdate As Sdate, Sum(Holddetail.quantity + Holddetail.freequantity) As Qty, Sum(Holddetail.quantity * Holddetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Holddetail ON product.pno1 = Holddetail.pno1) INNER JOIN Hold ON Holddetail.invno = Hold.invno Where Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Hold.Invdate"
            Sstr5 = "SELECT '96' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Release.Invdate As Sdate, Sum(Releasedetail.quantity + Releasedetail.freequantity) As Qty, Sum(Releasedetail.quantity * Releasedetail.rate) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Releasedetail ON product.pno1 = Releasedetail.pno1) INNER JOIN Release ON Releasedetail.invno = Release.invno Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Release.Invdate"
            Sstr6 = "SELECT '97' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Debit.Creditdate As Sdate, Sum(Debitdetail.quantity + Debitdetail.quantityfree) As Qty, Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Debit.Creditdate"
            ' Sales returns are joined to Sale through Creditno = invno and tested against the
            ' linked sale's Invdate.
            Sstr7 = "SELECT '98' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,Party.Pname As Company,Sale.Invdate As Sdate, Sum(Salesreturndetail.quantity+ Salesreturndetail.quantityfree) As Qty, Sum(Salesreturndetail.quantity * Salesreturndetail.rate1 - Salesreturndetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Salesreturndetail ON product.pno1 = Salesreturndetail.pno1) INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"
            Sstr9 = "SELECT '99' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(PackReturndetail.quantity + PackReturndetail.quantityfree) As Qty, Sum(PackReturndetail.quantity * PackReturndetail.rate1 - PackReturndetail.discount ) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PackReturndetail ON product.pno1 = PackReturndetail.pno1) INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"
            ' Tout returns are joined to Transferout through Creditno = invno and tested against
            ' its Invdate.
            Sstr8 = "SELECT '991' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, Sum(toutreturndetail.quantity * toutreturndetail.rate1 - toutreturndetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN toutreturndetail ON product.pno1 = toutreturndetail.pno1) INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"
            ' Purchase returns are joined to Purchase through Creditno = Sno and tested against
            ' the purchase's Sdate.
            Sstr10 = "SELECT '992' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(PurReturnDetail.quantity + PurReturnDetail.quantityfree) As Qty, Sum(PurReturnDetail.quantity * PurReturnDetail.rate1 - PurReturnDetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"
            Sstr11 = "SELECT '993' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(TinReturnDetail.quantity + TinReturnDetail.quantityfree) As Qty, Sum(TinReturnDetail.quantity * TinReturnDetail.rate1 - TinReturnDetail.discount) As Amount,(" & Magcm22 & ") As Rate FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"

            ' These are the count subqueries, one per document type, each correlated to
            ' Product.Pno1 of the opening query they end up inside. They repeat the joins, period
            ' test and Status filters of the matching period query, and a product without such
            ' rows gets a count of 0.
            Sstr15 = "SELECT Count(saledetail.Pno1) FROM saledetail INNER JOIN sale ON saledetail.invno = sale.invno Where Saledetail.Pno1 = Product.Pno1 And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr16 = "SELECT Count(Packdetail.Pno1) FROM Packdetail INNER JOIN Pack ON Packdetail.invno = Pack.invno Where Packdetail.Pno1 = Product.Pno1 And Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr14 = "SELECT Count(sampledetail.Pno1) FROM sampledetail INNER JOIN sample ON sampledetail.invno = sample.invno Where Sampledetail.Pno1 = Product.Pno1 And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr17 = "SELECT Count(Purchasedetail.Pno1) FROM Purchasedetail INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno Where Purchasedetail.pno1 = Product.pno1 And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr18 = "SELECT Count(Challandetail.Pno1) FROM Challandetail INNER JOIN Challan ON Challandetail.Sno = Challan.Sno Where Challandetail.Pno1 = Product.Pno1 And Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            ' As in the credit period query, only Status 'F' rows are counted.
            Sstr19 = "SELECT Count(creditdetail.pno1) As Pno1 FROM creditdetail INNER JOIN credit ON creditdetail.creditno = credit.creditno Where creditdetail.pno1 = Product.Pno1 And Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr13 = "SELECT Count(Transferindetail.pno1) FROM Transferindetail INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno Where Transferindetail.pno1 = Product.Pno1 And Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr21 = "SELECT Count(Transferoutdetail.pno1) FROM Transferoutdetail INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno Where Transferoutdetail.pno1 = Product.Pno1 And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr23 = "SELECT Count(Replaceindetail.pno1) FROM Replaceindetail INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno Where Replaceindetail.pno1 = Product.Pno1 And Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr20 = "SELECT Count(Replaceoutdetail.pno1) FROM Replaceoutdetail INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno Where Replaceoutdetail.pno1 = Product.Pno1 And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr22 = "SELECT Count(Shortagedetail.pno1) FROM Shortagedetail INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno Where Shortagedetail.pno1 = Product.Pno1 And Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr24 = "SELECT Count(Surplusdetail.pno1) FROM Surplusdetail INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno Where Surplusdetail.pno1 = Product.Pno1 And Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr25 = "SELECT Count(Breakagedetail.pno1) FROM Breakagedetail INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno Where Breakagedetail.pno1 = Product.Pno1 And Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr26 = "SELECT Count(Holddetail.pno1) FROM Holddetail INNER JOIN Hold ON Holddetail.invno = Hold.invno Where Holddetail.pno1 = Product.Pno1 And Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr27 = "SELECT Count(Releasedetail.pno1) FROM Releasedetail INNER JOIN Release ON Releasedetail.invno = Release.invno Where Releasedetail.pno1 = Product.Pno1 And Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr28 = "SELECT Count(Debitdetail.pno1) FROM Debitdetail INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno Where Debitdetail.pno1 = Product.Pno1 And Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr29 = "SELECT Count(Salesreturndetail.pno1) FROM Salesreturndetail INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno Where Salesreturndetail.pno1 = Product.Pno1 And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr31 = "SELECT Count(PackReturndetail.pno1) FROM PackReturndetail INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno Where PackReturndetail.pno1 = Product.Pno1 And Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr33 = "SELECT Count(toutreturndetail.pno1) FROM toutreturndetail INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno Where toutreturndetail.pno1 = Product.Pno1 And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr30 = "SELECT Count(PurReturnDetail.pno1) FROM PurReturnDetail INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno Where PurReturnDetail.pno1 = Product.Pno1 And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sstr32 = "SELECT Count(TinReturnDetail.pno1) FROM TinReturnDetail INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno Where TinReturnDetail.pno1 = Product.Pno1 And Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            ' The grid is reset to one header row and three columns: name, opening quantity and
            ' opening amount. Type columns are appended after these, so the first one is column 3.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(3)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            ' Widths are in twips. In this grid control, alignment 1 is left-centre and 7 is
            ' right-centre.
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK")

            .MSHFlexGrid1.set_ColWidth(1, 1250)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            ' The count filter is built only for this exact heading. Any other P_Hd leaves Tprodx
            ' empty, so the opening query covers every product with an opening-stock row.
            If P_Hd = "Transacted Products Stock Report" Then
                ' Slots map to count subqueries in the same order the column loop below uses: 0
                ' sale, 1 packing, 2 sample, 3 purchase, 4 challan, 5 credit, 6 transfer in, 7
                ' transfer out, 8 replace in, 9 replace out, 10 shortage, 11 surplus, 12 breakage,
                ' 13 hold, 14 release, 15 debit, 16 sales return, 17 pack return, 18 tout return,
                ' 19 purchase return, 20 tin return.
                For a3 = 0 To 20
                    ' Only whether a slot is empty is tested; the text it holds is not used.
                    If t_type(a3) <> "" Then
                        If a3 = 0 Then
                            If Tprodx = "" Then
                                ' The first selected type starts the string, and later ones are
                                ' appended with Or, so a product qualifies when any selected type
                                ' has at least one row in the period. The iif turns a Null count
                                ' into 0. For example, with sale and purchase ticked the condition
                                ' reads sale count > 0 Or purchase count > 0.
                                Tprodx = "(iif((" & Sstr15 & ")Is Not Null,(" & Sstr15 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or iif((" & Sstr15 & ")Is Not Null,(" & Sstr15 & "),0) > (0)"
                            End If
                        End If

                        If a3 = 1 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr16 & ")Is Not Null,(" & Sstr16 & "),0)) > (0)"
                            Else
                                ' Later conditions are each wrapped in parentheses before the Or,
                                ' so the combined string stays a flat chain of alternatives.
                                Tprodx = Tprodx & " Or (iif((" & Sstr16 & ")Is Not Null,(" & Sstr16 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 2 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr14 & ")Is Not Null,(" & Sstr14 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr14 & ")Is Not Null,(" & Sstr14 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 3 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr17 & ")Is Not Null,(" & Sstr17 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr17 & ")Is Not Null,(" & Sstr17 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 4 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr18 & ")Is Not Null,(" & Sstr18 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr18 & ")Is Not Null,(" & Sstr18 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 5 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr19 & ")Is Not Null,(" & Sstr19 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr19 & ")Is Not Null,(" & Sstr19 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 6 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr13 & ")Is Not Null,(" & Sstr13 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr13 & ")Is Not Null,(" & Sstr13 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 7 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr21 & ")Is Not Null,(" & Sstr21 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr21 & ")Is Not Null,(" & Sstr21 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 8 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr23 & ")Is Not Null,(" & Sstr23 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr23 & ")Is Not Null,(" & Sstr23 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 9 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr20 & ")Is Not Null,(" & Sstr20 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr20 & ")Is Not Null,(" & Sstr20 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 10 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr22 & ")Is Not Null,(" & Sstr22 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr22 & ")Is Not Null,(" & Sstr22 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 11 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr24 & ")Is Not Null,(" & Sstr24 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr24 & ")Is Not Null,(" & Sstr24 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 12 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr25 & ")Is Not Null,(" & Sstr25 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr25 & ")Is Not Null,(" & Sstr25 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 13 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr26 & ")Is Not Null,(" & Sstr26 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr26 & ")Is Not Null,(" & Sstr26 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 14 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr27 & ")Is Not Null,(" & Sstr27 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr27 & ")Is Not Null,(" & Sstr27 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 15 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr28 & ")Is Not Null,(" & Sstr28 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr28 & ")Is Not Null,(" & Sstr28 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 16 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr29 & ")Is Not Null,(" & Sstr29 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr29 & ")Is Not Null,(" & Sstr29 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 17 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr31 & ")Is Not Null,(" & Sstr31 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr31 & ")Is Not Null,(" & Sstr31 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 18 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr33 & ")Is Not Null,(" & Sstr33 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr33 & ")Is Not Null,(" & Sstr33 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 19 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr30 & ")Is Not Null,(" & Sstr30 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr30 & ")Is Not Null,(" & Sstr30 & "),0)) > (0)"
                            End If
                        End If

                        If a3 = 20 Then
                            If Tprodx = "" Then
                                Tprodx = "(iif((" & Sstr32 & ")Is Not Null,(" & Sstr32 & "),0)) > (0)"
                            Else
                                Tprodx = Tprodx & " Or (iif((" & Sstr32 & ")Is Not Null,(" & Sstr32 & "),0)) > (0)"
                            End If
                        End If
                    End If

                Next a3
            End If

            ' A non-empty filter becomes the Where clause of the opening query only. The period
            ' queries appended later keep their own date tests and are not narrowed by it.
            If LTrim(RTrim(Tprodx)) <> "" Then
                ' The opening query tags its rows Type1 '0' and Type 'A', dates them at p_Dt1 and
                ' groups by product, giving one row per product. Its LEFT JOINs keep opening rows
                ' even when the product has no Party match, unlike the inner joins of the period
                ' queries.
                SstrF = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,#" & p_Dt1 & "# As Sdate, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty, Sum((prodstockopening.quantity + prodstockopening.quantityfree) * prodstockopening.purchaserate) As Amount,(" & Magcm22 & ") As Rate FROM prodstockopening LEFT JOIN (product LEFT JOIN Party On Product.Company = Party.Pcode) ON prodstockopening.pno1 = product.pno1 Where " & Tprodx & " Group By product.pname,party.pname,product.pno1"
            Else
                SstrF = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,#" & p_Dt1 & "# As Sdate, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty, Sum((prodstockopening.quantity + prodstockopening.quantityfree) * prodstockopening.purchaserate) As Amount,(" & Magcm22 & ") As Rate FROM prodstockopening LEFT JOIN (product LEFT JOIN Party On Product.Company = Party.Pcode) ON prodstockopening.pno1 = product.pno1 Group By product.pname,party.pname,product.pno1"
            End If

            SstrF = SstrF

            ' For each selected slot, one column is appended and the matching period query is
            ' unioned in. An unselected type therefore adds neither a column nor rows.
            For a3 = 0 To 20
                If t_type(a3) <> "" Then


                    ' The new column's index is the current column count. For example, with three
                    ' columns the first type column gets index 3.
                    ColNo = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(ColNo + 1)

                    ' Type columns are 1200 twips wide and right-aligned, like the numeric columns
                    ' before them.
                    .MSHFlexGrid1.set_ColWidth(ColNo, 1200)
                    .MSHFlexGrid1.set_ColAlignment(ColNo, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)


                    ' ColData stores the same number as the query's Type1 text, for example SALE
                    ' gets 1 to match '1'. This pairing is how each record later finds its column.
                    If a3 = 0 Then
                        sstr = SstrA
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "SALE")
                        .MSHFlexGrid1.set_ColData(ColNo, 1)
                    End If

                    If a3 = 1 Then
                        sstr = SstrB
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "PACKING")
                        .MSHFlexGrid1.set_ColData(ColNo, 2)
                    End If

                    If a3 = 2 Then
                        sstr = SstrC
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "SAMPLE")
                        .MSHFlexGrid1.set_ColData(ColNo, 3)
                    End If

                    If a3 = 3 Then
                        sstr = SstrD
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "PURCHASE")
                        .MSHFlexGrid1.set_ColData(ColNo, 4)
                    End If

                    If a3 = 4 Then
                        sstr = SstrE
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "CHALLAN")
                        .MSHFlexGrid1.set_ColData(ColNo, 5)
                    End If

                    If a3 = 5 Then
                        sstr = strcr
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "CREDIT")
                        .MSHFlexGrid1.set_ColData(ColNo, 6)
                    End If


                    If a3 = 6 Then
                        sstr = strck
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "TR IN")
                        .MSHFlexGrid1.set_ColData(ColNo, 7)
                    End If


                    If a3 = 7 Then
                        sstr = strs
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "TR OUT")
                        .MSHFlexGrid1.set_ColData(ColNo, 8)
                    End If

                    If a3 = 8 Then
                        sstr = Sstr1
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "RPL IN")
                        .MSHFlexGrid1.set_ColData(ColNo, 9)
                    End If


                    If a3 = 9 Then
                        sstr = Sstr12
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "RPL OUT")
                        ' The code is not the slot number. Slot 9 (RPL OUT) carries 91, and slot
                        ' 18 (TOUT RET) carries 991.
                        .MSHFlexGrid1.set_ColData(ColNo, 91)
                    End If


                    If a3 = 10 Then
                        sstr = StrSq
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "SHORTAGE")
                        .MSHFlexGrid1.set_ColData(ColNo, 92)
                    End If

                    If a3 = 11 Then
                        sstr = Sstr2
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "SURPLUS")
                        .MSHFlexGrid1.set_ColData(ColNo, 93)
                    End If

                    If a3 = 12 Then
                        sstr = Sstr3
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "BRK/EXP")
                        .MSHFlexGrid1.set_ColData(ColNo, 94)
                    End If


                    If a3 = 13 Then
                        sstr = Sstr4
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "HOLD")
                        .MSHFlexGrid1.set_ColData(ColNo, 95)
                    End If


                    If a3 = 14 Then
                        sstr = Sstr5
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "RELEASE")
                        .MSHFlexGrid1.set_ColData(ColNo, 96)
                    End If

                    If a3 = 15 Then
                        sstr = Sstr6
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "DEBIT")
                        .MSHFlexGrid1.set_ColData(ColNo, 97)
                    End If

                    If a3 = 16 Then
                        sstr = Sstr7
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "SALE RET")
                        .MSHFlexGrid1.set_ColData(ColNo, 98)
                    End If

                    If a3 = 17 Then
                        sstr = Sstr9
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "PACK RET")
                        .MSHFlexGrid1.set_ColData(ColNo, 99)
                    End If

                    If a3 = 18 Then
                        sstr = Sstr8
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "TOUT RET")
                        .MSHFlexGrid1.set_ColData(ColNo, 991)
                    End If

                    If a3 = 19 Then
                        sstr = Sstr10
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "PUR RET")
                        .MSHFlexGrid1.set_ColData(ColNo, 992)
                    End If

                    If a3 = 20 Then
                        sstr = Sstr11
                        .MSHFlexGrid1.set_TextMatrix(0, ColNo, "TIN RET")
                        .MSHFlexGrid1.set_ColData(ColNo, 993)
                    End If


                    ' UNION also removes identical rows. Rows from different types stay apart
                    ' because their Type1 codes differ.
                    SstrF = SstrF & " UNION " & sstr
                End If
            Next a3


            ' The last two columns are always closing quantity and closing value, so Cols - 2 and
            ' Cols - 1 find them later however many type columns were added.
            ColNo = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(ColNo + 1)

            .MSHFlexGrid1.set_TextMatrix(0, ColNo, "CL STOCK")
            .MSHFlexGrid1.set_ColWidth(ColNo, 1300)
            .MSHFlexGrid1.set_ColAlignment(ColNo, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)


            ' This second AMT column receives the closing value, which is closing quantity times
            ' the product's rate.
            ColNo = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(ColNo + 1)

            .MSHFlexGrid1.set_TextMatrix(0, ColNo, "AMT")
            .MSHFlexGrid1.set_ColWidth(ColNo, 1500)
            .MSHFlexGrid1.set_ColAlignment(ColNo, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)


            RecStk = Nothing
            ' A fresh recordset is created just before the single Open call.
            RecStk = New ADODB.Recordset

            ' Sorting by Product keeps each product's rows together, which the name-change test
            ' below depends on. Within a product, the Type1 text puts the opening row '0' first. A
            ' static cursor makes RecordCount and AbsolutePosition available.
            RecStk.Open(SstrF & " Order By Product,Type1,Type", mcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' RecordCount gates the whole fill. With a static cursor it is the full count of rows
            ' returned.
            RecCount = RecStk.RecordCount


            ' With no records the grid keeps only its header and no progress display is started.
            If RecCount > 0 Then

                Do While Not RecStk.EOF
                    ' Only position 1 is treated differently: the first record opens the progress
                    ' display, and every later record checks it.
                    record = RecStk.AbsolutePosition
                    ' Sdt1 is the caption passed to pmsSetProcess. It depends only on cdt1 and
                    ' cdt2.
                    Sdt1 = "Transacted Product, Stock Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

                    If VB.Val(record) = 1 Then
                        KQ1 = pmsSetProcess("Please Wait !!! Preparing Report.....", Sdt1) 'Set Processing
                    Else
                        ' When pmsProcessStatus returns True, the recordset and connection are
                        ' closed and the sub returns at once. The grid is left as filled so far,
                        ' and this call does not show the form.
                        If pmsProcessStatus(KQ1, "") = True Then
                            RecStk.Close()
                            RecStk = Nothing
                            mcon.Close()
                            Exit Sub
                        End If
                    End If

                    Sq1 = "Gathering Information....."
                    Dim p As String

                    p = RecStk.Fields("Product").Value

                    ' Rows are grouped by product name compared case-insensitively, not by pno1.
                    ' Two products with the same name therefore share one grid row.
                    If UCase(p) <> UCase(xStrPrev1) Then
                        ' On a name change the previous product's row is finished first. This is
                        ' skipped for the first record, while xStrPrev1 is still empty.
                        If xStrPrev1 <> "" Then
                            j3 = .MSHFlexGrid1.get_Cols() - 2
                            ' Amt3 passes through a two-decimal format and is stored back as a
                            ' number. The CL STOCK cell then shows 12.5 for 12.5, while the AMT
                            ' cell beside it is formatted text such as 75.00.
                            Amt3 = Format(Val(Amt3), "########0.00")

                            .MSHFlexGrid1.set_TextMatrix(I1, j3, Val(Amt3))
                            .MSHFlexGrid1.set_TextMatrix(I1, j3 + 1, Format(Val(tcl11), "########0.00"))

                            ' The finished row's opening quantity and amount are read back from
                            ' the grid, and its closing quantity and value are added to the
                            ' running totals.
                            Op_Stock = Val(Op_Stock) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 1))
                            TotalValue = Val(TotalValue) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 2))
                            stk = Val(stk) + Val(Amt3)
                            tool = Val(tool) + Val(tcl11)

                            ' TrSale and othr receive the same opening figures as Op_Stock and
                            ' TotalValue.
                            TrSale = Val(TrSale) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 1))

                            othr = Val(othr) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 2))

                            tlfgst = Val(tlfgst) + Val(Amt3)
                            tlftst = Val(tlftst) + Val(tcl11)

                            Sub1 = Sub1 + 1
                        End If
                        ' Rows is the index of the row about to be added. For example, with a
                        ' header and two product rows Rows is 3, the new row gets index 3, and
                        ' Rows becomes 4.
                        I1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = I1 + 1
                        .MSHFlexGrid1.set_TextMatrix(I1, 0, RecStk.Fields("Product").Value)

                        ' The per-product values are reset so nothing from the previous product
                        ' carries into the new row.
                        CF1 = 0
                        Amt2 = 0
                        Amt3 = 0
                        tcl11 = 0
                        rowCount = rowCount + 1

                        ' Every data column starts at 0 and the opening amount at 0.00, so a type
                        ' without movement shows zero rather than blank.
                        For a3 = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If a3 = 2 Then
                                .MSHFlexGrid1.set_TextMatrix(I1, a3, "0.00")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(I1, a3, "0")
                            End If
                        Next a3

                    End If
                    xStrPrev1 = RecStk.Fields("Product").Value


                    ' A zero quantity gives 0. Otherwise the quantity is formatted to at most two
                    ' decimals and stored back as a number, for example 3 stays 3 and 2.5 stays
                    ' 2.5.
                    If RecStk.Fields("Qty").Value.ToString <> 0 Then
                        CF1 = Format(Val(RecStk.Fields("Qty").Value), "#######0.##")
                    Else
                        CF1 = 0
                    End If


                    ' Amt2 takes the row's Amount, or 0 when the amount is zero.
                    If RecStk.Fields("Amount").Value.ToString <> 0 Then
                        Amt2 = RecStk.Fields("Amount").Value
                    Else
                        Amt2 = 0
                    End If

                    ' A Null Rate, as when no Stock entry precedes p_Dt2, counts as 0. Both the
                    ' opening amount and the closing value of the product then come out 0.
                    If Not IsDBNull(RecStk.Fields("Rate").Value) Then
                        Amt1 = Val(RecStk.Fields("Rate").Value)
                    Else
                        Amt1 = 0
                    End If

                    Openstock = 0
                    ClosingStock = 0
                    Amt = Val(CF1) * Val(Amt1)
                    ' Opening stock is asked for at cdt1. Closing stock is the opening figure for
                    ' the day after cdt2, so a period ending on day N is closed with the figure
                    ' for day N+1. Both calls run for every record, and the values from the
                    ' product's last record are the ones written.
                    Openstock = ReturnOpeningStock(RecStk.Fields("pno1").Value, cdt1, constring, Sdt7, Sdt8)
                    ClosingStock = ReturnOpeningStock(RecStk.Fields("pno1").Value, cdt2.AddDays(1), constring, Sdt7, Sdt8)

                    ' The closing value uses the same rate as the opening value. For example,
                    ' closing 30 at rate 2.5 gives 75.
                    Amt3 = Val(ClosingStock)
                    tcl11 = Val(Amt1) * Val(ClosingStock)


                    ' The opening row fills columns 1 and 2 from ReturnOpeningStock, not from the
                    ' opening query's own Qty. A product that reaches the grid only through period
                    ' rows keeps 0 there. Both Type letters add the same way. For example, opening
                    ' stock 40 at rate 2.5 gives 40 and 100.00.
                    If RecStk.Fields("Type1").Value = "0" Then

                        If RecStk.Fields("Type").Value = "A" Then

                            .MSHFlexGrid1.set_TextMatrix(I1, 1, Val(.MSHFlexGrid1.get_TextMatrix(I1, 1)) + Val(Openstock))

                            .MSHFlexGrid1.set_TextMatrix(I1, 2, Val(.MSHFlexGrid1.get_TextMatrix(I1, 2)) + (Val(Amt1) * Val(Openstock)))


                        ElseIf RecStk.Fields("Type").Value = "B" Then


                            .MSHFlexGrid1.set_TextMatrix(I1, 1, Val(.MSHFlexGrid1.get_TextMatrix(I1, 1)) + Val(Openstock))

                            .MSHFlexGrid1.set_TextMatrix(I1, 2, Val(.MSHFlexGrid1.get_TextMatrix(I1, 2)) + (Val(Amt1) * Val(Openstock)))


                        End If

                        ' The opening amount is re-formatted to two decimals after each addition.
                        .MSHFlexGrid1.set_TextMatrix(I1, 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(I1, 2)), "########0.00"))

                    Else
                        ' Type1 text is turned into a number and matched against ColData of the
                        ' columns from 3 onward, and the first match gives J2. For example, a
                        ' shortage row with Type1 '92' and quantity 5 adds 5 to the column headed
                        ' SHORTAGE.
                        Counter = RecStk.Fields("Type1").Value


                        For a3 = 3 To .MSHFlexGrid1.get_Cols() - 1
                            t9 = .MSHFlexGrid1.get_ColData(a3)

                            If Val(Counter) = Val(t9) Then
                                J2 = a3
                                Exit For
                            End If
                        Next

                        ' A period query returns one row per date, so a product's quantities for a
                        ' type add up across dates. For example, sales of 3 and 4 on two dates
                        ' give 7. Both Type letters add the same way.
                        If RecStk.Fields("Type").Value = "A" Then

                            .MSHFlexGrid1.set_TextMatrix(I1, J2, Val(.MSHFlexGrid1.get_TextMatrix(I1, J2)) + Val(CF1))

                        ElseIf RecStk.Fields("Type").Value = "B" Then

                            .MSHFlexGrid1.set_TextMatrix(I1, J2, Val(.MSHFlexGrid1.get_TextMatrix(I1, J2)) + Val(CF1))

                        End If
                    End If
                    RecStk.MoveNext()
                Loop

                ' The last product has no later name change, so its row is finished here with the
                ' same steps as inside the loop.
                If xStrPrev1 <> "" Then

                    j3 = .MSHFlexGrid1.get_Cols() - 2
                    Amt3 = Format(Val(Amt3), "########0.00")

                    .MSHFlexGrid1.set_TextMatrix(I1, j3, Val(Amt3))
                    .MSHFlexGrid1.set_TextMatrix(I1, j3 + 1, Format(Val(tcl11), "########0.00"))

                    Op_Stock = Val(Op_Stock) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 1))
                    TotalValue = Val(TotalValue) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 2))

                    stk = Val(stk) + Val(Amt3)
                    tool = Val(tool) + Val(tcl11)

                    TrSale = Val(TrSale) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 1))

                    othr = Val(othr) + Val(.MSHFlexGrid1.get_TextMatrix(I1, 2))

                    tlfgst = Val(tlfgst) + Val(Amt3)
                    tlftst = Val(tlftst) + Val(tcl11)

                End If

                ' The first added row stays blank as a spacer and the second becomes the total
                ' row. For example, with Rows at 4 the spacer is row 4, the total row is 5, and
                ' Rows ends at 6.
                If rowCount > 1 Then
                    I1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = I1 + 1
                    I1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = I1 + 1

                    j3 = .MSHFlexGrid1.get_Cols() - 2

                    ' Only the label, the opening amount total and the closing value total are
                    ' written to this row.
                    .MSHFlexGrid1.set_TextMatrix(I1, 0, "GRAND TOTAL : ")

                    ' CellBackColor acts on the current Row and col, so each highlighted cell is
                    ' selected first.
                    .MSHFlexGrid1.Row = I1
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' TotalValue sums the opening amounts read back from column 2 of each product
                    ' row.
                    .MSHFlexGrid1.set_TextMatrix(I1, 2, Format(Val(TotalValue), "########0.00"))

                    .MSHFlexGrid1.Row = I1
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' j3 + 1 is the last column, so the closing value total sits under the closing
                    ' AMT column.
                    .MSHFlexGrid1.set_TextMatrix(I1, j3 + 1, Format(Val(tool), "########0.00"))

                    .MSHFlexGrid1.Row = I1
                    .MSHFlexGrid1.col = j3 + 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                End If

            End If


            ' State 1 is the open state. The check keeps Close from running on a recordset that
            ' never opened, as after a failed query.
            If Not IsNothing(RecStk) Then
                If RecStk.State = 1 Then

                    RecStk.Close()

                End If
                RecStk = Nothing
            End If

            ' Cols - 3 is the last type column, just left of CL STOCK and AMT, and type columns
            ' are placed into positions from there leftward.
            j3 = .MSHFlexGrid1.get_Cols() - 3


            ' Codes are visited from a3 = 21 down to 1, and each one found is moved to position
            ' j3, which then steps left. The final left-to-right order therefore follows a3
            ' upward: CHALLAN, PURCHASE, TR IN, CREDIT, RPL IN, SALE RET, PACK RET, TOUT RET,
            ' SHORTAGE, BRK/EXP, HOLD, PACKING, SALE, TR OUT, SAMPLE, DEBIT, RPL OUT, SURPLUS,
            ' RELEASE, PUR RET, TIN RET. A code whose type was not selected matches no column and
            ' leaves j3 unchanged.
            For a3 = 21 To 1 Step -1
                If a3 = 21 Then

                    ' sstr is reused to hold the code as text, and Val turns it back into a number
                    ' for the comparison.
                    sstr = 993
                End If
                If a3 = 20 Then

                    sstr = 992
                End If
                If a3 = 19 Then

                    sstr = 96
                End If
                If a3 = 18 Then

                    sstr = 93
                End If
                If a3 = 17 Then

                    sstr = 91
                End If
                If a3 = 16 Then

                    sstr = 97
                End If
                If a3 = 15 Then

                    sstr = 3
                End If
                If a3 = 14 Then

                    sstr = 8
                End If
                If a3 = 13 Then

                    sstr = 1
                End If
                If a3 = 12 Then

                    sstr = 2
                End If

                If a3 = 11 Then

                    sstr = 95
                End If
                If a3 = 10 Then

                    sstr = 94
                End If
                If a3 = 9 Then

                    sstr = 92
                End If
                If a3 = 8 Then

                    sstr = 991
                End If
                If a3 = 7 Then

                    sstr = 99
                End If
                If a3 = 6 Then

                    sstr = 98
                End If
                If a3 = 5 Then

                    sstr = 9
                End If
                If a3 = 4 Then

                    sstr = 6
                End If

                If a3 = 3 Then

                    sstr = 7
                End If


                If a3 = 2 Then

                    sstr = 4
                End If

                If a3 = 1 Then

                    sstr = 5
                End If

                ' For example, with SALE at column 3 and PURCHASE at 4, Cols is 7 and j3 starts at
                ' 4. SALE (code 1, at a3 = 13) moves to 4, PURCHASE shifts to 3, and j3 becomes 3.
                ' PURCHASE (code 4, at a3 = 2) then stays at 3, so PURCHASE ends up before SALE.
                For J = 0 To .MSHFlexGrid1.get_Cols() - 1
                    If .MSHFlexGrid1.get_ColData(J) = Val(sstr) Then
                        .MSHFlexGrid1.set_ColPosition(J, Val(j3))
                        j3 = j3 - 1
                        ' Each code sits on at most one column, because each slot adds one column,
                        ' so the search stops at the first match.
                        Exit For
                    End If
                Next J
            Next a3
            ' The extra row makes sure there is at least one row below the header. For example,
            ' with no records Rows goes from 1 to 2, so setting FixedRows to 1 and selecting row 1
            ' stay in range.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1


            ' The header row is kept fixed, and the selection starts at the first data row and the
            ' name column before the form is shown.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.col = 0
            .Show()

            ' Closes the progress display opened by the first record. When there were no records,
            ' KQ1 is still 0.
            Call pmsCloseProcess(KQ1)

        End With

        ' RecStk was already closed and released above, and this sets it to Nothing again.
        mcon.Close()
        RecStk = Nothing


        ' Forces a .NET garbage collection after the ADO objects have been released.
        System.GC.Collect()

    End Sub

End Class
