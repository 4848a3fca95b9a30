' Pivots daily stock movements per product into one column per chosen source, plus a NET column.
' Each source query tags its rows with an index k, and the sources are joined into one union. The
' outer query then sums q per source and per date and product. The six rows of src, the use flags
' and the running column index n must stay aligned. This is because headings, widths, alignments
' and the total columns are all built in the same loop.
Partial Public Class EvneVex

    ' Stock Report Product Wise Date Wise: for each day from headername to fstr (MM/dd/yyyy) and
    ' each product moved that day, the quantity purchased and sold, plus transfers out/in,
    ' credit and debit notes where the flags transout, transin, credit, debit are 1, and the
    ' net (receipts less issues). includefree 1 counts free quantity too. Totals in bold.
    Public Sub RG_StockDetailProductDateWise(ByVal myform As Object, ByVal constring As String, ByVal headername As String, ByVal fstr As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal transout As Integer, ByVal transin As Integer, ByVal credit As Integer, ByVal debit As Integer, ByVal includefree As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' When includefree is 1, free quantity is added to each source's q.
        Dim f As Boolean = (includefree = 1)
        Dim w As String = " between ? and ?"
        Dim vals As New List(Of Object)
        ' name, sign (1 receipt, -1 issue), select of (k, dt, pno1, q)
        Dim src(,) As String = {
            {"PURCHASE", "1", "select {0} as k, purchase.sdate as dt, purchasedetail.pno1 as pno1, qtybilled" & IIf(f, "+qtyfree", "") & " as q from purchasedetail inner join purchase on purchasedetail.sno=purchase.sno where purchase.sdate" & w},
            {"SALE", "-1", "select {0}, sale.invdate, saledetail.pno1, quantity" & IIf(f, "+freequantity", "") & " from saledetail inner join sale on saledetail.invno=sale.invno where sale.invdate" & w},
            {"TRANSFER OUT", "-1", "select {0}, transferout.invdate, transferoutdetail.pno1, quantity" & IIf(f, "+freequantity", "") & " from transferoutdetail inner join transferout on transferoutdetail.invno=transferout.invno where transferout.invdate" & w},
            {"TRANSFER IN", "1", "select {0}, transferin.sdate, transferindetail.pno1, qtybilled" & IIf(f, "+qtyfree", "") & " from transferindetail inner join transferin on transferindetail.sno=transferin.sno where transferin.sdate" & w},
            {"CREDIT", "1", "select {0}, credit.creditdate, creditdetail.pno1, quantity" & IIf(f, "+quantityfree", "") & " from creditdetail inner join credit on creditdetail.creditno=credit.creditno where creditdetail.status='F' and credit.creditdate" & w},
            {"DEBIT", "-1", "select {0}, debit.creditdate, debitdetail.pno1, quantity" & IIf(f, "+quantityfree", "") & " from debitdetail inner join debit on debitdetail.creditno=debit.creditno where debitdetail.status='F' and debit.creditdate" & w}}
        ' Purchase and sale are always included; the other four follow their flags, and only a
        ' value of exactly 1 includes a source.
        Dim use() As Integer = {1, 1, transout, transin, credit, debit}
        Dim u As String = ""
        Dim cols As String = ""
        Dim net As String = ""
        Dim heads As String = "DATE,PRODUCT NAME"
        Dim i, n As Integer
        Dim sums As String = ","
        n = 2
        For i = 0 To 5
            If use(i) = 1 Then
                If u <> "" Then u = u & " union all "
                ' {0} receives the source's index i, which tags its rows as k, so the outer sums
                ' can tell the sources apart.
                u = u & String.Format(src(i, 2), i)
                ' Every included source adds its own pair of dates, keeping vals in step with the
                ' ? marks.
                vals.Add(Rpt_MDY(headername)) : vals.Add(Rpt_MDY(fstr))
                cols = cols & ", sum(iif(t.k=" & i & ", t.q, 0))"
                ' A receipt adds and an issue subtracts; for example, purchase 10 and sale 4 give
                ' net 0 + 10 - 4 = 6.
                net = net & IIf(src(i, 1) = "1", " + ", " - ") & "sum(iif(t.k=" & i & ", t.q, 0))"
                heads = heads & "," & src(i, 0)
                ' n is the grid column of this source's sum, starting at 2 after DATE and PRODUCT
                ' NAME.
                sums = sums & n & ","
                n = n + 1
            End If
        Next
        ' The leading 0 gives the net expression a first operand, because every term begins with "
        ' + " or " - ".
        Dim sql As String = "select t.dt, product.pname" & cols & ", 0" & net & " from (select k, dt, pno1, q from (" & u & ") as x) as t left join product on t.pno1=product.pno1 group by t.dt, product.pname order by t.dt, product.pname"
        heads = heads & ",NET"
        ' After the loop, n is the index of the NET column, which is also totalled.
        sums = sums & n & ","
        myform.Text = "Stock Report Product Wise Date Wise"
        myform.Label3.Text = "Stock Report Product Wise Date Wise From: " & Format(cdt1, "dd/MM/yyyy") & " To: " & Format(cdt2, "dd/MM/yyyy")
        ' Space(n - 1) turned into n - 1 entries gives one width and one alignment per numeric
        ' column; with all six sources, n is 8 and nine columns result.
        Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, sql, vals.ToArray()), heads, "1200,3500" & Replace(Space(n - 1), " ", ",1300"), "1,1" & Replace(Space(n - 1), " ", ",7"), sums)
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
