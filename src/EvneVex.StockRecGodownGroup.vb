' Builds a godown-wise stock and sales summary for the products of the selected groups and writes
' it into a flex grid on the passed form. For each product it runs one aggregate query per kind of
' stock movement in the date range. It adds inward movements to the opening stock, takes outward
' ones away, and prices opening and closing stock at a rate column chosen by flags. A product gets
' a row only if it has a movement or a positive opening stock, and a totals row follows the
' products. Progress goes to a progress window the user can cancel, and a completed run is written
' to the user log.
Partial Public Class EvneVex
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 and the form's caption label. ggg is the name matched against the
    ''' godownname, fromgno and togno columns, and cdt1 and cdt2 bound the period. opclamtwf makes
    ''' opening and closing amounts use billed stock. The six rate flags pick the price column,
    ''' tested in the order PRate, SRate, TRate, IRate, NRate, MRPRate, with purchase rate used when
    ''' none is True. The temp table must already hold the wanted group names in its dstring column.
    ''' </summary>
    Public Sub StockRecGodownGroup(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal ggg As Object, ByVal opclamtwf As Object, ByVal PRate As Object, ByVal SRate As Object, ByVal TRate As Object, ByVal IRate As Object, ByVal NRate As Object, ByVal MRPRate As Object, ByVal loginoperator As String)
        Dim a As Object
        Dim eu As Integer
        Dim bo, bs, bv, bx, by, bz, cf, ch, ci, cj, ef As Double
        ' With errors resumed, a failing query, a missing field or a Null in arithmetic does not
        ' stop the report. The failing statement is skipped and the variables it would have set
        ' keep their previous values.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn11 As ADODB.Connection = New ADODB.Connection
        ' This one connection serves every query below. It is closed at the end of the method, or
        ' earlier when the user cancels through the progress window.
        cn11.Open(constring, "", "", -1)
        ' Single quotes in the name are doubled so it can sit inside the quoted SQL literals
        ' below; a name with one apostrophe becomes one with two apostrophes in the query text.
        Dim gq As String = Replace(CStr(ggg), "'", "''")
        Dim s, ca As Long
        Dim cb As Integer
        Dim sk1 As String
        Dim rr As Integer
        Dim bn, bp, bq, br, pp, cr1, ckm1, cs1, ckm2, cca, cd, ce, cg, ck, cl, cm, cn, co, cp, cq, cr, cs, ct, cu, cv, cw As Double
        Dim cx As Integer
        Dim di1 As ADODB.Recordset = New ADODB.Recordset
        Dim da As ADODB.Recordset = New ADODB.Recordset
        Dim db As ADODB.Recordset = New ADODB.Recordset
        Dim dc As ADODB.Recordset = New ADODB.Recordset
        Dim dd As ADODB.Recordset = New ADODB.Recordset
        Dim de As ADODB.Recordset = New ADODB.Recordset
        Dim df As ADODB.Recordset = New ADODB.Recordset
        Dim dg As ADODB.Recordset = New ADODB.Recordset
        Dim dh As ADODB.Recordset = New ADODB.Recordset
        Dim di As ADODB.Recordset = New ADODB.Recordset
        Dim dj As ADODB.Recordset = New ADODB.Recordset
        Dim dk As ADODB.Recordset = New ADODB.Recordset
        Dim dl As ADODB.Recordset = New ADODB.Recordset
        Dim dm As ADODB.Recordset = New ADODB.Recordset
        Dim dn As ADODB.Recordset = New ADODB.Recordset
        Dim do1 As ADODB.Recordset = New ADODB.Recordset
        Dim dp As ADODB.Recordset = New ADODB.Recordset
        Dim dq As ADODB.Recordset = New ADODB.Recordset
        Dim dr As ADODB.Recordset = New ADODB.Recordset
        Dim ds As ADODB.Recordset = New ADODB.Recordset
        Dim dt As ADODB.Recordset = New ADODB.Recordset
        Dim du As ADODB.Recordset = New ADODB.Recordset
        Dim dv As ADODB.Recordset = New ADODB.Recordset
        Dim dw As ADODB.Recordset = New ADODB.Recordset
        Dim dx As ADODB.Recordset = New ADODB.Recordset
        Dim dy As ADODB.Recordset = New ADODB.Recordset
        Dim dz As ADODB.Recordset = New ADODB.Recordset
        Dim ea As ADODB.Recordset = New ADODB.Recordset
        Dim eb, ec As Integer
        Dim ed, ee, eg As Double
        Dim bit As Object() = New Object(50) {}   ' NB arrays are zero-based.
        If a = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Rebuilds the caption label's font with the same face and size but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Text = "|| Sales And Stock Statement Group Wise Summary (Special Report) ||"
        ' The caption names ggg and the period, with both dates shown as day/month/two-digit year.
        myform.Label3.Text = "Sales & Stock Statement Group Wise Summary  " + ggg + " From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        ' These grand totals start at zero and are not reset inside the product loop. by and ci,
        ' also grand totals, are not listed but start at zero as fresh locals. Per-product figures
        ' are reset at the top of each product instead.
        bp = 0 : bq = 0 : cu = 0 : ct = 0 : cl = 0 : cq = 0 : cr = 0 : ck = 0 : cs = 0 : co = 0
        cn = 0 : cm = 0 : cp = 0 : br = 0 : cv = 0 : cca = 0 : cd = 0 : ce = 0 : cg = 0
        di1 = Nothing
        di1 = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which reports a real RecordCount. Every RecordCount >
        ' 0 test in this method relies on that, because a forward-only cursor would report -1.
        di1.Open("select count(*) as ppno from product", cn11, 3)
        rr = di1.Fields("ppno").Value
        di1 = Nothing
        di1 = New ADODB.Recordset
        ' Only products whose group name appears in temp.dstring are reported, in ascending
        ' product number. With an empty temp table the loop never runs and the grid holds just the
        ' headers and a totals row reading TOTAL : 0.
        di1.Open("select product.* from product where groupname in (select temp.dstring from temp) order by pno1", cn11, 3)
        If di1.RecordCount > 0 Then di1.MoveFirst()
        Dim y1 As Double = 0
        ' bit is filled from index 1, so header number k lands in grid column k-1 in the loop
        ' below. After the last entry cc is 15, which becomes the column count, giving columns 0
        ' to 14.
        Dim cc As Integer = 1
        bit(cc) = "NO" : cc = cc + 1
        bit(cc) = "NAME" : cc = cc + 1
        bit(cc) = "PACKING" : cc = cc + 1
        bit(cc) = "OP QTY" : cc = cc + 1
        bit(cc) = "OP AMT" : cc = cc + 1
        bit(cc) = "REC QTY" : cc = cc + 1
        bit(cc) = "REC AMT" : cc = cc + 1
        bit(cc) = "ISSUE QTY" : cc = cc + 1
        bit(cc) = "ISSUE AMT" : cc = cc + 1
        bit(cc) = "CLOSING QTY" : cc = cc + 1
        bit(cc) = "CLOSING AMT" : cc = cc + 1
        bit(cc) = "C QTY(BOX)" : cc = cc + 1
        bit(cc) = "MRP" : cc = cc + 1
        bit(cc) = "S RATE" : cc = cc + 1
        bit(cc) = "P RATE"
        ' The grid starts with three rows, the first fixed as headers. Each written product adds
        ' one more row later, so the grid always has spare rows below the data for the totals
        ' line.
        myform.MSHFlexGrid1.Rows = 3 : myform.MSHFlexGrid1.set_Cols(cc)
        myform.MSHFlexGrid1.Fixedrows = 1
        For eb = 1 To cc
            myform.MSHFlexGrid1.set_TextMatrix(0, eb - 1, bit(eb))
        Next
        ' Widths are in twips. Column 14, the purchase rate, keeps the grid's default width.
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1600)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        ' In the flex grid alignment settings, 1 is left-centre and 7 is right-centre. Number and
        ' name read left, and every figure column, header included, reads right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(14, 7)
        ' eb, which served as the header loop counter, now becomes the next grid row to fill. Row
        ' 0 holds the headers, so products start at row 1.
        eb = 1 : ed = 0 : ee = 0
        Do While di1.EOF = False
            ' AbsolutePosition is 1 for the first product. That product opens the progress window
            ' and keeps its handle in eu, used both by the polling below and by the final close.
            cb = di1.AbsolutePosition
            ca = cb
            sk1 = "Sales and Stock Statement Group Wise Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(ca) = 1 Then
                eu = pmsSetProcess("Please Wait !!! Preparing Report.....", sk1)
            Else
                ' After the first product, each product polls the progress window. A cancel
                ' closes the progress window and the connection, with its recordsets, and returns,
                ' keeping the rows already filled. The totals row and user log below are then not
                ' reached.
                If pmsProcessStatus(eu, "") = True Then
                    pmsCloseProcess(eu)
                    cn11.Close()
                    Exit Sub
                End If
            End If
            sk1 = "Gathering Information....."
            ' s holds the product number and is spliced into every movement query as a numeric
            ' literal, so each recordset below covers only this product.
            s = di1.Fields("pno1").Value
            dc = Nothing
            dc = New ADODB.Recordset
            ' Each date bound is rebuilt from the Date's string form by position: characters 4-5,
            ' then 1-2, then 7-10, joined by hyphens. This turns a day-first dd/MM/yyyy string
            ' into the month-first order the #...# literals are read in, so it relies on dates
            ' converting to that form. This query totals the product's purchases into the godown;
            ' Null free and replacement totals become 0, and the amount is billed quantity times
            ' purchase rate.
            dc.Open("select pno1,sum(qtybilled) as m1ss1,iif(isnull(sum(qtyfree)),0,sum(qtyfree)) as m1ss2,iif(isnull(sum(qtyrepl)),0,sum(qtyrepl)) as m1ss3,sum(qtybilled*purchaserate) as m1ss4 from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Transfers in count only when their header row has postinginreport set to true.
            ' Quantities and amount follow the purchase query's pattern.
            dj = Nothing : dj = New ADODB.Recordset : dj.Open("select pno1,sum(qtybilled) as m8ss1,iif(isnull(sum(qtyfree)),0,sum(qtyfree)) as m8ss2,iif(isnull(sum(qtyrepl)),0,sum(qtyrepl)) as m8ss3,sum(qtybilled*purchaserate) as m8ss4 from transferindetail where sno in (select transferin.sno from transferin where (sdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and  postinginreport=true) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            df = Nothing
            df = New ADODB.Recordset
            ' Only credit notes with status 'F' count. Quantity plus free quantity is the inward
            ' quantity, and the stored amount column is its value.
            df.Open("select pno1,sum(quantity) as m4ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m4ss3,sum(amount) as m4ss2 from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and status='F') and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Surplus entries are inward stock, valued at quantity times rate with free quantity
            ' kept apart.
            dk = Nothing : dk = New ADODB.Recordset : dk.Open("select pno1,sum(quantity) as m9ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m9ss2,sum(quantity*rate) as m9ss3 from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' For sales, billed, free and replacement quantities together form the outward
            ' quantity, valued at quantity times rate.
            dl = Nothing : dl = New ADODB.Recordset : dl.Open("select pno1,sum(quantity) as m10ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m10ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m10ss3,sum(quantity*rate) as m10ss4 from saledetail where invno in (select sale.invno from sale where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dm = Nothing : dm = New ADODB.Recordset : dm.Open("select pno1,sum(quantity) as m11ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m11ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m11ss3,sum(quantity*rate) as m11ss4 from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dn = Nothing : dn = New ADODB.Recordset : dn.Open("select pno1,sum(quantity) as m12ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m12ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m12ss3,sum(quantity*rate) as m12ss4 from sampledetail where invno in (select sample.invno from sample where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Only debit notes with status 'F' count; they become outward stock valued by their
            ' stored amount.
            do1 = Nothing : do1 = New ADODB.Recordset : do1.Open("select pno1,sum(quantity) as m13ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m13ss3,sum(amount) as m13ss2 from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and status='F') and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' For shortages the SQL already adds free quantity into one sum, so a single quantity
            ' column carries the whole outward amount of stock.
            dp = Nothing : dp = New ADODB.Recordset : dp.Open("select pno1,sum(quantity+freequantity) as m14ss1,sum(quantity*rate) as m14ss3 from shortagedetail where invno in (select shortage.invno from shortage where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dq = Nothing : dq = New ADODB.Recordset : dq.Open("select pno1,sum(quantity) as m15ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m15ss2,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dr = Nothing : dr = New ADODB.Recordset : dr.Open("select pno1,sum(quantity) as m16ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m16ss2,sum(quantity*rate) as m16ss3 from holddetail where invno in (select hold.invno from hold where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' The challan quantity is billed quantity less convqty, and its amount prices that
            ' difference at purchase rate.
            ds = Nothing : ds = New ADODB.Recordset : ds.Open("select pno1,sum(qtybilled-convqty) as m18ss2,sum((qtybilled-convqty)*purchaserate) as m18ss4 from challandetail where sno in (select challan.sno from challan where sdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Sales returns are chosen by their creditno matching a sale invoice number dated in
            ' the period, so the date test applies to that sale and not to a date on the return.
            dt = Nothing : dt = New ADODB.Recordset : dt.Open("select pno1,sum(quantity) as m19ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m19ss3,sum(amount) as m19ss2 from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and status='F') and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Transfer-out returns are matched the same way, against transfer-out invoice numbers
            ' dated in the period.
            du = Nothing : du = New ADODB.Recordset : du.Open("select pno1,sum(quantity) as m20ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m20ss3,sum(amount) as m20ss2 from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and status='F') and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dv = Nothing : dv = New ADODB.Recordset : dv.Open("select pno1,sum(quantity) as m21ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m21ss2,sum(quantity*rate) as m21ss3 from releasedetail where invno in (select release.invno from release where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dw = Nothing : dw = New ADODB.Recordset : dw.Open("select pno1,sum(quantity) as m22ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m22ss3,sum(amount) as m22ss2 from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and status='F') and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Packs count only where the pack header has convert set to false.
            dx = Nothing : dx = New ADODB.Recordset : dx.Open("select pno1,sum(quantity) as m23ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m23ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m23ss3,sum(quantity*rate) as m23ss4 from packdetail where invno in (select pack.invno from pack where (invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and convert=false) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            dy = Nothing : dy = New ADODB.Recordset : dy.Open("select pno1,sum(quantity) as m24ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m24ss2,sum(quantity*rate) as m24ss4 from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "#) and (godownname='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Stock transfers are filtered on fromgno rather than godownname. This query gives the
            ' quantity moved out of the godown, and ea below gives the quantity moved in. Neither
            ' query carries an amount.
            dz = Nothing : dz = New ADODB.Recordset : dz.Open("select pno1,sum(quantity) as mm1 from stocktransfer where (sdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "# and fromgno='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ea = Nothing : ea = New ADODB.Recordset : ea.Open("select pno1,sum(quantity) as mm1 from stocktransfer where (sdate between #" + Mid(cdt1, 4, 2) + "-" + Mid(cdt1, 1, 2) + "-" + Mid(cdt1, 7, 4) + "# and #" + Mid(cdt2, 4, 2) + "-" + Mid(cdt2, 1, 2) + "-" + Mid(cdt2, 7, 4) + "# and togno='" + gq + "') and (pno1=" + LTrim(RTrim(s)) + ") group by pno1" + " order by pno1", cn11, 3)
            ' Each query is limited to one product and grouped by pno1, so each recordset holds at
            ' most one row. MoveFirst is called only when that row exists.
            If dc.RecordCount > 0 Then dc.MoveFirst()
            If dj.RecordCount > 0 Then dj.MoveFirst()
            If df.RecordCount > 0 Then df.MoveFirst()
            If dk.RecordCount > 0 Then dk.MoveFirst()
            If dl.RecordCount > 0 Then dl.MoveFirst()
            If dm.RecordCount > 0 Then dm.MoveFirst()
            If dn.RecordCount > 0 Then dn.MoveFirst()
            If do1.RecordCount > 0 Then do1.MoveFirst()
            If dp.RecordCount > 0 Then dp.MoveFirst()
            If dq.RecordCount > 0 Then dq.MoveFirst()
            If dr.RecordCount > 0 Then dr.MoveFirst()
            If ds.RecordCount > 0 Then ds.MoveFirst()
            If dt.RecordCount > 0 Then dt.MoveFirst()
            If du.RecordCount > 0 Then du.MoveFirst()
            If dv.RecordCount > 0 Then dv.MoveFirst()
            If dw.RecordCount > 0 Then dw.MoveFirst()
            If dx.RecordCount > 0 Then dx.MoveFirst()
            If dy.RecordCount > 0 Then dy.MoveFirst()
            If dz.RecordCount > 0 Then dz.MoveFirst()
            If ea.RecordCount > 0 Then ea.MoveFirst()
            ' Per-product figures restart here. bn becomes the closing quantity, bp the inward
            ' quantity, bq the outward quantity, br the inward amount and cv the outward amount.
            bn = 0 : bp = 0 : bq = 0 : br = 0 : cv = 0 : ee = 0
            s = di1.Fields("pno1").Value
            ' cx counts the movement recordsets that returned a row for this product, plus one if
            ' the opening stock is positive; a row is written only when cx ends above zero. A
            ' product with opening 0 and no movement is skipped, and so is one with a negative
            ' opening and no movement. One with opening 5 and nothing else still gets a row.
            cx = 0
            If dc.EOF = False Then If dc.Fields("pno1").Value = s Then cx = cx + 1
            If dz.EOF = False Then If dz.Fields("pno1").Value = s Then cx = cx + 1
            If ea.EOF = False Then If ea.Fields("pno1").Value = s Then cx = cx + 1
            If dj.EOF = False Then If dj.Fields("pno1").Value = s Then cx = cx + 1
            If df.EOF = False Then If df.Fields("pno1").Value = s Then cx = cx + 1
            If dk.EOF = False Then If dk.Fields("pno1").Value = s Then cx = cx + 1
            If dl.EOF = False Then If dl.Fields("pno1").Value = s Then cx = cx + 1
            If dm.EOF = False Then If dm.Fields("pno1").Value = s Then cx = cx + 1
            If dn.EOF = False Then If dn.Fields("pno1").Value = s Then cx = cx + 1
            If do1.EOF = False Then If do1.Fields("pno1").Value = s Then cx = cx + 1
            If dp.EOF = False Then If dp.Fields("pno1").Value = s Then cx = cx + 1
            If dq.EOF = False Then If dq.Fields("pno1").Value = s Then cx = cx + 1
            If dr.EOF = False Then If dr.Fields("pno1").Value = s Then cx = cx + 1
            If ds.EOF = False Then If ds.Fields("pno1").Value = s Then cx = cx + 1
            If dt.EOF = False Then If dt.Fields("pno1").Value = s Then cx = cx + 1
            If du.EOF = False Then If du.Fields("pno1").Value = s Then cx = cx + 1
            If dv.EOF = False Then If dv.Fields("pno1").Value = s Then cx = cx + 1
            If dw.EOF = False Then If dw.Fields("pno1").Value = s Then cx = cx + 1
            If dx.EOF = False Then If dx.Fields("pno1").Value = s Then cx = cx + 1
            If dy.EOF = False Then If dy.Fields("pno1").Value = s Then cx = cx + 1
            cw = 0
            ' cw is the product's opening stock in this godown as of cdt1, from a helper. Column 3
            ' shows it, and it seeds the closing quantity further down.
            cw = ReturnOpeningStockGodown(constring, di1.Fields("pno1").Value, cdt1, ggg)
            If cw > 0 Then cx = cx + 1
            If (cx > 0) Then
                ' Str adds a leading space before a positive product number.
                myform.MSHFlexGrid1.set_TextMatrix(eb, 0, Str(di1.Fields("pno1").Value))
                myform.MSHFlexGrid1.set_TextMatrix(eb, 1, di1.Fields("pname").Value)
                Dim dsx As String = ""
                ' The packing text is pack1 followed by "X", then pack2, then the unit's subhead1
                ' text. For pack1 = 10 and pack2 = 15 it starts "10X15"; a zero pack1 drops the
                ' "10X" part.
                If Val(di1.Fields("pack1").Value) > 0 Then dsx = LTrim(RTrim(Str(di1.Fields("pack1").Value))) & "X"
                If Val(di1.Fields("pack2").Value) > 0 Then dsx = dsx & LTrim(RTrim(Str(di1.Fields("pack2").Value)))
                da = Nothing : da = New ADODB.Recordset
                ' The unit row is looked up by the product's unit number; when no row is found, no
                ' unit text is added.
                da.Open("select * from unit where unit.unitno=" & di1.Fields("unit").Value, cn11, 3)
                If da.RecordCount > 0 Then dsx = dsx + da.Fields("subhead1").Value
                myform.MSHFlexGrid1.set_TextMatrix(eb, 2, dsx)
                db = Nothing : db = New ADODB.Recordset : db.Open("select stock.* from stock WHERE pno1=" & LTrim(RTrim(Str(s))) & " order by pno2 asc", cn11, 3)
                db = Nothing : db = New ADODB.Recordset : db.Open("select stock.* from stock WHERE pno1=" & LTrim(RTrim(Str(s))) & " order by pno2 asc", cn11, 3)
                ' The stock rows are sorted by pno2, so MoveLast lands on the row with the highest
                ' pno2. Every rate read below comes from that row: the opening and closing prices,
                ' MRP, sale rate and purchase rate.
                If db.RecordCount > 0 Then db.MoveLast()
                ckm1 = 0
                ' With opclamtwf True the opening amount is priced on billed opening stock from a
                ' second helper; otherwise it is priced on cw. Column 3 shows cw either way.
                If (opclamtwf = True) Then
                    ckm1 = ReturnOpeningStockBilledGodown(constring, di1.Fields("pno1").Value, cdt1, ggg)
                Else
                    ckm1 = cw
                End If
                ckm2 = 0
                ' The first True flag in this chain picks the rate, and a Null rate gives an
                ' amount of 0. For example, with opclamtwf False, cw = 12, PRate False and SRate
                ' True, a sale rate of 4.5 gives ckm2 = 54, shown as 54.00 in column 4.
                If (PRate = True) Then
                    If IsDBNull(db.Fields("purchaserate").Value) = False Then ckm2 = db.Fields("purchaserate").Value * ckm1 Else ckm2 = 0
                Else
                    If (SRate = True) Then
                        If IsDBNull(db.Fields("salerate").Value) = False Then ckm2 = db.Fields("salerate").Value * ckm1 Else ckm2 = 0
                    Else
                        If (TRate = True) Then
                            If IsDBNull(db.Fields("traderate").Value) = False Then ckm2 = db.Fields("traderate").Value * ckm1 Else ckm2 = 0
                        Else
                            If (IRate = True) Then
                                If IsDBNull(db.Fields("instrate").Value) = False Then ckm2 = db.Fields("instrate").Value * ckm1 Else ckm2 = 0
                            Else
                                If (NRate = True) Then
                                    If IsDBNull(db.Fields("netrate").Value) = False Then ckm2 = db.Fields("netrate").Value * ckm1 Else ckm2 = 0
                                Else
                                    If (MRPRate = True) Then
                                        If IsDBNull(db.Fields("mrp").Value) = False Then ckm2 = db.Fields("mrp").Value * ckm1 Else ckm2 = 0
                                    Else
                                        If IsDBNull(db.Fields("purchaserate").Value) = False Then ckm2 = db.Fields("purchaserate").Value * ckm1 Else ckm2 = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' The closing quantity starts at the opening quantity; inward blocks below add to
                ' it and outward blocks subtract from it.
                bn = bn + cw
                ce = ce + ckm2

                ' Whole quantities are written as they are and fractional ones with one decimal,
                ' so 12 shows as 12 and 3.5 as 3.5. The inward, outward and closing quantity
                ' columns use the same rule.
                If Int(cw) <> cw Then
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 3, Format(cw, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 3, cw)
                End If

                ' cu gathers each product's opening amount for the totals row.
                myform.MSHFlexGrid1.set_TextMatrix(eb, 4, Format(ckm2, "########0.00")) : cu = cu + ckm2
                If (PRate = True) Then
                    If IsDBNull(db.Fields("purchaserate").Value) = False Then ee = ee + (db.Fields("purchaserate").Value * cw) Else ee = 0
                Else
                    If (SRate = True) Then
                        If IsDBNull(db.Fields("salerate").Value) = False Then ee = ee + (db.Fields("salerate").Value * cw) Else ee = 0
                    Else
                        If (TRate = True) Then
                            If IsDBNull(db.Fields("traderate").Value) = False Then ee = ee + (db.Fields("traderate").Value * cw) Else ee = 0
                        Else
                            If (IRate = True) Then
                                If IsDBNull(db.Fields("instrate").Value) = False Then ee = ee + (db.Fields("instrate").Value * cw) Else ee = 0
                            Else
                                If (NRate = True) Then
                                    If IsDBNull(db.Fields("netrate").Value) = False Then ee = ee + (db.Fields("netrate").Value * cw) Else ee = 0
                                Else
                                    If (MRPRate = True) Then
                                        If IsDBNull(db.Fields("mrp").Value) = False Then ee = ee + (db.Fields("mrp").Value * cw) Else ee = 0
                                    Else
                                        If IsDBNull(db.Fields("purchaserate").Value) = False Then ee = ee + (db.Fields("purchaserate").Value * cw) Else ee = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ckm1 = 0
                ckm1 = ReturnOpeningStockBilledGodown(constring, di1.Fields("pno1").Value, cdt1, ggg)
                cs1 = 0 : cs1 = db.Fields("purchaserate").Value
                ' From here each recordset with a row for this product is read once. A positive
                ' quantity adds to bn and bp, and a positive amount adds to br and the grand
                ' inward total by. A zero or negative total is ignored, so a net negative figure
                ' never lowers these. MoveNext then steps past the single row.
                If ds.EOF = False Then
                    If ds.Fields("pno1").Value = s Then
                        If ds.Fields("m18ss2").Value > 0 Then bn = bn + ds.Fields("m18ss2").Value : bp = bp + ds.Fields("m18ss2").Value
                        ' For challans, the net quantity (billed less converted) and its
                        ' purchase-rate value add to the inward figures.
                        If ds.Fields("m18ss4").Value > 0 Then bz = bz + ds.Fields("m18ss4").Value : br = br + ds.Fields("m18ss4").Value : by = by + ds.Fields("m18ss4").Value : bx = bx + ds.Fields("m18ss4").Value : ee = ee + ds.Fields("m18ss4").Value
                        ds.MoveNext()
                    End If
                End If
                If dc.EOF = False Then
                    If dc.Fields("pno1").Value = s Then
                        ' Billed, free and replacement quantities count together. Billed 18, free
                        ' 2 and replacement 0 add 20 to both bn and bp.
                        If dc.Fields("m1ss1").Value + dc.Fields("m1ss2").Value + dc.Fields("m1ss3").Value > 0 Then
                            bn = bn + dc.Fields("m1ss3").Value + dc.Fields("m1ss1").Value + dc.Fields("m1ss2").Value
                            bp = bp + dc.Fields("m1ss3").Value + dc.Fields("m1ss1").Value + dc.Fields("m1ss2").Value
                        End If
                        If dc.Fields("m1ss4").Value > 0 Then ct = ct + dc.Fields("m1ss4").Value : br = br + dc.Fields("m1ss4").Value : by = by + dc.Fields("m1ss4").Value : bx = bx + dc.Fields("m1ss4").Value : ee = ee + dc.Fields("m1ss4").Value
                        dc.MoveNext()
                    End If
                End If
                If ea.EOF = False Then
                    If ea.Fields("pno1").Value = s Then
                        ' Transfers into this godown add quantity only and leave br and by
                        ' unchanged.
                        If ea.Fields("mm1").Value > 0 Then bn = bn + ea.Fields("mm1").Value : bp = bp + ea.Fields("mm1").Value
                        ea.MoveNext()
                    End If
                End If
                If dj.EOF = False Then
                    If dj.Fields("pno1").Value = s Then
                        If dj.Fields("m8ss1").Value + dj.Fields("m8ss2").Value + dj.Fields("m8ss3").Value > 0 Then bn = bn + dj.Fields("m8ss3").Value + dj.Fields("m8ss1").Value + dj.Fields("m8ss2").Value : bp = bp + dj.Fields("m8ss3").Value + dj.Fields("m8ss1").Value + dj.Fields("m8ss2").Value
                        ' The value of transfers in adds to the product's inward amount and to the
                        ' grand inward total.
                        If dj.Fields("m8ss4").Value > 0 Then cl = cl + dj.Fields("m8ss4").Value : bx = bx + dj.Fields("m8ss4").Value : br = br + dj.Fields("m8ss4").Value : by = by + dj.Fields("m8ss4").Value : ee = ee + dj.Fields("m8ss4").Value
                        dj.MoveNext()
                    End If
                End If
                If dw.EOF = False Then
                    If dw.Fields("pno1").Value = s Then
                        ' For replacement-in notes, quantity plus free quantity is inward stock,
                        ' and the stored amount is its value.
                        If dw.Fields("m22ss1").Value + dw.Fields("m22ss3").Value > 0 Then bn = bn + dw.Fields("m22ss1").Value + dw.Fields("m22ss3").Value : bp = bp + dw.Fields("m22ss1").Value + dw.Fields("m22ss3").Value
                        If dw.Fields("m22ss2").Value > 0 Then ef = ef + dw.Fields("m22ss2").Value : br = br + dw.Fields("m22ss2").Value : bx = bx + dw.Fields("m22ss2").Value : by = by + dw.Fields("m22ss2").Value : ee = ee + dw.Fields("m22ss2").Value
                        dw.MoveNext()
                    End If
                End If
                If dv.EOF = False Then
                    If dv.Fields("pno1").Value = s Then
                        ' Released quantity plus free quantity adds to inward stock, valued at
                        ' quantity times rate.
                        If dv.Fields("m21ss1").Value + dv.Fields("m21ss2").Value > 0 Then bn = bn + dv.Fields("m21ss1").Value + dv.Fields("m21ss2").Value : bp = bp + dv.Fields("m21ss1").Value + dv.Fields("m21ss2").Value
                        If dv.Fields("m21ss3").Value > 0 Then bo = bo + dv.Fields("m21ss3").Value : br = br + dv.Fields("m21ss3").Value : bx = bx + dv.Fields("m21ss3").Value : by = by + dv.Fields("m21ss3").Value : ee = ee + dv.Fields("m21ss3").Value
                        dv.MoveNext()
                    End If
                End If
                If df.EOF = False Then
                    If df.Fields("pno1").Value = s Then
                        ' Credit-note quantities, free included, add to inward stock, and their
                        ' stored amount adds to the inward value.
                        If df.Fields("m4ss3").Value + df.Fields("m4ss1").Value > 0 Then bn = bn + df.Fields("m4ss3").Value + df.Fields("m4ss1").Value : bp = bp + df.Fields("m4ss3").Value + df.Fields("m4ss1").Value
                        If df.Fields("m4ss2").Value > 0 Then br = br + df.Fields("m4ss2").Value : cq = cq + df.Fields("m4ss2").Value : bx = bx + df.Fields("m4ss2").Value : by = by + df.Fields("m4ss2").Value : ee = ee + df.Fields("m4ss2").Value
                        df.MoveNext()
                    End If
                End If
                If dt.EOF = False Then
                    If dt.Fields("pno1").Value = s Then
                        ' Sales returns in the period add back to stock and to the inward value.
                        If dt.Fields("m19ss1").Value + dt.Fields("m19ss3").Value > 0 Then bn = bn + dt.Fields("m19ss1").Value + dt.Fields("m19ss3").Value : bp = bp + dt.Fields("m19ss1").Value + dt.Fields("m19ss3").Value
                        If dt.Fields("m19ss2").Value > 0 Then br = br + dt.Fields("m19ss2").Value : bs = bs + dt.Fields("m19ss2").Value : bx = bx + dt.Fields("m19ss2").Value : by = by + dt.Fields("m19ss2").Value : ee = ee + dt.Fields("m19ss2").Value
                        dt.MoveNext()
                    End If
                End If
                If du.EOF = False Then
                    If du.Fields("pno1").Value = s Then
                        ' Returns of transferred-out stock add back to stock and to the inward
                        ' value in the same way.
                        If du.Fields("m20ss1").Value + du.Fields("m20ss3").Value > 0 Then bn = bn + du.Fields("m20ss1").Value + du.Fields("m20ss3").Value : bp = bp + du.Fields("m20ss1").Value + du.Fields("m20ss3").Value
                        If du.Fields("m20ss2").Value > 0 Then br = br + du.Fields("m20ss2").Value : bv = bv + du.Fields("m20ss2").Value : bx = bx + du.Fields("m20ss2").Value : by = by + du.Fields("m20ss2").Value : ee = ee + du.Fields("m20ss2").Value
                        du.MoveNext()
                    End If
                End If
                If dk.EOF = False Then
                    If dk.Fields("pno1").Value = s Then
                        ' Here quantity and free quantity are tested separately rather than as a
                        ' sum: a surplus of 4 with free quantity -1 passes and adds 3.
                        If dk.Fields("m9ss1").Value > 0 Or dk.Fields("m9ss2").Value > 0 Then bn = bn + dk.Fields("m9ss1").Value + dk.Fields("m9ss2").Value : bp = bp + dk.Fields("m9ss1").Value + dk.Fields("m9ss2").Value
                        If dk.Fields("m9ss3").Value > 0 Then cr = cr + dk.Fields("m9ss3").Value : br = br + dk.Fields("m9ss3").Value : bx = bx + dk.Fields("m9ss3").Value : by = by + dk.Fields("m9ss3").Value : ee = ee + dk.Fields("m9ss3").Value
                        dk.MoveNext()
                    End If
                End If
                ' Column 5 can be written before the outward blocks because bp changes only in the
                ' inward blocks above.
                If Int(bp) <> bp Then
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 5, Format(bp, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 5, bp)
                End If
                ' Column 6 shows this product's inward amount, always with two decimals.
                myform.MSHFlexGrid1.set_TextMatrix(eb, 6, Format(br, "########0.00"))
                ' Outward movements follow. A positive quantity is taken from bn and added to bq,
                ' and a positive amount adds to cv and the grand outward total ci. With opening
                ' 10, purchases of 20 and sales of 15, this gives bp 20, bq 15 and bn 15.
                If dx.EOF = False Then
                    If dx.Fields("pno1").Value = s Then
                        If dx.Fields("m23ss1").Value + dx.Fields("m23ss2").Value + dx.Fields("m23ss3").Value > 0 Then bn = bn - (dx.Fields("m23ss1").Value + dx.Fields("m23ss2").Value + dx.Fields("m23ss3").Value) : bq = bq + dx.Fields("m23ss1").Value + dx.Fields("m23ss2").Value + dx.Fields("m23ss3").Value
                        If dx.Fields("m23ss4").Value > 0 Then cf = cf + dx.Fields("m23ss4").Value : ci = ci + dx.Fields("m23ss4").Value : cv = cv + dx.Fields("m23ss4").Value : ee = ee - dx.Fields("m23ss4").Value
                        dx.MoveNext()
                    End If
                End If
                If dl.EOF = False Then
                    If dl.Fields("pno1").Value = s Then
                        ' Sales quantities, free and replacement included, leave stock, and their
                        ' value adds to the outward amount.
                        If dl.Fields("m10ss3").Value + dl.Fields("m10ss1").Value + dl.Fields("m10ss2").Value > 0 Then bn = bn - (dl.Fields("m10ss3").Value + dl.Fields("m10ss1").Value + dl.Fields("m10ss2").Value) : bq = bq + dl.Fields("m10ss3").Value + dl.Fields("m10ss1").Value + dl.Fields("m10ss2").Value
                        If dl.Fields("m10ss4").Value > 0 Then ck = ck + dl.Fields("m10ss4").Value : ci = ci + dl.Fields("m10ss4").Value : cv = cv + dl.Fields("m10ss4").Value : ee = ee - dl.Fields("m10ss4").Value
                        dl.MoveNext()
                    End If
                End If
                If dz.EOF = False Then
                    If dz.Fields("pno1").Value = s Then
                        ' Transfers out of this godown reduce quantity only, with no amount.
                        If dz.Fields("mm1").Value > 0 Then bn = bn - (dz.Fields("mm1").Value) : bq = bq + (dz.Fields("mm1").Value)
                        dz.MoveNext()
                    End If
                End If
                If dm.EOF = False Then
                    If dm.Fields("pno1").Value = s Then
                        ' Transfer-out quantities, free and replacement included, leave stock with
                        ' their quantity-times-rate value.
                        If dm.Fields("m11ss3").Value + dm.Fields("m11ss2").Value + dm.Fields("m11ss1").Value > 0 Then bn = bn - (dm.Fields("m11ss3").Value + dm.Fields("m11ss2").Value + dm.Fields("m11ss1").Value) : bq = bq + dm.Fields("m11ss3").Value + dm.Fields("m11ss2").Value + dm.Fields("m11ss1").Value
                        If dm.Fields("m11ss4").Value > 0 Then cj = cj + dm.Fields("m11ss4").Value : ci = ci + dm.Fields("m11ss4").Value : cv = cv + dm.Fields("m11ss4").Value : ee = ee - dm.Fields("m11ss4").Value
                        dm.MoveNext()
                    End If
                End If
                If dy.EOF = False Then
                    If dy.Fields("pno1").Value = s Then
                        ' For replacement-out notes, quantity plus free quantity leaves stock.
                        If dy.Fields("m24ss1").Value + dy.Fields("m24ss2").Value > 0 Then bn = bn - (dy.Fields("m24ss1").Value + dy.Fields("m24ss2").Value) : bq = bq + dy.Fields("m24ss1").Value + dy.Fields("m24ss2").Value
                        If dy.Fields("m24ss4").Value > 0 Then ch = ch + dy.Fields("m24ss4").Value : cj = cj + dy.Fields("m24ss4").Value : ci = ci + dy.Fields("m24ss4").Value : cv = cv + dy.Fields("m24ss4").Value : ee = ee - dy.Fields("m24ss4").Value
                        dy.MoveNext()
                    End If
                End If
                If dn.EOF = False Then
                    If dn.Fields("pno1").Value = s Then
                        ' Sample quantities, free and replacement included, leave stock.
                        If dn.Fields("m12ss3").Value + dn.Fields("m12ss1").Value + dn.Fields("m12ss2").Value > 0 Then bn = bn - (dn.Fields("m12ss3").Value + dn.Fields("m12ss1").Value + dn.Fields("m12ss2").Value) : bq = bq + dn.Fields("m12ss3").Value + dn.Fields("m12ss1").Value + dn.Fields("m12ss2").Value
                        If dn.Fields("m12ss4").Value > 0 Then cs = cs + dn.Fields("m12ss4").Value : ci = ci + dn.Fields("m12ss4").Value : cv = cv + dn.Fields("m12ss4").Value : ee = ee - dn.Fields("m12ss4").Value
                        dn.MoveNext()
                    End If
                End If
                If do1.EOF = False Then
                    If do1.Fields("pno1").Value = s Then
                        ' Debit-note quantities, free included, leave stock, and their stored
                        ' amount adds to the outward value.
                        If do1.Fields("m13ss3").Value + do1.Fields("m13ss1").Value > 0 Then bn = bn - (do1.Fields("m13ss3").Value + do1.Fields("m13ss1").Value) : bq = bq + do1.Fields("m13ss3").Value + do1.Fields("m13ss1").Value
                        If do1.Fields("m13ss2").Value > 0 Then co = co + do1.Fields("m13ss2").Value : ci = ci + do1.Fields("m13ss2").Value : cv = cv + do1.Fields("m13ss2").Value : ee = ee - do1.Fields("m13ss2").Value
                        do1.MoveNext()
                    End If
                End If
                If dp.EOF = False Then
                    If dp.Fields("pno1").Value = s Then
                        ' The shortage total already includes free quantity, so it is subtracted
                        ' as one figure.
                        If dp.Fields("m14ss1").Value > 0 Then bn = bn - (dp.Fields("m14ss1").Value) : bq = bq + (dp.Fields("m14ss1").Value)
                        If dp.Fields("m14ss3").Value > 0 Then cn = cn + dp.Fields("m14ss3").Value : ci = ci + dp.Fields("m14ss3").Value : cv = cv + dp.Fields("m14ss3").Value : ee = ee - dp.Fields("m14ss3").Value
                        dp.MoveNext()
                    End If
                End If
                If dq.EOF = False Then
                    If dq.Fields("pno1").Value = s Then
                        If dq.Fields("m15ss1").Value + dq.Fields("m15ss2").Value > 0 Then bn = bn - (dq.Fields("m15ss1").Value + dq.Fields("m15ss2").Value) : bq = bq + dq.Fields("m15ss1").Value + dq.Fields("m15ss2").Value 'breakage
                        If dq.Fields("m15ss3").Value > 0 Then cm = cm + dq.Fields("m15ss3").Value : ci = ci + dq.Fields("m15ss3").Value : cv = cv + dq.Fields("m15ss3").Value : ee = ee - dq.Fields("m15ss3").Value
                        dq.MoveNext()
                    End If
                End If
                If dr.EOF = False Then
                    If dr.Fields("pno1").Value = s Then
                        ' Held quantity plus free quantity leaves stock, and its value adds to the
                        ' outward amount.
                        If dr.Fields("m16ss1").Value + dr.Fields("m16ss2").Value > 0 Then bn = bn - (dr.Fields("m16ss1").Value + dr.Fields("m16ss2").Value) : bq = bq + dr.Fields("m16ss1").Value + dr.Fields("m16ss2").Value
                        If dr.Fields("m16ss3").Value > 0 Then cp = cp + dr.Fields("m16ss3").Value : ci = ci + dr.Fields("m16ss3").Value : cv = cv + dr.Fields("m16ss3").Value : ee = bn * IIf(Not IsDBNull(di1.Fields("purchaserate").Value), di1.Fields("purchaserate").Value, 0)
                        dr.MoveNext()
                    End If
                End If
                If Int(bq) <> bq Then
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 7, Format(bq, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 7, bq)
                End If
                ' Column 8 shows the outward amount. Column 9 shows bn, which goes negative when
                ' outward movement exceeds opening plus inward stock.
                myform.MSHFlexGrid1.set_TextMatrix(eb, 8, Format(cv, "########0.00"))
                If Int(bn) <> bn Then
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 9, Format(bn, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 9, bn)
                End If
                pp = 0
                ' Billed stock is asked for the day after cdt2, without a godown, giving billed
                ' stock at the close of the period. With opclamtwf True the smaller of that and bn
                ' is priced; otherwise bn is priced. For bn = 40, a helper result of 35 and a
                ' purchase rate of 2, the closing amount is 70.00; with opclamtwf False it is
                ' 80.00.
                pp = ReturnOpeningStockBilled(constring, di1.Fields("pno1").Value, cdt2.AddDays(1))
                If (opclamtwf = True) Then
                    If (bn < pp) Then pp = bn
                Else
                    pp = bn
                End If
                ' The closing rate uses the same flag order as the opening amount, and a Null rate
                ' gives 0.
                If (PRate = True) Then
                    cr1 = 0
                    If IsDBNull(db.Fields("purchaserate").Value) = False Then cr1 = db.Fields("purchaserate").Value Else cr1 = 0
                    ee = ee + (cr1 * pp)
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                    ' cd adds the formatted text, which converts back to a number. The grand
                    ' closing total is therefore the sum of values already rounded to two
                    ' decimals, as shown in column 10.
                    cd = cd + Format(pp * cr1, "########0.00")
                Else
                    If (SRate = True) Then
                        cr1 = 0
                        If IsDBNull(db.Fields("salerate").Value) = False Then cr1 = db.Fields("salerate").Value Else cr1 = 0
                        ee = ee + (cr1 * pp)
                        myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                        cd = cd + Format(pp * cr1, "########0.00")
                    Else
                        If (TRate = True) Then
                            cr1 = 0
                            If IsDBNull(db.Fields("traderate").Value) = False Then cr1 = db.Fields("traderate").Value Else cr1 = 0
                            ee = ee + (cr1 * pp)
                            myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                            cd = cd + Format(pp * cr1, "########0.00")
                        Else
                            If (IRate = True) Then
                                cr1 = 0
                                If IsDBNull(db.Fields("instrate").Value) = False Then cr1 = db.Fields("instrate").Value Else cr1 = 0
                                ee = ee + (cr1 * pp)
                                myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                                cd = cd + Format(pp * cr1, "########0.00")
                            Else
                                If (NRate = True) Then
                                    cr1 = 0
                                    If IsDBNull(db.Fields("netrate").Value) = False Then cr1 = db.Fields("netrate").Value Else cr1 = 0
                                    ee = ee + (cr1 * pp)
                                    myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                                    cd = cd + Format(pp * cr1, "########0.00")
                                Else
                                    If (MRPRate = True) Then
                                        cr1 = 0
                                        If IsDBNull(db.Fields("mrp").Value) = False Then cr1 = db.Fields("mrp").Value Else cr1 = 0
                                        ee = ee + (cr1 * pp)
                                        myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                                        cd = cd + Format(pp * cr1, "########0.00")
                                    Else
                                        cr1 = 0
                                        If IsDBNull(db.Fields("purchaserate").Value) = False Then cr1 = db.Fields("purchaserate").Value Else cr1 = 0
                                        ee = ee + (cr1 * pp)
                                        myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(pp * cr1, "########0.00"))
                                        cd = cd + Format(pp * cr1, "########0.00")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                eg = 0
                ' The boxes column divides the closing quantity by noofcase. Fix gives the whole
                ' cases and Mod the units left over, shown as cases-units. A closing quantity of
                ' 25 with noofcase 12 shows 2-1, and -25 shows (-2)-(-1). A Null or zero noofcase
                ' shows 0.
                If Not IsDBNull(di1.Fields("noofcase").Value) Then eg = di1.Fields("noofcase").Value
                If eg > 0 Then
                    Dim cc1 As Double = 0
                    Dim cc2 As Double = 0
                    cc1 = bn Mod eg
                    cc2 = Fix(bn / eg)
                    If cc2 >= 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(eb, 11, cc2 & "-" & cc1)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(eb, 11, "(" & cc2 & ")-(" & cc1 & ")")
                    End If
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 11, "0")
                End If
                ' MRP, sale rate and purchase rate come from the highest-pno2 stock row. The two
                ' rates pass through DecimalUpto24Num22 for display, and a product with no stock
                ' row shows 0.00 in all three columns.
                If db.RecordCount > 0 Then
                    db.MoveLast()
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 12, Format(db.Fields("mrp").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 13, DecimalUpto24Num22(constring, db.Fields("salerate").Value))
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 14, DecimalUpto24Num22(constring, db.Fields("purchaserate").Value))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 12, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 13, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(eb, 14, "0.00")
                End If
                ' eb and Rows advance together only when a row was written, so skipped products
                ' leave no gaps in the grid.
                eb = eb + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            di1.MoveNext()
        Loop
        ' After the loop, each movement recordset is closed if its State is 1 (open) and then
        ' released.
        If Not IsNothing(dc) Then
            If dc.State = 1 Then dc.Close()
            dc = Nothing
        End If
        If Not IsNothing(dd) Then
            If dd.State = 1 Then dd.Close()
            dd = Nothing
        End If
        If Not IsNothing(de) Then
            If de.State = 1 Then de.Close()
            de = Nothing
        End If
        If Not IsNothing(df) Then
            If df.State = 1 Then df.Close()
            df = Nothing
        End If
        If Not IsNothing(dg) Then
            If dg.State = 1 Then dg.Close()
            dg = Nothing
        End If
        If Not IsNothing(dh) Then
            If dh.State = 1 Then dh.Close()
            dh = Nothing
        End If
        If Not IsNothing(di) Then
            If di.State = 1 Then di.Close()
            di = Nothing
        End If
        If Not IsNothing(dj) Then
            If dj.State = 1 Then dj.Close()
            dj = Nothing
        End If
        If Not IsNothing(dk) Then
            If dk.State = 1 Then dk.Close()
            dk = Nothing
        End If
        If Not IsNothing(dl) Then
            If dl.State = 1 Then dl.Close()
            dl = Nothing
        End If
        If Not IsNothing(dm) Then
            If dm.State = 1 Then dm.Close()
            dm = Nothing
        End If
        If Not IsNothing(dn) Then
            If dn.State = 1 Then dn.Close()
            dn = Nothing
        End If
        If Not IsNothing(do1) Then
            If do1.State = 1 Then do1.Close()
            do1 = Nothing
        End If
        If Not IsNothing(dp) Then
            If dp.State = 1 Then dp.Close()
            dp = Nothing
        End If
        If Not IsNothing(dq) Then
            If dq.State = 1 Then dq.Close()
            dq = Nothing
        End If
        If Not IsNothing(dr) Then
            If dr.State = 1 Then dr.Close()
            dr = Nothing
        End If
        If Not IsNothing(ds) Then
            If ds.State = 1 Then ds.Close()
            ds = Nothing
        End If
        If Not IsNothing(dt) Then
            If dt.State = 1 Then dt.Close()
            dt = Nothing
        End If
        If Not IsNothing(du) Then
            If du.State = 1 Then du.Close()
            du = Nothing
        End If
        If Not IsNothing(dv) Then
            If dv.State = 1 Then dv.Close()
            dv = Nothing
        End If
        If Not IsNothing(dw) Then
            If dw.State = 1 Then dw.Close()
            dw = Nothing
        End If
        If Not IsNothing(dx) Then
            If dx.State = 1 Then dx.Close()
            dx = Nothing
        End If
        If Not IsNothing(dy) Then
            If dy.State = 1 Then dy.Close()
            dy = Nothing
        End If
        If Not IsNothing(dz) Then
            If dz.State = 1 Then dz.Close()
            dz = Nothing
        End If
        If Not IsNothing(ea) Then
            If ea.State = 1 Then ea.Close()
            ea = Nothing
        End If
        ' The product recordset is closed last, once the loop over it has finished.
        If Not IsNothing(di1) Then
            If di1.State = 1 Then di1.Close()
            di1 = Nothing
        End If

        ' One row is left blank after the last product before the totals. With 2 products, eb is 3
        ' after the loop and becomes 4, so the label shows 4 - 2 = 2; because eb started at 1, the
        ' label always equals the number of products written. Rows grows from 3 to 5 for the
        ' products and to 6 here, so row 4 exists.
        eb = eb + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = eb
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The loop runs ec through 4, 6, 8 and 10, colouring the four amount cells of the totals
        ' row to match the label cell.
        For ec = 4 To 10 Step 2
            myform.MSHFlexGrid1.Row = eb
            myform.MSHFlexGrid1.Col = ec
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        Next
        myform.MSHFlexGrid1.set_TextMatrix(eb, 1, "TOTAL : " & LTrim(RTrim(Str(eb - 2))))
        ' Only amount columns are totalled: opening from cu, inward from by, outward from ci and
        ' closing from cd. Quantity columns get no total.
        myform.MSHFlexGrid1.set_TextMatrix(eb, 4, Format(cu, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(eb, 6, Format(by, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(eb, 8, Format(ci, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(eb, 10, Format(cd, "########0.00"))

        ' Records the form title and at most the first 200 characters of the caption for the
        ' operator. This step runs only when the report was not cancelled.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ' Closes the progress window opened for the first product.
        pmsCloseProcess(eu)

        ' Closing the connection ends the use of every recordset opened on it, and the references
        ' are then dropped.
        cn11.Close() : db = Nothing : dc = Nothing : dd = Nothing : de = Nothing : df = Nothing : dg = Nothing : dh = Nothing : di = Nothing : dj = Nothing : dk = Nothing : dl = Nothing : dm = Nothing
        dn = Nothing : do1 = Nothing : dp = Nothing : dq = Nothing : dr = Nothing : ds = Nothing : dt = Nothing : du = Nothing : dv = Nothing : dw = Nothing : dx = Nothing : dy = Nothing : dz = Nothing
        ea = Nothing
        ' Forces a garbage collection after all recordset and connection references have been
        ' released.
        GC.Collect()
    End Sub

End Class
