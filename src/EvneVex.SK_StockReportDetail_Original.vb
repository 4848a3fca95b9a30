' Builds a per-company stock, purchase, sales and money summary for a date range and writes it
' into the calling form's MSHFlexGrid1. The single method builds dozens of Jet SQL fragments.
' P_Rtype picks a subset of them, which is unioned into two queries run over one ADODB connection.
' The first recordset is walked once for report-wide totals, then re-read under a company filter
' for each company's stock figures. The second recordset drives the loop that decides which
' company rows appear and supplies their money columns. The first pass must finish before any
' company row is drawn, because every percentage column divides a company figure by one of its
' totals.
Partial Public Class EvneVex

    ''' <summary>
    ''' Fills the grid from row P_Row downward. P_Dt1 and P_Dt2 bound the period. P_TCOMP is pasted
    ''' as-is inside IN(...), so it must already be a comma-separated list of party codes. P_Rtype
    ''' (1, 2 or 3) chooses which movement sources take part. P_RT non-zero hides companies whose
    ''' closing quantity is not positive. P_IVal is a percentage that P_Itype adds (1) or subtracts
    ''' (anything else) from closing figures. LoginOperator only reaches the log call at the end.
    ''' </summary>
    Public Sub SK_StockReportDetail_Original(ByVal myform As Object, ByVal D_Constr As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, ByVal P_Rtype As Object, ByVal P_RT As Object, ByVal P_Dt1 As Object, ByVal P_Dt2 As Object, ByVal P_TCOMP As Object, ByVal P_Itype As Object, ByVal P_IVal As Object, ByVal P_Row As Object, ByVal LoginOperator As Object)
        ' Any statement that raises an error is skipped and execution continues with the next one.
        ' A failing query, grid write or conversion therefore never stops the routine; it simply
        ' leaves the affected totals or cells as they were.
        On Error Resume Next
        ' Both recordsets share this one connection. MCSEL3 holds quantity movements per product
        ' and batch. MCSEL4 holds money amounts per product plus one placeholder row per company.
        Dim O_Con As New ADODB.Connection
        Dim MCSEL4 As New ADODB.Recordset
        Dim MCSEL3 As New ADODB.Recordset
        Dim MOP1 As Object, MOP2 As Object, MPR1 As Object, MPR2 As Object
        Dim mcp1 As Object, mcp2 As Object, mtr1 As Object, mtr2 As Object, mtr3 As Object, mtr4 As Object
        Dim mstk As Object, mstk2 As Object, mstk3 As Object, mstk4 As Object, mstk5 As Object, mstk6 As Object
        Dim mstk7 As Object, mstk8 As Object, mstk9 As Object, mstk10 As Object, mstk11 As Object
        Dim msale1 As Object, mtout1 As Object, mdrepl As Object, mbr1 As Object, mht1 As Object, msh1 As Object
        Dim mbrs1 As Object, mpact1 As Object, msamp1 As Object, mtinz1 As Object, mpurz1 As Object
        Dim mpur1 As Object, mtin1 As Object, mchal1 As Object, mtcrn1 As Object
        Dim mtrln11 As Object, mtrln12 As Object, mtrln13 As Object, mtrln14 As Object, mpaclr1 As Object, mtoutrl1 As Object
        Dim msale As Object, mtout As Object, MDREP As Object, mtrepl As Object, mthp As Object, mtshor As Object
        Dim mbreak As Object, mpact As Object, msam As Object, minz As Object, mpurz As Object
        Dim mvp1 As Object, mvp2 As Object, mvp4 As Object, mvp5 As Object
        Dim MDT1P As Object, MPF1P As Object, MPF2P As Object, MPF3P As Object, MPF4P As Object
        Dim mmp1 As Object, mmp3 As Object, mmp4 As Object, mmp5 As Object
        Dim mrc As Object, mlp As Object, mrp As Object, mlns As Object, mrns As Object
        ' These accumulators start unassigned and are always read through Val, which treats them
        ' as zero on first use. mtptot sums opening stock valued at rate: Type A rows add and Type
        ' B rows subtract.
        Dim mgtot As Object, mtptot As Object
        ' The C group (period purchases and transfers in) keeps quantity, invoice amount and
        ' value-at-rate separately. The C1 group (other inward movements in the period) below does
        ' the same.
        Dim mtptot1 As Object, mtptot1L As Object, mtptot1N As Object
        Dim mtptot1RT As Object, mtptot1LRT As Object, mtptot1NRT As Object
        ' The D group (period sales and transfers out) and the D1 group (other outward movements)
        ' mirror the C pairs. mtptot2L2 is the running closing value built from all four groups
        ' plus opening stock.
        Dim mtptot2 As Object, mtptot2L As Object, mtptot2N As Object
        Dim mtptot2R As Object, mtptot2RL As Object, mtptot2L1 As Object
        Dim mtptot3 As Object, mtptot3G As Object, mtptot2L2 As Object
        ' EXPVAL1 is the percentage applied to the report-wide closing value. EXPVAL2 and EXPVAL3
        ' are the same percentage applied to each company's closing quantity and value.
        Dim EXPVAL1 As Object, EXPVAL2 As Object, EXPVAL3 As Object
        Dim mtpe As Object, mtpf As Object, mtpe1 As Object, mpblank1 As Object
        ' These per-company accumulators are cleared each time the company changes in the second
        ' recordset. They are filled from the filtered first recordset.
        Dim mcclval As Object, mcclqty As Object
        Dim mgotot As Object, mtpbrk As Object, mgpot As Object, mptot As Object, mtpsamp As Object, mtpd As Object, mdsur As Object
        Dim mcsalval As Object, mcsalamt As Object, mcsalqty As Object, mcoutqty As Object, mcoutval As Object
        Dim mcrtnqty As Object, mcrtnval As Object, mcstkamt As Object, mcpuramt As Object, mcpurval As Object
        Dim mtpo1 As Object
        Dim mtv1s As Object, mtv5pv As Object, mtv9pv As Object, mtv2p As Object, mtvsh As Object
        Dim OsUnm As Object

        ' D_Constr must be a connection string for a database that accepts Jet syntax. The queries
        ' rely on #date# literals, First() and true as a boolean.
        O_Con.Open(D_Constr)

        ' myform must expose MSHFlexGrid1, Text and Label3, all reached late-bound through this
        ' With block.
        With myform
            Dim MCNT1 As Object
            Dim SelQry As String, SelQry02 As String
            Dim POP As Object

            ''For Accounts
            MOP1 = "15" : MOP2 = "Distribution"
            ' Each pair is a type number and a Totype label that together select which Adjustvalue
            ' rows count. 15/"Distribution" goes with sales and 15/"Transferout" with transfers
            ' out, both matched against Moneydetail credits. 4/"Purchase" and 4/"Transferin" go
            ' with Voucherdetail debits. The numbers pass through Val when spliced into the E and
            ' F queries.
            mcp1 = "15" : mcp2 = "Transferout"  ''credit
            mtr1 = "4" : mtr2 = "Purchase"
            mtr3 = "4" : mtr4 = "Transferin"

            MPR1 = "Select Max(Sta.Entdate) From Stock As Sta Where Sta.Pno1 = Stock.Pno1 And Sta.Entdate < #" & P_Dt2 & "#"
            MPR2 = "Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Product.Pno1 And Stock.Entdate = (" & MPR1 & ")"

            ''stock
            mstk = "SELECT '1' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company, Sum(prodstockopening.quantity + prodstockopening.quantityfree) As Qty,Sum(prodstockopening.quantity * prodstockopening.Purchaserate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Prodstockopening.Pno1 And Ltrim(Rtrim(Stock.Batchno)) = Ltrim(Rtrim(Prodstockopening.Batchno))) As Rate,Prodstockopening.Batchno As Batchno FROM (prodstockopening INNER JOIN product ON prodstockopening.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode WHERE party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Prodstockopening.Batchno,Prodstockopening.Pno1"
            ' Type A sources add to opening stock. The opening-stock table query above has no date
            ' filter and matches Stock on trimmed batch numbers. Each dated source sums billed,
            ' free and replacement quantity per product and batch for documents dated strictly
            ' before P_Dt1. Every query in the first union returns Type2, Type, Prdno, Company,
            ' Qty, Amount, Rate and Batchno in that order, which UNION needs.
            mstk2 = "Select '2' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,Sum(Challandetail.Qtybilled * Challandetail.Purchaserate - Challandetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.Batchno = Challandetail.Batchno) As Rate,Challandetail.Batchno As Batchno FROM ((Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Challan.Sdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
            ' Rate is the first Stock.Purchaserate found for the same product and batch. It is
            ' later multiplied by Qty, so opening value depends on rate, not on the Amount this
            ' query also sums.
            mstk3 = "Select '3' As Type2,'A' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.Batchno = Purchasedetail.Batchno) As Rate,Purchasedetail.Batchno As Batchno FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
            ' Transfer-in documents count only when their header has postinginreport = true. The
            ' same flag gates every transfer-in and transfer-out source in this method, including
            ' the money queries.
            mstk4 = "Select '4' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.Batchno = Transferindetail.Batchno) As Rate,Transferindetail.Batchno As Batchno FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate < #" & P_Dt1 & "# And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
            ' Only detail lines with Status 'F' are counted, here and in every replace, debit and
            ' return source. Lines with any other status never reach the totals.
            mstk5 = "Select '5' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,Sum(creditdetail.Amount - creditdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Creditdetail.Pno1 And Stock.Batchno = Creditdetail.Batchno) As Rate,Creditdetail.Batchno As Batchno FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Creditdetail.Status = 'F' And Credit.Creditdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
            mstk6 = "Select '6' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,Sum(replaceindetail.Quantity * replaceindetail.rate1 - replaceindetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceindetail.Pno1 And Stock.Batchno = Replaceindetail.Batchno) As Rate,Replaceindetail.Batchno As Batchno FROM ((replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceindetail.Status = 'F' And replacein.Creditdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
            ' Surplus and release lines have no discount column, so Amount is quantity times line
            ' rate. Like all A rows, that amount is summed but not used: opening value comes from
            ' Qty times Rate.
            mstk7 = "Select '7' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.Batchno = Surplusdetail.Batchno) As Rate,Surplusdetail.Batchno As Batchno FROM ((Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Surplus.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"
            mstk8 = "Select '8' As Type2,'A' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,Sum(Releasedetail.Quantity * Releasedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.Batchno = Releasedetail.Batchno) As Rate,Releasedetail.Batchno As Batchno FROM ((Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Release.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
            ' Sales-return lines join to Sale through Creditno = Invno, so the date tested is the
            ' linked sale's Invdate. Amount is the literal '0' because only quantity matters for
            ' opening stock. The pack and transfer-out return sources below follow the same
            ' pattern.
            mstk9 = "SELECT '9' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Salesreturndetail.Pno1 And Stock.Batchno = Salesreturndetail.Batchno) As Rate,Salesreturndetail.Batchno As Batchno FROM ((Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' And Sale.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
            mstk10 = "SELECT '10' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packreturndetail.Pno1 And Stock.Batchno = Packreturndetail.Batchno) As Rate,Packreturndetail.Batchno As Batchno FROM ((Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Packreturndetail.Status = 'F' And Pack.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,PAckreturndetail.Batchno,PAckreturndetail.Pno1"
            ' Returns against transfer-out documents are also gated by the transfer-out header's
            ' postinginreport flag, not by anything on the return line.
            mstk11 = "SELECT '11' As Type2,'A' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Toutreturndetail.Pno1 And Stock.Batchno = Toutreturndetail.Batchno) As Rate,Toutreturndetail.Batchno As Batchno FROM ((Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where toutreturndetail.Status = 'F' And Transferout.Invdate < #" & P_Dt1 & "# And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"

            ' Type B sources subtract from opening stock. Each sums quantity moved out before
            ' P_Dt1, including replacement quantity (repqty) on sales and transfers out. A
            ' document dated on P_Dt1 itself is excluded here and counted in the period instead.
            msale1 = "Select '12' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(saledetail.Amount - Saledetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.Batchno = Saledetail.Batchno) As Rate,Saledetail.Batchno As Batchno FROM ((Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sale.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
            mtout1 = "Select '13' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferoutdetail.Pno1 And Stock.Batchno = Transferoutdetail.Batchno) As Rate,Transferoutdetail.Batchno As Batchno FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferout.Invdate < #" & P_Dt1 & "# And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"

            ' Debit notes reduce opening stock. Like credits, they are keyed on Creditno and
            ' filtered to Status 'F'.
            mdrepl = "Select '14' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,Sum(Debitdetail.Amount - Debitdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.Batchno = Debitdetail.Batchno) As Rate,Debitdetail.Batchno As Batchno FROM ((Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Debitdetail.Status = 'F' And Debit.Creditdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
            mbr1 = "Select '15' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,Sum(replaceoutdetail.Quantity * replaceoutdetail.rate - replaceoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceoutdetail.Pno1 And Stock.Batchno = Replaceoutdetail.Batchno) As Rate,Replaceoutdetail.Batchno As Batchno FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceout.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
            ' Hold, shortage and breakage lines are valued as quantity times line rate with no
            ' discount. Only their quantity affects the report, through Qty times Rate.
            mht1 = "Select '16' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,Sum(holddetail.Quantity * holddetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.Batchno = Holddetail.Batchno) As Rate,Holddetail.Batchno As Batchno FROM ((hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where hold.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
            msh1 = "Select '17' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.Batchno = Shortagedetail.Batchno) As Rate,Shortagedetail.Batchno As Batchno FROM ((Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Shortage.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
            mbrs1 = "Select '18' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,Sum(Breakagedetail.Quantity * Breakagedetail.rate) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.Batchno = Breakagedetail.Batchno) As Rate,Breakagedetail.Batchno As Batchno FROM ((Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Breakage.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
            mpact1 = "Select '19' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,Sum(Packdetail.Quantity * Packdetail.rate - Packdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.Batchno = Packdetail.Batchno) As Rate,Packdetail.Batchno As Batchno FROM ((Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Pack.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
            ' Samples carry Amount '0'; they reduce opening quantity and, through Rate, opening
            ' value.
            msamp1 = "Select '20' As Type2,'B' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Sampledetail.Pno1 And Stock.Batchno = Sampledetail.Batchno) As Rate,Sampledetail.Batchno As Batchno FROM ((Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sample.Invdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ")GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
            ' Transfer-in returns join through Transferin.Sno = Creditno. They use the transfer-in
            ' header's date and posting flag.
            mtinz1 = "SELECT '21' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Tinreturndetail.Pno1 And Stock.Batchno = Tinreturndetail.Batchno) As Rate,Tinreturndetail.Batchno As Batchno FROM ((Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' And Transferin.Sdate < #" & P_Dt1 & "# And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"

            ' Purchase returns join through Purchase.Sno = Creditno and take the purchase header's
            ' Sdate.
            mpurz1 = "SELECT '22' As Type2,'B' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purreturndetail.Pno1 And Stock.Batchno = Purreturndetail.Batchno) As Rate,Purreturndetail.Batchno As Batchno FROM ((Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purreturndetail.Status = 'F' And Purchase.Sdate < #" & P_Dt1 & "# AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"

            ''DISTRIBUTION MODE
            mpur1 = "Select '23' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Purchasedetail.Qtybilled + Purchasedetail.qtyfree + Purchasedetail.qtyrepl) As Qty,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purchasedetail.Pno1 And Stock.Batchno = Purchasedetail.Batchno) As Rate,Purchasedetail.Batchno As Batchno FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Purchasedetail.Batchno,Purchasedetail.Pno1"
            ' Type C rows (this query and the purchase query above) are the period's inward
            ' purchases and transfers in, dated between P_Dt1 and P_Dt2 inclusive. Because the
            ' opening queries use strictly-before-P_Dt1, each document falls on exactly one side.
            ' These two C queries trim the party name; every other query returns it untrimmed.
            mtin1 = "Select '24' As Type2,'C' As Type ,Product.Pno1 As Prdno,Ltrim(Rtrim(Party.Pname)) As Company,Sum(Transferindetail.Qtybilled + Transferindetail.qtyfree + Transferindetail.qtyrepl) As Qty,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferindetail.Pno1 And Stock.Batchno = Transferindetail.Batchno) As Rate,Transferindetail.Batchno As Batchno FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Transferindetail.Batchno,Transferindetail.Pno1"
            ' Type C1 rows are other inward movements in the period. Their Amount is '0', so they
            ' raise closing quantity and value-at-rate but add nothing to TOTAL PURCHASE or the
            ' purchase columns.
            mchal1 = "Select '25' As Type2,'C1' As Type ,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Challandetail.Qtybilled + Challandetail.qtyfree + Challandetail.qtyrepl) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Challandetail.Pno1 And Stock.Batchno = Challandetail.Batchno) As Rate,Challandetail.Batchno As Batchno FROM ((Challan INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN product ON Challandetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Challan.Sdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Challandetail.Batchno,Challandetail.Pno1"
            mtcrn1 = "Select '26' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Creditdetail.Quantity + Creditdetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Creditdetail.Pno1 And Stock.Batchno = Creditdetail.Batchno) As Rate,Creditdetail.Batchno As Batchno FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN product ON Creditdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Creditdetail.Batchno,Creditdetail.Pno1"
            mtrln11 = "Select '27' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceindetail.Quantity + replaceindetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceindetail.Pno1 And Stock.Batchno = Replaceindetail.Batchno) As Rate,Replaceindetail.Batchno As Batchno FROM ((replacein INNER JOIN replaceindetail ON replacein.Creditno = replaceindetail.Creditno) INNER JOIN product ON replaceindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceindetail.Status = 'F' And replacein.Creditdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Replaceindetail.Batchno,Replaceindetail.Pno1"
            ' Surplus inside the period is an inward C1 movement. Before the period, the same
            ' table feeds opening stock as Type A.
            mtrln12 = "Select '28' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Surplusdetail.Quantity + Surplusdetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Surplusdetail.Pno1 And Stock.Batchno = Surplusdetail.Batchno) As Rate,Surplusdetail.Batchno As Batchno FROM ((Surplus INNER JOIN Surplusdetail ON Surplus.Invno = Surplusdetail.Invno) INNER JOIN product ON Surplusdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Surplus.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Surplusdetail.Batchno,Surplusdetail.Pno1"

            mtrln13 = "Select '29' As Type2,'C1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Releasedetail.Quantity + Releasedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Releasedetail.Pno1 And Stock.Batchno = Releasedetail.Batchno) As Rate,Releasedetail.Batchno As Batchno FROM ((Release INNER JOIN Releasedetail ON Release.Invno = Releasedetail.Invno) INNER JOIN product ON Releasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Release.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Releasedetail.Batchno,Releasedetail.Pno1"
            ' Sales returns dated in the period, by the linked sale's Invdate, add back to stock
            ' as C1.
            mtrln14 = "SELECT '30' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Salesreturndetail.quantity + Salesreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Salesreturndetail.Pno1 And Stock.Batchno = Salesreturndetail.Batchno) As Rate,Salesreturndetail.Batchno As Batchno FROM ((Sale INNER JOIN Salesreturndetail On sale.invno = Salesreturndetail.Creditno) INNER JOIN product ON Salesreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Salesreturndetail.Status = 'F' And Sale.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Salesreturndetail.Batchno,Salesreturndetail.Pno1"
            mpaclr1 = "SELECT '31' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Packreturndetail.quantity + Packreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packreturndetail.Pno1 And Stock.Batchno = Packreturndetail.Batchno) As Rate,Packreturndetail.Batchno As Batchno FROM ((Pack INNER JOIN Packreturndetail On Pack.invno = Packreturndetail.Creditno) INNER JOIN product ON Packreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Packreturndetail.Status = 'F' And Pack.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Packreturndetail.Batchno,Packreturndetail.Pno1"
            mtoutrl1 = "SELECT '32' As Type2,'C1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(toutreturndetail.quantity + toutreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Toutreturndetail.Pno1 And Stock.Batchno = Toutreturndetail.Batchno) As Rate,Toutreturndetail.Batchno As Batchno FROM ((Transferout INNER JOIN toutreturndetail On Transferout.invno = toutreturndetail.Creditno) INNER JOIN product ON toutreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where toutreturndetail.Status = 'F' And Transferout.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Toutreturndetail.Batchno,Toutreturndetail.Pno1"

            ''REATAIL mode 
            msale = "Select '33' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Saledetail.Quantity + Saledetail.FreeQuantity + Saledetail.repqty) As Qty,Sum(saledetail.Amount - Saledetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Saledetail.Pno1 And Stock.Batchno = Saledetail.Batchno) As Rate,Saledetail.Batchno As Batchno FROM ((Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN product ON Saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sale.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Saledetail.Batchno,Saledetail.Pno1"
            ' Type D rows are the period's sales and transfers out. They carry real amounts, which
            ' feed TOTAL SALES and column 8.
            mtout = "Select '34' As Type2,'D' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Transferoutdetail.Quantity + Transferoutdetail.FreeQuantity + Transferoutdetail.repqty) As Qty,Sum(Transferoutdetail.Amount-Transferoutdetail.discount) As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Transferoutdetail.Pno1 And Stock.Batchno = Transferoutdetail.Batchno) As Rate,Transferoutdetail.Batchno As Batchno FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferout.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Transferoutdetail.Batchno,Transferoutdetail.Pno1"

            ' Type D1 rows are other outward movements in the period, all with Amount '0'. They
            ' lower closing quantity and value-at-rate only.
            MDREP = "Select '35' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Debitdetail.Quantity + Debitdetail.quantityfree) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Debitdetail.Pno1 And Stock.Batchno = Debitdetail.Batchno) As Rate,Debitdetail.Batchno As Batchno FROM ((Debit INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) INNER JOIN product ON Debitdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Debitdetail.Batchno,Debitdetail.Pno1"
            mtrepl = "Select '36' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(replaceoutdetail.Quantity + replaceoutdetail.freequantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Replaceoutdetail.Pno1 And Stock.Batchno = Replaceoutdetail.Batchno) As Rate,Replaceoutdetail.Batchno As Batchno FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where replaceout.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Replaceoutdetail.Batchno,Replaceoutdetail.Pno1"
            mthp = "Select '37' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(holddetail.Quantity + holddetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Holddetail.Pno1 And Stock.Batchno = Holddetail.Batchno) As Rate,Holddetail.Batchno As Batchno FROM ((hold INNER JOIN holddetail ON hold.Invno = holddetail.Invno) INNER JOIN product ON holddetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where hold.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Holddetail.Batchno,Holddetail.Pno1"
            mtshor = "Select '38' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Shortagedetail.Quantity + Shortagedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Shortagedetail.Pno1 And Stock.Batchno = Shortagedetail.Batchno) As Rate,Shortagedetail.Batchno As Batchno FROM ((Shortage INNER JOIN Shortagedetail ON Shortage.Invno = Shortagedetail.Invno) INNER JOIN product ON Shortagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Shortage.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Shortagedetail.Batchno,Shortagedetail.Pno1"
            mbreak = "Select '39' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Breakagedetail.Quantity + Breakagedetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Breakagedetail.Pno1 And Stock.Batchno = Breakagedetail.Batchno) As Rate,Breakagedetail.Batchno As Batchno FROM ((Breakage INNER JOIN Breakagedetail ON Breakage.Invno = Breakagedetail.Invno) INNER JOIN product ON Breakagedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Breakage.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,Party.Pname,Breakagedetail.Batchno,Breakagedetail.Pno1"
            mpact = "Select '40' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Packdetail.Quantity + Packdetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Packdetail.Pno1 And Stock.Batchno = Packdetail.Batchno) As Rate,Packdetail.Batchno As Batchno FROM ((Pack INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN product ON Packdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Pack.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") group by Product.Pno1,Party.Pname,Packdetail.Batchno,Packdetail.Pno1"
            msam = "Select '41' As Type2,'D1' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum(Sampledetail.Quantity + Sampledetail.FreeQuantity) As Qty,'0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Sampledetail.Pno1 And Stock.Batchno = Sampledetail.Batchno) As Rate,Sampledetail.Batchno As Batchno FROM ((Sample INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN product ON Sampledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Sample.Invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ") GROUP BY party.pname,Product.Pno1,Sampledetail.Batchno,Sampledetail.Pno1"
            ' Transfer-in returns in the period are outward D1 movements, gated by the header's
            ' posting flag like every transfer-in source.
            minz = "SELECT '42' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Tinreturndetail.quantity + Tinreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Tinreturndetail.Pno1 And Stock.Batchno = Tinreturndetail.Batchno) As Rate,Tinreturndetail.Batchno As Batchno FROM ((Transferin INNER JOIN Tinreturndetail On Transferin.Sno = Tinreturndetail.Creditno) INNER JOIN product ON Tinreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Tinreturndetail.Status = 'F' And Transferin.Sdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1,Tinreturndetail.Batchno,Tinreturndetail.Pno1"

            mpurz = "SELECT '43' As Type2,'D1' As Type,product.pno1 As Prdno,Party.Pname As Company,Sum(Purreturndetail.quantity + Purreturndetail.quantityfree) As Qty, '0' As Amount,(Select First(Stock.Purchaserate) From Stock Where Stock.Pno1 = Purreturndetail.Pno1 And Stock.Batchno = Purreturndetail.Batchno) As Rate,Purreturndetail.Batchno As Batchno FROM ((Purchase INNER JOIN Purreturndetail On Purchase.Sno = Purreturndetail.Creditno) INNER JOIN product ON Purreturndetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purreturndetail.Status = 'F' And Purchase.Sdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1,Purreturndetail.Batchno,Purreturndetail.Pno1"

            ' Type E spreads each receipt adjusted against a sale over that sale's lines in
            ' proportion to line value. For example, 500 adjusted against an invoice with Gross
            ' 2000 gives a line worth 800 a share of 500/2000*800 = 200. The Gross > 0 and amount
            ' > 0 conditions keep zero-gross invoices out of the division. Qty and Rate are '0'
            ' and Batchno is empty so the row fits the union shape.
            mvp4 = "SELECT '44' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno) INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & MOP2 & "' And Adjustvalue.type = (" & Val(MOP1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Sale.Gross > (0) AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1"
            ' This is the transfer-out counterpart of the sales collection query. It uses the
            ' Transferout label pair and requires the posting flag.
            mvp5 = "SELECT '45' As Type2,'E' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mcp2 & "' And Adjustvalue.Type = (" & Val(mcp1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Transferout.Gross > (0) And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1"
            ' Type F applies the same proportional split to payments. Voucherdetail debits
            ' adjusted against purchases are spread over purchase line totals including excise and
            ' tax, minus discount.
            mvp1 = "SELECT '46' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr2 & "' And Adjustvalue.type = (" & Val(mtr1) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0) AND party.pcode in(" & P_TCOMP & ")Group By Party.Pname,product.pno1"
            mvp2 = "SELECT '47' As Type2,'F' As Type,product.pno1 As Prdno,Party.Pname As Company , '0' As Qty, Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount,'0' As Rate,'' As Batchno FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr4 & "' And Adjustvalue.type = (" & Val(mtr3) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") Group By Party.Pname,product.pno1"

            ' P_Rtype 3 unions every source. The distinct Type2 tag on each query stops UNION from
            ' merging identical product, batch and quantity rows that come from different sources.
            ' Any P_Rtype other than 1, 2 or 3 leaves SelQry empty.
            If P_Rtype = 3 Then
                SelQry = "" & mstk & " UNION " & mstk3 & " UNION " & mstk2 & " UNION " & mpact1 & " UNION " & msamp1 & " UNION " & mtinz1 & " UNION " & mpurz1 & " UNION " & mstk4 & " UNION " & mstk5 & " UNION " & mstk6 & " UNION " & mstk7 & " UNION " & mstk8 & " UNION " & mstk9 & " UNION " & mstk10 & " UNION " & mstk11 & " UNION " & msale1 & " UNION " & mtout1 & " UNION " & mdrepl & " UNION " & mbr1 & " UNION " & mht1 & " UNION " & msh1 & " UNION " & mbrs1 & " UNION " & mpur1 & " UNION " & mtin1 & " UNION " & msale & " UNION " & mtout & " UNION " & mvp4 & " UNION " & mvp5 & " UNION " & mvp1 & " UNION " & mvp2 & " UNION " & mchal1 & " UNION " & mtcrn1 & " UNION " & mtrln11 & " UNION " & mtrln12 & " UNION " & mtrln13 & " UNION " & mtrln14 & " UNION " & mpaclr1 & " UNION " & mtoutrl1 & " UNION " & MDREP & " UNION " & mtrepl & " UNION " & mthp & " UNION " & mtshor & " UNION " & mbreak & " UNION " & mpact & " UNION " & msam & " UNION " & minz & " UNION " & mpurz & ""
            ElseIf P_Rtype = 2 Then
                ' P_Rtype 2 keeps the transfer-in and transfer-out sources and drops purchase,
                ' sale, purchase-return and sales-return ones. It shares the opening, challan,
                ' credit, replacement, surplus, release, hold, shortage, breakage, pack and sample
                ' sources with P_Rtype 1.
                SelQry = "" & mstk & " UNION " & mstk2 & " UNION " & mpact1 & " UNION " & msamp1 & " UNION " & mtinz1 & " UNION " & mstk4 & " UNION " & mstk5 & " UNION " & mstk6 & " UNION " & mstk7 & " UNION " & mstk8 & " UNION " & mstk10 & " UNION " & mstk11 & " UNION " & mtout1 & " UNION " & mdrepl & " UNION " & mbr1 & " UNION " & mht1 & " UNION " & msh1 & " UNION " & mbrs1 & " UNION " & mtin1 & " UNION " & mtout & " UNION " & mvp5 & " UNION " & mvp2 & " UNION " & mchal1 & " UNION " & mtcrn1 & " UNION " & mtrln11 & " UNION " & mtrln12 & " UNION " & mtrln13 & " UNION " & mpaclr1 & " UNION " & mtoutrl1 & " UNION " & MDREP & " UNION " & mtrepl & " UNION " & mthp & " UNION " & mtshor & " UNION " & mbreak & " UNION " & mpact & " UNION " & msam & " UNION " & minz & ""
            ElseIf P_Rtype = 1 Then
                ' P_Rtype 1 is the mirror of 2. It keeps purchases, sales and their returns with
                ' their E and F money rows, and drops every transfer source.
                SelQry = "" & mstk & " UNION " & mstk2 & " UNION " & mpact1 & " UNION " & msamp1 & " UNION " & mpurz1 & " UNION " & mstk3 & " UNION " & mstk5 & " UNION " & mstk6 & " UNION " & mstk7 & " UNION " & mstk8 & " UNION " & mstk9 & " UNION " & mstk10 & " UNION " & msale1 & " UNION " & mdrepl & " UNION " & mbr1 & " UNION " & mht1 & " UNION " & msh1 & " UNION " & mbrs1 & " UNION " & mpur1 & " UNION " & msale & " UNION " & mvp4 & " UNION " & mvp1 & " UNION " & mchal1 & " UNION " & mtcrn1 & " UNION " & mtrln11 & " UNION " & mtrln12 & " UNION " & mtrln13 & " UNION " & mtrln14 & " UNION " & mpaclr1 & " UNION " & MDREP & " UNION " & mtrepl & " UNION " & mthp & " UNION " & mtshor & " UNION " & mbreak & " UNION " & mpact & " UNION " & msam & " UNION " & mpurz & ""
            End If

            ' Type P gives one row per selected company with Amount '0'. This guarantees the
            ' company appears in the second recordset even with no money rows. That lets its stock
            ' figures be shown, subject to the write condition in the loop.
            MDT1P = "Select '1' As Type2,'P' As Type,First(Product.Pno1) As Prdno,Party.Pname As Company,'0' As Amount From Product INNER JOIN Party On Product.Company = Party.Pcode WHERE party.pcode in(" & P_TCOMP & ") Group By Party.Pname"
            ' This is the sales collection split again, with only five columns. The second union
            ' carries no quantity, rate or batch, and groups by product and company so the loop
            ' can total amounts per company.
            MPF1P = "SELECT '2' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Sale.Gross)*(Saledetail.Quantity*Saledetail.Rate-Saledetail.discount+Saledetail.Tax)) AS Amount FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno) INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & MOP2 & "' And Adjustvalue.type = (" & Val(MOP1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Sale.Gross > (0) AND party.pcode in(" & P_TCOMP & ")group by Product.Pno1,party.pname"
            MPF2P = "SELECT '3' As Type2,'E' As Type,Product.Pno1 As Prdno,Party.Pname As Company, Sum((adjustvalue.amount/Transferout.Gross)*(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount+Transferoutdetail.Tax)) AS Amount FROM ((((Moneydetail INNER JOIN adjustvalue ON Moneydetail.mno = adjustvalue.fromno) INNER JOIN Transferout ON adjustvalue.tono = Transferout.invno) INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mcp2 & "' And Adjustvalue.Type = (" & Val(mcp1) & ") And Moneydetail.Cramount > (0) And Moneydetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Transferout.Gross > (0) And Transferout.postinginreport = true AND party.pcode in(" & P_TCOMP & ")GROUP BY product.pno1, party.pname"
            MPF3P = "SELECT '4' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr2 & "' And Adjustvalue.type = (" & Val(mtr1) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0)AND party.pcode in(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"
            MPF4P = "SELECT '5' As Type2,'F' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr4 & "' And Adjustvalue.type = (" & Val(mtr3) & ") And Voucherdetail.Dramount > (0) And Voucherdetail.Mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"

            ' Type G is the full purchase value including tax from every purchase dated up to and
            ' including P_Dt2. It has no lower date bound, unlike the period queries.
            mmp1 = "Select '6' As Type2,'G' As Type ,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax) As Amount FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN product ON purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Purchase.Sdate <= #" & P_Dt2 & "# AND party.pcode in(" & P_TCOMP & ")GROUP BY party.pname,Product.Pno1"
            mmp3 = "Select '7' As Type2,'G' As Type,Product.Pno1 As Prdno,Party.Pname As Company ,Sum(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax) As Amount FROM ((Transferin INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Transferin.Sdate <= #" & P_Dt2 & "# And Transferin.postinginreport = true and party.pcode in(" & P_TCOMP & ") GROUP BY party.pname,Product.Pno1"
            ' Type H is the proportional share of voucher amounts adjusted against purchases, for
            ' vouchers with Cramount 0 dated up to P_Dt2. Adjustvalue.type is compared through
            ' val() against the quoted type number.
            mmp4 = "SELECT '8' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Purchase.Gross)*(Purchasedetail.Total + Purchasedetail.ExciseCstAmt - Purchasedetail.discountamount+Purchasedetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Purchase ON adjustvalue.tono = Purchase.Sno) INNER JOIN Purchasedetail ON Purchase.Sno = Purchasedetail.Sno) INNER JOIN product ON Purchasedetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr2 & "' And val(Adjustvalue.type) = '" & mtr1 & "' And Voucherdetail.Cramount = 0 And Voucherdetail.Mdate <= #" & P_Dt2 & "# And adjustvalue.amount > (0) And Purchase.Gross > (0)AND party.pcode in(" & P_TCOMP & ") GROUP BY product.pno1, party.pname"
            mmp5 = "SELECT '9' As Type2,'H' As Type,Product.Pno1 As Prdno,Party.Pname As Company , Sum((adjustvalue.amount/Transferin.Gross)*(Transferindetail.Total + Transferindetail.ExciseCstAmt - Transferindetail.discountamount+Transferindetail.Tax)) AS Amount FROM ((((Voucherdetail INNER JOIN adjustvalue ON Voucherdetail.mno = adjustvalue.fromno) INNER JOIN Transferin ON adjustvalue.tono = Transferin.Sno) INNER JOIN Transferindetail ON Transferin.Sno = Transferindetail.Sno) INNER JOIN product ON Transferindetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.pcode Where Adjustvalue.Totype = '" & mtr4 & "' And val(Adjustvalue.type) = '" & mtr3 & "' And Val(Voucherdetail.Cramount) = '0' And  Voucherdetail.Mdate <= #" & P_Dt2 & "# And adjustvalue.amount > (0) And Transferin.Gross > (0) And Transferin.postinginreport = true AND party.pcode in(" & P_TCOMP & ")GROUP BY product.pno1, party.pname"

            ' The second union follows the same P_Rtype rule as the first. Type 2 keeps the
            ' transfer money sources and Type 1 the purchase and sale ones; the P placeholder is
            ' always present.
            If P_Rtype = 3 Then
                SelQry02 = "" & MDT1P & " UNION " & MPF1P & " UNION " & MPF2P & " UNION " & MPF3P & " UNION " & MPF4P & " UNION " & mmp1 & " UNION " & mmp3 & " UNION " & mmp4 & " UNION " & mmp5 & " "
            ElseIf P_Rtype = 2 Then
                SelQry02 = "" & MDT1P & " UNION " & MPF2P & "  UNION " & MPF4P & " UNION " & mmp3 & " UNION " & mmp5 & ""
            ElseIf P_Rtype = 1 Then
                SelQry02 = "" & MDT1P & " UNION " & MPF1P & "  UNION " & MPF3P & " UNION " & mmp1 & " UNION " & mmp4 & ""
            End If

            ' The static cursor makes RecordCount the real row count and lets the recordset be
            ' rewound and filtered later. The sort by company, type and product only fixes the
            ' order in which rows are met.
            mrc = 0
            MCSEL3.Open(SelQry & " Order By Company,Type,Prdno", O_Con, ADODB.CursorTypeEnum.adOpenStatic)
            mrc = MCSEL3.RecordCount
            If mrc > 0 Then
                Do While Not MCSEL3.EOF
                    ' Null sums (for example a source whose quantity columns are all null) become
                    ' zero rather than propagating through the arithmetic.
                    If Not IsDBNull(MCSEL3("Qty").Value) Then
                        mlp = MCSEL3("Qty").Value
                    Else
                        mlp = 0
                    End If

                    If Not IsDBNull(MCSEL3("Amount").Value) Then
                        mrp = MCSEL3("Amount").Value
                    Else
                        mrp = 0
                    End If

                    If Not IsDBNull(MCSEL3("Rate").Value) Then
                        mlns = MCSEL3("Rate").Value
                    Else
                        mlns = 0
                    End If

                    ' Every row's stock value is quantity times purchase rate, rounded to two
                    ' decimals through Format and read back with Val. For example, Qty 12 at Rate
                    ' 8.125 gives 97.50. E and F rows have Rate '0', so this value is 0 for them.
                    mrns = Val(mlp) * Val(mlns)
                    mrns = Format(Val(mrns), "########0.00")

                    ' Opening stock adds A values and subtracts B values. C, C1, D and D1 each
                    ' keep quantity, the query's Amount and value-at-rate. E and F keep only
                    ' Amount. Type strings must match exactly, so a new source with another letter
                    ' is ignored here.
                    If MCSEL3("Type").Value = "A" Then
                        mgtot = Val(mgtot) + Val(mlp)
                        mtptot = Val(mtptot) + Val(mrns)
                    ElseIf MCSEL3("Type").Value = "B" Then
                        mgtot = Val(mgtot) - Val(mlp)
                        mtptot = Val(mtptot) - Val(mrns)
                    ElseIf MCSEL3("Type").Value = "C" Then
                        mtptot1 = Val(mtptot1) + Val(mlp)
                        mtptot1L = Val(mtptot1L) + Val(mrp)
                        mtptot1N = Val(mtptot1N) + Val(mrns)
                    ElseIf MCSEL3("Type").Value = "C1" Then
                        mtptot1RT = Val(mtptot1RT) + Val(mlp)
                        mtptot1LRT = Val(mtptot1LRT) + Val(mrp)
                        mtptot1NRT = Val(mtptot1NRT) + Val(mrns)
                    ElseIf MCSEL3("Type").Value = "D" Then
                        mtptot2 = Val(mtptot2) + Val(mlp)
                        mtptot2L = Val(mtptot2L) + Val(mrp)
                        mtptot2N = Val(mtptot2N) + Val(mrns)
                    ElseIf MCSEL3("Type").Value = "D1" Then
                        mtptot2R = Val(mtptot2R) + Val(mlp)
                        mtptot2RL = Val(mtptot2RL) + Val(mrp)
                        mtptot2L1 = Val(mtptot2L1) + Val(mrns)
                    ElseIf MCSEL3("Type").Value = "E" Then
                        mtptot3 = Val(mtptot3) + Val(mrp)
                    ElseIf MCSEL3("Type").Value = "F" Then
                        mtptot3G = Val(mtptot3G) + Val(mrp)
                    End If
                    ' Recomputed on every row, so its value after the loop is the final closing
                    ' value at rate: opening + C + C1 - D - D1. For example, opening 1000,
                    ' purchases 500, other inward 50, sales 700 and other outward 20 give 830.
                    mtptot2L2 = Val(mtptot) + Val(mtptot1N) + Val(mtptot1NRT) - Val(mtptot2N) - Val(mtptot2L1)
                    MCSEL3.MoveNext()
                Loop
            End If
            ' Rewinds the first recordset. Each company's pass later sets a Filter and calls
            ' MoveFirst itself, so the per-company reads do not depend on this position.
            MCSEL3.MoveFirst()
            MCNT1 = 0

            ' Within a company, type letters sort E, F, G, H and then P, so the zero-amount
            ' placeholder row comes last.
            MCSEL4.Open(SelQry02 & " Order By Company,Type", O_Con, ADODB.CursorTypeEnum.adOpenStatic)
            MCNT1 = MCSEL4.RecordCount

            Dim mcpurqty As Double, mcstkqty As Double
            ' The summary block and all company rows are drawn only when the second query returns
            ' rows. That happens whenever any selected company exists, because of the P
            ' placeholder.
            If MCNT1 > 0 Then
                POP = P_Row
                ' Row P_Row must already exist in the grid. Each later summary row is added by
                ' growing Rows by one before writing into it.
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "OP. STOCK AMT")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot), "########0.00"))
                POP = POP + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "TOTAL PURCHASE")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot1L), "########0.00"))
                POP = POP + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "TOTAL SALES")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot2L), "########0.00"))
                ' The percentage is applied after TOTAL SALES is written and before CL. STOCK AMT.
                ' For example, 830 with P_IVal 10 becomes 913 when P_Itype is 1 and 747 otherwise.
                ' The adjusted figure is also the denominator for each company's closing share,
                ' and company closings receive the same adjustment.
                If P_IVal > 0 Then
                    EXPVAL1 = Val(mtptot2L2) * Val(P_IVal) / 100
                    If P_Itype = 1 Then
                        mtptot2L2 = Val(mtptot2L2) + Val(EXPVAL1)
                    Else
                        mtptot2L2 = Val(mtptot2L2) - Val(EXPVAL1)
                    End If
                End If

                POP = POP + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "CL. STOCK AMT")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot2L2), "########0.00"))
                POP = POP + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "TOTAL COLLECTION")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot3), "########0.00"))
                POP = POP + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.SET_TextMatrix(POP, 0, "TOTAL PAYMENT")
                .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mtptot3G), "########0.00"))
                ' The loop draws one grid row per company. Every second-recordset row of that
                ' company rewrites the same row with the running totals, so the cells finally show
                ' totals after the company's last qualifying row.
                Do While Not MCSEL4.EOF
                    If Not IsDBNull(MCSEL4("Company").Value) Then
                        mtpe = MCSEL4("Company").Value
                    End If

                    If Not IsDBNull(MCSEL4("Amount").Value) Then
                        mtpf = Format(Val(MCSEL4("Amount").Value), "########0.00")
                    Else
                        mtpf = 0
                    End If
                    ' A change of company name starts a new company. If Company is null, mtpe
                    ' keeps the previous name and the row is treated as part of the current
                    ' company.
                    If mtpe <> mtpe1 Then
                        ' mpblank1 is 0 when the previous company wrote its row (or at the start),
                        ' so a fresh row is appended. When it is 1, the previous company never
                        ' qualified and its row at POP is reused, overwriting its name.
                        If mpblank1 = 0 Then
                            ' On the first company only, mtpe1 is still unassigned and compares
                            ' equal to an empty string. One extra row is appended first, leaving
                            ' an empty separator row after the summary block.
                            If mtpe1 = "" Then
                                POP = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = POP + 1
                            End If
                            POP = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = POP + 1
                            mpblank1 = 1
                        End If
                        ' Writes the company name untrimmed. Then, with repeat fill, it selects
                        ' from column 1 to the last column of this row and sets them all to 0.00.
                        ' Single fill is restored afterwards so later writes touch one cell.
                        .MSHFlexGrid1.SET_TextMatrix(POP, 0, MCSEL4.Fields("Company").Value)
                        .MSHFlexGrid1.FillStyle = MSFlexGridLib.FillStyleSettings.flexFillRepeat
                        .MSHFlexGrid1.Row = POP
                        .MSHFlexGrid1.col = 1
                        .MSHFlexGrid1.RowSel = POP
                        .MSHFlexGrid1.set_ColSel(.MSHFlexGrid1.get_Cols - 1)
                        .MSHFlexGrid1.Text = "0.00"
                        .MSHFlexGrid1.FillStyle = MSFlexGridLib.FillStyleSettings.flexFillSingle

                        ' Clears every per-company figure, including the mtpo1 flag, so nothing
                        ' from the previous company leaks in. A company with no stock rows
                        ' therefore shows zero stock columns and a zero closing quantity.
                        mrc = 0 : mcclval = 0 : mcclqty = 0 : mgotot = 0 : mtpbrk = 0 : mgpot = 0 : mptot = 0 : mtpsamp = 0 : mtpd = 0 : mdsur = 0 : mcsalval = 0 : mcsalamt = 0 : mcsalqty = 0 : mcoutqty = 0 : mcoutval = 0 : mcrtnqty = 0 : mcrtnval = 0 : mcstkqty = 0 : mcstkamt = 0 : mcpurqty = 0 : mcpuramt = 0 : mcpurval = 0 : mtpd = 0 : mdsur = 0 : mtpo1 = 0
                        ' The filter narrows the first recordset to this company's trimmed name,
                        ' with apostrophes doubled so a name like O'Neil does not break the filter
                        ' expression. RecordCount then reports only the filtered rows.
                        MCSEL3.Filter = "Company = '" & Replace(LTrim(RTrim(mtpe)), "'", "''") & "'"
                        mrc = MCSEL3.RecordCount
                        If mrc > 0 Then
                            MCSEL3.MoveFirst()
                            ' Any value above zero marks that the company has stock movement rows.
                            ' That alone allows its row to be written even when every money amount
                            ' is zero.
                            mtpo1 = 5
                            Do While Not MCSEL3.EOF
                                If Not IsDBNull(MCSEL3("Qty").Value) Then
                                    ' Quantities are formatted to at least one and at most four
                                    ' decimals, and amounts to two, before use. A quantity of 3
                                    ' becomes "3.0" and is read back by Val.
                                    mlp = Format(Val(MCSEL3("Qty").Value), "########0.0###")
                                Else
                                    mlp = 0
                                End If

                                If Not IsDBNull(MCSEL3("Amount").Value) Then
                                    mrp = Format(Val(MCSEL3("Amount").Value), "########0.00")
                                Else
                                    mrp = 0
                                End If
                                If Not IsDBNull(MCSEL3("Rate").Value) Then
                                    mlns = MCSEL3("Rate").Value
                                Else
                                    mlns = 0
                                End If

                                mrns = Val(mlp) * Val(mlns)
                                mrns = Format(Val(mrns), "########0.00")

                                ' This repeats the first-pass classification for one company. E
                                ' and F rows present in the first recordset are ignored here,
                                ' because their amounts come from the second recordset instead.
                                If MCSEL3("Type").Value = "A" Then
                                    mcstkqty = Val(mcstkqty) + Val(mlp)
                                    mcstkamt = Val(mcstkamt) + Val(mrns)
                                ElseIf MCSEL3("Type").Value = "B" Then
                                    mcstkqty = Val(mcstkqty) - Val(mlp)
                                    mcstkamt = Val(mcstkamt) - Val(mrns)
                                ElseIf MCSEL3("Type").Value = "C" Then
                                    mcpurqty = Val(mcpurqty) + Val(mlp)
                                    mcpuramt = Val(mcpuramt) + Val(mrp)
                                    mcpurval = Val(mcpurval) + Val(mrns)
                                ElseIf MCSEL3("Type").Value = "C1" Then
                                    mcrtnqty = Val(mcrtnqty) + Val(mlp)
                                    mcrtnval = Val(mcrtnval) + Val(mrns)
                                ElseIf MCSEL3("Type").Value = "D" Then
                                    mcsalqty = Val(mcsalqty) + Val(mlp)
                                    mcsalamt = Val(mcsalamt) + Val(mrp)
                                    mcsalval = Val(mcsalval) + Val(mrns)
                                ElseIf MCSEL3("Type").Value = "D1" Then
                                    mcoutqty = Val(mcoutqty) + Val(mlp)
                                    mcoutval = Val(mcoutval) + Val(mrns)
                                End If
                                MCSEL3.MoveNext()
                            Loop
                            ' Company closing follows the same rule as the report total: opening +
                            ' other inward + purchases - sales - other outward. Quantities and
                            ' rate values are combined separately.
                            mcclqty = Val(mcstkqty) + Val(mcrtnqty) + Val(mcpurqty) - Val(mcsalqty) - Val(mcoutqty)
                            mcclval = Val(mcstkamt) + Val(mcrtnval) + Val(mcpurval) - Val(mcsalval) - Val(mcoutval)
                            ' Closing quantity and value both move by P_IVal percent. For example,
                            ' quantity 40 with 5 percent becomes 42 when P_Itype is 1 and 38
                            ' otherwise. The adjusted quantity is what the P_RT check below tests.
                            If P_IVal > 0 Then
                                EXPVAL2 = Val(mcclqty) * Val(P_IVal) / 100
                                EXPVAL3 = Val(mcclval) * Val(P_IVal) / 100
                                If P_Itype = 1 Then
                                    mcclqty = Val(mcclqty) + Val(EXPVAL2)
                                    mcclval = Val(mcclval) + Val(EXPVAL3)
                                Else
                                    mcclqty = Val(mcclqty) - Val(EXPVAL2)
                                    mcclval = Val(mcclval) - Val(EXPVAL3)
                                End If
                            End If
                        End If
                    End If
                    ' Remembered after the change test so the next row of the same company is not
                    ' treated as a new company.
                    If Not IsDBNull(MCSEL4("Company").Value) Then
                        mtpe1 = MCSEL4("Company").Value
                    End If
                    ' Per company, E amounts total collections and F amounts total payments. G
                    ' totals purchase value up to P_Dt2 and H the adjusted voucher shares up to
                    ' P_Dt2. P rows add nothing.
                    If MCSEL4("Type").Value = "E" Then
                        mtpd = Val(mtpd) + Val(mtpf)
                    ElseIf MCSEL4("Type").Value = "F" Then
                        mptot = Val(mptot) + Val(mtpf)
                    ElseIf MCSEL4("Type").Value = "G" Then
                        mgpot = Val(mgpot) + Val(mtpf)
                    ElseIf MCSEL4("Type").Value = "H" Then
                        mgotot = Val(mgotot) + Val(mtpf)
                    End If

                    ' The row is written when the company had stock rows or the current amount is
                    ' positive. A company with neither keeps its zero-filled row unclaimed, and
                    ' mpblank1 stays 1 so the next company reuses it.
                    If mtpo1 > 0 Or mtpf > 0 Then
                        ' With P_RT 0 every qualifying company is shown. Otherwise only companies
                        ' whose adjusted closing quantity is above zero are written.
                        If P_RT = 0 Or Val(mcclqty) > 0 Then
                            .MSHFlexGrid1.SET_TextMatrix(POP, 1, Format(Val(mcstkqty), "########0.0###"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 2, Format(Val(mcstkamt), "########0.00"))
                            mtv1s = 0
                            ' Column 3 is the company's share of total opening value, only when
                            ' both values are positive. For example, 250 out of 1000 gives 25.00.
                            If mcstkamt > 0 Then
                                If mtptot > 0 Then
                                    mtv1s = Val(mcstkamt) / Val(mtptot) * 100
                                End If
                            End If
                            .MSHFlexGrid1.SET_TextMatrix(POP, 3, Format(Val(mtv1s), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 4, Format(Val(mcpurqty), "########0.0###"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 5, Format(Val(mcpuramt), "########0.00"))
                            mtv5pv = 0
                            ' The purchase share divides the two-decimal value already written to
                            ' column 5 by TOTAL PURCHASE. The percentage therefore matches the
                            ' displayed amount.
                            If Val(.MSHFlexGrid1.GET_TextMatrix(POP, 5)) > 0 Then
                                If mtptot1L > 0 Then
                                    mtv5pv = Val(.MSHFlexGrid1.GET_TextMatrix(POP, 5)) / Val(mtptot1L) * 100
                                End If
                            End If
                            .MSHFlexGrid1.SET_TextMatrix(POP, 6, Format(Val(mtv5pv), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 7, Format(Val(mcsalqty), "########0.0###"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 8, Format(Val(mcsalamt), "########0.00"))
                            mtv9pv = 0
                            ' The sales share is built the same way from column 8 and the TOTAL
                            ' SALES amount.
                            If Val(.MSHFlexGrid1.GET_TextMatrix(POP, 8)) > 0 Then
                                If mtptot2L > 0 Then
                                    mtv9pv = Val(.MSHFlexGrid1.GET_TextMatrix(POP, 8)) / Val(mtptot2L) * 100
                                End If
                            End If
                            .MSHFlexGrid1.SET_TextMatrix(POP, 9, Format(Val(mtv9pv), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 10, Format(Val(mcclqty), "########0.0###"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 11, Format(Val(mcclval), "########0.00"))
                            mtv2p = 0
                            ' Column 12 divides the company's adjusted closing value by the
                            ' adjusted report closing value. Both carry the same percentage, so
                            ' the shares are comparable.
                            If mcclval > 0 Then
                                If mtptot2L2 > 0 Then
                                    mtv2p = Val(mcclval) / Val(mtptot2L2) * 100
                                End If
                            End If
                            .MSHFlexGrid1.SET_TextMatrix(POP, 12, Format(Val(mtv2p), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 13, Format(Val(mtpd), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 14, Format(Val(mptot), "########0.00"))
                            ' Column 15 is G minus H and column 16 is G alone. Both are cumulative
                            ' to P_Dt2 rather than limited to the period.
                            mtvsh = Val(mgpot) - Val(mgotot)
                            .MSHFlexGrid1.SET_TextMatrix(POP, 15, Format(Val(mtvsh), "########0.00"))
                            .MSHFlexGrid1.SET_TextMatrix(POP, 16, Format(Val(mgpot), "########0.00"))
                            ' Clearing mpblank1 marks this company's row as used, so the next
                            ' company gets a newly appended row.
                            mpblank1 = 0
                        End If
                    End If
                    MCSEL4.MoveNext()
                Loop
            End If
            ' Hands SK_ModGlobal.WriteUserlog the form's caption, the first 200 characters of
            ' Label3's text, OsUnm and LoginOperator. It runs whether or not any company rows were
            ' drawn.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), OsUnm, LoginOperator)

            ' The connection is closed only if it actually opened. A connection whose Open failed
            ' is left alone.
            If O_Con.State = ADODB.ObjectStateEnum.adStateOpen Then O_Con.Close()
        End With

    End Sub

End Class
