' Builds a company-wise investment report for one date range from an Access/Jet database through
' ADODB, and shows it in the caller's flex grid. A first pass unions many stock-movement queries.
' It folds them, using per-batch stock net rates, into per-company quantity and value slots, grand
' totals and a company-product net value map. A second pass over payment queries writes each
' company's figures into a hidden scratch grid, which is then read back in lakh units.
' Dump-product counts, investment ratios and sale profit are added in a DataTable, which finally
' drives the visible grid and its grand-total row.
Imports ADODB
Imports System.Text.RegularExpressions

Partial Public Class EvneVex
    ''' <summary>
    ''' How the body uses the parameters: P_TCOMP is pasted into SQL IN lists, or is the literal
    ''' "__ALL_COMPANIES__". p_Dt1 and p_Dt2 are date text pasted between # delimiters. cdt1 and
    ''' cdt2 drive the captions, month counts and the dump window. P_RTYPE (1, 2 or 3) picks the
    ''' query sets. A non-zero P_RT keeps only companies with positive closing quantity. myform is
    ''' late-bound and must expose MSHFlexGrid1, Label3, Text and Show.
    ''' </summary>
    Public Sub CompanyWiseInvestment(ByVal myform As Object, ByVal constring As String, cdt1 As Date, cdt2 As Date, P_RTYPE As Integer, _
                                     P_RT As Integer, p_Dt1 As String, p_Dt2 As String, _
                                     P_TPROD1 As Object, P_TCOMP As String, _
                                     P_Itype As Integer, P_IVal As Double, Loginoperator As String)

        ' Under On Error Resume Next, a failing statement is skipped and the next one runs. A
        ' query that fails to open leaves its recordset closed, so each read loop is guarded by
        ' State = 1. No runtime error from this body reaches the caller.
        On Error Resume Next

        Dim cmpz As New clsPmsErrorLog
        Dim cnObj As New ADODB.Connection
        ' This one connection serves every recordset below, including the per-batch Stock lookups
        ' opened while rsOthers is still being read. It is closed only after the final grid is
        ' drawn.
        cnObj.Open(constring)
        Dim rsRecordset As New Recordset
        Dim rsOthers As New Recordset

        Dim KeyCount As Long
        Dim ppro As String = ""
        Dim pdata As String = ""
        Dim RecordNo, ReportTitle As String
        Dim qty1, qty2, qty11, qty22, qty111, qty222, qty1111, qty2222 As String
        Dim OtherQryDate, SNetrate, sqlNew As String
        Dim q_tin1, q_tin2, q_tin3, q_tin4, q_tin5, q_tin6, q_tin7, q_tin8, q_tin9, q_tin10, q_tin11, q_tin12 As String
        Dim q_tin13, q_tin14, q_tin15, q_tin16, q_tin17, q_tin18, q_tin19, q_tin20, q_tin21, q_tin22, q_tin23 As String
        Dim q_tin34, q_tin35, q_tin36, q_tin37, q_tin38, q_tin39, q_tin44, q_tin45, q_tin46, q_tin47, q_tin48 As String
        Dim q_tin49, q_tin50, q_tin51, q_tin52, q_tin53, q_tin54, q_tin55, q_tin56, q_tin57, q_tin58, q_tin59, q_tin60 As String
        Dim AmountRate, n_tin22, n_tin23, n_tin24, n_tin25, n_tin26, n_tin27, n_tin28, n_tin29 As String
        Dim pccode, pcomp As String

        Dim lRecInMemory As Double
        Dim ItemQty, ItemAmount, ItemRate, TotalValue As Double
        'Totals
        Dim TotalOpeningStockQty, TotalOpeningStockValue As Double
        ' Grand totals across all companies. The _1 totals collect C1 and D1 rows, whose Amount
        ' column is '0' in every such branch, so only their quantity and gross parts grow.
        Dim TotalPurchaseQty, TotalPurchaseValue, TotalPurchaseGross As Double
        Dim TotalPurchaseQty_1, TotalPurchaseValue_1, TotalPurchaseGross_1 As Double
        Dim TotalSaleQty, TotalSaleValue, TotalSaleGross As Double
        Dim TotalSaleQty_1, TotalSaleValue_1, TotalSaleGross_1 As Double
        Dim TotalCollectionValue, TotalPaymentValue, TotalClosingStockValue As Double
        'Company figures
        Dim OpStockValue, PurchaseValue, PurchaseGross, PurchaseQty_1, PurchaseValue_1 As Double
        Dim SaleQty, SaleValue, SaleGross, SaleQty_1, SaleValue_1 As Double
        Dim ClosingStockQty, ClosingStockValue, Type_1 As Double
        ' Per-company running sums of the E, F, G and H amounts during the payment pass. They are
        ' reset whenever the company changes.
        Dim TotalCollectionper, TotalPaymentper, TotalPurchaseDues, TotalPurchasePaid As Double
        Dim TotalPurchasePer_1, TotalSalePer_1, RealizationPer As Double
        Dim OPStockValueper, TotalPurchasePer, TotalSalePer, ClosingStockPer, ProfitPerValue As Double
        Dim Total_Amount_Company As Double
        ' lineFlag is 1 while the scratch grid's current row holds a company name whose figures
        ' have not been written yet.
        Dim lineFlag As Double
        Dim currRec, sno, currRow, spc, rec, recRead, Atptr As Integer

        ' AmtDataCmp maps an upper-cased, trimmed company name to a 12-slot array of movement
        ' totals. Slots 0-1 hold net opening qty/value, 2-4 type C qty/amount/value, 5-6 C1
        ' qty/value, 7-9 D qty/amount/value, and 10-11 D1 qty/value. It is filled in the first
        ' pass and read in the second.
        Dim AmtDataCmp As New Dictionary(Of String, Double())()
        ' rateamt maps "COMPANY|product" to the product's net stock value: inward types A, C and
        ' C1 add qty × rate, and outward types B, D and D1 subtract it. Products whose result is
        ' positive are candidates for the dump-product count.
        Dim rateamt As New Dictionary(Of String, Double)()
        ' rateset holds the "COMPANY|product" keys sold or transferred out in the recent window.
        ' Its key format must stay identical to rateamt's, or the exclusion test never matches.
        Dim rateset As New Dictionary(Of String, Boolean)()
        ' SortList maps a company key to a two-slot array: the count of dump products and their
        ' summed net value in lakh.
        Dim SortList As New Dictionary(Of String, Double())()
        Dim skey As String
        ' productAmountrate caches the Stock net rate per "product|BATCH" key, so each product
        ' batch is fetched from Stock at most once, however many movement rows mention it.
        Dim productAmountrate As New Dictionary(Of String, Double)()
        Dim lkey, sBatchNo, sStockQry, pkey As String
        Dim oSortListItem As Double()
        ' ComLine maps a company key to its row in the visible grid. Repeated writes for one
        ' company land on the same row, and the serial number is the dictionary count at
        ' insertion.
        Dim ComLine As New Dictionary(Of String, Integer)()
        ' Counts calendar-month boundaries crossed, plus one: 1 Apr to 30 Jun gives 2 + 1 = 3, and
        ' 31 Jan to 1 Feb gives 1 + 1 = 2. A range that ends before it starts gives zero or less,
        ' so it is clamped to 1 to keep the average-sale division defined.
        Dim CountMonth As Double = DateDiff(DateInterval.Month, cdt1, cdt2) + 1
        If CountMonth <= 0 Then
            CountMonth = 1
        End If

        ' thisform is a scratch form whose grid is never shown. It collects per-company rows in
        ' full rupee values during the payment pass and is read back afterwards.
        Dim thisform As New Extra1New
        thisform.MSHFlexGrid1.Visible = False
        thisform.MSHFlexGrid1.Redraw = False
        ' The visible grid gets its 18 headings up front, so rows can appear as companies are
        ' processed. It is cleared and rebuilt from the DataTable at the end.
        myform.MSHFlexGrid1.Visible = True
        myform.MSHFlexGrid1.Redraw = False
        ' The caption gets a bold copy of its own font family and size; a Font's style cannot be
        ' changed on the existing object.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Investment Month Wise Figure In Lakh Net Value From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Company Wise Investment Report ||"
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(18)
        Dim currMonth As String = Format(cdt1, "MMM-yyyy")
        Dim sCaption() As String = {"S.No.", "NAME OF COMPANY", currMonth & "-OP STOCK", "PUR VALUE", "SALES VALUE", "CLOSING STOCK", "DUES IN MARKET", "TOTAL INVESTMENT", "AVG. SALE", "INVESTMENT IN MONTH", "% IN INVESTMENT", "G/D (3 M)", "PROFIT IN VALUE", "PAYMENT RECEIVED IN MARKET", "PAYMENT SEND TO COMPANY", "DIFF PAYMENT SEND IN CO.", "NO OF DUMP PROD (4 M)", "(4 M) DUMP PROD VALUE"}
        ' One width per caption. Both arrays are indexed by the same loop, so they must stay the
        ' same length.
        Dim sCaptionsizes() As Integer = {800, 3500, 1400, 1400, 1400, 1500, 1500, 1600, 1400, 1700, 1500, 2200, 1700, 2200, 2200, 2200, 2500, 2400}
        ' The serial and name columns use alignment 1, and every numeric column uses 7, for both
        ' fixed and normal cells.
        For spc = 0 To sCaption.Length - 1
            myform.MSHFlexGrid1.set_ColWidth(spc, sCaptionsizes(spc))
            If spc > 1 Then
                myform.MSHFlexGrid1.set_ColAlignment(spc, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(spc, 7)
            Else
                myform.MSHFlexGrid1.set_ColAlignment(spc, 1)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(spc, 1)
            End If
        Next
        For spc = 0 To sCaption.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, spc, sCaption(spc))
        Next
        ' Row 0 becomes the fixed heading row, and the current cell is moved to the top-left
        ' corner.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 0
        myform.MSHFlexGrid1.Col = 0

        ReportTitle = "COMPANY WISE INVESTMENT REPORT FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' pmsSetProcess returns a handle, kept in sno. The company loop polls it through
        ' pmsProcessStatus, and pmsCloseProcess receives it when the report is done.
        sno = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportTitle)
        ' Pumps pending messages so the caption changes and the progress window paint before the
        ' long queries block the thread.
        Application.DoEvents()

        With thisform
            Dim PurchaseQty As Double = 0
            Dim OpStockQty As Double = 0
            'Voucher Information
            qty1 = "15"
            qty2 = "Distribution"
            qty11 = "15"
            qty22 = "Transferout"
            qty111 = "4"
            qty222 = "Purchase"
            qty1111 = "4"
            qty2222 = "Transferin"
            OtherQryDate = "Select Max(Sta.Entdate) From Stock As Sta Where Sta.Pno1 = Stock.Pno1 And Sta.Entdate < #" & p_Dt2 & "#"
            SNetrate = "Select First(Stock.Netrate) From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Entdate = (" & OtherQryDate & ")"

            ' Type A opening-stock rows from prodstockopening, with no date filter; paid and free
            ' quantity are summed per product and batch. Amount and Rate are the literal '0', so
            ' their value comes only from the Stock rate lookup in the read loop. Every branch in
            ' ppro returns the same eight columns in the same order (Type2, Type, Prdno, Company,
            ' Qty, Amount, Rate, Batchno), as UNION requires.
            sqlNew = "SELECT '1' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty,'0' As Amount,'0' As Rate,Prodstockopening.Batchno As Batchno FROM (prodstockopening INNER JOIN product ON prodstockopening.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode group by Product.Pno1,Party.Pname,Prodstockopening.Batchno,Prodstockopening.Pno1"
            ' Type A rows dated before p_Dt1 add to the opening position: challans, purchases,
            ' posted transfer-ins, credits, replace-ins, surpluses, releases, and sale, pack and
            ' transfer-out returns. Credit, replace-in and return details count only with Status
            ' 'F'. Their Amount columns are summed but never used for type A, which is valued at
            ' quantity × stock rate.
            q_tin1 = "Select '2' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,'0' As Rate,Challandetail.Batchno As Batchno FROM (((Select * From Challan Where Challan.Sdate < #" & p_Dt1 & "#) As Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
            q_tin2 = "Select '3' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,'0' As Rate,Purchasedetail.Batchno As Batchno FROM (((Select * From purchase Where purchase.Sdate < #" & p_Dt1 & "#) As purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
            q_tin3 = "Select '4' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,'0' As Rate,Transferindetail.Batchno As Batchno FROM (((Select * From Transferin Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginreport = true) As Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
            q_tin4 = "Select '5' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,Sum(creditdetail.Amount - creditdetail.discount) As Amount,'0' As Rate,Creditdetail.Batchno As Batchno FROM (((Select * From Credit Where Credit.Creditdate < #" & p_Dt1 & "#) As Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Creditdetail.Status = 'F' group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
            q_tin5 = "Select '6' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,Sum(replaceindetail.Quantity * replaceindetail.rate1 - replaceindetail.discount) As Amount,'0' As Rate,Replaceindetail.Batchno As Batchno FROM (((Select * From replacein Where replacein.Creditdate < #" & p_Dt1 & "#) As replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where replaceindetail.Status = 'F' group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
            q_tin6 = "Select '7' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amount,'0' As Rate,Surplusdetail.Batchno As Batchno FROM (((Select * From Surplus Where Surplus.Invdate < #" & p_Dt1 & "#) As Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"
            q_tin7 = "Select '8' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,Sum(Releasedetail.Quantity * Releasedetail.rate) As Amount,'0' As Rate,Releasedetail.Batchno As Batchno FROM (((Select * From Release Where Release.Invdate < #" & p_Dt1 & "#) As Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
            q_tin8 = "SELECT '9' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Salesreturndetail.Batchno As Batchno FROM (((Select * From Sale Where Sale.Invdate < #" & p_Dt1 & "#) As Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
            q_tin9 = "SELECT '10' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Packreturndetail.Batchno As Batchno FROM (((Select * From Pack Where Pack.Invdate < #" & p_Dt1 & "#) As Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Packreturndetail.Status = 'F' Group By Party.Pname,product.pno1,PAckreturndetail.Batchno,PAckreturndetail.Pno1"
            q_tin10 = "SELECT '11' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Toutreturndetail.Batchno As Batchno FROM (((Select * From Transferout Where Transferout.Invdate < #" & p_Dt1 & "# And Transferout.postinginreport = true) As Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where toutreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"

            ' Type B rows dated before p_Dt1 reduce the opening position. They cover sales, posted
            ' transfer-outs, debits, replace-outs, holds, shortages, breakages, packs, samples,
            ' and transfer-in and purchase returns. Each subtracts its quantity and qty × stock
            ' rate from opening slots 0 and 1.
            q_tin11 = "Select '12' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(saledetail.Amount - Saledetail.discount) As Amount,'0' As Rate,Saledetail.Batchno As Batchno FROM (((Select * From Sale Where Sale.Invdate < #" & p_Dt1 & "#) As Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
            q_tin12 = "Select '13' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,'0' As Rate,Transferoutdetail.Batchno As Batchno FROM (((Select * From Transferout Where Transferout.Invdate < #" & p_Dt1 & "# And Transferout.postinginreport = true) As Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"
            q_tin13 = "Select '14' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,'0' As Rate,Debitdetail.Batchno As Batchno FROM (((Select * From Debit Where Debit.Creditdate < #" & p_Dt1 & "#) As Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Debitdetail.Status = 'F' group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
            q_tin14 = "Select '15' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,Sum(replaceoutdetail.Quantity * replaceoutdetail.rate - replaceoutdetail.discount) As Amount,'0' As Rate,Replaceoutdetail.Batchno As Batchno FROM (((Select * From replaceout Where replaceout.Invdate < #" & p_Dt1 & "#) As replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
            q_tin15 = "Select '16' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,Sum(holddetail.Quantity * holddetail.rate) As Amount,'0' As Rate,Holddetail.Batchno As Batchno FROM (((Select * From hold Where hold.Invdate < #" & p_Dt1 & "#) As hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
            q_tin16 = "Select '17' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amount,'0' As Rate,Shortagedetail.Batchno As Batchno FROM (((Select * From Shortage Where Shortage.Invdate < #" & p_Dt1 & "#) As Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
            q_tin17 = "Select '18' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,Sum(Breakagedetail.Quantity * Breakagedetail.rate) As Amount,'0' As Rate,Breakagedetail.Batchno As Batchno FROM (((Select * From Breakage Where Breakage.Invdate < #" & p_Dt1 & "#) As Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
            q_tin18 = "Select '19' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,Sum(Packdetail.Quantity * Packdetail.rate - Packdetail.discount) As Amount,'0' As Rate,Packdetail.Batchno As Batchno FROM (((Select * From Pack Where Pack.Invdate < #" & p_Dt1 & "#) As Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
            q_tin19 = "Select '20' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Sampledetail.Batchno As Batchno FROM (((Select * From Sample Where Sample.Invdate < #" & p_Dt1 & "#) As Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
            q_tin20 = "SELECT '21' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Tinreturndetail.Batchno As Batchno FROM (((Select * From Transferin Where Transferin.Sdate < #" & p_Dt1 & "# And Transferin.postinginreport = true) As Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"
            q_tin21 = "SELECT '22' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Purreturndetail.Batchno As Batchno FROM (((Select * From Purchase Where Purchase.Sdate < #" & p_Dt1 & "#) As Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Purreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"

            ' Type C rows are purchases and posted transfer-ins between p_Dt1 and p_Dt2. Amount is
            ' billed quantity × Netrate, which the report shows as PUR AMT. Qty × stock rate
            ' becomes the purchase gross used for closing stock. Company is trimmed in these two
            ' branches only; the read loop trims every name again, so the keys still agree.
            q_tin22 = "Select '23' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Qtybilled * Purchasedetail.Netrate) As Amount,'0' As Rate,Purchasedetail.Batchno As Batchno FROM (((Select * From purchase Where purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
            q_tin23 = "Select '24' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Qtybilled * Transferindetail.Netrate) As Amount,'0' As Rate,Transferindetail.Batchno As Batchno FROM (((Select * From Transferin Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginreport = true) As Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
            ' Type C1 rows are other inward movements in the period: challans, credits,
            ' replace-ins, surpluses, releases, and sale, pack and transfer-out returns. Their
            ' Amount is '0', so they add only quantity and qty × rate, into slots 5 and 6.
            q_tin34 = "Select '25' As Type2,'C1' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,'0' As Amount,'0' As Rate,Challandetail.Batchno As Batchno FROM (((Select * From Challan Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
            q_tin35 = "Select '26' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,'0' As Amount,'0' As Rate,Creditdetail.Batchno As Batchno FROM (((Select * From Credit Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Creditdetail.Status = 'F' group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
            q_tin36 = "Select '27' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,'0' As Amount,'0' As Rate,Replaceindetail.Batchno As Batchno FROM (((Select * From replacein Where replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where replaceindetail.Status = 'F' group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
            q_tin37 = "Select '28' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Surplusdetail.Batchno As Batchno FROM (((Select * From Surplus Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"
            q_tin38 = "Select '29' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Releasedetail.Batchno As Batchno FROM (((Select * From Release Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
            q_tin39 = "SELECT '30' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Salesreturndetail.Batchno As Batchno FROM (((Select * From Sale Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
            q_tin44 = "SELECT '31' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Packreturndetail.Batchno As Batchno FROM (((Select * From Pack Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Packreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Packreturndetail.Batchno,Packreturndetail.Pno1"
            q_tin45 = "SELECT '32' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,'0' As Rate,Toutreturndetail.Batchno As Batchno FROM (((Select * From Transferout Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true) As Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where toutreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"

            ' Type D rows are sales and posted transfer-outs in the period. Amount is quantity ×
            ' Netrate, the company's SALE AMT. Qty × stock rate is the sale gross subtracted from
            ' closing stock.
            q_tin46 = "Select '33' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(Saledetail.Quantity * Saledetail.Netrate) As Amount,'0' As Rate,Saledetail.Batchno As Batchno FROM (((Select * From Sale Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
            q_tin47 = "Select '34' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Netrate) As Amount,'0' As Rate,Transferoutdetail.Batchno As Batchno FROM (((Select * From Transferout Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true) As Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"
            ' Type D1 rows are other outward movements in the period, quantity only: debits,
            ' replace-outs, holds, shortages, breakages, packs, samples, and transfer-in and
            ' purchase returns. They reduce closing quantity and value through slots 10 and 11.
            q_tin48 = "Select '35' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,'0' As Amount,'0' As Rate,Debitdetail.Batchno As Batchno FROM (((Select * From Debit Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Debitdetail.Status = 'F' group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
            q_tin49 = "Select '36' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,'0' As Amount,'0' As Rate,Replaceoutdetail.Batchno As Batchno FROM (((Select * From replaceout Where replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
            q_tin50 = "Select '37' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Holddetail.Batchno As Batchno FROM (((Select * From hold Where hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
            q_tin51 = "Select '38' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Shortagedetail.Batchno As Batchno FROM (((Select * From Shortage Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
            q_tin52 = "Select '39' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Breakagedetail.Batchno As Batchno FROM (((Select * From Breakage Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
            q_tin53 = "Select '40' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Packdetail.Batchno As Batchno FROM (((Select * From Pack Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
            q_tin54 = "Select '41' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,'0' As Rate,Sampledetail.Batchno As Batchno FROM (((Select * From Sample Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where 1=1 GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
            ' These two branches also compute a Rate from Stock for the product and batch. The
            ' read loop replaces it with a cached or freshly looked-up batch rate when one exists,
            ' and otherwise keeps it.
            q_tin55 = "SELECT '42' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Netrate) From Stock Where Stock.Pno1 = Tinreturndetail.Pno1 And Stock.Batchno = Tinreturndetail.Batchno) As Rate,Tinreturndetail.Batchno As Batchno FROM (((Select * From Transferin Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferin.postinginreport = true) As Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"
            q_tin56 = "SELECT '43' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Netrate) From Stock Where Stock.Pno1 = Purreturndetail.Pno1 And Stock.Batchno = Purreturndetail.Batchno) As Rate,Purreturndetail.Batchno As Batchno FROM (((Select * From Purchase Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Purreturndetail.Status = 'F' Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"

            q_tin57 = "SELECT '44' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno) INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Adjustvalue.Totype = '" & qty2 & "' And Adjustvalue.type = (" & Val(qty1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Sale.Gross > (0) Group By Party.Pname,product.pno1"
            q_tin58 = "SELECT '45' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Adjustvalue.Totype = '" & qty22 & "' And Adjustvalue.Type = (" & Val(qty11) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferout.Gross > (0) And Transferout.postinginreport = true Group By Party.Pname,product.pno1"
            ' Type F rows apply the same proportional split to voucher debits adjusted against
            ' purchases and posted transfer-ins, giving the amount paid per product.
            q_tin59 = "SELECT '46' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Adjustvalue.Totype = '" & qty222 & "' And Adjustvalue.type = (" & Val(qty111) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0) Group By Party.Pname,product.pno1"
            q_tin60 = "SELECT '47' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode Where Adjustvalue.Totype = '" & qty2222 & "' And Adjustvalue.type = (" & Val(qty1111) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true Group By Party.Pname,product.pno1"

            ' P_RTYPE picks the movement sources. 3 takes every branch. 2 leaves out the sale and
            ' purchase branches and their returns, keeping the transfer ones. 1 leaves out the
            ' transfer branches and their returns. Any other value leaves ppro empty, its Open
            ' fails silently, and the stock pass adds nothing. Each branch has its own Type2
            ' literal, so UNION's duplicate removal never merges equal figures from different
            ' sources.
            If P_RTYPE = 3 Then
                ppro = sqlNew & " UNION " & q_tin2 & " UNION " & q_tin1 & " UNION " & q_tin18 & " UNION " & q_tin19 & " UNION " & q_tin20 & " UNION " & q_tin21 & " UNION " & q_tin3 & " UNION " & q_tin4 & " UNION " & q_tin5 & " UNION " & q_tin6 & " UNION " & q_tin7 & " UNION " & q_tin8 & " UNION " & q_tin9 & " UNION " & q_tin10 & " UNION " & q_tin11 & " UNION " & q_tin12 & " UNION " & q_tin13 & " UNION " & q_tin14 & " UNION " & q_tin15 & " UNION " & q_tin16 & " UNION " & q_tin17 & " UNION " & q_tin22 & " UNION " & q_tin23 & " UNION " & q_tin46 & " UNION " & q_tin47 & " UNION " & q_tin57 & " UNION " & q_tin58 & " UNION " & q_tin59 & " UNION " & q_tin60 & " UNION " & q_tin34 & " UNION " & q_tin35 & " UNION " & q_tin36 & " UNION " & q_tin37 & " UNION " & q_tin38 & " UNION " & q_tin39 & " UNION " & q_tin44 & " UNION " & q_tin45 & " UNION " & q_tin48 & " UNION " & q_tin49 & " UNION " & q_tin50 & " UNION " & q_tin51 & " UNION " & q_tin52 & " UNION " & q_tin53 & " UNION " & q_tin54 & " UNION " & q_tin55 & " UNION " & q_tin56
            ElseIf P_RTYPE = 2 Then
                ppro = sqlNew & " UNION " & q_tin1 & " UNION " & q_tin18 & " UNION " & q_tin19 & " UNION " & q_tin20 & " UNION " & q_tin3 & " UNION " & q_tin4 & " UNION " & q_tin5 & " UNION " & q_tin6 & " UNION " & q_tin7 & " UNION " & q_tin9 & " UNION " & q_tin10 & " UNION " & q_tin12 & " UNION " & q_tin13 & " UNION " & q_tin14 & " UNION " & q_tin15 & " UNION " & q_tin16 & " UNION " & q_tin17 & " UNION " & q_tin23 & " UNION " & q_tin47 & " UNION " & q_tin58 & " UNION " & q_tin60 & " UNION " & q_tin34 & " UNION " & q_tin35 & " UNION " & q_tin36 & " UNION " & q_tin37 & " UNION " & q_tin38 & " UNION " & q_tin44 & " UNION " & q_tin45 & " UNION " & q_tin48 & " UNION " & q_tin49 & " UNION " & q_tin50 & " UNION " & q_tin51 & " UNION " & q_tin52 & " UNION " & q_tin53 & " UNION " & q_tin54 & " UNION " & q_tin55
            ElseIf P_RTYPE = 1 Then
                ppro = sqlNew & " UNION " & q_tin1 & " UNION " & q_tin18 & " UNION " & q_tin19 & " UNION " & q_tin21 & " UNION " & q_tin2 & " UNION " & q_tin4 & " UNION " & q_tin5 & " UNION " & q_tin6 & " UNION " & q_tin7 & " UNION " & q_tin8 & " UNION " & q_tin9 & " UNION " & q_tin11 & " UNION " & q_tin13 & " UNION " & q_tin14 & " UNION " & q_tin15 & " UNION " & q_tin16 & " UNION " & q_tin17 & " UNION " & q_tin22 & " UNION " & q_tin46 & " UNION " & q_tin57 & " UNION " & q_tin59 & " UNION " & q_tin34 & " UNION " & q_tin35 & " UNION " & q_tin36 & " UNION " & q_tin37 & " UNION " & q_tin38 & " UNION " & q_tin39 & " UNION " & q_tin44 & " UNION " & q_tin48 & " UNION " & q_tin49 & " UNION " & q_tin50 & " UNION " & q_tin51 & " UNION " & q_tin52 & " UNION " & q_tin53 & " UNION " & q_tin54 & " UNION " & q_tin56
            End If

            ' Yields one row per selected company, with Amount '0' and Type 'P', so every company
            ' reaches the payment pass even without payment records. 'P' sorts after E to H, so it
            ' is each company's last row, and it matches no Select Case branch.
            ' First(Product.Pno1) only fills the column.
            AmountRate = "Select '1' As Type2,'P' As Type,First(Product.Pno1) As Prdno,Party.Pname As Company,'0' As Amount From Product INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party On Product.Company = Party.Pcode Group By Party.Pname"
            ' n_tin22 to n_tin25 repeat the E and F apportioning, with the filters moved into
            ' derived tables. Their per-product amounts feed each company's collection and payment
            ' totals.
            n_tin22 = "SELECT '2' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount FROM (((((Select * From Moneydetail Where Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Moneydetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty2 & "' And Adjustvalue.type = (" & Val(qty1) & ") And adjustvalue.amount > (0)) As adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Sale Where Sale.Gross > (0)) As Sale ON adjustvalue.tono = Sale.invno) INNER JOIN Saledetail ON Sale.invno = Saledetail.invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode group by Product.Pno1,party.pname"
            n_tin23 = "SELECT '3' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount FROM (((((Select * From Moneydetail Where Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Moneydetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty22 & "' And Adjustvalue.Type = (" & Val(qty11) & ") And adjustvalue.amount > (0)) As adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Transferout Where Transferout.Gross > (0) And Transferout.postinginreport = true) As Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY product.pno1, party.pname"
            n_tin24 = "SELECT '4' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM (((((Select * From Voucherdetail Where Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Voucherdetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty222 & "' And Adjustvalue.type = (" & Val(qty111) & ") And adjustvalue.amount > (0)) As adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Purchase Where Purchase.Gross > (0)) As Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY product.pno1, party.pname"
            n_tin25 = "SELECT '5' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM (((((Select * From Voucherdetail Where Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Voucherdetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty2222 & "' And Adjustvalue.type = (" & Val(qty1111) & ") And adjustvalue.amount > (0)) As adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Transferin Where Transferin.Gross > (0) And Transferin.postinginreport = true) As Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY product.pno1, party.pname"
            ' Type G sums purchase and posted transfer-in line values with tax for everything
            ' dated up to p_Dt2, with no lower bound: the company's total owed on purchases.
            n_tin26 = "Select '6' As Type2,'G' As Type ,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax) As Amount FROM (((Select * From purchase Where Purchase.Sdate <= #" & p_Dt2 & "#) As purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY party.pname,Product.Pno1"
            n_tin27 = "Select '7' As Type2,'G' As Type,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax) As Amount FROM (((Select * From Transferin Where Transferin.Sdate <= #" & p_Dt2 & "# And Transferin.postinginreport = true) As Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY party.pname,Product.Pno1"
            ' Type H sums the adjusted purchase and transfer-in amounts from vouchers with a zero
            ' credit amount, up to p_Dt2. A company's G total minus its H total becomes
            ' OUTSTANDINGS and the dues in market.
            n_tin28 = "SELECT '8' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM (((((Select * From Voucherdetail Where Val(Voucherdetail.Cramount) = '0' And Voucherdetail.Mdate <= #" & p_Dt2 & "#) As Voucherdetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty222 & "' And val(Adjustvalue.type) = '" & qty111 & "' And adjustvalue.amount > (0)) As adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Purchase Where Purchase.Gross > (0)) As Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY product.pno1, party.pname"
            n_tin29 = "SELECT '9' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM (((((Select * From Voucherdetail Where Val(Voucherdetail.Cramount) = '0' And Voucherdetail.Mdate <= #" & p_Dt2 & "#) As Voucherdetail INNER JOIN (Select * From adjustvalue Where Adjustvalue.Totype = '" & qty2222 & "' And val(Adjustvalue.type) = '" & qty1111 & "' And adjustvalue.amount > (0)) As adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN (Select * From Transferin Where Transferin.Gross > (0) And Transferin.postinginreport = true) As Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN (Select * From Party Where Party.Pcode IN(" & P_TCOMP & ")) As Party ON product.company = party.pcode GROUP BY product.pno1, party.pname"

            ' The payment query follows the same P_RTYPE split: 1 keeps the sale and purchase
            ' sides, 2 the transfer sides, 3 both. Any other value leaves pdata empty.
            If P_RTYPE = 3 Then
                pdata = AmountRate & " UNION " & n_tin22 & " UNION " & n_tin23 & " UNION " & n_tin24 & " UNION " & n_tin25 & " UNION " & n_tin26 & " UNION " & n_tin27 & " UNION " & n_tin28 & " UNION " & n_tin29 & " "
            ElseIf P_RTYPE = 2 Then
                pdata = AmountRate & " UNION " & n_tin23 & "  UNION " & n_tin25 & " UNION " & n_tin27 & " UNION " & n_tin29
            ElseIf P_RTYPE = 1 Then
                pdata = AmountRate & " UNION " & n_tin22 & "  UNION " & n_tin24 & " UNION " & n_tin26 & " UNION " & n_tin28
            End If

            ppro = Replace(ppro, "party.pcode IN(", "party.pcode IN(", 1, -1, CompareMethod.Text)
            pdata = Replace(pdata, "party.pname IN(", "party.pcode IN(", 1, -1, CompareMethod.Text)
            ' "__ALL_COMPANIES__" cannot work as an IN list, so it is stripped from the SQL. The
            ' first pattern removes "AND/WHERE party.pcode IN(__ALL_COMPANIES__)" wherever it
            ' appears, including inside each derived Party table, which then returns every party.
            ' The second pattern rewrites any remaining filtered Party join into a plain join.
            ' Both are case-insensitive through (?i) and must track any change to how the joins
            ' are written.
            If P_TCOMP = "__ALL_COMPANIES__" Then
                ppro = Regex.Replace(ppro, "(?i)\s*(AND|WHERE)\s+party\.pcode\s+IN\(__ALL_COMPANIES__\)", " ")
                ppro = Regex.Replace(ppro, "(?i)INNER\s+JOIN\s*\(\s*Select\s+\*\s+From\s+Party\s+Where\s+Party\.Pcode\s+IN\(__ALL_COMPANIES__\)\s*\)\s+As\s+Party\s+ON\s+product\.company\s*=\s*party\.pcode", " INNER JOIN Party ON product.company = party.pcode ")
                pdata = Regex.Replace(pdata, "(?i)\s*(AND|WHERE)\s+party\.pcode\s+IN\(__ALL_COMPANIES__\)", " ")
                pdata = Regex.Replace(pdata, "(?i)INNER\s+JOIN\s*\(\s*Select\s+\*\s+From\s+Party\s+Where\s+Party\.Pcode\s+IN\(__ALL_COMPANIES__\)\s*\)\s+As\s+Party\s+ON\s+product\.company\s*=\s*party\.pcode", " INNER JOIN Party ON product.company = party.pcode ")
            End If

            ' The scratch grid has 17 columns: 0 company, 1-3 opening qty/amount/%, 4-6 purchase,
            ' 7-9 sale, 10-12 closing, 13 collections, 14 payments, 15 outstandings, 16 purchase
            ' gross. The read-back later takes columns 2, 5, 8, 11, 13, 14 and 15 by index, so
            ' these positions must not move.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.Cols = 17

            .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "OP STOCK QTY")
            .MSHFlexGrid1.set_ColWidth(1, 1600)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "OP STOCK AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1600)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "OP STOCK %")
            .MSHFlexGrid1.set_ColWidth(3, 1400)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR QTY")
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "PUR AMT")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "PUR %")
            .MSHFlexGrid1.set_ColWidth(6, 1000)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "SALE QTY")
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "SALE AMT")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "SALES %")
            .MSHFlexGrid1.set_ColWidth(9, 1000)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "CL STOCK QTY")
            .MSHFlexGrid1.set_ColWidth(10, 1600)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 11, "CL STOCK AMT")
            .MSHFlexGrid1.set_ColWidth(11, 1600)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 12, "CL STOCK %")
            .MSHFlexGrid1.set_ColWidth(12, 1250)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 13, "COLLECTIONS")
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 14, "PAYMENTS")
            .MSHFlexGrid1.set_ColWidth(14, 1500)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(14, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 15, "OUTSTANDINGS")
            .MSHFlexGrid1.set_ColWidth(15, 1700)
            .MSHFlexGrid1.set_ColAlignment(15, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(15, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 16, "PUR GROSS")
            .MSHFlexGrid1.set_ColWidth(16, 1700)
            .MSHFlexGrid1.set_ColAlignment(16, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(16, 7)

            currRec = 0
            rsOthers = Nothing
            rsOthers = New Recordset

            ' Rows come out ordered by company, type and product. The aggregation is keyed by
            ' dictionaries, so the totals do not depend on that order.
            rsOthers.Open(ppro & " Order By Company,Type,Prdno", cnObj, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Dim rsStock As Recordset
            If rsOthers.State = 1 Then
                Do While Not rsOthers.EOF
                    ' A null quantity, amount or rate from any branch counts as zero, so it cannot
                    ' turn a sum into null.
                    If Not IsDBNull(rsOthers.Fields("Qty").Value) Then
                        ItemQty = rsOthers.Fields("Qty").Value
                    Else
                        ItemQty = 0
                    End If
                    If Not IsDBNull(rsOthers.Fields("Amount").Value) Then
                        ItemAmount = rsOthers.Fields("Amount").Value
                    Else
                        ItemAmount = 0
                    End If
                    If Not IsDBNull(rsOthers.Fields("Rate").Value) Then
                        ItemRate = rsOthers.Fields("Rate").Value
                    Else
                        ItemRate = 0
                    End If
                    sBatchNo = ""
                    ' Batch numbers are trimmed so that padded and unpadded values share a key.
                    If Not IsDBNull(rsOthers.Fields("Batchno").Value) Then sBatchNo = Trim(rsOthers.Fields("Batchno").Value)

                    ' lkey joins the product number with the upper-cased batch, so batches
                    ' differing only in letter case share one cached rate.
                    lkey = Trim(rsOthers.Fields("Prdno").Value) & "|" & UCase(sBatchNo)
                    ' A cached rate wins. Otherwise, for a positive product number with a batch,
                    ' the first Stock Netrate for that product and trimmed batch replaces the
                    ' query's Rate. Rows without a batch, or with a non-positive product, keep the
                    ' query's own Rate and are never cached.
                    If productAmountrate.ContainsKey(lkey) Then
                        ItemRate = productAmountrate(lkey)
                    Else
                        If Val(rsOthers.Fields("Prdno").Value) > 0 And sBatchNo <> "" Then
                            rsStock = New Recordset
                            ' Single quotes in the batch are doubled so the value stays inside the
                            ' SQL string literal. The product number goes in through Val as a bare
                            ' number.
                            sStockQry = "Select First(Stock.Netrate) As Netrate From Stock Where Stock.Pno1 = " & Val(rsOthers.Fields("Prdno").Value) & " And Ltrim(Rtrim(Stock.Batchno)) = '" & Replace(sBatchNo, "'", "''") & "'"
                            rsStock.Open(sStockQry, cnObj, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                            If Not rsStock.EOF Then
                                If Not IsDBNull(rsStock.Fields("Netrate").Value) Then ItemRate = Val(rsStock.Fields("Netrate").Value)
                            End If
                            ' Each lookup recordset is closed straight away, because a new one is
                            ' opened for every uncached batch.
                            If rsStock.State = 1 Then rsStock.Close()
                            ' The rate is cached even when Stock returned no usable row. Later
                            ' rows for the same key then reuse the rate found for the first row,
                            ' without another query.
                            productAmountrate.Add(lkey, ItemRate)
                        End If
                    End If

                    ' Quantity × resolved rate, rounded to two decimals by formatting and
                    ' converting back to Double: 3 × 10.126 = 30.378 becomes 30.38.
                    TotalValue = Val(ItemQty) * Val(ItemRate)
                    TotalValue = Format(Val(TotalValue), "########0.00")

                    ' The company is upper-cased and trimmed so that names spaced or cased
                    ' differently by different branches fall into one bucket.
                    pkey = UCase(Trim(rsOthers.Fields("Company").Value))
                    skey = pkey & "|" & Trim(rsOthers.Fields("Prdno").Value)
                    ' Every company-product pair gets a rateamt entry, even from E and F rows.
                    If Not rateamt.ContainsKey(skey) Then rateamt.Add(skey, 0)

                    ' Inward types add and outward types subtract the rounded qty × rate. E and F
                    ' rows fall through both tests and leave the net value at its current amount.
                    If rsOthers.Fields("Type").Value = "A" Or rsOthers.Fields("Type").Value = "C" Or rsOthers.Fields("Type").Value = "C1" Then
                        rateamt(skey) = Val(rateamt(skey)) + Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "B" Or rsOthers.Fields("Type").Value = "D" Or rsOthers.Fields("Type").Value = "D1" Then
                        rateamt(skey) = Val(rateamt(skey)) - Val(TotalValue)
                    End If

                    ' Arrays are reference types, so changes made through oSortListItem after it
                    ' is added update the dictionary's entry directly. ReDim (11) gives slots 0 to
                    ' 11.
                    If AmtDataCmp.ContainsKey(pkey) Then
                        oSortListItem = AmtDataCmp(pkey)
                    Else
                        ReDim oSortListItem(11)
                        AmtDataCmp.Add(pkey, oSortListItem)
                    End If

                    ' Opening slots 0 and 1 take A minus B. C and D also keep their Amount column
                    ' in slots 3 and 8, which the report shows as purchase and sale amount.
                    If rsOthers.Fields("Type").Value = "A" Then
                        oSortListItem(0) = Val(oSortListItem(0)) + Val(ItemQty)
                        oSortListItem(1) = Val(oSortListItem(1)) + Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "B" Then
                        oSortListItem(0) = Val(oSortListItem(0)) - Val(ItemQty)
                        oSortListItem(1) = Val(oSortListItem(1)) - Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "C" Then
                        oSortListItem(2) = Val(oSortListItem(2)) + Val(ItemQty)
                        oSortListItem(3) = Val(oSortListItem(3)) + Val(ItemAmount)
                        oSortListItem(4) = Val(oSortListItem(4)) + Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "C1" Then
                        oSortListItem(5) = Val(oSortListItem(5)) + Val(ItemQty)
                        oSortListItem(6) = Val(oSortListItem(6)) + Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "D" Then
                        oSortListItem(7) = Val(oSortListItem(7)) + Val(ItemQty)
                        oSortListItem(8) = Val(oSortListItem(8)) + Val(ItemAmount)
                        oSortListItem(9) = Val(oSortListItem(9)) + Val(TotalValue)
                    ElseIf rsOthers.Fields("Type").Value = "D1" Then
                        oSortListItem(10) = Val(oSortListItem(10)) + Val(ItemQty)
                        oSortListItem(11) = Val(oSortListItem(11)) + Val(TotalValue)
                    End If

                    ' The grand totals mirror the per-company slots. E and F rows add only their
                    ' apportioned amounts, to collection and payment.
                    If rsOthers.Fields("Type").Value = "A" Then
                        TotalOpeningStockQty = Val(TotalOpeningStockQty) + Val(ItemQty)
                        TotalOpeningStockValue = Val(TotalOpeningStockValue) + Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "B" Then
                        TotalOpeningStockQty = Val(TotalOpeningStockQty) - Val(ItemQty)
                        TotalOpeningStockValue = Val(TotalOpeningStockValue) - Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "C" Then
                        TotalPurchaseQty = Val(TotalPurchaseQty) + Val(ItemQty)
                        TotalPurchaseValue = Val(TotalPurchaseValue) + Val(ItemAmount)
                        TotalPurchaseGross = Val(TotalPurchaseGross) + Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "C1" Then
                        TotalPurchaseQty_1 = Val(TotalPurchaseQty_1) + Val(ItemQty)
                        TotalPurchaseValue_1 = Val(TotalPurchaseValue_1) + Val(ItemAmount)
                        TotalPurchaseGross_1 = Val(TotalPurchaseGross_1) + Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "D" Then
                        TotalSaleQty = Val(TotalSaleQty) + Val(ItemQty)
                        TotalSaleValue = Val(TotalSaleValue) + Val(ItemAmount)
                        TotalSaleGross = Val(TotalSaleGross) + Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "D1" Then
                        TotalSaleQty_1 = Val(TotalSaleQty_1) + Val(ItemQty)
                        TotalSaleValue_1 = Val(TotalSaleValue_1) + Val(ItemAmount)
                        TotalSaleGross_1 = Val(TotalSaleGross_1) + Val(TotalValue)

                    ElseIf rsOthers.Fields("Type").Value = "E" Then
                        TotalCollectionValue = Val(TotalCollectionValue) + Val(ItemAmount)

                    ElseIf rsOthers.Fields("Type").Value = "F" Then
                        TotalPaymentValue = Val(TotalPaymentValue) + Val(ItemAmount)
                    End If
                    ' Recalculated on every row, so after the loop it equals opening value + C and
                    ' C1 gross − D and D1 gross. For 1,000 opening, 500 C, 100 C1, 700 D and 50 D1
                    ' it is 850. It is the denominator for every company's closing-stock share.
                    TotalClosingStockValue = Val(TotalOpeningStockValue) + Val(TotalPurchaseGross) + Val(TotalPurchaseGross_1) - Val(TotalSaleGross) - Val(TotalSaleGross_1)
                    rsOthers.MoveNext()
                Loop

            End If

            currRow = 0
            rsRecordset = Nothing
            rsRecordset = New Recordset

            ' Ordering by Company keeps each company's rows together. The change test between
            ' pcomp and pccode relies on this to start a scratch row only once per company.
            rsRecordset.Open(pdata & " Order By Company,Type", cnObj, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            spc = 0
            Dim sCmpKey As String
            Dim mrow As Integer
            Dim Op_Stock_Value, Pur_Value, Sale_Value, Closing_Value, Dues_Value, Investment, AvgMonthSale, InvestMonths, InvestPer, goodmind As Double
            Dim Remark As String
            If rsRecordset.State = 1 Then
                Do While Not rsRecordset.EOF
                    spc = spc + 1
                    KeyCount = spc
                    ' When pmsProcessStatus returns True, the method returns at once and none of
                    ' the later rendering runs.
                    If pmsProcessStatus(sno, "") = True Then
                        Exit Sub
                    End If

                    RecordNo = "Gathering Information....."
                    ' Only while the scratch grid still has just its header, that is on the first
                    ' payment record, six summary rows with the grand totals are added. The first
                    ' five have bold labels and the payment row is shaded. Read-back later skips
                    ' these rows by their exact labels.
                    If .MSHFlexGrid1.Rows = 1 Then
                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1

                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "OP STOCK AMT")
                        ' Column 1 holds each grand total to two decimals. TOTAL SALES here is the
                        ' Netrate amount, not the gross used for closing stock.
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalOpeningStockValue), "########0.00"))

                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "TOTAL PURCHASE")
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalPurchaseValue), "########0.00"))

                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "TOTAL SALES")
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalSaleValue), "########0.00"))

                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "CL STOCK AMT")
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalClosingStockValue), "########0.00"))

                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "TOTAL COLLECTION")
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalCollectionValue), "########0.00"))

                        rec = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rec + 1
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 0
                        ' Only the TOTAL PAYMENT row's two cells are shaded yellow, each by moving
                        ' the current cell before setting its colour.
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, "TOTAL PAYMENT")

                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 1
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(TotalPaymentValue), "########0.00"))
                    End If

                    ' A null company keeps the previous name, so that record counts toward the
                    ' prior company.
                    If Not IsDBNull(rsRecordset.Fields("Company").Value) Then pcomp = rsRecordset.Fields("Company").Value
                    If Not IsDBNull(rsRecordset.Fields("Amount").Value) Then
                        ' Formatting and then assigning to a Double rounds the amount to two
                        ' decimals.
                        Total_Amount_Company = Format(Val(rsRecordset.Fields("Amount").Value), "########0.00")
                    Else
                        Total_Amount_Company = 0
                    End If

                    ' A new company name starts a new scratch row. With lineFlag 0 the previous
                    ' company was written, so a row is appended, plus one blank separator row
                    ' before the first company. With lineFlag 1 the previous company never passed
                    ' the filters, so its row index is reused and its name overwritten.
                    If pcomp <> pccode Then
                        If lineFlag = 0 Then
                            If pccode = "" Then
                                rec = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = rec + 1
                            End If
                            rec = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rec + 1
                            lineFlag = 1
                        End If
                        ' Column 0 takes the company name as read, while the dictionary keys use
                        ' the upper-cased, trimmed form.
                        .MSHFlexGrid1.set_TextMatrix(rec, 0, rsRecordset.Fields("Company").Value)

                        .MSHFlexGrid1.FillStyle = lRecInMemory

                        ' The selection spans the new row from column 1 to the last column before
                        ' "0.00" is written as its starting text.
                        .MSHFlexGrid1.Row = rec
                        .MSHFlexGrid1.Col = 1
                        .MSHFlexGrid1.RowSel = rec
                        .MSHFlexGrid1.ColSel = .MSHFlexGrid1.Cols - 1
                        .MSHFlexGrid1.Text = "0.00"

                        ' Every per-company accumulator is reset, so figures from the previous
                        ' company cannot carry into this one.
                        currRec = 0
                        ClosingStockValue = 0
                        ClosingStockQty = 0
                        TotalPurchasePaid = 0
                        TotalPurchasePer_1 = 0
                        TotalPurchaseDues = 0
                        TotalPaymentper = 0
                        TotalSalePer_1 = 0
                        TotalCollectionper = 0
                        RealizationPer = 0
                        SaleGross = 0
                        SaleValue = 0
                        SaleQty = 0
                        SaleQty_1 = 0
                        SaleValue_1 = 0
                        PurchaseQty_1 = 0
                        PurchaseValue_1 = 0
                        OpStockQty = 0
                        OpStockValue = 0
                        PurchaseQty = 0
                        PurchaseValue = 0
                        PurchaseGross = 0
                        TotalCollectionper = 0
                        RealizationPer = 0
                        Type_1 = 0

                        ' pkey must be built exactly as in the first pass, upper-cased and
                        ' trimmed, for the AmtDataCmp lookup to find the company.
                        pkey = UCase(Trim(pcomp))

                        ' Type_1 becomes non-zero only for companies with first-pass stock data.
                        ' It lets such a company be written even when none of its payment rows is
                        ' positive.
                        If AmtDataCmp.ContainsKey(pkey) Then
                            oSortListItem = AmtDataCmp(pkey)
                            Type_1 = 5

                            OpStockQty = Val(oSortListItem(0))
                            OpStockValue = Val(oSortListItem(1))
                            PurchaseQty = Val(oSortListItem(2))
                            PurchaseValue = Val(oSortListItem(3))
                            PurchaseGross = Val(oSortListItem(4))
                            PurchaseQty_1 = Val(oSortListItem(5))
                            PurchaseValue_1 = Val(oSortListItem(6))
                            SaleQty = Val(oSortListItem(7))
                            SaleValue = Val(oSortListItem(8))
                            SaleGross = Val(oSortListItem(9))
                            SaleQty_1 = Val(oSortListItem(10))
                            SaleValue_1 = Val(oSortListItem(11))

                            ' Closing quantity is opening + C1 + C qty − D − D1 qty. Closing value
                            ' uses the same signs on the value slots, for example 1,000 + 100 +
                            ' 500 − 700 − 50 = 850.
                            ClosingStockQty = Val(OpStockQty) + Val(PurchaseQty_1) + Val(PurchaseQty) - Val(SaleQty) - Val(SaleQty_1)

                            ClosingStockValue = Val(OpStockValue) + Val(PurchaseValue_1) + Val(PurchaseGross) - Val(SaleGross) - Val(SaleValue_1)

                        End If
                    End If
                    ' pccode is updated only after the comparison, so the next record is compared
                    ' with this one.
                    If Not IsDBNull(rsRecordset.Fields("Company").Value) Then pccode = rsRecordset.Fields("Company").Value

                    ' E adds to collections, F to payments, G to purchase value owed and H to
                    ' purchase value paid; the 'P' row adds nothing.
                    Select Case rsRecordset.Fields("Type").Value
                        Case "E"
                            TotalCollectionper = Val(TotalCollectionper) + Val(Total_Amount_Company)
                        Case "F"
                            TotalPaymentper = Val(TotalPaymentper) + Val(Total_Amount_Company)
                        Case "G"
                            TotalPurchaseDues = Val(TotalPurchaseDues) + Val(Total_Amount_Company)
                        Case "H"
                            TotalPurchasePaid = Val(TotalPurchasePaid) + Val(Total_Amount_Company)
                    End Select

                    ' A company's row is written when it has stock data or the current amount is
                    ' positive. When P_RT is non-zero, it is also written only if closing quantity
                    ' is above zero. Each qualifying record rewrites the whole row with the
                    ' running totals, so the row ends with the totals as of the company's last
                    ' qualifying record.
                    If Type_1 > 0 Or Total_Amount_Company > 0 Then
                        If P_RT = 0 Or Val(ClosingStockQty) > 0 Then

                            .MSHFlexGrid1.set_TextMatrix(rec, 1, Format(Val(OpStockQty), "########0.0###"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 2, Format(Val(OpStockValue), "########0.00"))
                            ' Each share is the company's value over the grand total × 100, left
                            ' at 0 when either is not positive: 25,000 of 100,000 gives 25.00.
                            OPStockValueper = 0
                            If OpStockValue > 0 Then
                                If TotalOpeningStockValue > 0 Then
                                    OPStockValueper = Val(OpStockValue) / Val(TotalOpeningStockValue) * 100
                                End If
                            End If

                            .MSHFlexGrid1.set_TextMatrix(rec, 3, Format(Val(OPStockValueper), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 4, Format(Val(PurchaseQty), "########0.0###"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 5, Format(Val(PurchaseValue), "########0.00"))
                            TotalPurchasePer = 0
                            ' The purchase and sale shares read back the two-decimal cell just
                            ' written, rather than the raw Double.
                            If Val(.MSHFlexGrid1.get_TextMatrix(rec, 5)) > 0 Then
                                If TotalPurchaseValue > 0 Then
                                    TotalPurchasePer = Val(.MSHFlexGrid1.get_TextMatrix(rec, 5)) / Val(TotalPurchaseValue) * 100
                                End If
                            End If
                            .MSHFlexGrid1.set_TextMatrix(rec, 6, Format(Val(TotalPurchasePer), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 7, Format(Val(SaleQty), "########0.0###"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 8, Format(Val(SaleValue), "########0.00"))
                            TotalSalePer = 0
                            If Val(.MSHFlexGrid1.get_TextMatrix(rec, 8)) > 0 Then
                                If TotalSaleValue > 0 Then
                                    TotalSalePer = Val(.MSHFlexGrid1.get_TextMatrix(rec, 8)) / Val(TotalSaleValue) * 100
                                End If
                            End If
                            .MSHFlexGrid1.set_TextMatrix(rec, 9, Format(Val(TotalSalePer), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 10, Format(Val(ClosingStockQty), "########0.0###"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 11, Format(Val(ClosingStockValue), "########0.00"))

                            ClosingStockPer = 0
                            If ClosingStockValue > 0 Then
                                If TotalClosingStockValue > 0 Then
                                    ClosingStockPer = Val(ClosingStockValue) / Val(TotalClosingStockValue) * 100
                                End If
                            End If

                            .MSHFlexGrid1.set_TextMatrix(rec, 12, Format(Val(ClosingStockPer), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 13, Format(Val(TotalCollectionper), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 14, Format(Val(TotalPaymentper), "########0.00"))
                            ' G minus H: purchase value still unpaid. It is shown as OUTSTANDINGS
                            ' and used as the dues figure below.
                            ProfitPerValue = Val(TotalPurchaseDues) - Val(TotalPurchasePaid)
                            .MSHFlexGrid1.set_TextMatrix(rec, 15, Format(Val(ProfitPerValue), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rec, 16, Format(Val(TotalPurchaseDues), "########0.00"))
                            ' sCmpKey keys the visible-grid row by the upper-cased, trimmed name,
                            ' while the displayed name is pccode as read.
                            sCmpKey = UCase(Trim(pccode))
                            'Figures in lakh
                            Op_Stock_Value = Val(OpStockValue) / 100000
                            Pur_Value = Val(PurchaseValue) / 100000
                            Sale_Value = Val(SaleValue) / 100000
                            Closing_Value = Val(ClosingStockValue) / 100000
                            Dues_Value = Val(ProfitPerValue) / 100000
                            ' Investment is closing stock plus dues, both in lakh: 2,50,000
                            ' closing and 1,50,000 dues give 2.50 + 1.50 = 4.00.
                            Investment = Val(Closing_Value) + Val(Dues_Value)
                            ' The average monthly sale divides the period's sale by CountMonth,
                            ' and investment months is investment over that average. For 6.00 lakh
                            ' over 3 months the average is 2.00, and a 4.00 investment gives 2.00
                            ' months. Months stay 0 when the average is not positive.
                            AvgMonthSale = Val(Sale_Value) / Val(CountMonth)
                            InvestMonths = 0
                            InvestPer = 0
                            goodmind = 0
                            Remark = "G"
                            If Val(AvgMonthSale) > 0 Then
                                InvestMonths = Val(Investment) / Val(AvgMonthSale)
                            End If
                            ' The threshold is 45 days of average sale (average / 30 × 45). With a
                            ' 2.00 average it is 3.00, so a 4.00 investment marks the company D,
                            ' otherwise G. InvestPer is the average sale as a percentage of
                            ' investment: 2.00 / 4.00 × 100 = 50.00.
                            goodmind = Val(AvgMonthSale) / 30 * 45

                            If Val(Investment) > Val(goodmind) Then
                                Remark = "D"
                            End If
                            If Val(Investment) <> 0 Then
                                InvestPer = Val(AvgMonthSale) / Val(Investment) * 100
                            End If
                            ' The visible grid gets one row per company key. The first write
                            ' appends it, with a serial number equal to the dictionary count.
                            If ComLine.ContainsKey(sCmpKey) Then
                                mrow = ComLine(sCmpKey)
                            Else
                                mrow = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = mrow + 1
                                ComLine.Add(sCmpKey, mrow)
                                myform.MSHFlexGrid1.set_TextMatrix(mrow, 0, CStr(ComLine.Count))
                                myform.MSHFlexGrid1.set_TextMatrix(mrow, 1, pccode)
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(Op_Stock_Value), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(Pur_Value), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 4, Format(Val(Sale_Value), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 5, Format(Val(Closing_Value), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 6, Format(Val(Dues_Value), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 7, Format(Val(Investment), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 8, Format(Val(AvgMonthSale), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 9, Format(Val(InvestMonths), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 10, Format(Val(InvestPer), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 11, Remark)
                            ' Collections and payments are shown in lakh, with their difference in
                            ' the next column: 2,00,000 collected and 1,50,000 paid show 2.00,
                            ' 1.50 and 0.50.
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 13, Format(Val(TotalCollectionper) / 100000, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 14, Format(Val(TotalPaymentper) / 100000, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mrow, 15, Format((Val(TotalCollectionper) - Val(TotalPaymentper)) / 100000, "########0.00"))
                            ' Every tenth company, the visible grid is repainted and messages are
                            ' pumped so progress shows; then painting is suspended again.
                            If ComLine.Count Mod 10 = 0 Then
                                myform.MSHFlexGrid1.Redraw = True
                                Application.DoEvents()
                                myform.MSHFlexGrid1.Redraw = False
                            End If
                            ' lineFlag 0 tells the next company that this row is complete and it
                            ' needs a fresh one.
                            lineFlag = 0
                        End If
                    End If

                    rsRecordset.MoveNext()
                    recRead = recRead + 1
                    ' Pumping messages every 100 records keeps the window responsive during long
                    ' reads.
                    If recRead Mod 100 = 0 Then Application.DoEvents()
                Loop
            End If
            ' Both reader recordsets are closed and released before the scratch grid is processed.
            If Not IsNothing(rsRecordset) Then
                If rsRecordset.State = 1 Then rsRecordset.Close()
                rsRecordset = Nothing
            End If
            If Not IsNothing(rsOthers) Then
                If rsOthers.State = 1 Then rsOthers.Close()
                rsOthers = Nothing
            End If

            ' If the last company's row was never filled, a further row is added, then one more.
            ' Blank-named rows are skipped on read-back.
            If lineFlag = 1 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            End If

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

        End With

        ' tcnt sizes the arrays below. With the rows added above, the scratch grid normally has
        ' more than one row, so the processing branch runs.
        Dim tcnt As Integer = thisform.MSHFlexGrid1.Rows
        If tcnt <= 1 Then
            thisform.MSHFlexGrid1.Redraw = True
            myform.MSHFlexGrid1.Redraw = True
        Else
            ' The arrays run from 0 to tcnt but are filled from index 1 through Atptr. Atptr
            ' counts accepted company rows, so it cannot exceed tcnt − 1.
            Dim sCompany(0 To tcnt) As String
            Dim sOpeningStockQtyVal(0 To tcnt) As Double
            Dim sTotalPurchaseValuePer(0 To tcnt) As Double
            Dim sTotalSaleValuePer(0 To tcnt) As Double
            Dim sClosingStockValue(0 To tcnt) As Double
            Dim sTotalDuesVal(0 To tcnt) As Double
            Dim sTotalCollectionper(0 To tcnt) As Double
            Dim sTotalPaymentper(0 To tcnt) As Double
            Dim sProfitPerValue(0 To tcnt) As Double
            Dim sDumpProductCount(0 To tcnt) As Double
            Dim sPdata(0 To tcnt) As String
            Dim stcnt, st As Integer
            Dim sName As String
            Dim bSkip As Boolean
            Dim pIdx As Object
            For stcnt = 1 To thisform.MSHFlexGrid1.Rows - 1
                If stcnt Mod 100 = 0 Then Application.DoEvents()
                ' Blank rows and the six summary labels are skipped. A company whose name equals
                ' one of those labels would be skipped as well.
                sName = Trim(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 0))
                bSkip = False
                If sName = "" Then bSkip = True
                If UCase(sName) = "OP STOCK AMT" Then bSkip = True
                If UCase(sName) = "TOTAL PURCHASE" Then bSkip = True
                If UCase(sName) = "TOTAL SALES" Then bSkip = True
                If UCase(sName) = "CL STOCK AMT" Then bSkip = True
                If UCase(sName) = "TOTAL COLLECTION" Then bSkip = True
                If UCase(sName) = "TOTAL PAYMENT" Then bSkip = True
                If Not bSkip Then
                    Atptr = Atptr + 1
                    sCompany(Atptr) = sName
                    ' Values come from the scratch grid's rupee columns (2 opening amount, 5
                    ' purchase amount, 8 sale amount, 11 closing amount, 13 collections, 14
                    ' payments, 15 outstandings) and are divided by 100,000 into lakh.
                    sOpeningStockQtyVal(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 2)) / 100000
                    sTotalPurchaseValuePer(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 5)) / 100000
                    sTotalSaleValuePer(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 8)) / 100000
                    sClosingStockValue(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 11)) / 100000
                    sTotalCollectionper(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 13)) / 100000
                    sTotalPaymentper(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 14)) / 100000
                    sTotalDuesVal(Atptr) = Val(thisform.MSHFlexGrid1.get_TextMatrix(stcnt, 15)) / 100000
                End If
            Next

            Dim sSqltext As String
            Dim rssale As Recordset
            Dim ssSalemp, ssSalert, sstktp As String
            Dim spt As String()
            Dim sscmp As String
            Dim ssprdamt As Double()
            rssale = New Recordset
            Dim sndate As Date
            ' The dump window starts three months before cdt1: 15 Apr gives 15 Jan. That date is
            ' formatted month-first for the # literal. p_Dt1 and p_Dt2 are inserted as given, so
            ' callers must pass them in a form the database reads as dates.
            sndate = DateAdd(DateInterval.Month, -3, cdt1)
            Dim aprdt As String = Format(sndate, "MM/dd/yyyy")
            ' For "__ALL_COMPANIES__" Party is joined unfiltered; otherwise it is restricted to
            ' the selected codes.
            If P_TCOMP = "__ALL_COMPANIES__" Then
                ssSalemp = " INNER JOIN Party ON Product.Company = Party.Pcode "
            Else
                ssSalemp = " INNER JOIN (Select * From Party Where Party.Pcode In (" & P_TCOMP & ")) As Party ON Product.Company = Party.Pcode "
            End If
            ' Lists each company (upper-cased, trimmed) and product sold, or transferred out with
            ' posting, from the window start to p_Dt2. The UNION collapses pairs that appear in
            ' both sources.
            ssSalert = "Select UCase(Trim(Party.Pname)) As Company, Product.Pno1 As Prdno From (((Select * From Sale Where Sale.Invdate Between #" & aprdt & "# And #" & p_Dt2 & "#) As Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Product ON Saledetail.Pno1 = Product.Pno1)" & ssSalemp & " Group By UCase(Trim(Party.Pname)), Product.Pno1"
            sstktp = "Select UCase(Trim(Party.Pname)) As Company, Product.Pno1 As Prdno From (((Select * From Transferout Where Transferout.Invdate Between #" & aprdt & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true) As Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product ON Transferoutdetail.Pno1 = Product.Pno1)" & ssSalemp & " Group By UCase(Trim(Party.Pname)), Product.Pno1"

            sSqltext = ssSalert & " UNION " & sstktp
            ' If this Open fails, rssale stays closed and no key is added, so every product with
            ' positive net value counts as dump.
            rssale.Open(sSqltext, cnObj, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            If rssale.State = 1 Then
                Do While Not rssale.EOF
                    ' Keys are built as COMPANY|product to match rateamt; the company is already
                    ' upper-cased by the SQL.
                    skey = Trim(rssale.Fields("Company").Value) & "|" & Trim(rssale.Fields("Prdno").Value)
                    ' Duplicate keys are ignored; the dictionary is used only as a set.
                    If Not rateset.ContainsKey(skey) Then rateset.Add(skey, True)
                    rssale.MoveNext()
                Loop
                rssale.Close()
            End If

            ' A dump product has a positive net stock value in rateamt and no sale or transfer-out
            ' in the window. A company with two such products worth 30,000 and 20,000 ends with
            ' count 2 and value 0.50 lakh.
            For Each skey In rateamt.Keys
                If Val(rateamt(skey)) > 0 And Not rateset.ContainsKey(skey) Then
                    ' The part before the bar is the SortList key. It came from rateamt, so it is
                    ' already upper-cased and trimmed.
                    spt = Split(skey, "|")
                    sscmp = spt(0)
                    If SortList.ContainsKey(sscmp) Then
                        ssprdamt = SortList(sscmp)
                    Else
                        ReDim ssprdamt(1)
                        SortList.Add(sscmp, ssprdamt)
                    End If
                    ssprdamt(0) = Val(ssprdamt(0)) + 1
                    ssprdamt(1) = Val(ssprdamt(1)) + Val(rateamt(skey)) / 100000
                End If
            Next

            Dim mDummy As Double
            ' mDummy repeats the CountMonth calculation and clamp for the DataTable pass.
            mDummy = DateDiff(DateInterval.Month, cdt1, cdt2) + 1
            If mDummy <= 0 Then mDummy = 1

            ' dtProfit holds one row per accepted company in lakh units and is the only source for
            ' the final grid. ProfitValue, ProfitPer and ProfitText start empty and are filled
            ' after the sale-profit query.
            Dim dtProfit As New DataTable()
            dtProfit.Columns.Add("Company", GetType(String))
            dtProfit.Columns.Add("OpStock", GetType(Double))
            dtProfit.Columns.Add("Purchase", GetType(Double))
            dtProfit.Columns.Add("Sale", GetType(Double))
            dtProfit.Columns.Add("Closing", GetType(Double))
            dtProfit.Columns.Add("Dues", GetType(Double))
            dtProfit.Columns.Add("Investment", GetType(Double))
            dtProfit.Columns.Add("AvgSale", GetType(Double))
            dtProfit.Columns.Add("InvestmentMonth", GetType(Double))
            dtProfit.Columns.Add("InvestmentPer", GetType(Double))
            dtProfit.Columns.Add("GD", GetType(String))
            dtProfit.Columns.Add("ProfitValue", GetType(Double))
            dtProfit.Columns.Add("ProfitPer", GetType(Double))
            dtProfit.Columns.Add("ProfitText", GetType(String))
            dtProfit.Columns.Add("Collection", GetType(Double))
            dtProfit.Columns.Add("Payment", GetType(Double))
            dtProfit.Columns.Add("PaymentDiff", GetType(Double))
            dtProfit.Columns.Add("DumpCount", GetType(Double))
            dtProfit.Columns.Add("DumpValue", GetType(Double))

            Dim obtProRow As DataRow
            Dim TotalDueVal, Sales_6, TSales, Investment_1, GoodLimit As Double
            Dim GDRemark As String
            ' For each accepted company the investment figures are recomputed from the lakh values
            ' by the same rules as the payment pass. Investment is closing plus dues, and the
            ' average is sale over months. Months of investment is investment over average, and D
            ' marks investment above 45 days of average sale. The percentage is computed only when
            ' investment is non-zero.
            For pIdx = 1 To Atptr
                If pIdx Mod 100 = 0 Then Application.DoEvents()
                TotalDueVal = Val(sClosingStockValue(pIdx)) + Val(sTotalDuesVal(pIdx))
                Sales_6 = Val(sTotalSaleValuePer(pIdx)) / Val(mDummy)
                TSales = 0
                Investment_1 = 0
                GoodLimit = 0
                GDRemark = "G"
                ' Investment months stay 0 when the average sale is not positive, which avoids a
                ' division by zero.
                If Sales_6 > 0 Then TSales = Val(TotalDueVal) / Val(Sales_6)
                GoodLimit = Val(Sales_6) / 30 * 45
                If Val(TotalDueVal) > Val(GoodLimit) Then
                    GDRemark = "D"
                End If
                If TotalDueVal <> 0 Then Investment_1 = Val(Sales_6) / Val(TotalDueVal) * 100

                obtProRow = dtProfit.NewRow
                obtProRow("Company") = sCompany(pIdx)
                obtProRow("OpStock") = sOpeningStockQtyVal(pIdx)
                obtProRow("Purchase") = sTotalPurchaseValuePer(pIdx)
                obtProRow("Sale") = sTotalSaleValuePer(pIdx)
                obtProRow("Closing") = sClosingStockValue(pIdx)
                obtProRow("Dues") = sTotalDuesVal(pIdx)
                obtProRow("Investment") = TotalDueVal
                obtProRow("AvgSale") = Sales_6
                obtProRow("InvestmentMonth") = TSales
                obtProRow("InvestmentPer") = Investment_1
                obtProRow("GD") = GDRemark
                obtProRow("ProfitValue") = 0
                obtProRow("ProfitPer") = 0
                obtProRow("ProfitText") = ""
                obtProRow("Collection") = sTotalCollectionper(pIdx)
                obtProRow("Payment") = sTotalPaymentper(pIdx)
                ' Payment difference is collections minus payments, both already in lakh.
                obtProRow("PaymentDiff") = Val(sTotalCollectionper(pIdx)) - Val(sTotalPaymentper(pIdx))

                ' Dump figures are looked up by the upper-cased, trimmed name; companies without
                ' dump products get zeros.
                sscmp = UCase(Trim(sCompany(pIdx)))
                If SortList.ContainsKey(sscmp) Then
                    ssprdamt = SortList(sscmp)
                    obtProRow("DumpCount") = Val(ssprdamt(0))
                    obtProRow("DumpValue") = Val(ssprdamt(1))
                Else
                    obtProRow("DumpCount") = 0
                    obtProRow("DumpValue") = 0
                End If
                dtProfit.Rows.Add(obtProRow)
            Next

            ' oProfitDic lets the profit pass find a company's DataRow by upper-cased name; with
            ' duplicate names the later row wins. The rows are references, so updating them
            ' changes the table itself.
            Dim oProfitDic As Dictionary(Of String, DataRow)
            oProfitDic = New Dictionary(Of String, DataRow)
            ' Empty names are not indexed.
            For Each obtProRow In dtProfit.Rows
                sName = UCase(Trim(obtProRow("Company")))
                If sName <> "" Then
                    If oProfitDic.ContainsKey(sName) Then
                        oProfitDic(sName) = obtProRow
                    Else
                        oProfitDic.Add(sName, obtProRow)
                    End If
                End If
            Next

            Dim rsSaleCount As Recordset
            rsSaleCount = New Recordset
            Dim sqlText, StkpartySelect, stqry, sProfitKey As String
            ' Sale data
            sqlText = "Select Party.Pname As Company, Sum(Saledetail.Quantity) As Qty, Sum(Saledetail.Quantity * Saledetail.Netrate) As Amount, " & _
                      "(Select First(Stock.Netrate) From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Batchno = Saledetail.Batchno And " & _
                      "Stock.Entdate <= #" & p_Dt2 & "# Group By Stock.Entdate Order By Stock.Entdate DESC) As Rate From (((Select * From Sale Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#) As Sale " & _
                      "INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Product ON Saledetail.Pno1 = Product.Pno1) " & _
                      "INNER JOIN (Select * From Party Where Party.Pcode In (" & P_TCOMP & ")) As Party ON Product.Company = Party.Pcode " & _
                      "Group By Party.Pname, Product.Pno1, Saledetail.Batchno"

            StkpartySelect = "Select Party.Pname As Company, Sum(Transferoutdetail.Quantity) As Qty, Sum(Transferoutdetail.Quantity * Transferoutdetail.Netrate) As Amount, " & _
                     "(Select First(Stock.Netrate) From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Batchno = Transferoutdetail.Batchno And " & _
                     "Stock.Entdate <= #" & p_Dt2 & "# Group By Stock.Entdate Order By Stock.Entdate DESC) As Rate From (((Select * From Transferout Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.postinginreport = true) As Transferout " & _
                     "INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Product ON Transferoutdetail.Pno1 = Product.Pno1) " & _
                     "INNER JOIN (Select * From Party Where Party.Pcode In (" & P_TCOMP & ")) As Party ON Product.Company = Party.Pcode " & _
                     "Group By Party.Pname, Product.Pno1, Transferoutdetail.Batchno"

            ' 1 uses sales, 2 transfer-outs, and any other value both. Union All keeps identical
            ' rows from the two sources, so neither is dropped.
            If P_RTYPE = 1 Then
                stqry = sqlText
            ElseIf P_RTYPE = 2 Then
                stqry = StkpartySelect
            Else
                stqry = sqlText & " Union All " & StkpartySelect
            End If

            ' For "__ALL_COMPANIES__" the filtered Party join is rewritten into a plain join, and
            ' the And pattern removes any standalone filter.
            If P_TCOMP = "__ALL_COMPANIES__" Then
                stqry = Regex.Replace(stqry, "(?i)\s+And\s+Party\.Pcode\s+In\s*\(__ALL_COMPANIES__\)", " ")
                stqry = Regex.Replace(stqry, "(?i)INNER\s+JOIN\s*\(\s*Select\s+\*\s+From\s+Party\s+Where\s+Party\.Pcode\s+In\s*\(__ALL_COMPANIES__\)\s*\)\s+As\s+Party\s+ON\s+Product\.Company\s*=\s*Party\.Pcode", " INNER JOIN Party ON Product.Company = Party.Pcode ")
            End If

            ' The outer query totals each company's sale amount and its cost as quantity × rate. A
            ' null rate makes that row's product null, which Sum leaves out.
            stqry = "Select Company, Sum(Amount) As Amount, Sum(Qty * Rate) As CostAmount From (" & stqry & ") As ProfitData Group By Company"

            ' Err is cleared first, so the check after Open reflects only this query.
            Err.Clear()
            rsSaleCount.Open(stqry, cnObj, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Dim dblAmt, dblQty, dblProfitPer As Double
            ' Profit is added only if the query opened without error; otherwise every company
            ' keeps a zero profit.
            If rsSaleCount.State = 1 And Err.Number = 0 Then
                Do While Not rsSaleCount.EOF
                    ' Companies are matched by upper-cased, trimmed name, and names not in
                    ' dtProfit are ignored.
                    sProfitKey = UCase(Trim(rsSaleCount.Fields("Company").Value))
                    If oProfitDic.ContainsKey(sProfitKey) Then
                        obtProRow = oProfitDic(sProfitKey)
                        dblAmt = 0
                        dblQty = 0
                        If Not IsDBNull(rsSaleCount.Fields("Amount").Value) Then dblAmt = Val(rsSaleCount.Fields("Amount").Value)
                        If Not IsDBNull(rsSaleCount.Fields("CostAmount").Value) Then dblQty = Val(rsSaleCount.Fields("CostAmount").Value)
                        ' Profit in lakh is (amount − cost) / 100,000: 3,00,000 sold at a 2,40,000
                        ' cost adds 0.60.
                        obtProRow("ProfitValue") = Val(obtProRow("ProfitValue")) + (Val(dblAmt) - Val(dblQty)) / 100000
                    End If
                    rsSaleCount.MoveNext()
                    recRead = recRead + 1
                    If recRead Mod 100 = 0 Then Application.DoEvents()
                Loop
            End If
            ' The profit recordset is closed and released whether or not it was read.
            If rsSaleCount.State = 1 Then rsSaleCount.Close()
            rsSaleCount = Nothing

            ' ProfitPer is profit over sale, both in lakh, × 100, and 0 without a positive sale:
            ' 0.60 of 6.00 gives 10.00, shown as "0.60 (10.00%)". ProfitText stays empty when
            ' profit is zero.
            For Each obtProRow In dtProfit.Rows
                dblProfitPer = 0
                If Val(obtProRow("Sale")) > 0 Then dblProfitPer = Val(obtProRow("ProfitValue")) / Val(obtProRow("Sale")) * 100
                obtProRow("ProfitPer") = dblProfitPer
                If Val(obtProRow("ProfitValue")) <> 0 Then
                    obtProRow("ProfitText") = Format(Val(obtProRow("ProfitValue")), "########0.00") & " (" & Format(Val(dblProfitPer), "########0.00") & "%)"
                End If
            Next

            With myform
                .MSHFlexGrid1.Visible = True
                .MSHFlexGrid1.Redraw = False
                .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
                .Label3.Text = "Investment Month Wise Figure In Lakh Net Value From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                .Text = "|| Company Wise Investment Report ||"
                .MSHFlexGrid1.Clear()
                ' Rows = count + 4: header row 0, data rows 1 to count, a blank row, the grand
                ' total at count + 2 and a trailing blank row.
                .MSHFlexGrid1.Rows = dtProfit.Rows.Count + 4
                .MSHFlexGrid1.set_Cols(18)
                Dim sMonth As String = Format(cdt1, "MMM-yyyy")
                Dim sHeads() As String = {"S.No.", "NAME OF COMPANY", sMonth & "-OP STOCK", "PUR VALUE", "SALES VALUE", "CLOSING STOCK", "DUES IN MARKET", "TOTAL INVESTMENT", "AVG. SALE", "INVESTMENT IN MONTH", "% IN INVESTMENT", "G/D (3 M)", "PROFIT IN VALUE", "PAYMENT RECEIVED IN MARKET", "PAYMENT SEND TO COMPANY", "DIFF PAYMENT SEND IN CO.", "NO OF DUMP PROD (4 M)", "(4 M) DUMP PROD VALUE"}
                Dim sHeadSizes() As Integer = {800, 3500, 1400, 1400, 1400, 1500, 1500, 1600, 1400, 1700, 1500, 2200, 1700, 2200, 2200, 2200, 2500, 2400}
                Dim dDDTotOpStock, dDDTotPurchase, dDDTotSale, dDDTotClosing, dDDTotDues, dDDTotInvestment As Double
                Dim dDDTotInvestmentMonth, dDDTotCollection, dDDTotPayment, dDDTotProfitValue, dDDTotDumpCount, dDDTotDumpValue As Double
                Dim dblOPStockVal, dblTotPurchase, dblTotSales, dblCloseStock, dblDues As Double
                Dim dblInvestVal, dblAvgSale, dblInvestMonth, dblInvestPer, dblPayDiff As Double
                Dim nCol As Short
                ' Widths, alignments and headings are set again because the grid was just cleared.
                For st = 0 To sHeads.Length - 1
                    .MSHFlexGrid1.set_ColWidth(st, sHeadSizes(st))
                    If st <= 1 Then
                        .MSHFlexGrid1.set_ColAlignment(st, 1)
                        .MSHFlexGrid1.set_ColAlignmentFixed(st, 1)
                    Else
                        .MSHFlexGrid1.set_ColAlignment(st, 7)
                        .MSHFlexGrid1.set_ColAlignmentFixed(st, 7)
                    End If
                Next
                For st = 0 To sHeads.Length - 1
                    .MSHFlexGrid1.set_TextMatrix(0, st, sHeads(st))
                Next

                ' Only row 0 is bolded, cell by cell, since each CellFontBold call affects the
                ' current cell.
                For stcnt = 0 To 0
                    .MSHFlexGrid1.Row = stcnt
                    For st = 0 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.Col = st
                        .MSHFlexGrid1.CellFontBold = True
                    Next
                Next

                ' Each DataTable row fills grid row index + 1 and adds its figures to the grand
                ' totals. The serial number follows DataTable order.
                For stcnt = 0 To dtProfit.Rows.Count - 1
                    If stcnt Mod 100 = 0 Then Application.DoEvents()
                    obtProRow = dtProfit.Rows(stcnt)

                    dblOPStockVal = Val(obtProRow("OpStock"))
                    dblTotPurchase = Val(obtProRow("Purchase"))
                    dblTotSales = Val(obtProRow("Sale"))
                    dblCloseStock = Val(obtProRow("Closing"))
                    dblDues = Val(obtProRow("Dues"))
                    dblInvestVal = Val(obtProRow("Investment"))
                    dblAvgSale = Val(obtProRow("AvgSale"))
                    dblInvestMonth = Val(obtProRow("InvestmentMonth"))
                    dblInvestPer = Val(obtProRow("InvestmentPer"))
                    dblPayDiff = Val(obtProRow("PaymentDiff"))

                    rec = stcnt + 1

                    .MSHFlexGrid1.set_TextMatrix(rec, 0, CStr(stcnt + 1))
                    .MSHFlexGrid1.set_TextMatrix(rec, 1, CStr(obtProRow("Company")))
                    .MSHFlexGrid1.set_TextMatrix(rec, 2, Format(Val(dblOPStockVal), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 3, Format(Val(dblTotPurchase), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 4, Format(Val(dblTotSales), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 5, Format(Val(dblCloseStock), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 6, Format(Val(dblDues), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 7, Format(Val(dblInvestVal), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 8, Format(Val(dblAvgSale), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 9, Format(Val(dblInvestMonth), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 10, Format(Val(dblInvestPer), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 11, CStr(obtProRow("GD")))
                    ' ProfitText carries "value (percent%)" when profit is non-zero; otherwise
                    ' 0.00 is shown.
                    If CStr(obtProRow("ProfitText")) <> "" Then
                        .MSHFlexGrid1.set_TextMatrix(rec, 12, CStr(obtProRow("ProfitText")))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(rec, 12, Format(0, "########0.00"))
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rec, 13, Format(Val(obtProRow("Collection")), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 14, Format(Val(obtProRow("Payment")), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 15, Format(Val(dblPayDiff), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 16, Format(Val(obtProRow("DumpCount")), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rec, 17, Format(Val(obtProRow("DumpValue")), "########0.00"))
                    dDDTotOpStock = Val(dDDTotOpStock) + Val(dblOPStockVal)
                    dDDTotPurchase = Val(dDDTotPurchase) + Val(dblTotPurchase)
                    dDDTotSale = Val(dDDTotSale) + Val(dblTotSales)
                    dDDTotClosing = Val(dDDTotClosing) + Val(dblCloseStock)
                    dDDTotDues = Val(dDDTotDues) + Val(dblDues)
                    dDDTotInvestment = Val(dDDTotInvestment) + Val(dblInvestVal)
                    dDDTotInvestmentMonth = Val(dDDTotInvestmentMonth) + Val(dblInvestMonth)
                    dDDTotCollection = Val(dDDTotCollection) + Val(obtProRow("Collection"))
                    dDDTotPayment = Val(dDDTotPayment) + Val(obtProRow("Payment"))
                    dDDTotProfitValue = Val(dDDTotProfitValue) + Val(obtProRow("ProfitValue"))
                    dDDTotDumpCount = Val(dDDTotDumpCount) + Val(obtProRow("DumpCount"))
                    dDDTotDumpValue = Val(dDDTotDumpValue) + Val(obtProRow("DumpValue"))
                Next
                ' The grand total goes at count + 2, leaving one blank row after the last company.
                rec = dtProfit.Rows.Count + 2

                ' The grand-total label sits in the name column, and the serial column is left
                ' blank.
                .MSHFlexGrid1.set_TextMatrix(rec, 1, "GRAND TOTAL")

                .MSHFlexGrid1.set_TextMatrix(rec, 2, Format(Val(dDDTotOpStock), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 3, Format(Val(dDDTotPurchase), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 4, Format(Val(dDDTotSale), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 5, Format(Val(dDDTotClosing), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 6, Format(Val(dDDTotDues), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 7, Format(Val(dDDTotInvestment), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 8, "")
                ' Investment months are summed across companies rather than recomputed from the
                ' totals.
                .MSHFlexGrid1.set_TextMatrix(rec, 9, Format(Val(dDDTotInvestmentMonth), "########0.00"))
                If Val(dDDTotInvestment) <> 0 Then .MSHFlexGrid1.set_TextMatrix(rec, 10, Format(Val(.MSHFlexGrid1.get_TextMatrix(rec, 8)) / Val(dDDTotInvestment) * 100, "########0.00"))
                If Val(dDDTotInvestment) > Val(.MSHFlexGrid1.get_TextMatrix(rec, 8)) / 30 * 45 Then
                    .MSHFlexGrid1.set_TextMatrix(rec, 11, "D")
                Else
                    .MSHFlexGrid1.set_TextMatrix(rec, 11, "G")
                End If
                .MSHFlexGrid1.set_TextMatrix(rec, 12, Format(Val(dDDTotProfitValue), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 13, Format(Val(dDDTotCollection), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 14, Format(Val(dDDTotPayment), "########0.00"))
                ' The total payment difference is derived from the summed collections and
                ' payments.
                .MSHFlexGrid1.set_TextMatrix(rec, 15, Format(Val(dDDTotCollection) - Val(dDDTotPayment), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 16, Format(Val(dDDTotDumpCount), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(rec, 17, Format(Val(dDDTotDumpValue), "########0.00"))

                ' With FillStyle 1, CellFontBold and CellBackColor apply to the whole selection,
                ' from column 0 to the last column of the total row. The loop then sets columns 1
                ' to 17 again one at a time.
                .MSHFlexGrid1.Row = rec
                .MSHFlexGrid1.RowSel = rec
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.ColSel = .MSHFlexGrid1.get_Cols - 1
                .MSHFlexGrid1.FillStyle = 1
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                For nCol = 1 To 17
                    .MSHFlexGrid1.RowSel = rec
                    .MSHFlexGrid1.Col = nCol
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                Next

                ' FillStyle goes back to 0 so that later formatting affects only single cells.
                .MSHFlexGrid1.FillStyle = 0
                .MSHFlexGrid1.FixedRows = 1
                .MSHFlexGrid1.Row = 1
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.Redraw = True
                ' Show displays the caller's form with the finished grid.
                .Show()
            End With

            ' The progress window is closed. The report title and up to 200 characters of the
            ' caption are written to the user log with the operator name.
            pmsCloseProcess(sno)
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)
            ' The shared connection is closed only after all recordsets have been read.
            cnObj.Close()

            If rsRecordset.State = 1 Then rsRecordset.Close()
            If rsOthers.State = 1 Then rsOthers.Close()
            rsRecordset = Nothing
            rsOthers = Nothing
            thisform = Nothing
        End If

    End Sub

End Class
