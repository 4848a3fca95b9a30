' Builds a warehouse stock register in a form's flex grid, one product at a time, over a date
' range. For each product, a dispatch query drives a row loop, pairing sale or pack invoices with
' the quotation and inward order they trace back to. Each time the invoice date changes, a large
' union query recomputes that product's opening stock as of that date from twenty-four signed
' movement sources. Each detail row shows the balance before the row, the inward quantity since
' the previous invoice date, the dispatched quantity and the resulting closing balance, and that
' closing balance carries into the next row. Rows are appended by growing the grid one row at a
' time and include a yellow product heading, optional opening and closing lines dated at the range
' ends, and a Total line for blocks with more than one detail row. Quantities are shown either raw
' or divided by a per-product factor to three decimals.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced as text into Jet #...# date literals that bound the dispatch
    ''' range, while cdt1 and cdt2 carry the same range as Date values for the caption and for the
    ''' opening and closing lines. P_TPROD1, P_TPROD2 and P_TPROD3 are parallel comma-separated
    ''' lists of product codes, display names and unit factors, matched by position. G_TPROD2 and
    ''' G_DWN2 are pasted verbatim inside SQL IN (...) clauses, so they must already be valid list
    ''' text. chkval selects factor units, trnsdt False adds placeholder lines for products with no
    ''' dispatches, and letterformat 0 shows the form.
    ''' </summary>
    Public Sub MR_ExtractRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, ByVal G_TPROD1 As String, ByVal G_TPROD2 As String, ByVal chkval As Boolean, ByVal P_TPROD3 As String, ByVal trnsdt As Boolean, ByVal G_DWN1 As String, ByVal G_DWN2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim k As Object
        Dim i As Object
        ' PrevGroupName, GroupRowCount, InQtyTotal, OutQtyTotal and GroupStartRow carry block
        ' state across products. Because they are Object and start as Nothing, the first product
        ' with a non-empty name compares as a new block, and GroupRowCount > 1 is false before any
        ' row has been counted, so no Total is written ahead of the first heading.
        Dim PrevGroupName As Object
        Dim GroupRowCount As Object
        Dim InQtyTotal As Object
        Dim OutQtyTotal As Object
        Dim GroupStartRow As Object
        Dim ci As Integer
        Dim cj As Integer
        ' From here on, any runtime error is skipped and execution resumes at the next statement.
        ' A failing query, a read from an empty recordset or a missing list entry therefore leaves
        ' variables and grid cells at their previous values instead of stopping the report.
        On Error Resume Next
        Dim prtcnt As Object
        Dim GodownCount As Object
        Dim CurDate As Object
        Dim LastDate As Object
        Dim OP_QString As Object
        Dim OP_ord As Object
        Dim InvDateKey As Object
        Dim GroupName As Object
        Dim LastInvDate As Object
        Dim LastInvDate2 As Object
        Dim LastOrdDate As Object
        Dim LastOrdDate2 As Object
        Dim LastFactor As Object
        Dim mrec As New clsPmsErrorLog
        Dim ocn As New ADODB.Connection
        ' One connection, opened from constring, serves every query in the run and is closed only
        ' after all recordsets have been released at the end.
        ocn.Open(constring)
        prtcnt = 0
        Dim cdt As Date
        Dim cdt3 As Date
        Dim cdt4 As Date
        Dim cdtRE As Date
        Dim nm As Integer
        Dim Countr As Integer
        Dim grdcnt As Integer
        Dim fname As String
        Dim tempStr As String
        Dim k1 As Long
        Dim prtno As Long
        Dim Trns_case As Boolean = False
        Dim HoldString As String
        Dim OpBalanceString As String
        Dim pnoext8 As String
        Dim pnoext7 As String
        Dim pnoext6 As String
        Dim pnoext5 As String
        Dim pnostockop_string As String
        Dim Opstock_string As String
        Dim PackQtyString As String
        Dim ReleaseQtyString As String
        Dim ReplaceOutQtyString As String
        Dim ReplaceInQtyString As String
        Dim ShortageQtyString As String
        Dim BreakageQtyString As String
        Dim ToutReturnQtyString As String
        Dim PurchaseReturnQtyString As String
        Dim dnret_qty1 As String
        Dim TransferOutQtyString As String
        Dim HoldString2 As String
        Dim InpGoDownEntryQty As String
        Dim HoldString1 As String
        Dim HoldQtyString As String
        Dim TransferInQtyString As String
        Dim Dn_Qty1 As String
        Dim PurchaseQtyString As String
        Dim IpDetQuery_String As String
        Dim Op_Query_String As String
        Dim Outp_InvQty As Double
        Dim Op_Balance_Qty As Double
        Dim Op_Union_String As String
        Dim Op_Date As String
        Dim OP_INDATE As String
        Dim strTProduct As String
        Dim OutPut_String As String
        Dim ProductList() As String
        Dim ProductNameList() As String
        Dim ProductFactorList() As String

        ' INV_QTY holds the dispatch rows that drive the loop, Opstis the per-date opening balance
        ' and pur_qty the inward quantity for the current row. Each is recreated before reuse so
        ' that an earlier open cursor does not block Open.
        Dim INV_QTY As New ADODB.Recordset
        Dim lstmro As New ADODB.Recordset
        Dim stist As New ADODB.Recordset
        Dim Opstis As New ADODB.Recordset
        Dim pmis_rec As New ADODB.Recordset
        Dim pur_qty As New ADODB.Recordset
        Dim OPT_ORD As New ADODB.Recordset
        Dim ip_pur_qty As New ADODB.Recordset
        Dim ip_ord_qty As New ADODB.Recordset
        Dim LST_PMRO As New ADODB.Recordset
        Dim lst_qro As New ADODB.Recordset
        Dim pmis_rec2 As New ADODB.Recordset
        Dim pmis_rec3 As New ADODB.Recordset
        Dim pmos_rec3 As New ADODB.Recordset
        Dim PMOS_REC As New ADODB.Recordset
        Dim PMOS_REC1 As New ADODB.Recordset
        Dim PMOS_REC2 As New ADODB.Recordset
        Dim PMOS_REC22 As New ADODB.Recordset
        Dim tr As ADODB.Recordset = New ADODB.Recordset
        Dim LSTMROS As New ADODB.Recordset
        Dim fr As New ADODB.Recordset
        Dim Dn_Qty As New ADODB.Recordset
        Dim dnret_qty As New ADODB.Recordset
        Dim rsTemp1 As New ADODB.Recordset
        Dim rsTemp2 As New ADODB.Recordset
        Dim rsTemp3 As New ADODB.Recordset
        Dim rsTemp4 As New ADODB.Recordset
        ' With letterformat other than 0 the form stays hidden, but the grid is still filled
        ' exactly the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A Font object cannot be modified, so bolding the caption label means building a new Font
        ' with the same name and size and the Bold style.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| EXTRACT OF WAREHOUSE STOCK REGISTER ||"
        ' The caption shows dates day-first (dd/MM/yy), whereas every date placed inside SQL below
        ' is formatted month-first for the Jet # literal.
        myform.Label3.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        stist = Nothing
        stist = New ADODB.Recordset
        ' A static cursor is requested so that RecordCount returns the real row count; a
        ' forward-only cursor would report -1. The godown count decides whether the GODOWN column
        ' exists and whether the dispatch query filters and groups by godown.
        stist.Open("select GodownName,GodownNo from Godown ORDER BY GodownName", ocn, ADODB.CursorTypeEnum.adOpenStatic)
        If stist.RecordCount > 0 Then
            GodownCount = 0
            GodownCount = stist.RecordCount
        Else
            GodownCount = 0
        End If

        ' Header slots are used from index 1, so nm ends at 10, or 11 when godowns exist, and
        ' header n lands in grid column n-1.
        Dim HeaderText(100) As Object
        nm = 1
        HeaderText(nm) = "INV DATE"
        nm = nm + 1
        HeaderText(nm) = "OP BAL"
        nm = nm + 1
        HeaderText(nm) = "IN QTY"
        nm = nm + 1
        HeaderText(nm) = "QRO NO"
        nm = nm + 1
        HeaderText(nm) = "QRO DATE"
        nm = nm + 1
        HeaderText(nm) = "MRO NO"
        nm = nm + 1
        HeaderText(nm) = "MRO DATE"
        nm = nm + 1
        HeaderText(nm) = "INV NO"
        nm = nm + 1
        HeaderText(nm) = "QTY"
        nm = nm + 1
        HeaderText(nm) = "CLOSING QTY"
        If Val(GodownCount) > 0 Then
            nm = nm + 1
            HeaderText(nm) = "GODOWN"
        End If
        ' Row 0 is the fixed header and row 1 is left blank; the row pointer Countr starts at 2,
        ' the last of these three rows, which receives the first heading.
        myform.MSHFlexGrid1.rows = 3
        ' The column count follows nm, so the GODOWN column (index 10) is only created when the
        ' Godown table has rows.
        myform.MSHFlexGrid1.set_Cols(nm)
        For grdcnt = 1 To nm
            myform.MSHFlexGrid1.set_TextMatrix(0, grdcnt - 1, HeaderText(grdcnt).ToString)
        Next
        ' Column 0 is the widest because it holds invoice dates, product headings and the word
        ' Total.
        myform.MSHFlexGrid1.set_Colwidth(0, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_Colwidth(1, 1000)
        ' Quantity columns (OP BAL, IN QTY, QTY, CLOSING QTY) use alignment code 7, the text and
        ' date columns code 1, set for both the fixed header cell and the scrolling cells.
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

        myform.MSHFlexGrid1.set_Colwidth(2, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        ' Columns 3 to 7 hold the quotation number and date, order reference and valid date, and
        ' invoice number; they keep the default width.
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

        myform.MSHFlexGrid1.set_Colwidth(8, 1000)  ' QTY
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        If Val(GodownCount) > 0 Then
            ' The godown column is sized and aligned only when it was created above.
            myform.MSHFlexGrid1.set_Colwidth(10, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(10, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
        End If
        ' Only the header row is fixed; the blank row 1 scrolls with the data.
        myform.mshflexgrid1.fixedrows = 1

        With myform
            grdcnt = 1
            Dim PurchaseRateColumn As String
            PurchaseRateColumn = "purchaserate"
            strTProduct = P_TPROD1

            ' The three lists are indexed by the same i inside the loop, so the names list and the
            ' factors list each need an entry at every product position. A factor entry that is
            ' not a positive number makes chkval output show 0.000 for that product.
            ProductList = Split(P_TPROD1, ",")
            ProductNameList = Split(P_TPROD2, ",")
            ProductFactorList = Split(P_TPROD3, ",")

            k1 = 1000
            k = k + 1

            cj = cj + 1
            prtno = cj
            fname = ("Extract Register From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
            If Val(prtno) = 1 Then

            End If
            tempStr = "Gathering Information....."
            ' Countr always points at the last grid row, which is empty until written. Each write
            ' is followed by Countr = rows and rows + 1, so the next row is always pre-created.
            ' For example, with rows = 3, writing row 2 moves Countr to 3 and rows to 4.
            Countr = 2

            ' Each pass handles one product code and writes its heading if its name starts a new
            ' block, then its dispatch rows, then its opening and closing lines.
            For i = 0 To UBound(ProductList)

                ' P_TPROD1 is overwritten with the single current code, so every IN (...) clause
                ' built below filters to this one product.
                P_TPROD1 = ProductList(i)
                ' The running balance restarts for each product; it is filled by the
                ' opening-balance query on the product's first dispatch date.
                Op_Balance_Qty = 0
                Outp_InvQty = 0
                IpDetQuery_String = ""
                If Val(GodownCount) > 0 Then
                    ' Sale side of the dispatch list. Order-in rows join to quotations by order
                    ' number compared as text, and quotations join to sales through the sale's
                    ' lrno. The WHERE conditions on saledetail, sale and godown keep only rows
                    ' that reach a sale of this product in the chosen godowns and date range.
                    ' Grouping yields one row per order, invoice and godown combination, with
                    ' ordered and sold quantities summed.
                    IpDetQuery_String = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv,quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate,godown.godownname  from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1) left join godown on saledetail.godownname=godown.godownname  where saledetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate ,sale.invno,sale.csno,sale.invdate,godown.godownname "
                    ' Pack side of the same list, where the dispatched quantity is quantity plus
                    ' free plus replacement minus converted. The ORDER BY written after the last
                    ' SELECT sorts the whole union by invoice date, then csno, order date and
                    ' order number. The opening-balance recompute relies on this date order, since
                    ' it fires only when the date changes.
                    HoldString = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv,quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.csno,pack.invdate,godown.godownname  from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on pack.invno=packdetail.invno)left join product on orderindetail.pno1=product.pno1) left join godown on packdetail.godownname=godown.godownname where packdetail.pno1 in(" & P_TPROD1 & ") and godown.godownname in (" & G_DWN2 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate ,pack.invno,pack.csno,pack.invdate,godown.godownname order by invdate,csno,orddate2,sno2"
                    IpDetQuery_String = IpDetQuery_String & " union all " & HoldString
                Else
                    ' Same two-part union without the godown join, filter or column, used when the
                    ' Godown table is empty.
                    IpDetQuery_String = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv,quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate  from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno)  left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1 where saledetail.pno1 in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate ,sale.invno,sale.csno,sale.invdate "
                    HoldString = " Select orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno as qinv,quotation.invdate as qdate,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.csno,pack.invdate  from ((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno)  left join packdetail on pack.invno=packdetail.invno)left join product on orderindetail.pno1=product.pno1 where packdetail.pno1 in(" & P_TPROD1 & ") and pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate ,orderindetail.pno1,Product.saleableno,product.pname,quotation.invno,quotation.invdate ,pack.invno,pack.csno,pack.invdate order by invdate,csno,orddate2,sno2"
                    IpDetQuery_String = IpDetQuery_String & " union all " & HoldString
                End If

                INV_QTY = Nothing
                INV_QTY = New ADODB.Recordset
                ' The static cursor again makes RecordCount usable for the empty check that
                ' follows.
                INV_QTY.Open(IpDetQuery_String, ocn, ADODB.CursorTypeEnum.adOpenStatic)
                OutPut_String = ""

                ' Op_Date is the start of the inward-quantity window for the first row: the first
                ' invoice date, or cdt1 when nothing was dispatched. Both are formatted
                ' month-first for Jet.
                If INV_QTY.RecordCount > 0 Then
                    OutPut_String = Format(CDate(INV_QTY.Fields.Item("invdate").Value), "MM/dd/yy")
                Else
                    OutPut_String = Format(cdt1, "MM/dd/yy")
                    cdt = cdt2
                End If
                Op_Date = OutPut_String
                ' When trnsdt is True, a product with no dispatches produces no rows at all. When
                ' it is False, a placeholder row is fetched instead.
                If trnsdt = False Then
                    If INV_QTY.RecordCount = 0 Then
                        cdtRE = cdt1
                        If Val(GodownCount) > 0 Then
                            ' The placeholder returns each product matching the code with zero
                            ' quantities, empty order fields and an invoice date of cdt1, so the
                            ' loop runs once and can write the opening and closing lines for that
                            ' product.
                            IpDetQuery_String = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & Format(cdtRE, "MM/dd/yyyy") & "# as  invdate,'' as godownname from product where Product.pno1 in(" & P_TPROD1 & ")"
                        Else
                            IpDetQuery_String = "Select '' as sno2,'' as orddate2,'' as sno,'' as orddate,product.pno1,Product.saleableno,product.pname,0 as ordqty,0 as outqty,'' as  invno,'' as  csno,#" & Format(cdtRE, "MM/dd/yyyy") & "# as  invdate from product where Product.pno1 in(" & P_TPROD1 & ")"
                        End If
                        INV_QTY = Nothing
                        INV_QTY = New ADODB.Recordset
                        INV_QTY.Open(IpDetQuery_String, ocn, ADODB.CursorTypeEnum.adOpenStatic)

                        ' Trns_case tells the loop to stop after the opening line for this
                        ' placeholder. It is cleared only when the end-of-range line is written.
                        Trns_case = True
                    End If
                End If
                ' Clearing LastDate forces an opening-balance recompute on the product's first
                ' record. Clearing OP_QString and OP_ord resets the duplicate-inward key, so the
                ' first row of a product always adds its inward quantity.
                CurDate = ""
                LastDate = ""
                OP_QString = ""
                OP_ord = ""
                If INV_QTY.RecordCount > 0 Then
                    While Not INV_QTY.EOF
                        ' The key is month-first because it is spliced into #...# literals, which
                        ' Jet reads in month/day/year order.
                        InvDateKey = Format(CDate(INV_QTY.Fields.Item("invdate").Value), "MM/dd/yy")
                        CurDate = InvDateKey
                        ' The opening balance is recomputed only on the first record of each new
                        ' invoice date. Later rows on the same date continue from the previous
                        ' row's closing balance.
                        If CurDate <> LastDate Then
                            ' opening balance up to the invoice date
                            Op_Query_String = "select prodstockopening.PNO1,sum(quantity+quantityfree) as temp from prodstockopening inner join product on prodstockopening.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and prodstockopening.PNO1 IN(" & P_TPROD1 & ")  GROUP BY prodstockopening.PNO1"

                            ' Every movement subquery returns PNO1 and a signed quantity named
                            ' temp: inward sources are positive and outward sources are multiplied
                            ' by -1. Each is limited to products in the G_TPROD2 groups and to
                            ' documents dated strictly before the invoice date, so that day's own
                            ' movements are excluded. The prodstockopening part has no date filter
                            ' and is always counted in full.
                            PurchaseQtyString = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate < # " & InvDateKey & "#  GROUP BY purchasedetail.PNO1"

                            ' Credit notes add stock, counting only detail lines with status 'F'.
                            Dn_Qty1 = "select  creditdetail.PNO1,sum(quantity+quantityfree) as temp from (creditdetail inner join credit on creditdetail.creditno = credit.creditno)inner join product on creditdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and creditdetail.PNO1 IN(" & P_TPROD1 & ") AND  credit.creditdate < # " & InvDateKey & "#  and creditdetail.status='F' GROUP BY creditdetail.PNO1"

                            TransferInQtyString = "select transferindetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (transferindetail inner join transferin on transferindetail.sno = transferin.sno)inner join product on transferindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferindetail.PNO1 IN(" & P_TPROD1 & ") AND  (sdate < # " & InvDateKey & "#  ) GROUP BY transferindetail.PNO1"
                            ' Holds subtract stock; the surplus query below adds it back as
                            ' positive.
                            HoldQtyString = "select  holddetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (holddetail inner join hold on holddetail.invno = hold.invno)inner join product on holddetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and holddetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#   GROUP BY holddetail.PNO1"

                            HoldString1 = "select  surplusdetail.PNO1,sum(quantity+freequantity) as temp from (surplusdetail inner join surplus on surplusdetail.invno = surplus.invno)inner join product on surplusdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and surplusdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#  GROUP BY surplusdetail.PNO1"

                            ' All sales before the date subtract stock across every godown, since
                            ' no godown filter applies here. Packs are subtracted separately
                            ' further down.
                            InpGoDownEntryQty = "select saledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (saledetail inner join sale on saledetail.invno = sale.invno)inner join product on saledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and saledetail.PNO1 IN(" & P_TPROD1 & ") AND sale.invdate < # " & InvDateKey & "#   GROUP BY saledetail.PNO1"
                            HoldString2 = "select  sampledetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (sampledetail inner join sample on sampledetail.invno = sample.invno)inner join product on sampledetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and sampledetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & InvDateKey & "#  )GROUP BY sampledetail.PNO1"

                            TransferOutQtyString = "select  transferoutdetail.PNO1,sum(quantity+freequantity+repqty)*(-1) as temp from (transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno)inner join product on transferoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and transferoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#  GROUP BY transferoutdetail.PNO1"

                            ' Debit notes subtract stock, again counting only status 'F' lines.
                            dnret_qty1 = "select  debitdetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from (debitdetail inner join debit on debitdetail.creditno = debit.creditno)inner join product on debitdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and debitdetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & InvDateKey & "#  and debitdetail.status='F' GROUP BY debitdetail.PNO1"

                            '----- Purchase return
                            PurchaseReturnQtyString = "select  purreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from purreturndetail inner join product on purreturndetail.PNO1=Product.pno1 where (creditno in (select purchase.sno from purchase WHERE Product.groupname IN(" & G_TPROD2 & ") and purreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & InvDateKey & "#  )) and purreturndetail.status='F' GROUP BY purreturndetail.PNO1"

                            ' For this and the other return queries, the date test sits inside the
                            ' subquery. It therefore applies to the original transfer-in, sale,
                            ' transfer-out or pack that the return's creditno points to, not to
                            ' the return itself.
                            ToutReturnQtyString = "select  tinreturndetail.PNO1,sum(quantity+quantityfree)*(-1) as temp from tinreturndetail inner join product on tinreturndetail.PNO1=Product.pno1 where (creditno in (select transferin.sno from transferin WHERE Product.groupname IN(" & G_TPROD2 & ") and tinreturndetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & InvDateKey & "#  )) and tinreturndetail.status='F' GROUP BY tinreturndetail.PNO1"

                            ' Breakage and the shortage query below both subtract stock.
                            BreakageQtyString = "select  breakagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (breakagedetail inner join breakage on breakagedetail.invno = breakage.invno)inner join product on breakagedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and breakagedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#   GROUP BY breakagedetail.PNO1"

                            ShortageQtyString = "select  shortagedetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (shortagedetail inner join shortage on shortagedetail.invno = shortage.invno)inner join product on shortagedetail.PNO1=Product.pno1  WHERE Product.groupname IN(" & G_TPROD2 & ") and shortagedetail.PNO1 IN(" & P_TPROD1 & ") AND (invdate < # " & InvDateKey & "#  ) GROUP BY shortagedetail.PNO1"

                            ' Replacements received add stock (status 'F' only), and replacements
                            ' sent, in the next query, subtract it.
                            ReplaceInQtyString = "select replaceindetail.PNO1,sum(quantity+quantityfree) as temp from (replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno)inner join product on replaceindetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceindetail.PNO1 IN(" & P_TPROD1 & ") AND creditdate < # " & InvDateKey & "#   and replaceindetail.status='F' GROUP BY replaceindetail.PNO1"

                            ReplaceOutQtyString = "select  replaceoutdetail.PNO1,sum(quantity+freequantity)*(-1) as temp from (replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno)inner join product on replaceoutdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and replaceoutdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#   GROUP BY replaceoutdetail.PNO1"

                            ' Releases add stock.
                            ReleaseQtyString = "select  releasedetail.PNO1,sum(quantity+freequantity) as temp from (releasedetail inner join release on releasedetail.invno=release.invno)inner join product on releasedetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and releasedetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#  GROUP BY releasedetail.PNO1"

                            ' Packed quantity subtracts quantity plus free plus replacement minus
                            ' converted, the same measure the dispatch query uses as outqty.
                            PackQtyString = "select  packdetail.PNO1,sum(quantity+freequantity+repqty-convqty)*(-1) as temp from (packdetail inner join pack on packdetail.invno = pack.invno)inner join product on packdetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and packdetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#   GROUP BY packdetail.PNO1"

                            ''''''''' sales CHALLAN ''''''''''''''''''''''

                            Opstock_string = "select challandetail.PNO1,sum((qtybilled+qtyfree)-convqty) as temp from (challandetail inner join challan on challandetail.sno = challan.sno)inner join product on challandetail.PNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate < # " & InvDateKey & "#   GROUP BY challandetail.PNO1"

                            ' Sales returns add stock back, dated by the original sale's invoice
                            ' date.
                            pnostockop_string = "select  salesreturndetail.PNO1,sum(quantity+quantityfree) as temp from salesreturndetail inner join product on salesreturndetail.PNO1=Product.pno1 where creditno in (select sale.invno from sale WHERE Product.groupname IN(" & G_TPROD2 & ") and salesreturndetaiL.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#  ) and salesreturndetaiL.status='F' GROUP BY salesreturndetaiL.PNO1"
                            ' Returns against transfers out add stock back.
                            pnoext5 = "select  toutreturndetail.PNO1,sum(quantity+quantityfree) as temp from toutreturndetail inner join product on toutreturndetail.PNO1=Product.pno1 where creditno in (select transferout.invno from transferout WHERE Product.groupname IN(" & G_TPROD2 & ") and toutreturndetail.PNO1 IN(" & P_TPROD1 & ") AND invdate < # " & InvDateKey & "#  ) and toutreturndetail.status='F' GROUP BY toutreturndetail.PNO1"

                            ' Pack returns add stock only when the original pack is not flagged
                            ' convert, dated by that pack's invoice date.
                            pnoext6 = "select  packreturndetail.PNO1,sum(quantity+quantityfree) as temp from packreturndetail inner join product on packreturndetail.PNO1=Product.pno1 where creditno in (select pack.invno from pack WHERE  (invdate < # " & InvDateKey & "# ) and convert=false)  and Product.groupname IN(" & G_TPROD2 & ") and packreturndetail.PNO1 IN(" & P_TPROD1 & ") AND packreturndetail.status='F' GROUP BY packreturndetail.PNO1"

                            ' Processing output adds the produced quantity of this product, dated
                            ' by the processing record found through processingname.
                            pnoext7 = "select  outPNO1 as pno1,sum(processingoutdetail.outpno1qty) AS temp from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)inner join product on processingoutdetail.OUTPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingoutdetail.OUTPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & InvDateKey & "#  GROUP BY outPNO1"
                            ' Processing input subtracts the quantity of this product consumed by
                            ' processing.
                            pnoext8 = "select  inPNO1 as pno1,sum(processingINdetail.INpno1qty)*(-1) AS temp from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)inner join product on processingINdetail.INPNO1=Product.pno1 WHERE Product.groupname IN(" & G_TPROD2 & ") and processingINdetail.INPNO1 IN(" & P_TPROD1 & ") AND PROCESSING.dateofprocessing < # " & InvDateKey & "#  GROUP BY inPNO1"

                            ' UNION ALL is required here. Plain UNION would merge identical (PNO1,
                            ' temp) rows from different sources; for example, a purchase of 10 and
                            ' a surplus of 10 would count only once.
                            Op_Union_String = Op_Query_String & " union all " & PurchaseQtyString & " Union all " & Dn_Qty1 & " Union all " & TransferInQtyString & " Union all " & HoldQtyString & " Union all " & HoldString1 & " Union all " & InpGoDownEntryQty & " Union all " & HoldString2 & " Union all " & TransferOutQtyString & " Union all " & dnret_qty1 & " Union all " & PurchaseReturnQtyString & " Union all " & ToutReturnQtyString & " Union all " & BreakageQtyString & " Union all " & ShortageQtyString & " Union all " & ReplaceInQtyString & " Union all " & ReplaceOutQtyString & " Union all " & ReleaseQtyString & " Union all " & PackQtyString & " Union all " & Opstock_string & " Union all " & pnostockop_string & " Union all " & pnoext5 & " Union all " & pnoext6 & " Union all " & pnoext7 & " Union all " & pnoext8

                            ' Summing temp per product gives the net stock before the invoice
                            ' date. Example: opening 100, purchases 40 and sales 30 give op_qty
                            ' 110. With a single product code there is at most one row.
                            OpBalanceString = "select PNO1,sum(temp) as op_qty from (" & Op_Union_String & ") GROUP BY PNO1 "

                            Opstis = Nothing
                            Opstis = New ADODB.Recordset
                            Opstis.Open(OpBalanceString, ocn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Reset before reading, so when the union returns no row, the failed
                            ' read is skipped and the opening balance stays 0.
                            Op_Balance_Qty = 0
                            If Not IsDBNull(Opstis.Fields.Item("op_qty").Value) Then
                                Op_Balance_Qty = Val(Opstis.Fields.Item("op_qty").Value)
                            End If

                        End If
                        LastDate = InvDateKey
                        ' OP_INDATE is the end of the inward window; its start, Op_Date, is the
                        ' first invoice date on the first row and the day after the previous row's
                        ' invoice date afterwards.
                        OP_INDATE = Format(CDate(INV_QTY.Fields.Item("invdate").Value), "MM/dd/yy")
                        If pmis_rec.State = 1 Then
                            pmis_rec.Close()
                        End If
                        ' The inward quantity for the row is purchases plus sales challans dated
                        ' within Op_Date and OP_INDATE inclusive. There is no group filter here.
                        ' Example: previous invoice 03/05 and current invoice 03/09 give a window
                        ' of 03/06 to 03/09.
                        PurchaseQtyString = "select  purchasedetail.PNO1,sum(qtybilled+qtyfree+qtyrepl) as temp from (purchasedetail inner join purchase on purchasedetail.sno = purchase.sno)inner join product on purchasedetail.PNO1=Product.pno1 WHERE purchasedetail.PNO1 IN(" & P_TPROD1 & ") AND  purchase.sdate between # " & Op_Date & "# and # " & OP_INDATE & "#  GROUP BY purchasedetail.PNO1"
                        Opstock_string = "select PNO1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno WHERE challandetail.PNO1 IN(" & P_TPROD1 & ") AND sdate between # " & Op_Date & "# and # " & OP_INDATE & "#   GROUP BY PNO1"
                        Opstock_string = PurchaseQtyString & " union all " & Opstock_string

                        pur_qty = Nothing
                        pur_qty = New ADODB.Recordset
                        pur_qty.Open(Opstock_string, ocn, ADODB.CursorTypeEnum.adOpenStatic)
                        ' Products are grouped into display blocks by their name entry.
                        ' Consecutive products with the same name share one heading and one Total
                        ' line.
                        GroupName = ProductNameList(i)
                        If GroupName <> PrevGroupName Then
                            ' A Total line is written only for a block with at least two detail
                            ' rows; opening and closing lines are not counted.
                            If GroupRowCount > 1 Then

                                ' Cell formatting applies to the selected cell, so row and col are
                                ' set before cellFontBold.
                                .MSHFlexGrid1.row = Countr
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(Countr, 0, "Total")

                                .MSHFlexGrid1.row = Countr
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval = True Then
                                    ' The IN QTY total goes under column 2 and the QTY total under
                                    ' column 8. With chkval, both are already in factor units.
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, Format(Val(InQtyTotal), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, Val(InQtyTotal))
                                End If
                                .MSHFlexGrid1.row = Countr
                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.cellFontBold = True
                                If chkval = True Then
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, Format(Val(OutQtyTotal), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, Val(OutQtyTotal))
                                End If
                                ' Move to the freshly pre-created last row.
                                Countr = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                            End If
                            ' Block totals, row count and the remembered dates restart with each
                            ' new block.
                            InQtyTotal = 0
                            OutQtyTotal = 0
                            GroupRowCount = 0
                            LastInvDate = ""
                            LastInvDate2 = ""
                            LastOrdDate = ""
                            LastOrdDate2 = ""
                            grdcnt = 0

                            ' The heading occupies column 0 of its own row, on a yellow
                            ' background, with single quotes removed from the name.
                            .MSHFlexGrid1.row = Countr
                            .MSHFlexGrid1.col = grdcnt
                            .MSHFlexGrid1.cellBackcolor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, VB.Replace(ProductNameList(i), "'", ""))
                            Countr = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' GroupStartRow marks the block's first detail row, which is how the
                            ' opening-line test below recognises the block's first record.
                            GroupStartRow = Val(Countr)
                        End If
                        PrevGroupName = ProductNameList(i)
                        ' Every detail row is written left to right starting from column 0, with
                        ' grdcnt advanced after each cell.
                        grdcnt = 0
                        ' On the block's first detail row, when cdt1 compares unequal to the first
                        ' invoice date, an opening line dated cdt1 is written first. It shows the
                        ' balance already computed as of that invoice date as both OP BAL and
                        ' CLOSING QTY, with zero quantities and dashes elsewhere.
                        If Countr = Val(GroupStartRow) And cdt1 <> VB.Format(INV_QTY.Fields.Item("invdate").Value, "dd/MM/yy") Then
                            If chkval = True Then
                                ' A factor of zero or below cannot be divided by, so that line
                                ' shows 0.000 in every quantity column.
                                If Val(ProductFactorList(i)) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt1, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 1, Format(Op_Balance_Qty / Val(ProductFactorList(i)), "########0.000"))
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 9, Format(Op_Balance_Qty / Val(ProductFactorList(i)), "########0.000"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt1, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 1, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, "0.000")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 9, "0.000")
                                End If
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt1, "dd/MM/yy"))
                                ' Without chkval, raw base-unit quantities are written
                                ' unformatted.
                                .MSHFlexGrid1.set_TextMatrix(Countr, 1, Op_Balance_Qty)
                                .MSHFlexGrid1.set_TextMatrix(Countr, 2, 0)
                                .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                .MSHFlexGrid1.set_TextMatrix(Countr, 8, 0)
                                .MSHFlexGrid1.set_TextMatrix(Countr, 9, Op_Balance_Qty)
                            End If
                            Countr = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            ' A placeholder row has no real dispatch, so the detail row is
                            ' skipped. Outp_InvQty takes the balance so the end-of-range line
                            ' shows it. cdt4 is cleared so that a date left over from an earlier
                            ' product cannot match cdt2 and suppress that line.
                            If Trns_case Then
                                Outp_InvQty = Op_Balance_Qty
                                LastFactor = Val(ProductFactorList(i))
                                cdt4 = Nothing
                                GoTo L1
                            End If
                        End If
                        ' cdt4 remembers the latest invoice date, so that after the last record
                        ' the end-of-range line is skipped when it falls on cdt2.
                        cdt4 = CDate(INV_QTY.Fields.Item("invdate").Value)
                        If Not IsDBNull(INV_QTY.Fields.Item("invdate").Value) Then
                            LastInvDate = Format(CDate(INV_QTY.Fields.Item("invdate").Value), "dd/MM/yy")
                            ' The invoice date in column 0 is also read back below as part of the
                            ' duplicate-inward key.
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(CDate(INV_QTY.Fields.Item("invdate").Value), "dd/MM/yy"))
                            LastInvDate2 = Format(CDate(INV_QTY.Fields.Item("invdate").Value), "dd/MM/yy")
                            cdt = CDate(INV_QTY.Fields.Item("invdate").Value)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "")
                            cdt = Nothing
                        End If
                        grdcnt = grdcnt + 1
                        ' OP BAL shows the balance before this row's inward quantity is added.
                        If chkval = True Then
                            If Val(ProductFactorList(i)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(Op_Balance_Qty / Val(ProductFactorList(i)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Op_Balance_Qty)
                        End If
                        grdcnt = grdcnt + 1

                        ' The key is the row's date text followed by the inward amount. Example:
                        ' 05/03/24 with 50 gives "05/03/2450".
                        OP_QString = .MSHFlexGrid1.get_TextMatrix(Countr, 0).ToString & pur_qty.Fields.Item("temp").Value.ToString

                        ' The inward amount is added and shown only when the key differs from the
                        ' previous row's key, or the amount is zero. A following row with the same
                        ' date and the same amount leaves IN QTY blank and does not add the amount
                        ' again.
                        If OP_QString <> OP_ord Or Val(pur_qty.Fields.Item("temp").Value.ToString) = 0 Then
                            If pur_qty.State = 1 Then
                                If pur_qty.RecordCount > 0 Then
                                    If Not IsDBNull(pur_qty.Fields.Item("temp").Value) Then
                                        ' The running balance always grows in base units, whatever
                                        ' chkval says; the factor affects display and totals only.
                                        Op_Balance_Qty = Op_Balance_Qty + Val(pur_qty.Fields.Item("temp").Value.ToString)
                                        If chkval = True Then
                                            If Val(ProductFactorList(i)) > 0 Then
                                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(Val(pur_qty.Fields.Item("temp").Value / Val(ProductFactorList(i))), "########0.000"))
                                                ' With chkval, the IN QTY total accumulates factor
                                                ' units, and only for products whose factor is
                                                ' positive.
                                                InQtyTotal = Val(InQtyTotal) + Val(pur_qty.Fields.Item("temp").Value / Val(ProductFactorList(i)))
                                            Else
                                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                                            End If
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Val(pur_qty.Fields.Item("temp").Value.ToString))
                                            ' Without chkval, the total accumulates raw
                                            ' quantities.
                                            InQtyTotal = Val(InQtyTotal) + Val(pur_qty.Fields.Item("temp").Value.ToString)
                                        End If
                                    Else
                                        If chkval = True Then
                                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, 0)
                                        End If
                                    End If
                                Else
                                    If chkval = True Then
                                        .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, 0)
                                    End If
                                End If
                            Else
                                If chkval = True Then
                                    .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, 0)
                                End If
                            End If
                        End If
                        ' Save this row's key for the comparison on the next row.
                        OP_ord = .MSHFlexGrid1.get_TextMatrix(Countr, 0).ToString & pur_qty.Fields.Item("temp").Value.ToString
                        grdcnt = grdcnt + 1
                        ' Column 3 holds the quotation number, column 4 its date, column 5 the
                        ' order reference (selected as sno) and column 6 the order's valid date. A
                        ' missing date shows as a dash.
                        .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, INV_QTY.Fields.Item("qinv").Value)
                        grdcnt = grdcnt + 1
                        If Not IsDBNull(INV_QTY.Fields.Item("qdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(CDate(INV_QTY.Fields.Item("qdate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "-")
                        End If
                        grdcnt = grdcnt + 1
                        .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, INV_QTY.Fields.Item("sno").Value)
                        grdcnt = grdcnt + 1
                        If Not IsDBNull(INV_QTY.Fields.Item("orddate").Value) Then
                            LastOrdDate = Format(CDate(INV_QTY.Fields.Item("orddate").Value), "dd/MM/yy")
                        End If
                        If Not IsDBNull(INV_QTY.Fields.Item("orddate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(CDate(INV_QTY.Fields.Item("orddate").Value), "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "-")
                        End If
                        If Not IsDBNull(INV_QTY.Fields.Item("orddate").Value) Then
                            LastOrdDate2 = Format(CDate(INV_QTY.Fields.Item("orddate").Value), "dd/MM/yy")
                        End If
                        If Not IsDBNull(INV_QTY.Fields.Item("orddate").Value) Then
                            cdt3 = VB.Format(INV_QTY.Fields.Item("orddate").Value, "dd/MM/yy")
                        End If
                        grdcnt = grdcnt + 1
                        ' Column 7 holds the sale or pack invoice number.
                        .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, INV_QTY.Fields.Item("invno").Value)
                        grdcnt = grdcnt + 1
                        If chkval = True Then
                            If Val(ProductFactorList(i)) > 0 Then
                                ' Column 8 holds the dispatched quantity, divided by the factor
                                ' when chkval is set; the QTY total follows the same factor rule
                                ' as IN QTY.
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(INV_QTY.Fields.Item("outqty").Value / Val(ProductFactorList(i)), "########0.000"))
                                OutQtyTotal = Val(OutQtyTotal) + Val(INV_QTY.Fields.Item("outqty").Value / Val(ProductFactorList(i)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Val(INV_QTY.Fields.Item("outqty").Value.ToString))
                            OutQtyTotal = Val(OutQtyTotal) + Val(INV_QTY.Fields.Item("outqty").Value.ToString)
                        End If
                        grdcnt = grdcnt + 1
                        ' Closing equals balance plus inward minus dispatched. Example: OP BAL
                        ' 100, IN 50 and QTY 30 give a running balance of 150 and a closing of
                        ' 120. With factor 12 and chkval, 120 displays as 10.000.
                        Outp_InvQty = Op_Balance_Qty - Val(INV_QTY.Fields.Item("outqty").Value.ToString)
                        If chkval = True Then
                            If Val(ProductFactorList(i)) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Format(Outp_InvQty / Val(ProductFactorList(i)), "########0.000"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, "0.000")
                            End If
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, Outp_InvQty)
                        End If

                        ' When godowns exist, the dispatch row's godown name goes into column 10.
                        If Val(GodownCount) > 0 Then
                            If Not IsDBNull(INV_QTY.Fields.Item("godownname").Value.ToString) Then
                                grdcnt = grdcnt + 1
                                .MSHFlexGrid1.set_TextMatrix(Countr, grdcnt, INV_QTY.Fields.Item("godownname").Value.ToString)
                            End If
                        End If
                        ' The closing balance becomes the next row's opening unless the next row
                        ' has a new date, in which case it is recomputed from the database.
                        Op_Balance_Qty = Outp_InvQty
                        LastFactor = Val(ProductFactorList(i))
                        ' The next row's inward window starts the day after this invoice, so
                        ' inward stock on this date is not counted again.
                        OutPut_String = Format(CDate(INV_QTY.Fields.Item("invdate").Value).AddDays(1), "MM/dd/yy")
                        Op_Date = OutPut_String
                        If pmis_rec.State = 1 Then
                            pmis_rec.Close()
                        End If
                        If pur_qty.State = 1 Then
                            pur_qty.Close()
                        End If
                        ' Only real detail rows count toward the block's Total threshold.
                        GroupRowCount = GroupRowCount + 1

                        Countr = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                        Call pmsCloseProcess(ci)
L1:
                        ' Placeholder rows rejoin the normal flow here to advance the cursor and
                        ' reach the end-of-range check.
                        INV_QTY.MoveNext()

                        ' After the product's last record, an end-of-range line dated cdt2 is
                        ' added, unless the last invoice fell on cdt2. It shows the final closing
                        ' balance as both opening and closing, using the last factor seen.
                        If INV_QTY.EOF = True Then
                            If cdt2 <> VB.Format(cdt4, "dd/MM/yy") Then
                                If chkval = True Then
                                    If Val(LastFactor) > 0 Then
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 1, Format(Outp_InvQty / Val(LastFactor), "########0.000"))
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 9, Format(Outp_InvQty / Val(LastFactor), "########0.000"))
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt2, "dd/MM/yy"))
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 1, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 2, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 8, "0.000")
                                        .MSHFlexGrid1.set_TextMatrix(Countr, 9, "0.000")
                                    End If
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 0, Format(cdt2, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 1, Outp_InvQty)
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, 0)
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 3, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 4, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 5, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 6, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 7, "-")
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, 0)
                                    .MSHFlexGrid1.set_TextMatrix(Countr, 9, Outp_InvQty)
                                End If
                                ' Clearing Trns_case here keeps a placeholder run from affecting
                                ' the next product.
                                Trns_case = False
                                Countr = .MSHFlexGrid1.rows
                                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            End If
                        End If
                    End While
                End If
                ' The opening-balance recordset is closed after each product so it can be reopened
                ' for the next one.
                If Opstis.State = 1 Then
                    Opstis.Close()
                End If
            Next

            ' The last block's Total is written after the loop, because the heading check that
            ' writes the other totals only runs when a new block starts.
            If GroupRowCount > 1 Then
                .MSHFlexGrid1.row = Countr
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(Countr, 0, "Total")

                .MSHFlexGrid1.row = Countr
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, Format(Val(InQtyTotal), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(Countr, 2, Val(InQtyTotal))
                End If
                .MSHFlexGrid1.row = Countr
                .MSHFlexGrid1.col = 6
                .MSHFlexGrid1.cellFontBold = True
                If chkval = True Then
                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, Format(Val(OutQtyTotal), "########0.000"))
                Else
                    .MSHFlexGrid1.set_TextMatrix(Countr, 8, Val(OutQtyTotal))
                End If
                Countr = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            End If
            ' The grid always carries one pre-created empty row at the bottom; dropping it leaves
            ' the last written line as the final row.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows - 1

            ' Each recordset is closed only when its State is 1 (open), because ADO raises an
            ' error on Close of a recordset that is not open. It is then released.
            If Not IsNothing(rsTemp4) Then
                If rsTemp4.State = 1 Then
                    rsTemp4.Close()
                End If
                rsTemp4 = Nothing
            End If
            If Not IsNothing(LST_PMRO) Then
                If LST_PMRO.State = 1 Then
                    LST_PMRO.Close()
                End If
                LST_PMRO = Nothing
            End If
            If Not IsNothing(ip_ord_qty) Then
                If ip_ord_qty.State = 1 Then
                    ip_ord_qty.Close()
                End If
                ip_ord_qty = Nothing
            End If
            If Not IsNothing(ip_pur_qty) Then
                If ip_pur_qty.State = 1 Then
                    ip_pur_qty.Close()
                End If
                ip_pur_qty = Nothing
            End If
            If Not IsNothing(OPT_ORD) Then
                If OPT_ORD.State = 1 Then
                    OPT_ORD.Close()
                End If
                OPT_ORD = Nothing
            End If
            If Not IsNothing(pur_qty) Then
                If pur_qty.State = 1 Then
                    pur_qty.Close()
                End If
                pur_qty = Nothing
            End If
            If Not IsNothing(lstmro) Then
                If lstmro.State = 1 Then
                    lstmro.Close()
                End If
                lstmro = Nothing
            End If
            If Not IsNothing(lst_qro) Then
                If lst_qro.State = 1 Then
                    lst_qro.Close()
                End If
                lst_qro = Nothing
            End If
            If Not IsNothing(pmis_rec2) Then
                If pmis_rec2.State = 1 Then
                    pmis_rec2.Close()
                End If
                pmis_rec2 = Nothing
            End If
            If Not IsNothing(pmis_rec3) Then
                If pmis_rec3.State = 1 Then
                    pmis_rec3.Close()
                End If
                pmis_rec3 = Nothing
            End If
            If Not IsNothing(pmos_rec3) Then
                If pmos_rec3.State = 1 Then
                    pmos_rec3.Close()
                End If
                pmos_rec3 = Nothing
            End If
            If Not IsNothing(PMOS_REC) Then
                If PMOS_REC.State = 1 Then
                    PMOS_REC.Close()
                End If
                PMOS_REC = Nothing
            End If
            If Not IsNothing(PMOS_REC2) Then
                If PMOS_REC2.State = 1 Then
                    PMOS_REC2.Close()
                End If
                PMOS_REC2 = Nothing
            End If
            If Not IsNothing(PMOS_REC1) Then
                If PMOS_REC1.State = 1 Then
                    PMOS_REC1.Close()
                End If
                PMOS_REC1 = Nothing
            End If
            If Not IsNothing(rsTemp3) Then
                If rsTemp3.State = 1 Then
                    rsTemp3.Close()
                End If
                rsTemp3 = Nothing
            End If
            If Not IsNothing(rsTemp2) Then
                If rsTemp2.State = 1 Then
                    rsTemp2.Close()
                End If
                rsTemp2 = Nothing
            End If
            If Not IsNothing(PMOS_REC22) Then
                If PMOS_REC22.State = 1 Then
                    PMOS_REC22.Close()
                End If
                PMOS_REC22 = Nothing
            End If
            If Not IsNothing(rsTemp1) Then
                If rsTemp1.State = 1 Then
                    rsTemp1.Close()
                End If
                rsTemp1 = Nothing
            End If
            If Not IsNothing(dnret_qty) Then
                If dnret_qty.State = 1 Then
                    dnret_qty.Close()
                End If
                dnret_qty = Nothing
            End If
            If Not IsNothing(Dn_Qty) Then
                If Dn_Qty.State = 1 Then
                    Dn_Qty.Close()
                End If
                Dn_Qty = Nothing
            End If
            If Not IsNothing(fr) Then
                If fr.State = 1 Then
                    fr.Close()
                End If
                fr = Nothing
            End If
            If Not IsNothing(LSTMROS) Then
                If LSTMROS.State = 1 Then
                    LSTMROS.Close()
                End If
                LSTMROS = Nothing
            End If
            If Not IsNothing(tr) Then
                If tr.State = 1 Then
                    tr.Close()
                End If
                tr = Nothing
            End If
        End With

        Call pmsCloseProcess(ci)
        ' The driving dispatch recordset is closed after the loop's With block ends.
        If Not IsNothing(INV_QTY) Then
            If INV_QTY.State = 1 Then
                INV_QTY.Close()
            End If
            INV_QTY = Nothing
        End If

        ' One empty row is added back below the last line of the register.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The connection is closed after all recordsets on it have been closed.
        ocn.Close()

        INV_QTY = Nothing
        lstmro = Nothing
        Opstis = Nothing
        pur_qty = Nothing
        OPT_ORD = Nothing
        ip_pur_qty = Nothing
        ip_ord_qty = Nothing
        LST_PMRO = Nothing
        lst_qro = Nothing
        pmis_rec2 = Nothing
        pmis_rec3 = Nothing
        pmos_rec3 = Nothing
        PMOS_REC = Nothing
        PMOS_REC1 = Nothing
        PMOS_REC2 = Nothing
        PMOS_REC22 = Nothing
        tr = Nothing
        LSTMROS = Nothing
        fr = Nothing
        Dn_Qty = Nothing
        dnret_qty = Nothing
        rsTemp1 = Nothing
        rsTemp2 = Nothing
        rsTemp3 = Nothing
        rsTemp4 = Nothing
        ' A collection is forced so that the ADO COM objects released above can be finalized
        ' promptly rather than at an unpredictable later time.
        GC.Collect()

    End Sub
End Class
