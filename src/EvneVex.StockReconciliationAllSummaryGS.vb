' Builds a stock summary for one godown over a date range and shows it in a grid on the form that
' is passed in. It turns the dates, the godown name and a rate choice into Jet SQL SELECTs, one
' per transaction table. Those fall into two groups: movements dated before the start date
' (opening) and movements inside the range (in and out). Each group is chained with UNION ALL and
' wrapped in an outer query that totals opening, in, out and closing figures. The recordset is
' bound to MSHFlexGrid1, the grid is laid out, and a user-log entry is written.
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound, so it must expose show, hide, Text, Label3 and MSHFlexGrid1 at run
    ''' time. constring opens the ADO connection. cdt1 and cdt2 bound the period. QTYPE picks the
    ''' rate column used to value opening and closing stock. gdNm is matched exactly against the
    ''' godown columns of every detail table.
    ''' </summary>
    Public Sub StockReconciliationAllSummaryGS(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal QTYPE As Integer, ByVal gdNm As String)

        ' Every failing statement is skipped and the next one runs. For example, if the connection
        ' or the query fails, the grid steps still execute, against an empty or unbound grid, and
        ' the log entry is still written.
        On Error Resume Next

        ' check stays Nothing unless the global error flag is set. Nothing compares equal to False
        ' in the late-bound test below, so by default the form is shown.
        Dim check As Object = Nothing
        Dim ErrSms As New clsPmsErrorLog

        ' When errGlobalErrHandle is set, check becomes 1, which converts to True. The form is
        ' then hidden instead of shown. The GoTo only lands on the label right after the If, so
        ' both paths run the same code afterwards.
        If errGlobalErrHandle Then
            check = 1
            GoTo 1
        End If


1:

        ' All queries in this method go through this one connection.
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim RS1 As New ADODB.Recordset

        ' This is a loose comparison: Nothing (flag unset) equals False and shows the form, while
        ' 1 (flag set) does not and hides it.
        If check = False Then
            myform.show()
        Else
            myform.hide()
        End If

        ' The font is rebuilt with the same name and size but in bold, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| Special Report Sales & Stock Statement (Summary) Report All For Godown ||"
        ' The doubled ampersand makes the label show a single "&" instead of treating it as a
        ' mnemonic marker. The dates are shown as day/month/year for reading only; the SQL uses
        ' its own format below.
        myform.Label3.Text = "Sales && Stock Statement (Summary) Report All For Godown : " & gdNm & " From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' Jet reads #...# date literals in month/day/year order, so the SQL dates are formatted
        ' that way whatever the display format is.
        Dim strfromdate As String = VB.Format(cdt1, "MM/dd/yyyy")
        Dim strtodate As String = VB.Format(cdt2, "MM/dd/yyyy")
        ' Each apostrophe in the godown name is doubled, so a name containing one stays inside the
        ' quoted SQL literal. Every query below uses this escaped copy.
        Dim gdNmSql As String = Replace(gdNm, "'", "''")

        Dim strQtype As String

        ' QTYPE chooses which STOCK column values the opening and closing amounts. 1 to 6 map to
        ' purchase, sale, trade, inst, net rate and MRP. Any other value, for example 0 or 7,
        ' falls back to purchaserate.
        If QTYPE = 1 Then
            strQtype = "purchaserate"
        ElseIf QTYPE = 2 Then
            strQtype = "salerate"
        ElseIf QTYPE = 3 Then
            strQtype = "traderate"
        ElseIf QTYPE = 4 Then
            strQtype = "instrate"
        ElseIf QTYPE = 5 Then
            strQtype = "netrate"
        ElseIf QTYPE = 6 Then
            strQtype = "mrp"
        Else
            strQtype = "purchaserate"
        End If

        ' This is the shared head of every SELECT: the chosen rate as RATE, then MRP, SALERATE,
        ' PURCHASERATE, product name, PNO1, PACK1 and PACK2. It ends with a comma so each query
        ' can append its own six measure columns. LAST takes the value from the last row of each
        ' product group as Jet reads it.
        Dim RateReport As String = " LAST(STOCK." & strQtype & ") AS RATE,LAST(STOCK.MRP) AS MRP,LAST(STOCK.SALERATE) AS SALERATE,LAST(STOCK.PURCHASERATE) AS PURCHASERATE,pNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2,"

        'Opening

        Dim openingstock1 As String = "select " & RateReport & " sum(prodstockopening.quantity+prodstockopening.quantityfree) as Oqty,sum((prodstockopening.quantity+prodstockopening.quantityfree))*LAST(STOCK." & strQtype & ") as Oamt,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from  (prodstockopening left join product on product.pno1=prodstockopening.pno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 WHERE STOCK.batchno=prodstockopening.batchno" & " and prodstockopening.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"

        ' Opening rows cover movements dated strictly before the start date, and the opening-stock
        ' query just above has no date filter at all. Receipts add quantity and issues are
        ' negated, so SUM(OQTY) is net stock on hand at the start. Quantity counts billed, free
        ' and replacement units, but the amount only counts billed units at the chosen rate. For
        ' example, 10 billed, 2 free and 1 replacement at rate 5 gives OQTY 13 and OAMT 50.
        Dim openingstock2 As String = "select " & RateReport & "sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled)*LAST(STOCK." & strQtype & ") as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((purchasedetail left join purchase on purchase.sno=purchasedetail.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PURCHASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate < #" & strfromdate & "#" & " and STOCK.batchno=purchasedetail.batchno and purchasedetail.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Transfer-in lines count only when the header has postinginreport set to true. The same
        ' filter applies to the other transfer queries.
        Dim openingstock3 As String = "select  " & RateReport & "sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled)*LAST(STOCK." & strQtype & ") as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate < #" & strfromdate & "#" & " and  postinginreport=true and STOCK.batchno=TRANSFERINDETAIL.batchno and TRANSFERINDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Credit lines are valued from their stored amount, not from the chosen rate. Only lines
        ' with status 'F' count. The debit, return and replace-in queries follow the same pattern.
        Dim openingstock4 As String = "select " & RateReport & "sum(creditdetail.quantity+quantityfree) as OQTY,sum(creditdetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate < #" & strfromdate & "#" & " and CREDITDETAIL.status='F'and STOCK.batchno=CREDITDETAIL.batchno and CREDITDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock5 As String = "select " & RateReport & "sum(surplusdetail.quantity+freequantity) as OQTY,sum(surplusdetail.quantity)*LAST(STOCK." & strQtype & ") as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT  from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and STOCK.batchno=SURPLUSDETAIL.batchno and SURPLUSDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Sales reduce opening stock, so quantity and amount are both multiplied by -1. Free and
        ' replacement units leave stock but add nothing to the amount.
        Dim openingstock6 As String = "select " & RateReport & "sum(saledetail.quantity+freequantity+repqty)*(-1) as OQTY,sum(saledetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((saledetail left join sale on sale.invno=saledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1) LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and STOCK.batchno=SALEDETAIL.batchno and saledetail.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock7 As String = "select " & RateReport & "sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty)*(-1) as OQTY,sum(transferoutdetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate < #" & strfromdate & "#" & " and TRANSFEROUTDETAIL.godownname='" & gdNmSql & "' and  postinginreport=true and STOCK.batchno=TRANSFEROUTDETAIL.batchno GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock8 As String = "select " & RateReport & "sum(sampledetail.quantity+sampledetail.freequantity+repqty)*(-1) as OQTY,sum(sampledetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and STOCK.batchno=SAMPLEDETAIL.batchno and SAMPLEDETAIL.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Debit lines are issues, so both their stored amount and their quantity are negated.
        Dim openingstock9 As String = "select " & RateReport & "sum(debitdetail.quantity+quantityfree)*(-1) as OQTY,sum(debitdetail.amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate < #" & strfromdate & "#" & " and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno and DEBITDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock10 As String = "select " & RateReport & "sum(shortagedetail.quantity+freequantity)*(-1) AS OQTY,sum(shortagedetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate < #" & strfromdate & "#" & " and STOCK.batchno=SHORTAGEDETAIL.batchno and SHORTAGEDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock11 As String = "select " & RateReport & "sum(breakagedetail.quantity+freequantity)*(-1) as OQTY,sum(breakagedetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate < #" & strfromdate & "#" & " and STOCK.batchno=breakagedetail.batchno and breakagedetail.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock12 As String = "select " & RateReport & "sum(holddetail.quantity+freequantity)*(-1) as OQTY,sum(holddetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate < #" & strfromdate & "#" & " and STOCK.batchno=holddetail.batchno and holddetail.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Challan stock is counted net of convqty. For example, 8 billed, 1 free and 3 converted
        ' gives 6 units, valued on 5 billed-minus-converted units.
        Dim openingstock13 As String = "select " & RateReport & "sum(qtybilled+qtyfree-convqty) as OQTY,sum((qtybilled-convqty))*LAST(STOCK." & strQtype & ") as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((challandetail left join challan on challandetail.sno=challan.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CHALLANDETAIL.PNO1) LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate < #" & strfromdate & "#" & " and STOCK.batchno=CHALLANDETAIL.batchno and CHALLANDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock14 As String = "select " & RateReport & "sum(salesreturndetail.quantity+quantityfree) as OQTY,sum(salesreturndetail.amount)AS OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT  from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno and SALESRETURNDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock15 As String = "select " & RateReport & "sum(toutreturndetail.quantity+quantityfree) as OQTY,sum(toutreturndetail.amount)AS OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno and  TOUTRETURNDETAIL.godownname='" & gdNmSql & "' AND postinginreport=true GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock16 As String = "select " & RateReport & "sum(releasedetail.quantity+freequantity) as OQTY,sum(releasedetail.quantity)*LAST(STOCK." & strQtype & ") as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and STOCK.batchno=RELEASEDETAIL.batchno and RELEASEDETAIL.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock17 As String = "select " & RateReport & "sum(replaceindetail.quantity+quantityfree) as OQTY,sum(replaceindetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate < #" & strfromdate & "#" & " and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno and REPLACEINDETAIL.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Pack lines count only when convert is false. Their quantity is net of convqty and
        ' negated as an issue.
        Dim openingstock18 As String = "select " & RateReport & "sum(packdetail.quantity+freequantity+repqty-convqty)*(-1) as OQTY,sum(packdetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packdetail left join pack on packdetail.invno=pack.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PACKDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate < #" & strfromdate & "#" & " and convert=false and STOCK.batchno=packdetail.batchno and packdetail.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock19 As String = "select " & RateReport & "sum(replaceoutdetail.quantity+freequantity)*(-1) as OQTY,sum(replaceoutdetail.quantity)*LAST(STOCK." & strQtype & ")*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate < #" & strfromdate & "#" & " and STOCK.batchno=replaceoutdetail.batchno and replaceoutdetail.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Transfer-in return detail has no date of its own, so it is filtered on the linked
        ' transferin header's sdate. Purchase and pack returns below work the same way through
        ' their own headers.
        Dim openingstock20 As String = "select " & RateReport & " SUM(TinReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where transferin.sdate < #" & strfromdate & "#" & " and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno and " & " postinginreport=true and TinReturnDetail.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock21 As String = "select " & RateReport & " SUM(PurReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where purchase.sdate < #" & strfromdate & "#" & " and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno and PurReturnDetail.godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim openingstock22 As String = "select " & RateReport & " sum(packreturndetail.quantity+quantityfree) as OQTY, sum(packreturndetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where pACK.INVDATE < # " & strfromdate & "#" & " and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno and packreturndetail.godownname='" & gdNmSql & "'  GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Stock transfers before the period land in INQTY for the receiving godown (togno) rather
        ' than in OQTY. They reach the closing figure through OQTY+INQTY-OUTQTY and also add to
        ' the in total.
        Dim openingstock23 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(StockTransfer.Quantity) as INQTY,0 as INAMT,0 AS OUTQTY,0 AS OUTAMT from ( StockTransfer LEFT JOIN product ON StockTransfer.PNO1=prodUCT.PNO1 )  LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate  < # " & strfromdate & "#" & " and STOCK.batchno=StockTransfer.batchno and StockTransfer.togno='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' This is the mirror of the previous query: transfers out of this godown (FromGno) before
        ' the period go to OUTQTY, with no amount.
        Dim openingstock23f As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 as INQTY,0 as INAMT,sum(StockTransfer.Quantity) AS OUTQTY,0 AS OUTAMT from ( StockTransfer LEFT JOIN product ON StockTransfer.PNO1=prodUCT.PNO1 )  LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate  < # " & strfromdate & "#" & " and STOCK.batchno=StockTransfer.batchno and StockTransfer.FromGno='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"

        'IN QTY

        Dim inqty1 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((purchasedetail left join purchase on purchase.sno=purchasedetail.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PURCHASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=purchasedetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' In-period rows use BETWEEN, which includes both end dates. Amounts here come from each
        ' transaction's own rate columns, not from the chosen rate. For example, 4 billed units at
        ' purchaserate 20 plus excise 2 give INAMT 88.
        Dim inqty2 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((transferindetail left join transferin on transferindetail.sno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFERINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and " & " postinginreport=true" & " and STOCK.batchno=TRANSFERINDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty3 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CREDITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and CREDITDETAIL.status='F' and STOCK.batchno=CREDITDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty4 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((surplusdetail left join surplus on surplusdetail.invno=surplus.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SURPLUSDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=SURPLUSDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Despite the variable name, this and several later queries in the group (sale, transfer
        ' out, sample, debit, shortage, breakage, hold, pack, replace out and the two returns to
        ' source) fill OUTQTY and OUTAMT. They are positive, because the closing formula subtracts
        ' them.
        Dim inqty5 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,sum(saledetail.quantity*rate) as OUTAMT from ((saledetail left join sale on sale.invno=saledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=SALEDETAIL.batchno  and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty6 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT from ((transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and " & " postinginreport=true" & " and STOCK.batchno=TRANSFEROUTDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty7 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT from ((sampledetail left join sample on sample.invno=sampledetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SAMPLEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=SAMPLEDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty8 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=DEBITDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and DEBITDETAIL.status='F' and STOCK.batchno=DEBITDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty9 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT from ((shortagedetail left join shortage on shortage.invno=shortagedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SHORTAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=SHORTAGEDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty10 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT from ((breakagedetail left join breakage on breakagedetail.invno=breakage.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=BREAKAGEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=breakagedetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty11 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT from ((holddetail left join hold on hold.invno=holddetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=HOLDDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=holddetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Challan receipts are valued at (qtybilled - convqty) times the line's purchaserate,
        ' matching the netting used for the quantity.
        Dim inqty12 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((challandetail left join challan on challandetail.sno=challan.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=CHALLANDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=CHALLANDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty13 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT from ((salesreturndetail left join sale on sale.invno=salesreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=SALESRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and SALESRETURNDETAIL.status='F' and STOCK.batchno=SALESRETURNDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty14 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TOUTRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and TOUTRETURNDETAIL.status='F' and STOCK.batchno=TOUTRETURNDETAIL.batchno and " & " postinginreport=true and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty15 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((releasedetail left join release on release.invno=releasedetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=RELEASEDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=RELEASEDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty16 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEINDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where creditdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and REPLACEINDETAIL.status='F' and STOCK.batchno=REPLACEINDETAIL.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty17 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,sum(packdetail.quantity*rate) as OUTAMT from ((packdetail left join pack on packdetail.invno=pack.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PACKDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1  where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and convert=false and STOCK.batchno=packdetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty18 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT from ((replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where invdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=replaceoutdetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' Returns against transfer-in and purchase go out of stock, so they are posted as positive
        ' OUTQTY with their stored amount.
        Dim inqty19 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT from ((TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=TINRETURNDETAIL.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where transferin.sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and TinReturnDetail.status='F' and STOCK.batchno=TinReturnDetail.batchno and " & " postinginreport=true and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty20 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT  from ((PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=PurReturnDetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where purchase.sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and PurReturnDetail.status='F' and STOCK.batchno=PurReturnDetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty21 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT from ((packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO)RIGHT JOIN PRODUCT ON PRODUCT.PNO1=packreturndetail.PNO1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where pACK.INVDATE between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and packreturndetail.status='F' and convert=false and STOCK.batchno=packreturndetail.batchno and godownname='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        ' In-period transfers to this godown count as INQTY and transfers from it as OUTQTY (next
        ' query), both with zero amount.
        Dim inqty22 As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,sum(StockTransfer.Quantity) as INQTY,0 as INAMT,0 AS OUTQTY,0 AS OUTAMT from ( StockTransfer LEFT JOIN product ON StockTransfer.PNO1=prodUCT.PNO1 )  LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=StockTransfer.batchno and StockTransfer.togno='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"
        Dim inqty22f As String = "select " & RateReport & "0 AS OQTY,0 AS OAMT,0 as INQTY,0 as INAMT,sum(StockTransfer.Quantity) AS OUTQTY,0 AS OUTAMT from ( StockTransfer LEFT JOIN product ON StockTransfer.PNO1=prodUCT.PNO1 )  LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1 where sdate between # " & strfromdate & "#" & " and # " & strtodate & "#" & " and STOCK.batchno=StockTransfer.batchno and StockTransfer.FromGno='" & gdNmSql & "' GROUP BY PNAME,PRODUCT.PNO1,PRODUCT.PACK1,PRODUCT.PACK2"

        ' UNION ALL keeps every row. A plain UNION would merge identical rows from different
        ' tables, for example two products with the same quantity, and drop quantities. All
        ' branches share the same column order, so the union lines up.
        Dim totalinqty As String = inqty1 & " UNION ALL " & inqty2 & " UNION ALL " & inqty3 & " UNION ALL " & inqty4 & " UNION ALL " & inqty5 & " UNION ALL " & inqty6 & " UNION ALL " & inqty7 & " UNION ALL " & inqty8 & " UNION ALL " & inqty9 & " UNION ALL " & inqty10 & " UNION ALL " & inqty11 & " UNION ALL " & inqty12 & " UNION ALL " & inqty13 & " UNION ALL " & inqty14 & " UNION ALL " & inqty15 & " UNION ALL " & inqty16 & " UNION ALL " & inqty17 & " UNION ALL " & inqty18 & " UNION ALL " & inqty19 & " UNION ALL " & inqty20 & " UNION ALL " & inqty21 & " UNION ALL " & inqty22 & " UNION ALL " & inqty22f
        ' This includes the in/out-columned transfer rows, so pre-period transfers reach the outer
        ' totals alongside the signed opening rows.
        Dim totaloutopening As String = openingstock1 & " UNION ALL " & openingstock2 & " UNION ALL " & openingstock3 & " UNION ALL " & openingstock4 & " UNION ALL " & openingstock5 & " UNION ALL " & openingstock6 & " UNION ALL " & openingstock7 & " UNION ALL " & openingstock8 & " UNION ALL " & openingstock9 & " UNION ALL " & openingstock10 & " UNION ALL " & openingstock11 & " UNION ALL " & openingstock12 & " UNION ALL " & openingstock13 & " UNION ALL " & openingstock14 & " UNION ALL " & openingstock15 & " UNION ALL " & openingstock16 & " UNION ALL " & openingstock17 & " UNION ALL " & openingstock18 & " UNION ALL " & openingstock19 & " UNION ALL " & openingstock20 & " UNION ALL " & openingstock21 & " UNION ALL " & openingstock22 & " UNION ALL " & openingstock23 & " UNION ALL " & openingstock23f

        Dim reportSql As String = "SELECT PNO1 AS [PNO] ,PNAME AS [PRODUCT NAME],(PACK1 &'X'& PACK2)AS PACKING," &
            "FORMAT(LAST(MRP),'#########0.00') AS [MRP]," &
            "FORMAT(LAST(SALERATE),'########0.00') AS [SALE RATE]," &
            "FORMAT(LAST(PURCHASERATE),'########0.00') AS [PUR RATE]," &
            " FORMAT(SUM(OQTY),'#########0.0') AS[OP QTY]," &
            "FORMAT(SUM(OAMT),'#########0.00') AS [OP AMT]," &
            "FORMAT(SUM(INQTY),'#########0.0') AS [IN QTY], " &
            "FORMAT(SUM(INAMT),'#########0.00') AS [IN AMT]," &
            "FORMAT(SUM(OUTQTY),'########0.0') AS [OUT QTY], " & _
            "FORMAT(SUM(OUTAMT),'########0.00') AS [OUT AMT]," &
            "format(SUM(OQTY+INQTY-OUTQTY),'########0.0') AS [CLOSING QTY]," &
            "FORMAT(SUM(OQTY+INQTY-OUTQTY)*last(RATE),'######0.00') AS [CLOSING AMT]" & _
            " FROM (" & totaloutopening & " UNION ALL " & totalinqty & " )GROUP BY PNAME,PNO1,PACK1,PACK2 ORDER BY PNAME  "
        ' This is the query actually opened. It has no GROUP BY, so it returns one row of
        ' godown-wide totals. Closing quantity is opening plus in minus out; for example, 100 + 40
        ' - 30 gives 110. Closing amount multiplies that total by LAST(RATE) over the whole union,
        ' so a single rate values the entire closing stock. Quantities are formatted without
        ' decimals here.
        reportSql = "SELECT  FORMAT(SUM(OQTY),'#########0') AS OPQTY," &
            "FORMAT(SUM(OAMT),'#########0.00') AS OPAMT," &
            "FORMAT(SUM(INQTY),'#########0') AS INQTY, " &
            "FORMAT(SUM(INAMT),'#########0.00') AS INAMT," &
            "FORMAT(SUM(OUTQTY),'########0') AS OUTQTY, " & _
            "FORMAT(SUM(OUTAMT),'########0.00') AS OUTAMT," &
            "format(SUM(OQTY+INQTY-OUTQTY),'######0') AS CLOSINGQTY," &
            "FORMAT(SUM(OQTY+INQTY-OUTQTY)*last(RATE),'######0.00') AS CLOSINGAMT" & _
            " FROM (" & totaloutopening & " UNION ALL " & totalinqty & " )"

        'Rs1 Saerch result object 
        If (RS1.State = 1) Then
            ' A recordset must be closed before it can be reopened. State 1 means it is open.
            RS1.Close()
        End If
        ' A static cursor gives a fixed snapshot with a known row count, which the grid needs when
        ' it binds.
        RS1.Open(reportSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Binding through the Recordset property fills the grid's rows and columns straight from
        ' the query result. The column count used below therefore comes from the query's select
        ' list.
        myform.MSHFlexGrid1.Recordset = RS1
        Dim i As Integer
        Dim j, RCNT As Integer
        ' Two rows are appended after the bound data. With one fixed header row and the single
        ' summary row, Rows goes 2 to 3, RCNT becomes 3, and Rows ends at 4.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        RCNT = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' RCNT - 2 removes the header and the first appended row from the count. In the example
        ' above, row 3 column 1 reads "TOTAL:1".
        myform.MSHFlexGrid1.set_TextMatrix(RCNT, 1, "TOTAL:" & Val(RCNT - 2))
        ' Cols - 1 is the last column index, so the loop touches every bound column.
        j = myform.MSHFlexGrid1.Cols - 1
        For i = 0 To j
            myform.MSHFlexGrid1.set_ColWidth(i, 1600)
            ' Columns past index 2 hold numbers. Alignment 7 right-aligns them and their headers,
            ' centred vertically.
            If i > 2 Then
                myform.MSHFlexGrid1.set_ColAlignment(i, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            End If
        Next i
        ' Columns 0 and 1 are reset to alignment 1, left and centred vertically. This runs after
        ' the loop so it overrides any setting the loop applied.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        ' These widths, in twips, replace the 1600 set in the loop for the first three columns.
        ' They must come after the loop to take effect.
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        ' Logs the form caption and at most the first 200 characters of the heading, which include
        ' the godown name and dates. Mid returns the whole string when it is shorter.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

    End Sub

End Class
