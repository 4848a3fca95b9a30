' Builds a company-wise comparative stock and money report in a late-bound form's flex grid for
' the companies named in P_TCOMP. One large UNION of per-source stock queries covers opening
' movements before p_Dt1, inflows and outflows in the period, and apportioned collections and
' payments. It is read twice: first unfiltered to build grand totals, then filtered for each
' company. A second UNION of money queries drives the outer loop and decides when a company row is
' started, filled and rewritten. The summary rows are written once, before any company row, so the
' grand totals must be complete before the money recordset is read.
Partial Public Class EvneVex
    ''' <summary>
    ''' P_RTYPE chooses which sources join both unions: 3 takes all of them, 2 drops the sale and
    ''' purchase sources, and 1 drops the transfer sources. Any other value leaves both query
    ''' strings unassigned. A nonzero P_RT shows figures only for companies whose closing quantity
    ''' is above zero. P_IVal is a percentage applied to closing figures, added when P_Itype is 1
    ''' and subtracted otherwise. P_TCOMP is spliced verbatim into every IN(...) clause, so it must
    ''' already be a list of quoted company names. myform is late bound and must expose Label3,
    ''' MSHFlexGrid1, Text and Show.
    ''' </summary>
    Public Sub SK_StockReportDetail(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_RT As Integer, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TPROD1 As Object, ByVal P_TCOMP As String, ByVal P_Itype As Integer, ByVal P_IVal As Double, ByVal Loginoperator As String)
        ' With this in place, any runtime error, such as a failed Open or a missing field, moves
        ' on to the next statement. The report then continues with whatever values were already
        ' set instead of stopping.
        On Error Resume Next

        Dim g As New clsPmsErrorLog
        ' One connection serves both recordsets. It stays open until the end of the routine or
        ' until the early exit on the progress check.
        Dim k As New ADODB.Connection
        k.Open(constring)
        Dim o As New ADODB.Recordset
        Dim s As New ADODB.Recordset

        ' Rebuilds Label3's font from its own name and size with the Bold style, because a .NET
        ' Font is immutable and its style cannot be set on its own.
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), Drawing.FontStyle.Bold)
        ' The caption uses the Date parameters cdt1 and cdt2, while every query uses the strings
        ' p_Dt1 and p_Dt2. Callers must pass both pairs for the same period, with the strings in a
        ' form the # date literals of the queries accept.
        myform.Label3.Text = "ALL SOPC Company Wise Report From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Company Wise ALL SOPC Report ||"

        Dim M As Long
        Dim SQL As String, strsql As String, Note As String, SKTitle As String
        Dim Bbm1 As String, Bbm2 As String, Bbm4 As String, Bbm9 As String, Bbm10 As String
        Dim Type15 As String, Type17 As String, Rv21 As String
        Dim Bstr As String, BB1_1 As String
        Dim OldPname As String, NewPname As String
        Dim SQL1 As String, SQL2 As String, SQL3 As String, SQL4 As String, SQL5 As String, SQL6 As String, SQL7 As String, SQL8 As String, SQL9 As String, SQL10 As String
        Dim SQL11 As String, SQL12 As String, SQL13 As String, SQL14 As String, SQL15 As String, SQL16 As String, SQL17 As String, SQL18 As String, SQL19 As String, SQL20 As String
        Dim SQL21 As String, SQL22 As String, SQL23 As String, SQL24 As String, SQL25 As String, SQL26 As String, SQL27 As String, SQL28 As String, SQL29 As String, SQL30 As String
        Dim SQL31 As String, SQL32 As String, SQL33 As String, SQL34 As String, SQL35 As String, SQL36 As String, SQL37 As String, SQL38 As String, SQL39 As String, SQL40 As String
        Dim SQL41 As String, SQL42 As String, SQL43 As String, SQL44 As String, SQL45 As String, SQL46 As String, SQL47 As String
        Dim WStr1 As String, WStr2 As String, WStr3 As String, WStr4 As String, WStr5 As String, WStr6 As String, WStr7 As String, WStr8 As String, WStr9 As String

        Dim GridFill As Double, SALPER As Double, RateAmt As Double
        ' Totals prefixed with T are summed over all companies in the first pass. The matching
        ' unprefixed variables hold one company at a time in the second pass.
        Dim TOPQTY As Double, TOPV As Double, TPQTY As Double, TPAMT As Double, TPCL As Double
        Dim TC1QTY As Double, TC1AMT As Double, TC1VAL As Double
        Dim TSQTY As Double, TSAMT As Double, TSVAL As Double
        Dim TD1QTY As Double, TD1AMT As Double, TD1VAL As Double
        Dim TCOLL As Double, TPAY As Double, TCL As Double, tAdjustvalue As Double
        Dim OPVAL As Double, PAMT As Double, PVAL As Double, C1QTY As Double, C1VAL As Double
        Dim SQTY As Double, SAMT As Double, SVAL As Double, D1QTY As Double, D1VAL As Double
        Dim CLQTY As Double, CLVAL As Double, CLQTYADJ As Double, CLVALADJ As Double
        Dim COLL As Double, PAY As Double, PGROSS As Double, PADJ As Double, OUTST As Double
        Dim OPPER As Double, PURPER As Double, CLPER As Double
        Dim HasStock As Double, NewRow As Double, OAmt As Double
        Dim TRetQty As Double, TRetAmt As Double, TPSL As Double
        Dim BQty As Double, BAmt As Double, BRate As Double

        Dim Rec1 As Integer, gProcessNo As Integer, Rec2 As Integer, GRow As Integer, Position As Integer

        Dim myform1 As Object
        ' myform1 refers to the same form object as myform, and all grid work goes through it. It
        ' is set to Nothing only after Show, and myform is still used afterwards for the user log.
        myform1 = myform
        Dim PQTY As Double = 0
        Dim OPQTY As Double = 0

        ' These literals fill the adjustvalue filters. The Type15, Type17, Rv21 and Bbm10 strings
        ' are matched against Adjustvalue.Totype. The Bbm numbers pass through Val, so SQL44 to
        ' SQL47 and WStr2 to WStr5 get a bare number, while WStr8 and WStr9 compare
        ' val(Adjustvalue.type) with the quoted string instead.
        Bbm1 = "15"
        Type15 = "Distribution"
        Bbm2 = "15"
        Type17 = "Transferout"
        Bbm4 = "4"
        Rv21 = "Purchase"
        Bbm9 = "4"
        Bbm10 = "Transferin"

        ' Bstr is a correlated subquery that gives, for the outer Stock row's product, the latest
        ' stock entry date before p_Dt2. BB1_1 wraps it to take the first purchase rate recorded
        ' for a product on that date.
        Bstr = "Select Max(Sta.Entdate) From Stock As Sta Where Sta.Pno1 = Stock.Pno1 And Sta.Entdate < #" & p_Dt2 & "#"
        BB1_1 = "Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Entdate = (" & Bstr & ")"

        ' Every source query returns the same eight columns in the same order (Type2, Type, Prdno,
        ' Company, Qty, Amount, Rate, Batchno), as UNION requires. Type2 is a distinct literal per
        ' query, so identical rows from two sources are not merged by UNION's duplicate removal.
        ' Rate is the first Stock purchase rate for the product and batch; here, unlike the other
        ' sources, batch numbers are compared after trimming. Opening stock has no date filter,
        ' and its Amount counts only the billed quantity while Qty adds the free quantity.
        SQL1 = "SELECT '1' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty,Sum(prodstockopening.quantity * prodstockopening.Purchaserate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Prodstockopening.Pno1 And Ltrim(Rtrim(Stock.Batchno)) = Ltrim(Rtrim(Prodstockopening.Batchno))) As Rate,Prodstockopening.Batchno As Batchno FROM (prodstockopening INNER JOIN product ON prodstockopening.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode WHERE party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Prodstockopening.Batchno,Prodstockopening.Pno1"
        ' SQL2 to SQL11 are type A: stock that came in strictly before p_Dt1. The sources are
        ' challans, purchases, transfers in, credits, replacements in, surplus, releases and three
        ' kinds of returns. Transfer tables count only when postinginreport is true, and credit,
        ' replacement and return lines only with Status 'F'. The return queries report Amount as
        ' '0', so only quantity and the rate-based value reach the totals.
        SQL2 = "Select '2' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.Batchno = Challandetail.Batchno) As Rate,Challandetail.Batchno As Batchno FROM ((Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Challan.Sdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
        SQL3 = "Select '3' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.Batchno = Purchasedetail.Batchno) As Rate,Purchasedetail.Batchno As Batchno FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
        SQL4 = "Select '4' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.Batchno = Transferindetail.Batchno) As Rate,Transferindetail.Batchno As Batchno FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
        SQL5 = "Select '5' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,Sum(creditdetail.Amount - creditdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Creditdetail.Pno1 And Stock.Batchno = Creditdetail.Batchno) As Rate,Creditdetail.Batchno As Batchno FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Creditdetail.Status = 'F' And Credit.Creditdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
        SQL6 = "Select '6' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,Sum(replaceindetail.Quantity * replaceindetail.rate1 - replaceindetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceindetail.Pno1 And Stock.Batchno = Replaceindetail.Batchno) As Rate,Replaceindetail.Batchno As Batchno FROM ((replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceindetail.Status = 'F' And replacein.Creditdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
        SQL7 = "Select '7' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.Batchno = Surplusdetail.Batchno) As Rate,Surplusdetail.Batchno As Batchno FROM ((Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Surplus.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"
        SQL8 = "Select '8' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,Sum(Releasedetail.Quantity * Releasedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.Batchno = Releasedetail.Batchno) As Rate,Releasedetail.Batchno As Batchno FROM ((Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Release.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
        SQL9 = "SELECT '9' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Salesreturndetail.Pno1 And Stock.Batchno = Salesreturndetail.Batchno) As Rate,Salesreturndetail.Batchno As Batchno FROM ((Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' And Sale.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
        SQL10 = "SELECT '10' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packreturndetail.Pno1 And Stock.Batchno = Packreturndetail.Batchno) As Rate,Packreturndetail.Batchno As Batchno FROM ((Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Packreturndetail.Status = 'F' And Pack.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,PAckreturndetail.Batchno,PAckreturndetail.Pno1"
        SQL11 = "SELECT '11' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Toutreturndetail.Pno1 And Stock.Batchno = Toutreturndetail.Batchno) As Rate,Toutreturndetail.Batchno As Batchno FROM ((Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where toutreturndetail.Status = 'F' And Transferout.Invdate < #" & p_Dt1 & "# And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"
        ' SQL12 to SQL22 are type B: stock that left strictly before p_Dt1. The sources are sales,
        ' transfers out, debits, replacements out, holds, shortages, breakages, packs, samples,
        ' transfer-in returns and purchase returns. The report subtracts them from type A, so
        ' opening stock is inflows minus outflows before the start date. Using < here and
        ' inclusive Between below keeps p_Dt1 itself out of the opening figure and inside the
        ' period.
        SQL12 = "Select '12' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(saledetail.Amount - Saledetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.Batchno = Saledetail.Batchno) As Rate,Saledetail.Batchno As Batchno FROM ((Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sale.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
        SQL13 = "Select '13' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferoutdetail.Pno1 And Stock.Batchno = Transferoutdetail.Batchno) As Rate,Transferoutdetail.Batchno As Batchno FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferout.Invdate < #" & p_Dt1 & "# And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"
        SQL14 = "Select '14' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.Batchno = Debitdetail.Batchno) As Rate,Debitdetail.Batchno As Batchno FROM ((Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Debitdetail.Status = 'F' And Debit.Creditdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
        SQL15 = "Select '15' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,Sum(replaceoutdetail.Quantity * replaceoutdetail.rate - replaceoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceoutdetail.Pno1 And Stock.Batchno = Replaceoutdetail.Batchno) As Rate,Replaceoutdetail.Batchno As Batchno FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceout.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
        SQL16 = "Select '16' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,Sum(holddetail.Quantity * holddetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.Batchno = Holddetail.Batchno) As Rate,Holddetail.Batchno As Batchno FROM ((hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where hold.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
        SQL17 = "Select '17' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.Batchno = Shortagedetail.Batchno) As Rate,Shortagedetail.Batchno As Batchno FROM ((Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Shortage.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
        SQL18 = "Select '18' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,Sum(Breakagedetail.Quantity * Breakagedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.Batchno = Breakagedetail.Batchno) As Rate,Breakagedetail.Batchno As Batchno FROM ((Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Breakage.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
        SQL19 = "Select '19' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,Sum(Packdetail.Quantity * Packdetail.rate - Packdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.Batchno = Packdetail.Batchno) As Rate,Packdetail.Batchno As Batchno FROM ((Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Pack.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
        SQL20 = "Select '20' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Sampledetail.Pno1 And Stock.Batchno = Sampledetail.Batchno) As Rate,Sampledetail.Batchno As Batchno FROM ((Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sample.Invdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ")GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
        SQL21 = "SELECT '21' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Tinreturndetail.Pno1 And Stock.Batchno = Tinreturndetail.Batchno) As Rate,Tinreturndetail.Batchno As Batchno FROM ((Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' And Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"
        SQL22 = "SELECT '22' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purreturndetail.Pno1 And Stock.Batchno = Purreturndetail.Batchno) As Rate,Purreturndetail.Batchno As Batchno FROM ((Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purreturndetail.Status = 'F' And Purchase.Sdate < #" & p_Dt1 & "# AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"
        ' SQL23 and SQL24 are type C: purchases and transfers in dated from p_Dt1 to p_Dt2
        ' inclusive. Their Amount is the line total plus excise, less discount, and it feeds the
        ' purchase column and the purchase percentage base. These two alone trim Company in SQL.
        SQL23 = "Select '23' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.Batchno = Purchasedetail.Batchno) As Rate,Purchasedetail.Batchno As Batchno FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
        SQL24 = "Select '24' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.Batchno = Transferindetail.Batchno) As Rate,Transferindetail.Batchno As Batchno FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
        ' SQL25 to SQL32 are type C1: other inflows in the period, namely challans, credits,
        ' replacements in, surplus, releases and returns. All report Amount as '0', so they add
        ' quantity and rate-based value to closing stock but nothing to purchase amounts.
        SQL25 = "Select '25' As Type2,'C1' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.Batchno = Challandetail.Batchno) As Rate,Challandetail.Batchno As Batchno FROM ((Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
        SQL26 = "Select '26' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Creditdetail.Pno1 And Stock.Batchno = Creditdetail.Batchno) As Rate,Creditdetail.Batchno As Batchno FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
        SQL27 = "Select '27' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceindetail.Pno1 And Stock.Batchno = Replaceindetail.Batchno) As Rate,Replaceindetail.Batchno As Batchno FROM ((replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceindetail.Status = 'F' And replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
        SQL28 = "Select '28' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.Batchno = Surplusdetail.Batchno) As Rate,Surplusdetail.Batchno As Batchno FROM ((Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"
        SQL29 = "Select '29' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.Batchno = Releasedetail.Batchno) As Rate,Releasedetail.Batchno As Batchno FROM ((Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
        SQL30 = "SELECT '30' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Salesreturndetail.Pno1 And Stock.Batchno = Salesreturndetail.Batchno) As Rate,Salesreturndetail.Batchno As Batchno FROM ((Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
        SQL31 = "SELECT '31' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packreturndetail.Pno1 And Stock.Batchno = Packreturndetail.Batchno) As Rate,Packreturndetail.Batchno As Batchno FROM ((Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Packreturndetail.Status = 'F' And Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Packreturndetail.Batchno,Packreturndetail.Pno1"
        SQL32 = "SELECT '32' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Toutreturndetail.Pno1 And Stock.Batchno = Toutreturndetail.Batchno) As Rate,Toutreturndetail.Batchno As Batchno FROM ((Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where toutreturndetail.Status = 'F' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"
        ' SQL33 and SQL34 are type D: sales and transfers out in the period. Their Amount is the
        ' line amount less discount, and it feeds the sales column and the sales percentage base.
        SQL33 = "Select '33' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(saledetail.Amount - Saledetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.Batchno = Saledetail.Batchno) As Rate,Saledetail.Batchno As Batchno FROM ((Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
        SQL34 = "Select '34' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferoutdetail.Pno1 And Stock.Batchno = Transferoutdetail.Batchno) As Rate,Transferoutdetail.Batchno As Batchno FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"
        ' SQL35 to SQL43 are type D1: other outflows in the period, with Amount '0'. Like C1, they
        ' only move closing quantity and value.
        SQL35 = "Select '35' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.Batchno = Debitdetail.Batchno) As Rate,Debitdetail.Batchno As Batchno FROM ((Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
        SQL36 = "Select '36' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceoutdetail.Pno1 And Stock.Batchno = Replaceoutdetail.Batchno) As Rate,Replaceoutdetail.Batchno As Batchno FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
        SQL37 = "Select '37' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.Batchno = Holddetail.Batchno) As Rate,Holddetail.Batchno As Batchno FROM ((hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
        SQL38 = "Select '38' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.Batchno = Shortagedetail.Batchno) As Rate,Shortagedetail.Batchno As Batchno FROM ((Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
        SQL39 = "Select '39' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.Batchno = Breakagedetail.Batchno) As Rate,Breakagedetail.Batchno As Batchno FROM ((Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
        SQL40 = "Select '40' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.Batchno = Packdetail.Batchno) As Rate,Packdetail.Batchno As Batchno FROM ((Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
        SQL41 = "Select '41' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Sampledetail.Pno1 And Stock.Batchno = Sampledetail.Batchno) As Rate,Sampledetail.Batchno As Batchno FROM ((Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ") GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
        SQL42 = "SELECT '42' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Tinreturndetail.Pno1 And Stock.Batchno = Tinreturndetail.Batchno) As Rate,Tinreturndetail.Batchno As Batchno FROM ((Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' And Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"
        SQL43 = "SELECT '43' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purreturndetail.Pno1 And Stock.Batchno = Purreturndetail.Batchno) As Rate,Purreturndetail.Batchno As Batchno FROM ((Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purreturndetail.Status = 'F' And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"
        ' SQL44 to SQL47 spread each positive adjustvalue amount across the lines of the invoice
        ' it settles, in proportion to each line's share of the invoice Gross. Example: an
        ' adjustment of 500 against a Gross of 2000 gives a line worth 800 a share of 500/2000*800
        ' = 200. The Gross > 0 condition keeps the division defined. E rows come from Moneydetail
        ' credits against sales or transfers out, and F rows from Voucherdetail debits against
        ' purchases or transfers in. Qty and Rate are '0' and Batchno is empty, so these rows add
        ' nothing to stock.
        SQL44 = "SELECT '44' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno) INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Type15 & "' And Adjustvalue.type = (" & Val(Bbm1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Sale.Gross > (0) AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1"
        SQL45 = "SELECT '45' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Type17 & "' And Adjustvalue.Type = (" & Val(Bbm2) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferout.Gross > (0) And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1"
        SQL46 = "SELECT '46' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Rv21 & "' And Adjustvalue.type = (" & Val(Bbm4) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0) AND party.pname IN(" & P_TCOMP & ")Group By Party.Pname,product.pno1"
        SQL47 = "SELECT '47' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Bbm10 & "' And Adjustvalue.type = (" & Val(Bbm9) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") Group By Party.Pname,product.pno1"

        ' Chooses which sources join the stock union. The order of the parts does not matter,
        ' because the whole result is sorted when it is opened. Mode 3 uses all 47 queries; mode 2
        ' leaves out the ten sale and purchase sources, and mode 1 leaves out the ten transfer
        ' sources.
        If P_RTYPE = 3 Then
            SQL = SQL1 & " UNION " & SQL3 & " UNION " & SQL2 & " UNION " & SQL19 & " UNION " & SQL20 & " UNION " & SQL21 & " UNION " & SQL22 & " UNION " & SQL4 & " UNION " & SQL5 & " UNION " & SQL6 & " UNION " & SQL7 & " UNION " & SQL8 & " UNION " & SQL9 & " UNION " & SQL10 & " UNION " & SQL11 & " UNION " & SQL12 & " UNION " & SQL13 & " UNION " & SQL14 & " UNION " & SQL15 & " UNION " & SQL16 & " UNION " & SQL17 & " UNION " & SQL18 & " UNION " & SQL23 & " UNION " & SQL24 & " UNION " & SQL33 & " UNION " & SQL34 & " UNION " & SQL44 & " UNION " & SQL45 & " UNION " & SQL46 & " UNION " & SQL47 & " UNION " & SQL25 & " UNION " & SQL26 & " UNION " & SQL27 & " UNION " & SQL28 & " UNION " & SQL29 & " UNION " & SQL30 & " UNION " & SQL31 & " UNION " & SQL32 & " UNION " & SQL35 & " UNION " & SQL36 & " UNION " & SQL37 & " UNION " & SQL38 & " UNION " & SQL39 & " UNION " & SQL40 & " UNION " & SQL41 & " UNION " & SQL42 & " UNION " & SQL43
        ElseIf P_RTYPE = 2 Then
            SQL = SQL1 & " UNION " & SQL2 & " UNION " & SQL19 & " UNION " & SQL20 & " UNION " & SQL21 & " UNION " & SQL4 & " UNION " & SQL5 & " UNION " & SQL6 & " UNION " & SQL7 & " UNION " & SQL8 & " UNION " & SQL10 & " UNION " & SQL11 & " UNION " & SQL13 & " UNION " & SQL14 & " UNION " & SQL15 & " UNION " & SQL16 & " UNION " & SQL17 & " UNION " & SQL18 & " UNION " & SQL24 & " UNION " & SQL34 & " UNION " & SQL45 & " UNION " & SQL47 & " UNION " & SQL25 & " UNION " & SQL26 & " UNION " & SQL27 & " UNION " & SQL28 & " UNION " & SQL29 & " UNION " & SQL31 & " UNION " & SQL32 & " UNION " & SQL35 & " UNION " & SQL36 & " UNION " & SQL37 & " UNION " & SQL38 & " UNION " & SQL39 & " UNION " & SQL40 & " UNION " & SQL41 & " UNION " & SQL42
        ElseIf P_RTYPE = 1 Then
            SQL = SQL1 & " UNION " & SQL2 & " UNION " & SQL19 & " UNION " & SQL20 & " UNION " & SQL22 & " UNION " & SQL3 & " UNION " & SQL5 & " UNION " & SQL6 & " UNION " & SQL7 & " UNION " & SQL8 & " UNION " & SQL9 & " UNION " & SQL10 & " UNION " & SQL12 & " UNION " & SQL14 & " UNION " & SQL15 & " UNION " & SQL16 & " UNION " & SQL17 & " UNION " & SQL18 & " UNION " & SQL23 & " UNION " & SQL33 & " UNION " & SQL44 & " UNION " & SQL46 & " UNION " & SQL25 & " UNION " & SQL26 & " UNION " & SQL27 & " UNION " & SQL28 & " UNION " & SQL29 & " UNION " & SQL30 & " UNION " & SQL31 & " UNION " & SQL35 & " UNION " & SQL36 & " UNION " & SQL37 & " UNION " & SQL38 & " UNION " & SQL39 & " UNION " & SQL40 & " UNION " & SQL41 & " UNION " & SQL43
        End If

        ' The money union has only five columns (Type2, Type, Prdno, Company, Amount). WStr1
        ' yields one type P row per selected company with Amount '0'. Every company therefore
        ' reaches the outer loop even when it has no money rows, so its stock figures can still be
        ' written to a grid row.
        WStr1 = "Select '1' As Type2,'P' As Type,First(Product.Pno1) As Prdno,Party.Pname As Company,'0' As Amount From Product INNER JOIN Party On Product.Company = Party.Pcode WHERE party.pname IN(" & P_TCOMP & ") Group By Party.Pname"
        ' WStr2 to WStr5 repeat the E and F apportioning of SQL44 to SQL47, grouped by product and
        ' company without batch. They supply the COLLECTIONS and PAYMENTS columns.
        WStr2 = "SELECT '2' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno) INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Type15 & "' And Adjustvalue.type = (" & Val(Bbm1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Sale.Gross > (0) AND party.pname IN(" & P_TCOMP & ")group by Product.Pno1,party.pname"
        WStr3 = "SELECT '3' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Type17 & "' And Adjustvalue.Type = (" & Val(Bbm2) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferout.Gross > (0) And Transferout.postinginreport = true AND party.pname IN(" & P_TCOMP & ")GROUP BY product.pno1, party.pname"
        WStr4 = "SELECT '4' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Rv21 & "' And Adjustvalue.type = (" & Val(Bbm4) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0)AND party.pname IN(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"
        WStr5 = "SELECT '5' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Bbm10 & "' And Adjustvalue.type = (" & Val(Bbm9) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"
        ' WStr6 and WStr7 are type G: purchases and transfers in from the earliest data up to
        ' p_Dt2 inclusive, with tax added. They are summed into the PUR GROSS column.
        WStr6 = "Select '6' As Type2,'G' As Type ,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax) As Amount FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate <= #" & p_Dt2 & "# AND party.pname IN(" & P_TCOMP & ")GROUP BY party.pname,Product.Pno1"
        WStr7 = "Select '7' As Type2,'G' As Type,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax) As Amount FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate <= #" & p_Dt2 & "# And Transferin.postinginreport = true and party.pname IN(" & P_TCOMP & ") GROUP BY party.pname,Product.Pno1"
        ' WStr8 and WStr9 are type H: apportioned adjustments against purchases and transfers in
        ' up to p_Dt2, taken from voucher lines whose Cramount is zero. PUR GROSS minus these
        ' gives OUTSTANDINGS. Here Adjustvalue.type is compared through val() with a quoted string
        ' rather than with a bare number.
        WStr8 = "SELECT '8' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Rv21 & "' And val(Adjustvalue.type) = '" & Bbm4 & "' And Val(Voucherdetail.Cramount) = '0' And Voucherdetail.Mdate <= #" & p_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0)AND party.pname IN(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"
        WStr9 = "SELECT '9' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & Bbm10 & "' And val(Adjustvalue.type) = '" & Bbm9 & "' And Val(Voucherdetail.Cramount) = '0' And  Voucherdetail.Mdate <= #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pname IN(" & P_TCOMP & ")GROUP BY product.pno1, party.pname"

        ' Mode 3 takes all nine money queries. Mode 2 keeps the placeholder and the transfer-side
        ' queries, and mode 1 keeps the placeholder and the sale and purchase side, matching the
        ' choice made for the stock union.
        If P_RTYPE = 3 Then
            strsql = WStr1 & " UNION " & WStr2 & " UNION " & WStr3 & " UNION " & WStr4 & " UNION " & WStr5 & " UNION " & WStr6 & " UNION " & WStr7 & " UNION " & WStr8 & " UNION " & WStr9 & " "
        ElseIf P_RTYPE = 2 Then
            strsql = WStr1 & " UNION " & WStr3 & "  UNION " & WStr5 & " UNION " & WStr7 & " UNION " & WStr9
        ElseIf P_RTYPE = 1 Then
            strsql = WStr1 & " UNION " & WStr2 & "  UNION " & WStr4 & " UNION " & WStr6 & " UNION " & WStr8
        End If

        ' Cutting the grid back to the header row clears any earlier run. The Rows = 1 test in the
        ' outer loop relies on this to write the summary block exactly once.
        myform1.MSHFlexGrid1.Rows = 1
        ' There are seventeen columns. The company name comes first, then quantity, amount and
        ' percentage for opening stock, purchases, sales and closing stock, then collections,
        ' payments, outstandings and purchase gross. Widths are in twips; alignment 1 left-aligns
        ' the name column and 7 right-aligns every figure column, in both data and fixed cells.
        myform1.MSHFlexGrid1.set_Cols(17)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY")
        myform1.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK QTY")
        myform1.MSHFlexGrid1.set_ColWidth(1, 1600)
        myform1.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 2, "OP STOCK AMT")
        myform1.MSHFlexGrid1.set_ColWidth(2, 1600)
        myform1.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 3, "OP STOCK %")
        myform1.MSHFlexGrid1.set_ColWidth(3, 1400)
        myform1.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 4, "PUR QTY")
        myform1.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform1.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 5, "PUR AMT")
        myform1.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform1.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 6, "PUR %")
        myform1.MSHFlexGrid1.set_ColWidth(6, 1000)
        myform1.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 7, "SALE QTY")
        myform1.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform1.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 8, "SALE AMT")
        myform1.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform1.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 9, "SALES %")
        myform1.MSHFlexGrid1.set_ColWidth(9, 1000)
        myform1.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 10, "CL STOCK QTY")
        myform1.MSHFlexGrid1.set_ColWidth(10, 1600)
        myform1.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 11, "CL STOCK AMT")
        myform1.MSHFlexGrid1.set_ColWidth(11, 1600)
        myform1.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 12, "CL STOCK %")
        myform1.MSHFlexGrid1.set_ColWidth(12, 1250)
        myform1.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 13, "COLLECTIONS")
        myform1.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform1.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 14, "PAYMENTS")
        myform1.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform1.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(14, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 15, "OUTSTANDINGS")
        myform1.MSHFlexGrid1.set_ColWidth(15, 1700)
        myform1.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(15, 7)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 16, "PUR GROSS")
        myform1.MSHFlexGrid1.set_ColWidth(16, 1700)
        myform1.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(16, 7)

        ' The first pass runs over the whole unfiltered stock union to build the grand totals. The
        ' summary rows and the percentage columns need these totals before any company row is
        ' drawn.
        Rec1 = 0
        s = Nothing
        s = New ADODB.Recordset
        ' The sort applies to the combined union. A static cursor gives a usable RecordCount and
        ' lets the same recordset be rewound and filtered in the second pass.
        s.Open(SQL & " Order By Company,Type,Prdno", k, ADODB.CursorTypeEnum.adOpenStatic)
        Rec1 = s.RecordCount
        If Rec1 > 0 Then
            Do While Not s.EOF
                ' Nulls come from Sum over null columns or from a Rate subquery that finds no
                ' Stock row, and each is read as 0. A product with no matching stock rate
                ' therefore adds quantity but no value.
                If Not IsDBNull(s.Fields("Qty").Value) Then
                    BQty = CDbl(s.Fields("Qty").Value)
                Else
                    BQty = 0
                End If
                If Not IsDBNull(s.Fields("Amount").Value) Then
                    BAmt = CDbl(s.Fields("Amount").Value)
                Else
                    BAmt = 0
                End If
                If Not IsDBNull(s.Fields("Rate").Value) Then
                    BRate = CDbl(s.Fields("Rate").Value)
                Else
                    BRate = 0
                End If
                ' Value is quantity times the stock purchase rate, rounded to two decimals through
                ' Format and back. For example, 12 units at 3.456 give 41.472, stored as 41.47.
                ' The source's own Amount is accumulated separately.
                RateAmt = Val(BQty) * Val(BRate)
                RateAmt = CDbl(Format(Val(RateAmt), "########0.00"))
                ' Type A adds to the opening totals and type B subtracts from them. C, C1, D and
                ' D1 each keep quantity, amount and rate-based value, and E and F add their amount
                ' to collections and payments. Any other type is ignored.
                If s.Fields("Type").Value = "A" Then
                    TOPQTY = Val(TOPQTY) + Val(BQty)
                    TOPV = Val(TOPV) + Val(RateAmt)
                ElseIf s.Fields("Type").Value = "B" Then
                    TOPQTY = Val(TOPQTY) - Val(BQty)
                    TOPV = Val(TOPV) - Val(RateAmt)
                ElseIf s.Fields("Type").Value = "C" Then
                    TPQTY = Val(TPQTY) + Val(BQty)
                    TPAMT = Val(TPAMT) + Val(BAmt)
                    TPCL = Val(TPCL) + Val(RateAmt)
                ElseIf s.Fields("Type").Value = "C1" Then
                    TC1QTY = Val(TC1QTY) + Val(BQty)
                    TC1AMT = Val(TC1AMT) + Val(BAmt)
                    TC1VAL = Val(TC1VAL) + Val(RateAmt)
                ElseIf s.Fields("Type").Value = "D" Then
                    TSQTY = Val(TSQTY) + Val(BQty)
                    TSAMT = Val(TSAMT) + Val(BAmt)
                    TSVAL = Val(TSVAL) + Val(RateAmt)
                ElseIf s.Fields("Type").Value = "D1" Then
                    TD1QTY = Val(TD1QTY) + Val(BQty)
                    TD1AMT = Val(TD1AMT) + Val(BAmt)
                    TD1VAL = Val(TD1VAL) + Val(RateAmt)
                ElseIf s.Fields("Type").Value = "E" Then
                    TCOLL = Val(TCOLL) + Val(BAmt)
                ElseIf s.Fields("Type").Value = "F" Then
                    TPAY = Val(TPAY) + Val(BAmt)
                End If
                ' The grand closing value is recomputed on every row, and only the value after the
                ' last row is used. Example: opening 10000, purchases 4000, other inflows 500,
                ' sales 6000 and other outflows 300 give 10000 + 4000 + 500 - 6000 - 300 = 8200.
                TCL = Val(TOPV) + Val(TPCL) + Val(TC1VAL) - Val(TSVAL) - Val(TD1VAL)
                s.MoveNext()
            Loop
        End If
        ' Rewinds the stock recordset; the filtered pass below also calls MoveFirst after each
        ' filter.
        s.MoveFirst()

        ' The second pass walks the money union ordered by company and then type. All rows of one
        ' company arrive together, so a change of name marks the start of the next company.
        Rec2 = 0
        o = Nothing
        o = New ADODB.Recordset
        o.Open(strsql & " Order By Company,Type", k, ADODB.CursorTypeEnum.adOpenStatic)
        Rec2 = o.RecordCount
        If Rec2 > 0 Then
            Do While Not o.EOF
                ' AbsolutePosition is 1 on the first row, which opens the progress window. On
                ' every later row pmsProcessStatus is polled. A True result closes both recordsets
                ' and the connection and leaves without finishing the grid, showing the form or
                ' writing the user log.
                Position = o.AbsolutePosition
                M = Position
                SKTitle = "ALL SOPC COMPARATIVE ANALYSIS FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(M) = 1 Then
                    gProcessNo = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", SKTitle)
                ElseIf SK_ModGlobal.pmsProcessStatus(gProcessNo, "") Then
                    o.Close()
                    s.Close()
                    k.Close()
                    Exit Sub
                End If
                Note = "Gathering Information....."

                ' Runs once, on the first money row, while only the header exists. It appends six
                ' summary rows with labels in column 0 and the first-pass grand totals in column
                ' 1, before any company row is added.
                If myform1.MSHFlexGrid1.Rows = 1 Then
                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "OP STOCK AMT")
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TOPV), "########0.00"))

                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "TOTAL PURCHASE")
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TPAMT), "########0.00"))

                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "TOTAL SALES")
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TSAMT), "########0.00"))

                    ' The percentage adjustment is applied to the grand closing value here, just
                    ' before it is printed and later used as the base for CL STOCK %. Example: a
                    ' TCL of 8200 with P_IVal 5 gives an adjustment of 410, so 8610 when P_Itype
                    ' is 1 and 7790 otherwise. Company closing values get the same adjustment
                    ' below.
                    If P_IVal > 0 Then
                        tAdjustvalue = Val(TCL) * Val(P_IVal) / 100
                        If P_Itype = 1 Then
                            TCL = Val(TCL) + Val(tAdjustvalue)
                        Else
                            TCL = Val(TCL) - Val(tAdjustvalue)
                        End If
                    End If

                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "CL STOCK AMT")
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TCL), "########0.00"))

                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "TOTAL COLLECTION")
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TCOLL), "########0.00"))

                    GRow = CInt(myform1.MSHFlexGrid1.Rows)
                    myform1.MSHFlexGrid1.Rows = GRow + 1
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 0
                    ' CellBackColor colours only the current cell, so Row and Col are set before
                    ' each assignment to shade both the label and the value of the payment row.
                    myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, "TOTAL PAYMENT")
                    myform1.MSHFlexGrid1.row = GRow
                    myform1.MSHFlexGrid1.col = 1
                    myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(TPAY), "########0.00"))
                End If

                ' A null company keeps the previous NewPname, so that row is counted with the
                ' company before it. Amount is rounded to two decimals before it is summed.
                If Not IsDBNull(o.Fields("Company").Value) Then
                    NewPname = CStr(o.Fields("Company").Value)
                End If
                If Not IsDBNull(o.Fields("Amount").Value) Then
                    OAmt = CDbl(Format(Val(o.Fields("Amount").Value), "########0.00"))
                Else
                    OAmt = 0
                End If

                ' A change of company name appends a grid row only when the previous company's row
                ' was filled (NewRow 0). If that row was never filled, NewRow stays 1 and the new
                ' company overwrites the same row. Before the first company OldPname is still
                ' Nothing, which VB compares equal to "", so one extra blank row separates the
                ' summary block from the company rows.
                If NewPname <> OldPname Then
                    If NewRow = 0 Then
                        If OldPname = "" Then
                            GRow = CInt(myform1.MSHFlexGrid1.Rows)
                            myform1.MSHFlexGrid1.Rows = GRow + 1
                        End If
                        GRow = CInt(myform1.MSHFlexGrid1.Rows)
                        myform1.MSHFlexGrid1.Rows = GRow + 1
                        NewRow = 1
                    End If
                    myform1.MSHFlexGrid1.set_TextMatrix(GRow, 0, o.Fields("Company").Value)
                    ' With FillStyle 1 (repeat), setting Text writes "0.00" into every cell of the
                    ' selected range, from column 1 to the last column of this row. Any column not
                    ' rewritten later still shows zero.
                    GridFill = 1
                    myform1.MSHFlexGrid1.FillStyle = GridFill
                    myform1.MSHFlexGrid1.Row = GRow
                    myform1.MSHFlexGrid1.Col = 1
                    myform1.MSHFlexGrid1.RowSel = GRow
                    myform1.MSHFlexGrid1.ColSel = myform1.MSHFlexGrid1.get_Cols - 1
                    myform1.MSHFlexGrid1.Text = "0.00"

                    ' Every per-company accumulator is reset here, once per company. The stock
                    ' figures below and the money amounts summed afterwards therefore start from
                    ' zero.
                    Rec1 = 0
                    CLVAL = 0
                    CLQTY = 0
                    PADJ = 0
                    TPSL = 0
                    PGROSS = 0
                    PAY = 0
                    TRetQty = 0
                    COLL = 0
                    TRetAmt = 0
                    SVAL = 0
                    SAMT = 0
                    SQTY = 0
                    D1QTY = 0
                    D1VAL = 0
                    C1QTY = 0
                    C1VAL = 0
                    OPQTY = 0
                    OPVAL = 0
                    PQTY = 0
                    PAMT = 0
                    PVAL = 0
                    COLL = 0
                    TRetAmt = 0
                    HasStock = 0

                    ' Filters the first-pass recordset to this company. The name is trimmed and
                    ' its single quotes are doubled, so a name containing an apostrophe still
                    ' forms a valid filter literal.
                    s.Filter = "Company = '" & Replace(LTrim(RTrim(NewPname)), "'", "''") & "'"
                    Rec1 = s.RecordCount
                    If Rec1 > 0 Then
                        s.MoveFirst()
                        ' HasStock is only tested for being above zero. It marks that the company
                        ' has at least one stock row, even if all its figures net to zero.
                        HasStock = 5
                        Do While Not s.EOF
                            If Not IsDBNull(s.Fields("Qty").Value) Then
                                ' Quantity is rounded to four decimals and amount to two before
                                ' summing; for example, 3.14159 becomes 3.1416. Unlike the first
                                ' pass, C1 and D1 amounts are not kept per company, and the grid
                                ' has no column for them.
                                BQty = CDbl(Format(Val(s.Fields("Qty").Value), "########0.0###"))
                            Else
                                BQty = 0
                            End If
                            If Not IsDBNull(s.Fields("Amount").Value) Then
                                BAmt = CDbl(Format(Val(s.Fields("Amount").Value), "########0.00"))
                            Else
                                BAmt = 0
                            End If
                            If Not IsDBNull(s.Fields("Rate").Value) Then
                                BRate = CDbl(s.Fields("Rate").Value)
                            Else
                                BRate = 0
                            End If
                            RateAmt = Val(BQty) * Val(BRate)
                            RateAmt = CDbl(Format(Val(RateAmt), "########0.00"))
                            If s.Fields("Type").Value = "A" Then
                                OPQTY = Val(OPQTY) + Val(BQty)
                                OPVAL = Val(OPVAL) + Val(RateAmt)
                            ElseIf s.Fields("Type").Value = "B" Then
                                OPQTY = Val(OPQTY) - Val(BQty)
                                OPVAL = Val(OPVAL) - Val(RateAmt)
                            ElseIf s.Fields("Type").Value = "C" Then
                                PQTY = Val(PQTY) + Val(BQty)
                                PAMT = Val(PAMT) + Val(BAmt)
                                PVAL = Val(PVAL) + Val(RateAmt)
                            ElseIf s.Fields("Type").Value = "C1" Then
                                C1QTY = Val(C1QTY) + Val(BQty)
                                C1VAL = Val(C1VAL) + Val(RateAmt)
                            ElseIf s.Fields("Type").Value = "D" Then
                                SQTY = Val(SQTY) + Val(BQty)
                                SAMT = Val(SAMT) + Val(BAmt)
                                SVAL = Val(SVAL) + Val(RateAmt)
                            ElseIf s.Fields("Type").Value = "D1" Then
                                D1QTY = Val(D1QTY) + Val(BQty)
                                D1VAL = Val(D1VAL) + Val(RateAmt)
                            End If
                            s.MoveNext()
                        Loop
                        ' Company closing stock follows the same identity as the grand total.
                        ' Example: opening 100, other inflows 10, purchases 50, sales 120 and
                        ' other outflows 5 give 100 + 10 + 50 - 120 - 5 = 35 units.
                        CLQTY = Val(OPQTY) + Val(C1QTY) + Val(PQTY) - Val(SQTY) - Val(D1QTY)
                        CLVAL = Val(OPVAL) + Val(C1VAL) + Val(PVAL) - Val(SVAL) - Val(D1VAL)
                        ' The same percentage is applied to closing quantity and value. Example:
                        ' 35 units worth 700 with P_IVal 10 become 38.5 and 770 when P_Itype is 1,
                        ' or 31.5 and 630 otherwise. TCL received the same percentage, so a
                        ' company's CL STOCK % is not changed by it.
                        If P_IVal > 0 Then
                            CLQTYADJ = Val(CLQTY) * Val(P_IVal) / 100
                            CLVALADJ = Val(CLVAL) * Val(P_IVal) / 100
                            If P_Itype = 1 Then
                                CLQTY = Val(CLQTY) + Val(CLQTYADJ)
                                CLVAL = Val(CLVAL) + Val(CLVALADJ)
                            Else
                                CLQTY = Val(CLQTY) - Val(CLQTYADJ)
                                CLVAL = Val(CLVAL) - Val(CLVALADJ)
                            End If
                        End If
                    End If
                End If

                ' OldPname is updated on every row, so the name check above fires only on the
                ' first row of each company.
                If Not IsDBNull(o.Fields("Company").Value) Then
                    OldPname = CStr(o.Fields("Company").Value)
                End If
                ' This row's amount goes to collections, payments, purchase gross or purchase
                ' adjustments according to its type. Type P placeholders carry 0 and add nothing.
                If o.Fields("Type").Value = "E" Then
                    COLL = Val(COLL) + Val(OAmt)
                ElseIf o.Fields("Type").Value = "F" Then
                    PAY = Val(PAY) + Val(OAmt)
                ElseIf o.Fields("Type").Value = "G" Then
                    PGROSS = Val(PGROSS) + Val(OAmt)
                ElseIf o.Fields("Type").Value = "H" Then
                    PADJ = Val(PADJ) + Val(OAmt)
                End If

                ' The company's figures are written again on every money row of that company, so
                ' the last write holds the complete sums. Figures are written only if the company
                ' has stock rows or a positive money amount. When P_RT is nonzero, its adjusted
                ' closing quantity must also be above zero.
                If HasStock > 0 Or OAmt > 0 Then
                    If P_RT = 0 Or Val(CLQTY) > 0 Then
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 1, Format(Val(OPQTY), "########0.0###"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 2, Format(Val(OPVAL), "########0.00"))
                        OPPER = 0
                        ' Each share is taken only when both the company figure and the grand
                        ' total are positive. A zero total is never divided by, and negative
                        ' values show 0.00. Example: an opening value of 2500 against a TOPV of
                        ' 10000 gives 25.00.
                        If OPVAL > 0 Then
                            If TOPV > 0 Then
                                OPPER = Val(OPVAL) / Val(TOPV) * 100
                            End If
                        End If
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 3, Format(Val(OPPER), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 4, Format(Val(PQTY), "########0.0###"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 5, Format(Val(PAMT), "########0.00"))
                        PURPER = 0
                        ' The purchase and sales shares divide the already formatted cell text
                        ' rather than the variable, so they use the two-decimal amount shown in
                        ' the grid.
                        If Val(myform1.MSHFlexGrid1.get_TextMatrix(GRow, 5)) > 0 Then
                            If TPAMT > 0 Then
                                PURPER = Val(myform1.MSHFlexGrid1.get_TextMatrix(GRow, 5)) / Val(TPAMT) * 100
                            End If
                        End If
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 6, Format(Val(PURPER), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 7, Format(Val(SQTY), "########0.0###"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 8, Format(Val(SAMT), "########0.00"))
                        SALPER = 0
                        If Val(myform1.MSHFlexGrid1.get_TextMatrix(GRow, 8)) > 0 Then
                            If TSAMT > 0 Then
                                SALPER = Val(myform1.MSHFlexGrid1.get_TextMatrix(GRow, 8)) / Val(TSAMT) * 100
                            End If
                        End If
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 9, Format(Val(SALPER), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 10, Format(Val(CLQTY), "########0.0###"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 11, Format(Val(CLVAL), "########0.00"))
                        CLPER = 0
                        ' CLPER divides by TCL as adjusted in the summary block.
                        If CLVAL > 0 Then
                            If TCL > 0 Then
                                CLPER = Val(CLVAL) / Val(TCL) * 100
                            End If
                        End If
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 12, Format(Val(CLPER), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 13, Format(Val(COLL), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 14, Format(Val(PAY), "########0.00"))
                        ' Outstandings are purchase gross up to p_Dt2 less the adjustments against
                        ' it. Example: a gross of 12000 with adjustments of 9000 gives 3000.
                        OUTST = Val(PGROSS) - Val(PADJ)
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 15, Format(Val(OUTST), "########0.00"))
                        myform1.MSHFlexGrid1.set_TextMatrix(GRow, 16, Format(Val(PGROSS), "########0.00"))
                        ' Marks this company's row as filled, so the next company name opens a new
                        ' row.
                        NewRow = 0
                    End If
                End If
                o.MoveNext()
            Loop
        End If

        ' State 1 means open: only an open recordset is closed, and then the reference is dropped.
        If Not IsNothing(o) Then
            If o.State = 1 Then
                o.Close()
            End If
            o = Nothing
        End If
        If Not IsNothing(s) Then
            If s.State = 1 Then
                s.Close()
            End If
            s = Nothing
        End If

        ' If the last started row was left unfilled, one extra row is added. Then one more blank
        ' row is appended after the company rows.
        If NewRow = 1 Then
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        End If
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        ' The header row stays fixed while scrolling, and the current cell moves to the first
        ' summary row.
        myform1.MSHFlexGrid1.FixedRows = 1
        myform1.MSHFlexGrid1.Row = 1
        myform1.MSHFlexGrid1.Col = 0
        ' The form is shown only after the grid is complete. myform1 is released here, but myform
        ' still refers to the form for the log entry.
        myform1.Show()
        myform1 = Nothing
        ' Closes the progress window opened on the first money row. It then logs the form caption
        ' and up to 200 characters of the label under the operator name.
        SK_ModGlobal.pmsCloseProcess(gProcessNo)
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, Loginoperator)
        ' The connection is closed last, after both recordsets. GC.Collect then requests a full
        ' garbage collection once the references are released.
        k.Close()
        o = Nothing
        s = Nothing
        GC.Collect()
    End Sub
End Class
