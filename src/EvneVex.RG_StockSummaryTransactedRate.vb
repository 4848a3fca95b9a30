' Produces a stock register of opening, inward, outward and closing quantities and amounts per
' product, grouped under product group or company headings, and shows it in the form's flex grid.
' Two sets of SELECTs are built: the opening set sums every movement dated before p_Dt1, signed
' plus for receipts and minus for issues. The period set sums movements between p_Dt1 and p_Dt2
' into separate IN and OUT columns. An outer query merges both sets per product and pack, and the
' loop writes heading, product, subtotal and grand-total rows while polling a progress dialog that
' can cancel the run. After the grid is filled, the form is shown, the dialog is closed and a user
' log entry is written from the form caption and label.
Partial Public Class EvneVex
    Public Sub RG_StockSummaryTransactedRate(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal QTP As Integer, ByVal grpnm As Object, ByVal COMPNM As Object, ByVal LoginOperator As String)

        ' Any failing statement is skipped. If the main query fails, rsH is not open, the loop
        ' below never runs, and the grid ends with only headers and a grand total of zero.
        On Error Resume Next
        Dim tsMemberHsUp As New clsPmsErrorLog
        Dim cn5 As New ADODB.Connection
        ' This connection serves the single report query. It is closed at the end, or early when
        ' the user cancels from the progress dialog.
        cn5.Open(constring)

        Dim sql1, sql As String
        Dim rsH As New ADODB.Recordset
        Dim dpTH As Integer
        ' rowPos takes the recordset's 1-based AbsolutePosition. A value of 1 marks the first
        ' record, which is when the progress dialog is opened.
        Dim rowPos As Long
        ' Stays 0 when the query returns no rows, because pmsSetProcess is then never called. That
        ' 0 is still what gets passed to pmsCloseProcess at the end.
        Dim procHandle As Integer

        ' Rebuilds Label3's font with the same name and size but bold, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Stock Summary On Transacted Rate Accounts Register ||"
        ' cdt1 and cdt2 appear only in captions. The queries filter on the p_Dt1 and p_Dt2
        ' strings, so the caller must pass both pairs for the same range.
        myform.Label3.Text = "Stock Summary On Transacted Rate From : " & Format(CDate(cdt1), "dd/MM/yy") & " To " & Format(CDate(cdt2), "dd/MM/yy")

        Dim su As String = ""

        ' grpnm and COMPNM are pasted verbatim between the IN parentheses. They must already be a
        ' quoted, comma-separated list such as 'A','B'. Any QTP other than 1 or 2 leaves su empty,
        ' so every product is included.
        If QTP = 1 Then
            su = " and product.groupname in (" & grpnm & ") "
        ElseIf QTP = 2 Then
            su = " and product.company in (" & COMPNM & ") "
        End If

        ' In VB.NET the single As String applies to every name in this list. Each aopN holds an
        ' opening SELECT first and is then overwritten with its period SELECT, so sql must be
        ' assembled before the reassignment starts.
        Dim aop1, aop2, aop3, aop4, aop5, aop6, aop7, aop8, aop9, aop10, aop11, aop12, aop13, aop14, aop15, aop16, aop17, aop18, aop19, aop20, aop21, aop22 As String

        ' opening
        aop1 = "select sum(prodstockopening.quantity+prodstockopening.quantityfree) as OQTY,sum((prodstockopening.quantity+prodstockopening.quantityfree))*LAST(STOCK.PURCHASERATE) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((prodstockopening left join product on product.pno1=prodstockopening.pno1)LEFT JOIN STOCK ON STOCK.PNO1=prodUCT.PNO1) LEFT JOIN party ON product.company = party.pcode  WHERE STOCK.batchno=prodstockopening.batchno " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Every SELECT in both sets returns ten columns in one order: OQTY, OAMT, INQTY, INAMT,
        ' OUTQTY, OUTAMT, groupname, product, party pname, pack. UNION ALL matches columns by
        ' position, so a new source must keep this order. Here, purchases before p_Dt1 add to
        ' opening. Free and replacement units count in quantity but not in value. For example, 10
        ' billed plus 2 free at rate 50 with excise 5 gives OQTY 12 and OAMT 10*(50+5) = 550.
        aop2 = "select sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where purchase.sdate < #" & (p_Dt1) & "#  " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname"
        ' Only transfer-in documents with postinginreport = true are counted. The same flag
        ' filters transfer-out, transfer-out returns and transfer-in returns.
        aop3 = "select sum(qtybilled+qtyfree+qtyrepl) as OQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate < #" & (p_Dt1) & "#  " & su & " and  postinginreport=true  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Credit-note lines count only when their status is 'F', and they take the line's stored
        ' amount rather than quantity times rate. The other detail tables with a status column are
        ' filtered the same way.
        aop4 = "select sum(creditdetail.quantity+quantityfree) as OQTY,sum(creditdetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where creditdate < #" & (p_Dt1) & "#  " & su & " and creditdetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop5 = "select sum(surplusdetail.quantity+freequantity) as OQTY,sum(surplusdetail.quantity*surplusdetail.rate) as OAMT ,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Issues are multiplied by -1 so the outer SUM nets them against receipts. For example, 5
        ' sold plus 1 free at rate 20 gives OQTY -6 and OAMT -100, because free units carry no
        ' value.
        aop6 = "select sum(saledetail.quantity+freequantity+repqty)*(-1) as OQTY,sum(saledetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop7 = "select sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty)*(-1) as OQTY,sum(transferoutdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & " and  postinginreport=true  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Samples, debit notes, shortages, breakages, holds and replacement issues below follow
        ' the same negated pattern. Each adds its own extra quantity columns, such as repqty here.
        aop8 = "select sum(sampledetail.quantity+sampledetail.freequantity+repqty)*(-1) as OQTY,sum(sampledetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where  invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop9 = "select sum(debitdetail.quantity+quantityfree)*(-1) as OQTY,sum(debitdetail.amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate < #" & (p_Dt1) & "#  " & su & " and debitdetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop10 = "select sum(shortagedetail.quantity+freequantity)*(-1) AS OQTY,sum(shortagedetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from ((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop11 = "select sum(breakagedetail.quantity+freequantity)*(-1) as OQTY,sum(breakagedetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop12 = "select sum(holddetail.quantity+freequantity)*(-1) as OQTY,sum(holddetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Challan quantity and value both drop the converted quantity. For example, 10 billed, 2
        ' free and 4 converted at rate 30 give OQTY 8 and OAMT (10-4)*30 = 180.
        aop13 = "select sum(qtybilled+qtyfree-convqty) as OQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate < #" & (p_Dt1) & "#  " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Return lines are joined to the sale header through creditno = invno. The date tested is
        ' therefore the sale's invdate; the return detail carries no date of its own in this
        ' query.
        aop14 = "select sum(salesreturndetail.quantity+quantityfree) as OQTY,sum(salesreturndetail.amount) as OAMT ,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & (p_Dt1) & "#  " & su & " and salesreturndetail.status='F'  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop15 = "select sum(toutreturndetail.quantity+quantityfree) as OQTY,sum(toutreturndetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & " and toutreturndetail.status='F' and  postinginreport=true GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop16 = "select sum(releasedetail.quantity+freequantity) as OQTY,sum(releasedetail.quantity*rate) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop17 = "select sum(replaceindetail.quantity+quantityfree) as OQTY,sum(replaceindetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate < #" & (p_Dt1) & "#  " & su & " and replaceindetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Pack issues subtract converted quantity before negating and count only packs with
        ' convert = false. The pack-return query at the end uses the same flag.
        aop18 = "select sum(packdetail.quantity+freequantity+repqty-convqty)*(-1) as OQTY,sum(packdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate < #" & (p_Dt1) & "#  " & su & " and convert=false  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop19 = "select sum(replaceoutdetail.quantity+freequantity)*(-1) as OQTY,sum(replaceoutdetail.quantity*rate)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate < #" & (p_Dt1) & "#  " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' TinReturnDetail and PurReturnDetail are issues back to the source. They are negated in
        ' opening and placed in OUTQTY/OUTAMT in the period set.
        aop20 = "select  SUM(TinReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount) *(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where transferin.sdate < #" & (p_Dt1) & "#  " & su & " and TinReturnDetail.status='F' and postinginreport=true GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "
        aop21 = "select  SUM(PurReturnDetail.quantity+quantityfree)*(-1) as OQTY,SUM(amount)*(-1) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from ((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where purchase.sdate < #" & (p_Dt1) & "#  " & su & " and PurReturnDetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "
        ' Pack returns are receipts, so they add to opening here and go to INQTY/INAMT in the
        ' period set.
        aop22 = "select  sum(packreturndetail.quantity+quantityfree) as OQTY, sum(packreturndetail.amount) as OAMT,0 AS INQTY,0 AS INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where pACK.INVDATE < #" & (p_Dt1) & "#  " & su & " and packreturndetail.status='F' and convert=false  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' These are UNION ALL rather than UNION, so identical rows from different sources are not
        ' collapsed before summing. The unnumbered opening-stock SELECT leading this list has no
        ' date test. It values opening stock at LAST(STOCK.PURCHASERATE) for the matching batch,
        ' and its WHERE on STOCK.batchno drops stock rows with no matching batch.
        sql = aop1 & " UNION ALL " & aop2 & " UNION ALL " & aop3 & " UNION ALL " & aop4 & " UNION ALL " & aop5 & " UNION ALL " & aop6 & " UNION ALL " & aop7 & " UNION ALL " & aop8 & " UNION ALL " & aop9 & " UNION ALL " & aop10 & " UNION ALL " & aop11 & " UNION ALL " & aop12 & " UNION ALL " & aop13 & " UNION ALL " & aop14 & " UNION ALL " & aop15 & " UNION ALL " & aop16 & " UNION ALL " & aop17 & " UNION ALL " & aop18 & " UNION ALL " & aop19 & " UNION ALL " & aop20 & " UNION ALL " & aop21 & " UNION ALL " & aop22

        ' period
        aop2 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(purchasedetail.purchaserate+purchasedetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack FROM ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN PRODUCT ON purchasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where purchase.sdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname"
        ' Period SELECTs leave the opening columns at zero and put positive figures in either the
        ' IN or OUT pair. BETWEEN includes both p_Dt1 and p_Dt2, while the opening set stops
        ' strictly before p_Dt1, so no movement falls in both sets.
        aop3 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree+qtyrepl) as INQTY,sum(qtybilled*(transferindetail.purchaserate+transferindetail.excise)) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN PRODUCT ON transferindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and  postinginreport=true  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop4 = "select 0 AS OQTY,0 AS OAMT,sum(creditdetail.quantity+quantityfree) as INQTY,sum(creditdetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN PRODUCT ON creditdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode where creditdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and creditdetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop5 = "select 0 AS OQTY,0 AS OAMT,sum(surplusdetail.quantity+freequantity) as INQTY,sum(surplusdetail.quantity*surplusdetail.rate) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((surplus LEFT JOIN surplusdetail ON surplus.invno = surplusdetail.invno) LEFT JOIN PRODUCT ON surplusdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Sales go to OUTQTY/OUTAMT with a positive sign. The subtraction happens when closing
        ' figures are computed in the loop.
        aop6 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(saledetail.quantity+freequantity+repqty) as OUTQTY,sum(saledetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN PRODUCT ON saledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop7 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(transferoutdetail.quantity+transferoutdetail.freequantity+repqty) as OUTQTY,sum(transferoutdetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN PRODUCT ON transferoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and  postinginreport=true  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop8 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(sampledetail.quantity+sampledetail.freequantity+repqty) as OUTQTY,sum(sampledetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((sample LEFT JOIN sampledetail ON sample.invno = sampledetail.invno) LEFT JOIN PRODUCT ON sampledetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where  invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop9 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(debitdetail.quantity+quantityfree) as OUTQTY,sum(debitdetail.amount) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN PRODUCT ON debitdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and debitdetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop10 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(shortagedetail.quantity+freequantity) AS OUTQTY,sum(shortagedetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from ((shortage LEFT JOIN shortagedetail ON shortage.invno = shortagedetail.invno) LEFT JOIN PRODUCT ON shortagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop11 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(breakagedetail.quantity+freequantity) as OUTQTY,sum(breakagedetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((breakage LEFT JOIN breakagedetail ON breakage.invno = breakagedetail.invno) LEFT JOIN PRODUCT ON breakagedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop12 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(holddetail.quantity+freequantity) as OUTQTY,sum(holddetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((hold LEFT JOIN holddetail ON hold.invno = holddetail.invno) LEFT JOIN PRODUCT ON holddetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop13 = "select 0 AS OQTY,0 AS OAMT,sum(qtybilled+qtyfree-convqty) as INQTY,sum((qtybilled-convqty)*challandetail.purchaserate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((challan LEFT JOIN challandetail ON challan.sno = challandetail.sno) LEFT JOIN PRODUCT ON challandetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where sdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop14 = "select 0 AS OQTY,0 AS OAMT,sum(salesreturndetail.quantity+quantityfree) as INQTY,sum(salesreturndetail.amount) as INAMT ,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((sale LEFT JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN PRODUCT ON salesreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and salesreturndetail.status='F'  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop15 = "select 0 AS OQTY,0 AS OAMT,sum(toutreturndetail.quantity+quantityfree) as INQTY,sum(toutreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((transferout LEFT JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT JOIN PRODUCT ON toutreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and toutreturndetail.status='F' and  postinginreport=true GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop16 = "select 0 AS OQTY,0 AS OAMT,sum(releasedetail.quantity+freequantity) as INQTY,sum(releasedetail.quantity*rate) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((release LEFT JOIN releasedetail ON release.invno = releasedetail.invno) LEFT JOIN PRODUCT ON releasedetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop17 = "select 0 AS OQTY,0 AS OAMT,sum(replaceindetail.quantity+quantityfree) as INQTY,sum(replaceindetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN PRODUCT ON replaceindetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where creditdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and replaceindetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' Pack issues keep the same quantity formula as in opening, minus convqty, but here as a
        ' positive outward figure.
        aop18 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(packdetail.quantity+freequantity+repqty-convqty) as OUTQTY,sum(packdetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((pack LEFT JOIN packdetail ON pack.invno = packdetail.invno) LEFT JOIN PRODUCT ON packdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and convert=false  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop19 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT,sum(replaceoutdetail.quantity+freequantity) as OUTQTY,sum(replaceoutdetail.quantity*rate) as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN PRODUCT ON replaceoutdetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where invdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & "  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        aop20 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(TinReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from ((transferin LEFT JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN PRODUCT ON TinReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode   where transferin.sdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and TinReturnDetail.status='F' and postinginreport=true GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "
        aop21 = "select 0 AS OQTY,0 AS OAMT,0 AS INQTY,0 AS INAMT, SUM(PurReturnDetail.quantity+quantityfree) as OUTQTY,SUM(amount)as OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack  from ((purchase LEFT JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN PRODUCT ON PurReturnDetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where purchase.sdate between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and PurReturnDetail.status='F' GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname  "
        aop22 = "select 0 AS OQTY,0 AS OAMT, sum(packreturndetail.quantity+quantityfree) as INQTY, sum(packreturndetail.amount) as INAMT,0 AS OUTQTY,0 AS OUTAMT,PRODUCT.groupname,PRODUCT.pname as product, party.pname, ltrim(rtrim(str( PRODUCT.pack1))) + ' X ' + ltrim(rtrim(str( PRODUCT.pack2))) as pack from  ((pack LEFT JOIN packreturndetail ON pack.invno = packreturndetail.creditno) LEFT JOIN PRODUCT ON packreturndetail.pno1 = PRODUCT.pno1) LEFT JOIN party ON PRODUCT.company = party.pcode  where pACK.INVDATE between # " & (p_Dt1) & "# and # " & (p_Dt2) & "# " & su & " and packreturndetail.status='F' and convert=false  GROUP BY  PRODUCT.pname, PRODUCT.pack1, PRODUCT.pack2, party.pname, PRODUCT.groupname "
        ' The period union has 21 parts because the opening-stock table has no counterpart here.
        ' That table only ever feeds the OQTY and OAMT columns.
        sql1 = aop2 & " UNION ALL " & aop3 & " UNION ALL " & aop4 & " UNION ALL " & aop5 & " UNION ALL " & aop6 & " UNION ALL " & aop7 & " UNION ALL " & aop8 & " UNION ALL " & aop9 & " UNION ALL " & aop10 & " UNION ALL " & aop11 & " UNION ALL " & aop12 & " UNION ALL " & aop13 & " UNION ALL " & aop14 & " UNION ALL " & aop15 & " UNION ALL " & aop16 & " UNION ALL " & aop17 & " UNION ALL " & aop18 & " UNION ALL " & aop19 & " UNION ALL " & aop20 & " UNION ALL " & aop21 & " UNION ALL " & aop22

        ' The grid is reset to three rows with one fixed header row. Row 1 stays blank and writing
        ' starts at row 2, which is totrw1's starting value.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT / GROUP / COMPANY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PACK")
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OP AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "IN QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "IN Amt")
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "OUT QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "OUT AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "CL QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "CL AMT")

        ' In the flex grid's alignment constants, 1 is left-centre and 7 is right-centre. Names
        ' sit on the left and all numeric columns on the right, with widths in twips.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 3200)

        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)

        Dim sub2 As String = ""
        ' The ordering keeps equal headings adjacent, which the break detection in the loop relies
        ' on. For QTP 2, pname is the party (company) name, because the product name is aliased as
        ' product. With no ORDER BY, one company can appear under several headings.
        If QTP = 1 Then
            sub2 = " ORDER BY groupname,product "
        ElseIf QTP = 2 Then
            sub2 = " ORDER BY pname,product "
        End If

        ' pname1 is the current record's heading key and pname2 the previous one. dptcnt counts
        ' products under the current heading. The *2 variables are that heading's subtotals, reset
        ' at each heading change.
        Dim pname1 As String = ""
        Dim pname2 As String = ""
        Dim dptcnt As Integer = 0
        Dim opqty2 As Double = 0
        Dim opam2 As Double = 0
        Dim inqty2 As Double = 0
        Dim inamt2 As Double = 0
        Dim outqty2 As Double = 0
        Dim outamt2 As Double = 0
        Dim hd1, msg As String
        ' sttot3 and sttot4 hold the grand closing quantity and amount.
        Dim sttot3, sttot4 As Double

        Dim ssql As String

        ' The outer query sums the per-source rows for each party, product, pack and group, so a
        ' product's opening, inward and outward figures end up on one row. Access FORMAT turns the
        ' sums into text with one decimal for quantities and two for amounts, which is why the
        ' loop adds them through Val. For example, purchase opening 12 and sale opening -6 yield
        ' OPQTY "6.0". The format has no thousands separator, so Val reads the whole number.
        ssql = "SELECT pname,pack,product,groupname, FORMAT(SUM(OQTY),'#########0.0') AS[OPQTY],FORMAT(SUM(OAMT),'#########0.00') AS [OPAMT],FORMAT(SUM(INQTY),'#########0.0') AS [INQTY], FORMAT(SUM(INAMT),'#########0.00') AS [INAMT]," _
                & "FORMAT(SUM(OUTQTY),'########0.0') AS [OUTQTY], FORMAT(SUM(OUTAMT),'########0.00') AS [OUTAMT] FROM ( " & sql1 & " UNION ALL " & sql & ") GROUP BY  pname, product,pack,groupname " & sub2

        Dim trowcount As Integer = 0
        ' totrw1 is the next grid row to write. Every write below is followed by a Rows + 1, which
        ' keeps Rows = totrw1 + 1, so the row being written always exists.
        Dim totrw1 As Integer = 2
        ' Grand-total accumulators run across all headings. They are never reset, unlike the
        ' per-heading *2 variables.
        Dim OPTOTQTY As Double = 0
        Dim OPTOTAMT As Double = 0
        Dim INTOTQTY As Double = 0
        Dim INTOTAMT As Double = 0
        Dim OUTTOTQTY As Double = 0
        Dim OUTTOTAMT As Double = 0
        rsH = Nothing

        rsH = New ADODB.Recordset

        ' A static cursor is opened so that AbsolutePosition is available in the loop.
        rsH.Open(ssql, cn5, ADODB.CursorTypeEnum.adOpenStatic)
        ' The State = 1 test stops the loop from touching a recordset that failed to open under
        ' Resume Next.
        Do While rsH.State = 1 AndAlso rsH.EOF = False
            dpTH = rsH.AbsolutePosition
            rowPos = dpTH
            hd1 = "Stock Summary On Transacted Rate From : " & Format(CDate(cdt1), "dd/MM/yy") & " To " & Format(CDate(cdt2), "dd/MM/yy")
            ' The first record opens the progress dialog. On later records, a True status from
            ' pmsProcessStatus closes the recordset and connection and leaves at once: the grid
            ' stays partly filled, no grand total is written, the form is not shown, no log entry
            ' is made and pmsCloseProcess is not called here.
            If Val(rowPos) = 1 Then
                procHandle = pmsSetProcess("Please Wait !!! Preparing Report.....", hd1)
            Else
                If pmsProcessStatus(procHandle, "") = True Then
                    rsH.Close()
                    cn5.Close()
                    Exit Sub
                End If
            End If
            msg = "Gathering Information....."

            ' For QTP 1 the heading key is the product group. Otherwise it is the company's party
            ' name, including when no filter or order was chosen.
            If QTP = 1 Then
                pname1 = rsH.Fields("groupname").Value & ""
            Else
                pname1 = rsH.Fields("pname").Value & ""
            End If

            ' pname2 starts empty, so the first record opens a heading unless its key is also
            ' empty. In that case no heading row is written until the key changes.
            If pname1 <> pname2 Then

                ' A subtotal row is written only when the finished heading had more than one
                ' product. Single-product headings get none, and dptcnt is 0 before the first
                ' heading, so nothing is written there.
                If dptcnt > 1 Then
                    ' CellFontBold applies to the current cell, so Row and Col must point at the
                    ' target cell before each bold setting.
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 0, "TOTAL : " & dptcnt)
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 2, opqty2)
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 3, Format(Val(opam2), "########0.00"))
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 4, inqty2)
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 5
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 5, Format(Val(inamt2), "########0.00"))
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 6
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 6, outqty2)
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 7, Format(Val(outamt2), "########0.00"))
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 8
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' Subtotal closing quantity is opening plus inward minus outward. For example,
                    ' 6 + 10 - 4 = 12.
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 8, Val(opqty2 + inqty2) - outqty2)
                    myform.MSHFlexGrid1.row = totrw1
                    myform.MSHFlexGrid1.col = 9
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(totrw1, 9, Format(Val(opam2 + inamt2 - outamt2), "########0.00"))
                    totrw1 = totrw1 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If
                ' The heading row takes the new key in column 0 with a yellow background, and the
                ' product rows follow on the next lines.
                myform.MSHFlexGrid1.Row = totrw1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(totrw1, 0, pname1)
                totrw1 = totrw1 + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' The accumulators are zeroed only after the previous heading's subtotal has been
                ' written from them.
                dptcnt = 0
                opqty2 = 0
                opam2 = 0
                inqty2 = 0
                inamt2 = 0
                outqty2 = 0
                outamt2 = 0
            End If

            ' pname2 is updated after the break test, so the next record is compared with this
            ' one.
            If QTP = 1 Then
                pname2 = rsH.Fields("groupname").Value & ""
            Else
                pname2 = rsH.Fields("pname").Value & ""
            End If

            ' Val converts the formatted strings from the outer query before adding. Under Resume
            ' Next, a Null field produces no addition rather than stopping the loop.
            opqty2 = opqty2 + Val(rsH.Fields("OPQTY").Value)
            opam2 = opam2 + Val(rsH.Fields("OPAMT").Value)
            inqty2 = inqty2 + Val(rsH.Fields("INQTY").Value)
            inamt2 = inamt2 + Val(rsH.Fields("INAMT").Value)
            outqty2 = outqty2 + Val(rsH.Fields("OUTQTY").Value)
            outamt2 = outamt2 + Val(rsH.Fields("OUTAMT").Value)
            dptcnt = dptcnt + 1

            ' Opening, inward and outward cells show the query's formatted text unchanged.
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 0, rsH.Fields("product").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 1, rsH.Fields("pack").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 2, rsH.Fields("OPQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 3, rsH.Fields("OPAMT").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 4, rsH.Fields("INQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 5, rsH.Fields("INAMT").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 6, rsH.Fields("OUTQTY").Value)
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 7, rsH.Fields("OUTAMT").Value)
            ' Closing is computed per row and formatted to two decimals, while the other quantity
            ' cells show one. For example, "6.0" + "10.0" - "4.0" gives "12.00".
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 8, Format(Val(rsH.Fields("OPQTY").Value) + rsH.Fields("INQTY").Value - rsH.Fields("OUTQTY").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 9, Format(Val(rsH.Fields("OPAMT").Value) + rsH.Fields("INAMT").Value - rsH.Fields("OUTAMT").Value, "########0.00"))
            OPTOTQTY = Val(OPTOTQTY) + Val(rsH.Fields("OPQTY").Value)
            OPTOTAMT = Val(OPTOTAMT) + Val(rsH.Fields("OPAMT").Value)
            INTOTAMT = INTOTAMT + Val(rsH.Fields("INAMT").Value)
            OUTTOTAMT = OUTTOTAMT + Val(rsH.Fields("OUTAMT").Value)
            INTOTQTY = INTOTQTY + Val(rsH.Fields("INQTY").Value)
            OUTTOTQTY = OUTTOTQTY + Val(rsH.Fields("OUTQTY").Value)

            ' trowcount counts product rows, not headings. It becomes the count shown on the
            ' grand-total row.
            trowcount = trowcount + 1
            totrw1 = totrw1 + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsH.MoveNext()
        Loop

        ' The last heading's subtotal is written here, because the break test inside the loop
        ' fires only when a new key appears.
        If dptcnt > 1 Then
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 0, "TOTAL : " & dptcnt)
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 2, opqty2)
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 3, Format(Val(opam2), "########0.00"))
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 4, inqty2)
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 5, Format(Val(inamt2), "########0.00"))
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 6, outqty2)
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 7, Format(Val(outamt2), "########0.00"))
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 8
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 8, Val(opqty2 + inqty2) - outqty2)
            myform.MSHFlexGrid1.row = totrw1
            myform.MSHFlexGrid1.col = 9
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(totrw1, 9, Format(Val(opam2 + inamt2 - outamt2), "########0.00"))
            totrw1 = totrw1 + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' The recordset is closed here if still open. The cancel path inside the loop has already
        ' closed it and returned.
        If IsNothing(rsH) = False Then
            If rsH.State = 1 Then
                rsH.Close()
            End If
            rsH = Nothing
        End If

        ' Rows grows first and totrw1 then advances past the current empty row, leaving one blank
        ' row between the data and the grand total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        totrw1 = totrw1 + 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 0, "GRAND TOTAL : " & trowcount)

        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The grand opening quantity is written unformatted, while the other grand-total cells use
        ' two decimals.
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 2, OPTOTQTY)

        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 3, Format(Val(OPTOTAMT), "########0.00"))

        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 4, Format(Val(INTOTQTY), "########0.00"))

        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 5, Format(Val(INTOTAMT), "########0.00"))

        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 6, Format(Val(OUTTOTQTY), "########0.00"))

        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 7, Format(Val(OUTTOTAMT), "########0.00"))

        sttot3 = 0
        ' Grand closing quantity is opening plus inward minus outward over all product rows. For
        ' example, 100 + 50 - 30 = 120.
        sttot3 = Val(OPTOTQTY) + Val(INTOTQTY) - Val(OUTTOTQTY)
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 8, Format(Val(sttot3), "########0.00"))

        sttot4 = 0
        ' Grand closing value uses the same formula on amounts, so it equals the sum of each row's
        ' closing amount.
        sttot4 = Val(OPTOTAMT) + Val(INTOTAMT) - Val(OUTTOTAMT)
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.Row = totrw1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(totrw1, 9, Format(Val(sttot4), "########0.00"))

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        totrw1 = totrw1 + 1

        ' The form is shown only after the grid is complete. The progress dialog is closed with
        ' the handle saved on the first record.
        myform.Show()
        SK_ModGlobal.pmsCloseProcess(procHandle)
        ' The log entry gets the form caption and at most the first 200 characters of the label
        ' text, which holds the date range.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn5.Close()
        rsH = Nothing
        GC.Collect()

    End Sub

End Class
