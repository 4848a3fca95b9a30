' Builds a comparative stock grid on a caller-supplied form, with one row per product name showing
' an opening quantity and amount, one quantity column per selected transaction type, and a closing
' quantity and amount. It assembles Access-style SQL text with # date literals, unions an
' opening-stock query with one grouped query per selected type, and walks the ordered result once,
' starting a new grid row whenever the product name changes. Each type query tags its rows with a
' Type1 code that is also stored as the ColData of that type's grid column, which is how a record
' finds its column. Opening and closing quantities come from ReturnOpeningStock and are valued at
' a rate read from the latest Stock entry before the end date. After filling, a grand-total row is
' added, the type columns are reordered and the run is logged.
Partial Public Class EvneVex


    ''' <summary>
    ''' Every access to myform is late bound through Object, so it must expose Label3, Text and
    ''' MSHFlexGrid1. p_Dt1 and p_Dt2 are pasted verbatim between # delimiters in the SQL, so they
    ''' must already be date text the database parses. cdt1 and cdt2 drive only captions and
    ''' ReturnOpeningStock, and nothing here checks that the two pairs describe the same period.
    ''' t_type must be indexable from 0 to 20, and a non-empty entry selects that transaction type.
    ''' P_SRS1 is a column expression read from Stock as the valuation rate.
    ''' </summary>
    Public Sub SK_ProductStockReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, _
                                     ByVal cdt2 As Date, ByVal t_type As Object, ByVal P_Hd As String, ByVal P_SRS1 As Object, _
                                     ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As String)
        Dim i, j, k As Object
        ' cond starts as Nothing, which VB string comparison treats as equal to an empty string,
        ' so the first selected type opens the filter without a leading Or.
        Dim Soldat As String, sol As String, table As String, opstk As String, cond As String, oty As String
        Dim sale As String, smpl As String, ppa As String, pur As String, chl As String, cre As String, trpI As String
        Dim otr As String, reI As String, reO As String, shr As String, sur As String, brk As String, hld As String
        Dim rls As String, dbt As String, saleRet As String, pakRet As String, toutRet As String, purRet As String, tinRet As String
        Dim osale As String, osmpl As String, oppa As String, opur As String, ochl As String, ocre As String, otrpI As String
        Dim ootr As String, oreI As String, oreO As String, oshr As String, osur As String, obrk As String, ohld As String
        Dim orls As String, odbt As String, osaleRet As String, opakRet As String, otrpIRet As String, opurRet As String, otinRet As String
        Dim t1 As String, t2 As String, t3 As String, t4 As String, t5 As String, t6 As String, t7 As String
        Dim t8 As String, t9 As String, t10 As String, t11 As String, t12 As String, t13 As String, t14 As String
        Dim t15 As String, t16 As String, t17 As String, t18 As String, t19 As String, t20 As String, t21 As String
        ' fromsdate and tosdate are passed to ReturnOpeningStock without being set in this method.
        Dim fromsdate As String, tosdate As String, prd As String, Pdt As String
        Dim ProgressBarCaption1 As String, ProgressBarCaption2 As String
        ' Opsq1 and Opst1 hold the current product's closing quantity and amount. They are
        ' overwritten on every record and are only written into the grid when the product name
        ' changes or the loop ends.
        Dim Opst As Double, Opsq As Double, Clst As Double, Clsq As Double, Opst1 As Double, Opsq1 As Double
        Dim Rates As Double, val4 As Double, ValuethWant As Double, CompareWithVal As Double
        Dim total As Double, totqty As Double, tot2 As Double, tot3 As Double, AddQty As Double
        Dim AddAmnt As Double, AddAmnt1 As Double, AddAmnt2 As Double, AddAmnt3 As Double
        Dim PrintStatus As Long
        ' currow is the grid row of the product being filled. rw counts the product rows created
        ' and decides whether a grand-total row is added.
        Dim totp As Integer, col As Integer, PrintRecCount As Integer, currow As Integer
        Dim ProgressBarHandle As Integer, rp As Integer, rw As Integer, FirstColumn As Integer

        ' From here on any failing statement is skipped and execution continues, so a bad
        ' connection string or a missing form member does not stop the sub. The only explicit
        ' check is the Err test around the main recordset open.
        On Error Resume Next
        Dim db1 As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        ' If this open fails, the error is swallowed. The later rs.Open then fails on the closed
        ' connection, and its own Err check reports that failure.
        con.Open(constring)
        Dim rs As New ADODB.Recordset
        If i = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds Label3's font with its own face and size but bold, because a .NET Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Comparative Analysis, Stock Report (Transacted Product) ||"
        ' This heading text is also the description written to the user log at the end, cut to its
        ' first 200 characters.
        myform.Label3.text = P_Hd & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' Correlated inner query: for the Stock row being examined by sol, it finds the latest
            ' Entdate of the same Pno1 strictly before p_Dt2, so entries dated on the end date
            ' itself are ignored.
            Soldat = "Select Max(Sta.Entdate) From Stock As Sta Where Sta.Pno1 = Stock.Pno1 And Sta.Entdate < #" & p_Dt2 & "#"
            ' Returns the P_SRS1 expression from the current product's Stock entry on that latest
            ' date. Every union branch embeds it as the Rate column, and the row loop multiplies
            ' it by the opening and closing quantities. When a product has no such Stock entry,
            ' Rate comes back Null, the loop treats it as 0, and that product's amounts show zero.
            sol = "Select " & P_SRS1 & " From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Entdate = (" & Soldat & ")"


            sale = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sale.Invdate As Sdate, Sum(saledetail.quantity + saledetail.freequantity) As Qty, Sum(saledetail.Amount - Saledetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN saledetail ON product.pno1 = saledetail.pno1) INNER JOIN sale ON saledetail.invno = sale.invno " & _
            "Where   Sale.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"

            smpl = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(Packdetail.quantity + Packdetail.freequantity) As Qty, Sum(Packdetail.quantity * Packdetail.rate - Packdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Packdetail ON product.pno1 = Packdetail.pno1) INNER JOIN Pack ON Packdetail.invno = Pack.invno " & _
            "Where Pack.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"

            ppa = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sample.Invdate As Sdate, Sum(Sampledetail.quantity + Sampledetail.freequantity) As Qty, Sum(Sampledetail.quantity * Sampledetail.rate - Sampledetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Sampledetail ON product.pno1 = Sampledetail.pno1) INNER JOIN Sample ON Sampledetail.invno = Sample.invno " & _
            "Where Sample.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sample.Invdate"

            pur = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree) As Qty, Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno " & _
            "Where Purchase.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"

            chl = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Challan.Sdate As Sdate, Sum(Challandetail.Qtybilled + Challandetail.qtyfree) As Qty, Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno " & _
            "Where Challan.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Challan.Sdate"

            cre = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Credit.Creditdate As Sdate, Sum(creditdetail.quantity + creditdetail.quantityfree) As Qty, Sum(creditdetail.Amount - creditdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno " & _
            "Where Creditdetail.Status = 'F' And Credit.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Credit.Creditdate"

            trpI = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree) As Qty, Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno " & _
            "Where Transferin.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"

            otr = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(Transferoutdetail.quantity + Transferoutdetail.freequantity) As Qty, Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferoutdetail ON product.pno1 = Transferoutdetail.pno1) INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno " & _
            "Where Transferout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"

            reI = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replacein.Creditdate As Sdate, Sum(Replaceindetail.quantity + Replaceindetail.quantityfree) As Qty, Sum(Replaceindetail.quantity * Replaceindetail.rate1 - Replaceindetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno " & _
            "Where Replaceindetail.Status = 'F' And Replacein.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Replacein.Creditdate"

            reO = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replaceout.Invdate As Sdate, Sum(Replaceoutdetail.quantity + Replaceoutdetail.freequantity) As Qty, Sum(Replaceoutdetail.quantity * Replaceoutdetail.rate - Replaceoutdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno " & _
            "Where Replaceout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Replaceout.Invdate"

            shr = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Shortage.Invdate As Sdate, Sum(Shortagedetail.quantity + Shortagedetail.freequantity) As Qty, Sum(Shortagedetail.quantity * Shortagedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Shortagedetail ON product.pno1 = Shortagedetail.pno1) INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno " & _
            "Where Shortage.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Shortage.Invdate"

            sur = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Surplus.Invdate As Sdate, Sum(Surplusdetail.quantity + Surplusdetail.freequantity) As Qty, Sum(Surplusdetail.quantity * Surplusdetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Surplusdetail ON product.pno1 = Surplusdetail.pno1) INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno " & _
            "Where Surplus.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Surplus.Invdate"

            brk = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Breakage.Invdate As Sdate, Sum(Breakagedetail.quantity + Breakagedetail.freequantity) As Qty, Sum(Breakagedetail.quantity * Breakagedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Breakagedetail ON product.pno1 = Breakagedetail.pno1) INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno " & _
            "Where Breakage.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Breakage.Invdate"

            hld = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Hold.Invdate As Sdate, Sum(Holddetail.quantity + Holddetail.freequantity) As Qty, Sum(Holddetail.quantity * Holddetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Holddetail ON product.pno1 = Holddetail.pno1) INNER JOIN Hold ON Holddetail.invno = Hold.invno " & _
            "Where Hold.Invdate < #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Hold.Invdate"

            rls = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Release.Invdate As Sdate, Sum(Releasedetail.quantity + Releasedetail.freequantity) As Qty, Sum(Releasedetail.quantity * Releasedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Releasedetail ON product.pno1 = Releasedetail.pno1) INNER JOIN Release ON Releasedetail.invno = Release.invno " & _
            "Where Release.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Release.Invdate"

            dbt = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Debit.Creditdate As Sdate, Sum(Debitdetail.quantity + Debitdetail.quantityfree) As Qty, Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno " & _
            "Where Debitdetail.Status = 'F' And Debit.Creditdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Debit.Creditdate"

            saleRet = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,Party.Pname As Company,Sale.Invdate As Sdate, Sum(Salesreturndetail.quantity+ Salesreturndetail.quantityfree) As Qty, Sum(Salesreturndetail.quantity * Salesreturndetail.rate1 - Salesreturndetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Salesreturndetail ON product.pno1 = Salesreturndetail.pno1) INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno " & _
            "Where Sale.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"

            pakRet = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(PackReturndetail.quantity + PackReturndetail.quantityfree) As Qty, Sum(PackReturndetail.quantity * PackReturndetail.rate1 - PackReturndetail.discount ) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PackReturndetail ON product.pno1 = PackReturndetail.pno1) INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno " & _
            "Where Pack.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"

            toutRet = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, Sum(toutreturndetail.quantity * toutreturndetail.rate1 - toutreturndetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN toutreturndetail ON product.pno1 = toutreturndetail.pno1) INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno " & _
            "Where Transferout.Invdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"

            purRet = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(PurReturnDetail.quantity + PurReturnDetail.quantityfree) As Qty, Sum(PurReturnDetail.quantity * PurReturnDetail.rate1 - PurReturnDetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno " & _
            "Where Purchase.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate "

            tinRet = "SELECT '0' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(TinReturnDetail.quantity + TinReturnDetail.quantityfree) As Qty, Sum(TinReturnDetail.quantity * TinReturnDetail.rate1 - TinReturnDetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno " & _
            "Where Transferin.Sdate < #" & p_Dt1 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"

            table = sale & " UNION " & smpl & " UNION " & ppa & " UNION " & pur & " UNION " & chl & " UNION " & cre & " UNION " & trpI & " UNION " & otr & " UNION " & reI & " UNION " & reO & " UNION " & shr & " UNION " & sur & " UNION " & brk & " UNION " & hld & " UNION " & rls & " UNION " & dbt & " UNION " & saleRet & " UNION " & pakRet & " UNION " & toutRet & " UNION " & purRet & " UNION " & tinRet

            ' Period queries start here. Each selects detail lines of one document type dated
            ' Between p_Dt1 and p_Dt2, which includes both ends. Each groups its lines by product
            ' name, company name, Pno1 and document date, so a product yields one row per day it
            ' moved, with Qty adding billed and free quantity. The Type1 literal is the type's
            ' code and matches the ColData given to its grid column. Type is A for purchase,
            ' challan, credit, transfer-in, replace-in, surplus and the sale, pack and
            ' transfer-out returns, and B for the rest.
            osale = "SELECT '1' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sale.Invdate As Sdate, Sum(saledetail.quantity + saledetail.freequantity) As Qty, Sum(saledetail.Amount - Saledetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN saledetail ON product.pno1 = saledetail.pno1) INNER JOIN sale ON saledetail.invno = sale.invno " & _
            "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"

            ' Pack documents feed the column headed PACKING with code 2, while the Sample
            ' documents in the next query feed SAMPLE with code 3.
            osmpl = "SELECT '2' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(Packdetail.quantity + Packdetail.freequantity) As Qty, Sum(Packdetail.quantity * Packdetail.rate - Packdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Packdetail ON product.pno1 = Packdetail.pno1) INNER JOIN Pack ON Packdetail.invno = Pack.invno " & _
            "Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"

            oppa = "SELECT '3' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Sample.Invdate As Sdate, Sum(Sampledetail.quantity + Sampledetail.freequantity) As Qty, Sum(Sampledetail.quantity * Sampledetail.rate - Sampledetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Sampledetail ON product.pno1 = Sampledetail.pno1) INNER JOIN Sample ON Sampledetail.invno = Sample.invno " & _
            "Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sample.Invdate"

            ' The purchase amount is the line total plus ExciseCstAmt minus discountamount. Amount
            ' is carried in every branch, but the row loop fills the type columns with quantity
            ' only.
            opur = "SELECT '4' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree) As Qty, Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno " & _
            "Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"

            ochl = "SELECT '5' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Challan.Sdate As Sdate, Sum(Challandetail.Qtybilled + Challandetail.qtyfree) As Qty, Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno " & _
            "Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Challan.Sdate"

            ' Only credit detail lines with Status 'F' are taken. The same filter appears on
            ' replace-in and debit lines and in their count subqueries, so the transacted-product
            ' filter and the column figures agree.
            ocre = "SELECT '6' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Credit.Creditdate As Sdate, Sum(creditdetail.quantity + creditdetail.quantityfree) As Qty, Sum(creditdetail.Amount - creditdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno " & _
            "Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Credit.Creditdate"

            otrpI = "SELECT '7' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree) As Qty, Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno " & _
            "Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"

            ootr = "SELECT '8' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(Transferoutdetail.quantity + Transferoutdetail.freequantity) As Qty, Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferoutdetail ON product.pno1 = Transferoutdetail.pno1) INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno " & _
            "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"

            oreI = "SELECT '9' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replacein.Creditdate As Sdate, Sum(Replaceindetail.quantity + Replaceindetail.quantityfree) As Qty, Sum(Replaceindetail.quantity * Replaceindetail.rate1 - Replaceindetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno " & _
            "Where Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Replacein.Creditdate"

            ' Codes past 9 continue as 91 to 99 and then 991 to 993, not 10 onward. Because Type1
            ' is text, Order By sorts the codes as strings ('9' before '91' before '991'), and
            ' every code still sorts after '0', so a product's opening record comes first.
            oreO = "SELECT '91' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Replaceout.Invdate As Sdate, Sum(Replaceoutdetail.quantity + Replaceoutdetail.freequantity) As Qty, Sum(Replaceoutdetail.quantity * Replaceoutdetail.rate - Replaceoutdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno " & _
            "Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Replaceout.Invdate"

            oshr = "SELECT '92' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Shortage.Invdate As Sdate, Sum(Shortagedetail.quantity + Shortagedetail.freequantity) As Qty, Sum(Shortagedetail.quantity * Shortagedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Shortagedetail ON product.pno1 = Shortagedetail.pno1) INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno " & _
            "Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Shortage.Invdate"

            osur = "SELECT '93' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Surplus.Invdate As Sdate, Sum(Surplusdetail.quantity + Surplusdetail.freequantity) As Qty, Sum(Surplusdetail.quantity * Surplusdetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Surplusdetail ON product.pno1 = Surplusdetail.pno1) INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno " & _
            "Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Surplus.Invdate"

            obrk = "SELECT '94' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Breakage.Invdate As Sdate, Sum(Breakagedetail.quantity + Breakagedetail.freequantity) As Qty, Sum(Breakagedetail.quantity * Breakagedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Breakagedetail ON product.pno1 = Breakagedetail.pno1) INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno " & _
            "Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Breakage.Invdate"

            ohld = "SELECT '95' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Hold.Invdate As Sdate, Sum(Holddetail.quantity + Holddetail.freequantity) As Qty, Sum(Holddetail.quantity * Holddetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Holddetail ON product.pno1 = Holddetail.pno1) INNER JOIN Hold ON Holddetail.invno = Hold.invno " & _
            "Where Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Hold.Invdate"

            orls = "SELECT '96' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Release.Invdate As Sdate, Sum(Releasedetail.quantity + Releasedetail.freequantity) As Qty, Sum(Releasedetail.quantity * Releasedetail.rate) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Releasedetail ON product.pno1 = Releasedetail.pno1) INNER JOIN Release ON Releasedetail.invno = Release.invno " & _
            "Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Release.Invdate"

            odbt = "SELECT '97' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Debit.Creditdate As Sdate, Sum(Debitdetail.quantity + Debitdetail.quantityfree) As Qty, Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno " & _
            "Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Debit.Creditdate"

            ' Sales-return lines are joined to Sale on Creditno = invno and dated by that Sale
            ' row's Invdate, not by a date of their own. The pack, transfer-out, purchase and
            ' transfer-in returns below follow the same pattern with their parent tables.
            osaleRet = "SELECT '98' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,Party.Pname As Company,Sale.Invdate As Sdate, Sum(Salesreturndetail.quantity+ Salesreturndetail.quantityfree) As Qty, Sum(Salesreturndetail.quantity * Salesreturndetail.rate1 - Salesreturndetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Salesreturndetail ON product.pno1 = Salesreturndetail.pno1) INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno " & _
            "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Sale.Invdate"

            opakRet = "SELECT '99' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Pack.Invdate As Sdate, Sum(PackReturndetail.quantity + PackReturndetail.quantityfree) As Qty, Sum(PackReturndetail.quantity * PackReturndetail.rate1 - PackReturndetail.discount ) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PackReturndetail ON product.pno1 = PackReturndetail.pno1) INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno " & _
            "Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Pack.Invdate"

            otrpIRet = "SELECT '991' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferout.Invdate As Sdate, Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, Sum(toutreturndetail.quantity * toutreturndetail.rate1 - toutreturndetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN toutreturndetail ON product.pno1 = toutreturndetail.pno1) INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno " & _
            "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferout.Invdate"

            ' Purchase returns are tagged B while purchases are tagged A. The same holds for
            ' transfer-in returns against transfers in.
            opurRet = "SELECT '992' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Purchase.Sdate As Sdate, Sum(PurReturnDetail.quantity + PurReturnDetail.quantityfree) As Qty, Sum(PurReturnDetail.quantity * PurReturnDetail.rate1 - PurReturnDetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno " & _
            "Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Purchase.Sdate"

            otinRet = "SELECT '993' As Type1,'B' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,Transferin.Sdate As Sdate, Sum(TinReturnDetail.quantity + TinReturnDetail.quantityfree) As Qty, Sum(TinReturnDetail.quantity * TinReturnDetail.rate1 - TinReturnDetail.discount) As Amount,(" & sol & ") As Rate " & _
            "FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno " & _
            "Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.pname,party.pname,product.pno1,Transferin.Sdate"


            ' The count subqueries t1 to t21 correlate on Product.Pno1 of the outer opening-stock
            ' query. Each counts that product's detail lines of one type within the period. t1 to
            ' t21 line up with t_type indices 0 to 20 and are used only to build cond.
            t1 = "SELECT Count(saledetail.Pno1) FROM saledetail INNER JOIN sale ON saledetail.invno = sale.invno " & _
            "Where Saledetail.Pno1 = Product.Pno1 And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t2 = "SELECT Count(Packdetail.Pno1) FROM Packdetail INNER JOIN Pack ON Packdetail.invno = Pack.invno " & _
            "Where Packdetail.Pno1 = Product.Pno1 And Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t3 = "SELECT Count(sampledetail.Pno1) FROM sampledetail INNER JOIN sample ON sampledetail.invno = sample.invno " & _
            "Where Sampledetail.Pno1 = Product.Pno1 And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t4 = "SELECT Count(Purchasedetail.Pno1) FROM Purchasedetail INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno " & _
            "Where Purchasedetail.pno1 = Product.pno1 And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t5 = "SELECT Count(Challandetail.Pno1) FROM Challandetail INNER JOIN Challan ON Challandetail.Sno = Challan.Sno " & _
            "Where Challandetail.Pno1 = Product.Pno1 And Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t6 = "SELECT Count(creditdetail.pno1) As Pno1 FROM creditdetail INNER JOIN credit ON creditdetail.creditno = credit.creditno " & _
            "Where creditdetail.pno1 = Product.Pno1 And Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t7 = "SELECT Count(Transferindetail.pno1) FROM Transferindetail INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno " & _
            "Where Transferindetail.pno1 = Product.Pno1 And Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t8 = "SELECT Count(Transferoutdetail.pno1) FROM Transferoutdetail INNER JOIN Transferout ON Transferoutdetail.invno = Transferout.invno " & _
            "Where Transferoutdetail.pno1 = Product.Pno1 And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t9 = "SELECT Count(Replaceindetail.pno1) FROM Replaceindetail INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno " & _
            "Where Replaceindetail.pno1 = Product.Pno1 And Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t10 = "SELECT Count(Replaceoutdetail.pno1) FROM Replaceoutdetail INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno " & _
            "Where Replaceoutdetail.pno1 = Product.Pno1 And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t11 = "SELECT Count(Shortagedetail.pno1) FROM Shortagedetail INNER JOIN Shortage ON Shortagedetail.invno = Shortage.invno " & _
            "Where Shortagedetail.pno1 = Product.Pno1 And Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t12 = "SELECT Count(Surplusdetail.pno1) FROM Surplusdetail INNER JOIN Surplus ON Surplusdetail.invno = Surplus.invno " & _
            "Where Surplusdetail.pno1 = Product.Pno1 And Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t13 = "SELECT Count(Breakagedetail.pno1) FROM Breakagedetail INNER JOIN Breakage ON Breakagedetail.invno = Breakage.invno " & _
            "Where Breakagedetail.pno1 = Product.Pno1 And Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t14 = "SELECT Count(Holddetail.pno1) FROM Holddetail INNER JOIN Hold ON Holddetail.invno = Hold.invno " & _
            "Where Holddetail.pno1 = Product.Pno1 And Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t15 = "SELECT Count(Releasedetail.pno1) FROM Releasedetail INNER JOIN Release ON Releasedetail.invno = Release.invno " & _
            "Where Releasedetail.pno1 = Product.Pno1 And Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t16 = "SELECT Count(Debitdetail.pno1) FROM Debitdetail INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno " & _
            "Where Debitdetail.pno1 = Product.Pno1 And Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t17 = "SELECT Count(Salesreturndetail.pno1) FROM Salesreturndetail INNER JOIN sale ON Salesreturndetail.Creditno = sale.invno " & _
            "Where Salesreturndetail.pno1 = Product.Pno1 And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t18 = "SELECT Count(PackReturndetail.pno1) FROM PackReturndetail INNER JOIN Pack ON PackReturndetail.Creditno = Pack.invno " & _
            "Where PackReturndetail.pno1 = Product.Pno1 And Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t19 = "SELECT Count(toutreturndetail.pno1) FROM toutreturndetail INNER JOIN Transferout ON toutreturndetail.Creditno = Transferout.invno " & _
            "Where toutreturndetail.pno1 = Product.Pno1 And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t20 = "SELECT Count(PurReturnDetail.pno1) FROM PurReturnDetail INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno " & _
            "Where PurReturnDetail.pno1 = Product.Pno1 And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            t21 = "SELECT Count(TinReturnDetail.pno1) FROM TinReturnDetail INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno " & _
            "Where TinReturnDetail.pno1 = Product.Pno1 And Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"


            ' Resets the grid to the header row plus three leading columns: name (alignment 1,
            ' left), opening quantity and opening amount (alignment 7, right). Type columns are
            ' appended after these and the closing pair comes last. Later code therefore addresses
            ' the opening figures as columns 1 and 2 and the closing figures as Cols-2 and Cols-1.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(3)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK")
            .MSHFlexGrid1.set_ColWidth(1, 1250)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1400)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            ' The transacted-only filter applies only when the heading equals this exact text.
            ' With any other heading cond stays empty, and opening stock is listed for every
            ' product in prodstockopening.
            If P_Hd = "Transacted Products Stock Report" Then
                ' For each selected slot, adds the test "this product has at least one line of
                ' that type in the period", joined to earlier tests with Or. For example,
                ' selecting only sale (0) and purchase (3) keeps a product with two sale lines and
                ' no purchases, and drops one with neither. The iif turns a Null subquery result
                ' into 0 before the comparison.
                For j = 0 To 20
                    If t_type(j) <> "" Then
                        If j = 0 Then
                            If cond = "" Then
                                cond = "(iif((" & t1 & ")Is Not Null,(" & t1 & "),0)) > (0)"
                            Else
                                cond = cond & " Or iif((" & t1 & ")Is Not Null,(" & t1 & "),0) > (0)"
                            End If
                        End If

                        If j = 1 Then
                            If cond = "" Then
                                cond = "(iif((" & t2 & ")Is Not Null,(" & t2 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t2 & ")Is Not Null,(" & t2 & "),0)) > (0)"
                            End If
                        End If

                        If j = 2 Then
                            If cond = "" Then
                                cond = "(iif((" & t3 & ")Is Not Null,(" & t3 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t3 & ")Is Not Null,(" & t3 & "),0)) > (0)"
                            End If
                        End If

                        If j = 3 Then
                            If cond = "" Then
                                cond = "(iif((" & t4 & ")Is Not Null,(" & t4 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t4 & ")Is Not Null,(" & t4 & "),0)) > (0)"
                            End If
                        End If

                        If j = 4 Then
                            If cond = "" Then
                                cond = "(iif((" & t5 & ")Is Not Null,(" & t5 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t5 & ")Is Not Null,(" & t5 & "),0)) > (0)"
                            End If
                        End If

                        If j = 5 Then
                            If cond = "" Then
                                cond = "(iif((" & t6 & ")Is Not Null,(" & t6 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t6 & ")Is Not Null,(" & t6 & "),0)) > (0)"
                            End If
                        End If

                        If j = 6 Then
                            If cond = "" Then
                                cond = "(iif((" & t7 & ")Is Not Null,(" & t7 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t7 & ")Is Not Null,(" & t7 & "),0)) > (0)"
                            End If
                        End If

                        If j = 7 Then
                            If cond = "" Then
                                cond = "(iif((" & t8 & ")Is Not Null,(" & t8 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t8 & ")Is Not Null,(" & t8 & "),0)) > (0)"
                            End If
                        End If

                        If j = 8 Then
                            If cond = "" Then
                                cond = "(iif((" & t9 & ")Is Not Null,(" & t9 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t9 & ")Is Not Null,(" & t9 & "),0)) > (0)"
                            End If
                        End If

                        If j = 9 Then
                            If cond = "" Then
                                cond = "(iif((" & t10 & ")Is Not Null,(" & t10 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t10 & ")Is Not Null,(" & t10 & "),0)) > (0)"
                            End If
                        End If

                        If j = 10 Then
                            If cond = "" Then
                                cond = "(iif((" & t11 & ")Is Not Null,(" & t11 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t11 & ")Is Not Null,(" & t11 & "),0)) > (0)"
                            End If
                        End If

                        If j = 11 Then
                            If cond = "" Then
                                cond = "(iif((" & t12 & ")Is Not Null,(" & t12 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t12 & ")Is Not Null,(" & t12 & "),0)) > (0)"
                            End If
                        End If

                        If j = 12 Then
                            If cond = "" Then
                                cond = "(iif((" & t13 & ")Is Not Null,(" & t13 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t13 & ")Is Not Null,(" & t13 & "),0)) > (0)"
                            End If
                        End If

                        If j = 13 Then
                            If cond = "" Then
                                cond = "(iif((" & t14 & ")Is Not Null,(" & t14 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t14 & ")Is Not Null,(" & t14 & "),0)) > (0)"
                            End If
                        End If

                        If j = 14 Then
                            If cond = "" Then
                                cond = "(iif((" & t15 & ")Is Not Null,(" & t15 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t15 & ")Is Not Null,(" & t15 & "),0)) > (0)"
                            End If
                        End If

                        If j = 15 Then
                            If cond = "" Then
                                cond = "(iif((" & t16 & ")Is Not Null,(" & t16 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t16 & ")Is Not Null,(" & t16 & "),0)) > (0)"
                            End If
                        End If

                        If j = 16 Then
                            If cond = "" Then
                                cond = "(iif((" & t17 & ")Is Not Null,(" & t17 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t17 & ")Is Not Null,(" & t17 & "),0)) > (0)"
                            End If
                        End If

                        If j = 17 Then
                            If cond = "" Then
                                cond = "(iif((" & t18 & ")Is Not Null,(" & t18 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t18 & ")Is Not Null,(" & t18 & "),0)) > (0)"
                            End If
                        End If

                        If j = 18 Then
                            If cond = "" Then
                                cond = "(iif((" & t19 & ")Is Not Null,(" & t19 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t19 & ")Is Not Null,(" & t19 & "),0)) > (0)"
                            End If
                        End If

                        If j = 19 Then
                            If cond = "" Then
                                cond = "(iif((" & t20 & ")Is Not Null,(" & t20 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t20 & ")Is Not Null,(" & t20 & "),0)) > (0)"
                            End If
                        End If

                        If j = 20 Then
                            If cond = "" Then
                                cond = "(iif((" & t21 & ")Is Not Null,(" & t21 & "),0)) > (0)"
                            Else
                                cond = cond & " Or (iif((" & t21 & ")Is Not Null,(" & t21 & "),0)) > (0)"
                            End If
                        End If
                    End If
                Next
            End If

            ' An empty cond, from another heading or from no selected type, takes the unfiltered
            ' branch, because a Where with nothing after it would be invalid SQL.
            If LTrim(RTrim(cond)) <> "" Then
                ' The opening branch uses Type1 '0' and Type A, with Sdate set to p_Dt1 itself. It
                ' starts from prodstockopening and left-joins product and Party, so opening rows
                ' still appear when the company lookup finds nothing. Its Amount values quantity
                ' plus free quantity at purchaserate, but the row loop fills the opening cells
                ' from ReturnOpeningStock instead.
                opstk = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,#" & p_Dt1 & "# As Sdate, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty, Sum((prodstockopening.quantity + prodstockopening.quantityfree) * prodstockopening.purchaserate) As Amount,(" & sol & ") As Rate " & _
                "FROM prodstockopening LEFT JOIN (product LEFT JOIN Party On Product.Company = Party.Pcode) ON prodstockopening.pno1 = product.pno1 " & _
                "Where " & cond & " Group By product.pname,party.pname,product.pno1"
            Else
                ' With no filter, every product with a prodstockopening row gets an opening
                ' record. Products with transactions but no opening row still get a grid row from
                ' their period records.
                opstk = "SELECT '0' As Type1,'A' As Type,product.pno1 As Pno1,product.pname As Product,party.pname As Company,#" & p_Dt1 & "# As Sdate, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty, Sum((prodstockopening.quantity + prodstockopening.quantityfree) * prodstockopening.purchaserate) As Amount,(" & sol & ") As Rate " & _
                "FROM prodstockopening LEFT JOIN (product LEFT JOIN Party On Product.Company = Party.Pcode) ON prodstockopening.pno1 = product.pno1 " & _
                "Group By product.pname,party.pname,product.pno1"
            End If

            ' Second pass over the same 21 slots. Each selected type gets a new right-aligned
            ' column whose header names the type and whose ColData holds the same number as its
            ' query's Type1 literal, and its query is appended to opstk. Selecting sale and
            ' purchase, for example, gives column 3 SALE (ColData 1) and column 4 PURCHASE
            ' (ColData 4).
            For j = 0 To 20
                If t_type(j) <> "" Then
                    ' totp is read again after each widening, so every new column lands at the
                    ' current right end.
                    totp = .MSHFlexGrid1.get_Cols
                    .MSHFlexGrid1.set_Cols(totp + 1)
                    .MSHFlexGrid1.set_ColWidth(totp, 1300)
                    .MSHFlexGrid1.set_ColAlignment(totp, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(totp, 7)

                    If j = 0 Then
                        oty = osale
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "SALE")
                        .MSHFlexGrid1.set_ColData(totp, 1)
                    End If

                    If j = 1 Then
                        oty = osmpl
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "PACKING")
                        .MSHFlexGrid1.set_ColData(totp, 2)
                    End If

                    If j = 2 Then
                        oty = oppa
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "SAMPLE")
                        .MSHFlexGrid1.set_ColData(totp, 3)
                    End If

                    If j = 3 Then
                        oty = opur
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "PURCHASE")
                        .MSHFlexGrid1.set_ColData(totp, 4)
                    End If

                    If j = 4 Then
                        oty = ochl
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "CHALLAN")
                        .MSHFlexGrid1.set_ColData(totp, 5)
                    End If

                    If j = 5 Then
                        oty = ocre
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "CREDIT")
                        .MSHFlexGrid1.set_ColData(totp, 6)
                    End If

                    If j = 6 Then
                        oty = otrpI
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "TR IN")
                        .MSHFlexGrid1.set_ColData(totp, 7)
                    End If

                    If j = 7 Then
                        oty = ootr
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "TR OUT")
                        .MSHFlexGrid1.set_ColData(totp, 8)
                    End If

                    If j = 8 Then
                        oty = oreI
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "RPL IN")
                        .MSHFlexGrid1.set_ColData(totp, 9)
                    End If

                    If j = 9 Then
                        oty = oreO
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "RPL OUT")
                        ' From RPL OUT onward the ColData codes jump to 91 and beyond. They match
                        ' the Type1 literals of their queries, not the slot index plus one.
                        .MSHFlexGrid1.set_ColData(totp, 91)
                    End If

                    If j = 10 Then
                        oty = oshr
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "SHORTAGE")
                        .MSHFlexGrid1.set_ColData(totp, 92)
                    End If

                    If j = 11 Then
                        oty = osur
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "SURPLUS")
                        .MSHFlexGrid1.set_ColData(totp, 93)
                    End If

                    If j = 12 Then
                        oty = obrk
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "BRK/EXP")
                        .MSHFlexGrid1.set_ColData(totp, 94)
                    End If

                    If j = 13 Then
                        oty = ohld
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "HOLD")
                        .MSHFlexGrid1.set_ColData(totp, 95)
                    End If

                    If j = 14 Then
                        oty = orls
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "RELEASE")
                        .MSHFlexGrid1.set_ColData(totp, 96)
                    End If

                    If j = 15 Then
                        oty = odbt
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "DEBIT")
                        .MSHFlexGrid1.set_ColData(totp, 97)
                    End If

                    If j = 16 Then
                        oty = osaleRet
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "SALE RET")
                        .MSHFlexGrid1.set_ColData(totp, 98)
                    End If

                    If j = 17 Then
                        oty = opakRet
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "PACK RET")
                        .MSHFlexGrid1.set_ColData(totp, 99)
                    End If

                    If j = 18 Then
                        oty = otrpIRet
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "TOUT RET")
                        ' TOUT RET uses code 991 and the otrpIRet query, which reads
                        ' toutreturndetail lines joined to Transferout.
                        .MSHFlexGrid1.set_ColData(totp, 991)
                    End If

                    If j = 19 Then
                        oty = opurRet
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "PUR RET")
                        .MSHFlexGrid1.set_ColData(totp, 992)
                    End If

                    If j = 20 Then
                        oty = otinRet
                        .MSHFlexGrid1.set_TextMatrix(0, totp, "TIN RET")
                        .MSHFlexGrid1.set_ColData(totp, 993)
                    End If

                    ' UNION drops exact duplicate rows. Each branch carries its own Type1 and
                    ' groups by date, so rows from different branches never collapse into one.
                    opstk = opstk & " UNION " & oty
                End If
            Next

            ' The closing pair is added after all type columns, so it always sits at Cols-2 and
            ' Cols-1, and the row loop and the grand total find it only that way. Continuing the
            ' sale-and-purchase example, CL STOCK is column 5 and its AMT is column 6.
            totp = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(totp + 1)
            .MSHFlexGrid1.set_TextMatrix(0, totp, "CL STOCK")
            .MSHFlexGrid1.set_ColWidth(totp, 1250)
            .MSHFlexGrid1.set_ColAlignment(totp, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(totp, 7)
            totp = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(totp + 1)
            .MSHFlexGrid1.set_TextMatrix(0, totp, "AMT")
            .MSHFlexGrid1.set_ColWidth(totp, 1400)
            .MSHFlexGrid1.set_ColAlignment(totp, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(totp, 7)

            ' Clears errors left by earlier skipped statements, so the test below reflects only
            ' the open of the combined query.
            Err.Clear()
            ' A static cursor makes RecordCount return the real row count, which the guard below
            ' relies on. Ordering by Product keeps each product's records together, which matters
            ' because the loop starts a new grid row whenever the name changes.
            rs.Open(opstk & " Order By Product,Type1,Type", con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A failed open, including one on a connection that never opened, shows the provider's
            ' message and returns with the grid holding only its headers.
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                con.Close()
                Exit Sub
            End If
            PrintRecCount = rs.RecordCount

            ' With no records, the grid keeps only its header layout, and ProgressBarHandle is
            ' still 0 when it reaches pmsCloseProcess at the end.
            If PrintRecCount > 0 Then
                Do While Not rs.EOF
                    PrintStatus = rs.AbsolutePosition
                    ProgressBarCaption1 = "Stock Report Transacted Comparative Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' AbsolutePosition is 1-based, so the progress window opens on the first
                    ' record. On every later record pmsProcessStatus is polled, and a True result
                    ' closes the recordset and connection and leaves at once. That exit skips the
                    ' closing figures, totals, column reordering and user log.
                    If Val(PrintStatus) = 1 Then
                        ProgressBarHandle = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ProgressBarCaption1)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(ProgressBarHandle, "") Then
                            rs.Close()
                            con.Close()
                            Exit Sub
                        End If
                    End If
                    ProgressBarCaption2 = "Gathering Information....."
                    Pdt = rs.Fields("Product").Value
                    ' A new grid row starts whenever the product name changes, compared without
                    ' regard to case, so rows are keyed by name rather than Pno1. Two products
                    ' whose names differ only in case share one row, and their figures add up. prd
                    ' starts as Nothing, which compares as empty, so the first record always opens
                    ' a row.
                    If UCase(Pdt) <> UCase(prd) Then
                        ' Before the next product's row starts, the finished product gets its
                        ' closing quantity in CL STOCK and its amount one column to the right, and
                        ' it feeds the running totals. The first product skips this step because
                        ' no finished row exists yet.
                        If prd <> "" Then
                            col = .MSHFlexGrid1.get_Cols - 2
                            ' Round-trips through a two-decimal format, which rounds the closing
                            ' quantity to two places. For example, 10.127 is stored as 10.13.
                            Opsq1 = Format(Val(Opsq1), "########0.00")
                            .MSHFlexGrid1.set_TextMatrix(currow, col, Val(Opsq1))
                            .MSHFlexGrid1.set_TextMatrix(currow, col + 1, Format(Val(Opst1), "########0.00"))
                            AddQty = Val(AddQty) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 1))
                            ' The opening amount accumulates in AddAmnt2 and the closing amount in
                            ' AddAmnt3. Those two are the figures printed in the grand-total row.
                            AddAmnt2 = Val(AddAmnt2) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 2))
                            total = Val(total) + Val(Opsq1)
                            AddAmnt3 = Val(AddAmnt3) + Val(Opst1)
                            tot2 = Val(tot2) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 1))
                            tot3 = Val(tot3) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 2))
                            AddAmnt = Val(AddAmnt) + Val(Opsq1)
                            AddAmnt1 = Val(AddAmnt1) + Val(Opst1)
                            rp = rp + 1
                        End If
                        ' Appends the new product's row at the bottom by growing Rows by one.
                        ' currow keeps that index for every later write until the name changes
                        ' again.
                        currow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = currow + 1
                        .MSHFlexGrid1.set_TextMatrix(currow, 0, rs.Fields("Product").Value)
                        Opsq = 0 : Opst = 0 : Opsq1 = 0 : Opst1 = 0
                        rw = rw + 1
                        ' Prefills every numeric cell so the additions below start from a number:
                        ' column 2 (opening amount) gets 0.00 and the rest get 0. A type column
                        ' with no records for this product keeps showing 0.
                        For j = 1 To .MSHFlexGrid1.get_Cols - 1
                            If j = 2 Then
                                .MSHFlexGrid1.set_TextMatrix(currow, j, "0.00")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(currow, j, "0")
                            End If
                        Next
                    End If
                    prd = rs.Fields("Product").Value
                    ' Concatenating with an empty string turns a Null Qty into empty text, which
                    ' Val reads as 0. A nonzero quantity is rounded to at most two decimals, so
                    ' 3.456 becomes 3.46 and 4.5 stays 4.5.
                    If Val(rs.Fields("Qty").Value & "") <> 0 Then
                        Opsq = Format(Val(rs.Fields("Qty").Value), "#######0.##")
                    Else
                        Opsq = 0
                    End If
                    If rs.Fields("Amount").Value <> 0 Then
                        Opst = rs.Fields("Amount").Value
                    Else
                        Opst = 0
                    End If

                    ' Rate is Null when the product has no Stock entry before p_Dt2. The same
                    ' empty-string step turns that into 0, which zeroes both of the product's
                    ' amounts.
                    If Val(rs.Fields("Rate").Value & "") <> 0 Then
                        Rates = rs.Fields("Rate").Value
                    Else
                        Rates = 0
                    End If
                    Clst = 0 : Clsq = 0

                    val4 = Val(Opsq) * Val(Rates)

                    ' ReturnOpeningStock is asked about this product at the start date and at the
                    ' day after the end date. The first result fills the opening cells and the
                    ' second becomes the closing quantity. Both calls run on every record of the
                    ' product, and the closing values from the product's last record are the ones
                    ' written.
                    Clst = ReturnOpeningStock(rs.Fields("pno1").Value, cdt1, constring, fromsdate, tosdate)
                    Clsq = ReturnOpeningStock(rs.Fields("pno1").Value, cdt2.AddDays(1), constring, fromsdate, tosdate)

                    Opsq1 = Val(Clsq)

                    ' The closing amount is rate times closing quantity. For example, rate 12.5
                    ' and closing quantity 40 give 500, shown as 500.00 when the product's row is
                    ' finished.
                    Opst1 = Val(Rates) * Val(Clsq)

                    ' The opening record (Type1 '0') adds the opening quantity to column 1 and its
                    ' value at Rates to column 2, and A and B are handled alike. For example, an
                    ' opening of 40 at rate 2.5 puts 40 in column 1 and 100.00 in column 2. A
                    ' product with no prodstockopening row never gets this record, so its opening
                    ' cells stay 0 even when it has transactions.
                    If rs.Fields("Type1").Value = "0" Then
                        If rs.Fields("Type").Value = "A" Then
                            .MSHFlexGrid1.set_TextMatrix(currow, 1, Val(.MSHFlexGrid1.get_TextMatrix(currow, 1)) + Val(Clst))
                            .MSHFlexGrid1.set_TextMatrix(currow, 2, Val(.MSHFlexGrid1.get_TextMatrix(currow, 2)) + Val(Rates) * Val(Clst))
                        Else
                            If rs.Fields("Type").Value = "B" Then
                                .MSHFlexGrid1.set_TextMatrix(currow, 1, Val(.MSHFlexGrid1.get_TextMatrix(currow, 1)) + Val(Clst))
                                .MSHFlexGrid1.set_TextMatrix(currow, 2, Val(.MSHFlexGrid1.get_TextMatrix(currow, 2)) + Val(Rates) * Val(Clst))
                            End If
                        End If
                        ' Column 2 is reformatted to two decimals after the addition, because the
                        ' sum is written back as a bare number.
                        .MSHFlexGrid1.set_TextMatrix(currow, 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(currow, 2)), "########0.00"))
                    Else
                        ' A transaction record finds its column by scanning from column 3 for a
                        ' ColData equal to its Type1 code read as a number. For example, '91'
                        ' matches the RPL OUT column, whose ColData is 91.
                        ValuethWant = rs.Fields("Type1").Value
                        For j = 3 To .MSHFlexGrid1.get_Cols - 1
                            CompareWithVal = .MSHFlexGrid1.get_ColData(j)
                            If Val(ValuethWant) = Val(CompareWithVal) Then
                                FirstColumn = j
                                Exit For
                            End If
                        Next
                        ' Both A and B quantities are added as positive numbers, and only the
                        ' column shows which kind of movement it was. Daily records of the same
                        ' type add up, so sale records of 5 and 7 on two days show 12 in the SALE
                        ' column.
                        If rs.Fields("Type").Value = "A" Then
                            .MSHFlexGrid1.set_TextMatrix(currow, FirstColumn, Val(.MSHFlexGrid1.get_TextMatrix(currow, FirstColumn)) + Val(Opsq))
                        Else
                            If rs.Fields("Type").Value = "B" Then
                                .MSHFlexGrid1.set_TextMatrix(currow, FirstColumn, Val(.MSHFlexGrid1.get_TextMatrix(currow, FirstColumn)) + Val(Opsq))
                            End If
                        End If
                    End If

                    rs.MoveNext()

                Loop

                ' The last product never sees a name change inside the loop, so its closing
                ' figures and totals are written here with the same steps.
                If prd <> "" Then
                    col = .MSHFlexGrid1.get_Cols - 2
                    Opsq1 = Format(Val(Opsq1), "########0.00")
                    .MSHFlexGrid1.set_TextMatrix(currow, col, Val(Opsq1))
                    .MSHFlexGrid1.set_TextMatrix(currow, col + 1, Format(Val(Opst1), "########0.00"))
                    AddQty = Val(AddQty) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 1))
                    AddAmnt2 = Val(AddAmnt2) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 2))
                    total = Val(total) + Val(Opsq1)
                    AddAmnt3 = Val(AddAmnt3) + Val(Opst1)
                    tot2 = Val(tot2) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 1))
                    tot3 = Val(tot3) + Val(.MSHFlexGrid1.get_TextMatrix(currow, 2))
                    AddAmnt = Val(AddAmnt) + Val(Opsq1)
                    AddAmnt1 = Val(AddAmnt1) + Val(Opst1)
                End If
                ' A grand-total row is added only when more than one product row was created, so a
                ' single-product report has none. One blank row is inserted first, then the total
                ' row, which holds the opening-amount total in column 2 and the closing-amount
                ' total in the last column. For two products with opening amounts 100 and 50 and
                ' closing amounts 500 and 80, it shows 150.00 and 580.00.
                If rw > 1 Then
                    currow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = currow + 1
                    currow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = currow + 1
                    col = .MSHFlexGrid1.get_Cols - 2
                    .MSHFlexGrid1.set_TextMatrix(currow, 0, "GRAND TOTAL : ")
                    ' CellBackColor applies to the current cell, so Row and Col are set before
                    ' each colouring.
                    .MSHFlexGrid1.Row = currow : .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(currow, 2, Format(Val(AddAmnt2), "########0.00"))
                    .MSHFlexGrid1.Row = currow : .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(currow, col + 1, Format(Val(AddAmnt3), "########0.00"))
                    .MSHFlexGrid1.Row = currow : .MSHFlexGrid1.Col = col + 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
            End If

            ' The recordset is closed only if it is still open, because closing an already closed
            ' ADO recordset raises an error.
            If Not IsNothing(rs) Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs.Close()
                End If
                rs = Nothing
            End If

            ' Reorders the type columns. col starts at the last type column, just left of the
            ' closing pair. Codes are visited from j = 21 down to 1; each code present in the grid
            ' moves its column to col, and col then steps left, while absent codes leave col
            ' unchanged. Left to right, the result follows j order: CHALLAN, PURCHASE, TR IN,
            ' CREDIT, RPL IN, SALE RET, PACK RET, TOUT RET, SHORTAGE, BRK/EXP, HOLD, PACKING,
            ' SALE, TR OUT, SAMPLE, DEBIT, RPL OUT, SURPLUS, RELEASE, PUR RET, TIN RET.
            col = .MSHFlexGrid1.get_Cols - 3
            For j = 21 To 1 Step -1
                ' Take SALE, PURCHASE and SHORTAGE in columns 3, 4 and 5, with col starting at 5.
                ' Code 1 moves SALE to 5, code 92 then finds SHORTAGE at 4 and keeps it there, and
                ' code 4 leaves PURCHASE at 3. The final order is PURCHASE, SHORTAGE, SALE.
                If j = 21 Then oty = 993
                If j = 20 Then oty = 992
                If j = 19 Then oty = 96
                If j = 18 Then oty = 93
                If j = 17 Then oty = 91
                If j = 16 Then oty = 97
                If j = 15 Then oty = 3
                If j = 14 Then oty = 8
                If j = 13 Then oty = 1
                If j = 12 Then oty = 2
                If j = 11 Then oty = 95
                If j = 10 Then oty = 94
                If j = 9 Then oty = 92
                If j = 8 Then oty = 991
                If j = 7 Then oty = 99
                If j = 6 Then oty = 98
                If j = 5 Then oty = 9
                If j = 4 Then oty = 6
                If j = 3 Then oty = 7
                If j = 2 Then oty = 4
                If j = 1 Then oty = 5
                ' Every column is scanned on each pass because earlier moves shift positions. The
                ' leading columns and the closing pair are never given a type code, so they never
                ' match.
                For k = 0 To .MSHFlexGrid1.get_Cols - 1
                    If .MSHFlexGrid1.get_ColData(k) = Val(oty) Then
                        ' Columns not yet placed always lie at or left of col, so each move goes
                        ' rightward or stays put and never disturbs columns already placed to its
                        ' right.
                        .MSHFlexGrid1.set_ColPosition(k, Val(col)) : col = col - 1
                        Exit For
                    End If
                Next
            Next

            ' Adds one more empty row at the bottom, fixes row 0 as the header, and puts the
            ' current cell on the first data row's name column.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' Closes the progress window opened on the first record. Then logs the run with the
            ' form caption and the first 200 characters of the heading label.
            SK_ModGlobal.pmsCloseProcess(ProgressBarHandle)
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The connection is closed here once the grid is complete. The early-exit paths above
        ' close it themselves.
        con.Close()
        rs = Nothing
        ' Requests an immediate garbage collection once the ADO references have been dropped.
        GC.Collect()
    End Sub
End Class
