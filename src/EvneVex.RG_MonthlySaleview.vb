' Fills the caller's form grid with a per-product stock and sales summary for a period, followed
' by a highlighted totals row. Each row holds the product code, name, last purchase and sale
' rates, closing balance, its value at the purchase rate, sales within the period and sales up to
' the period end. The product set comes from a comma list of codes placed in an IN clause, and
' shwall chooses between listing every such product or only products sold in the period. Each
' product row costs one ReturnOpeningStock call and one or two more sale queries on the same
' connection. A progress window opened on the first record lets the user cancel, and a finished
' run ends by writing the form title and heading to the user log.
#Region "IMPORTS"
Imports ADODB
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Math
#End Region

Partial Public Class EvneVex
#Region "RG_MonthlySaleview"
    ''' <summary>
    ''' p_Dt1 and p_Dt2 go straight into #...# date literals, so they must read as dates to the
    ''' database; cdt1 and cdt2 only feed the heading and the balance date. pno1 must be a non-empty
    ''' comma list, since it sits unquoted inside IN (...).
    ''' </summary>
    Public Sub RG_MonthlySaleview(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pno1 As Object, ByVal shwall As Integer, ByVal LoginOperator As String)
        ' With errors resumed, a failed main query leaves rst closed, so the loop condition on
        ' rst.State skips all product rows and only the totals row is written.
        On Error Resume Next
        Dim colno As Object
        Dim k As New clsPmsErrorLog
        '_______________________________________________STL12/0989IC2003-04-2009
        Dim cn As New Connection : cn.Open(constring)
        Dim s As String
        Dim x As Integer
        '_______________________________________________PROCESSING MESSAGE
        Dim CURREC As Long
        Dim MSG1 As String
        Dim MSG2 As String
        Dim rd As Integer
        Dim VBOX As Integer
        Dim sno As Integer
        '_______________________________________________
        Dim totval As Double
        Dim cnt As Double
        Dim tempopenval As Double
        Dim tempopend As Double
        Dim cn1 As Double
        Dim rst As New ADODB.Recordset
        Dim rsds As New ADODB.Recordset
        Dim colhead(20) As String
        ' x ends at 9, which is the column count set on the grid below.
        x = 0
        colhead(x) = "SNO" : x = x + 1
        colhead(x) = "CODE" : x = x + 1
        colhead(x) = "NAME" : x = x + 1
        colhead(x) = "P PRICE" : x = x + 1
        colhead(x) = "S PRICE" : x = x + 1
        colhead(x) = "BAL QTY" : x = x + 1
        colhead(x) = "VALUE" : x = x + 1
        colhead(x) = "DL SALE" : x = x + 1
        colhead(x) = "CU SALE" : x = x + 1
        '_______________________________________________STL12/0989IC2003-04-2009 (PMSSMP2002)
        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.set_Cols(x)
        Form11.MSHFlexGrid1.FixedRows = 1
        For colno = 0 To x - 1
            Form11.MSHFlexGrid1.set_TextMatrix(0, colno, colhead(colno))
        Next
        ' Alignment 1 goes to the three text columns and 7 to the six numeric ones; the Fixed
        ' calls give the heading row the same alignment.
        Form11.MSHFlexGrid1.set_ColWidth(0, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        Form11.MSHFlexGrid1.set_ColWidth(1, 1000)
        Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        Form11.MSHFlexGrid1.set_ColWidth(2, 3000)
        Form11.MSHFlexGrid1.set_ColAlignment(2, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        Form11.MSHFlexGrid1.set_ColWidth(3, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(3, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        Form11.MSHFlexGrid1.set_ColWidth(4, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(4, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        Form11.MSHFlexGrid1.set_ColWidth(5, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(5, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        Form11.MSHFlexGrid1.set_ColWidth(6, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(6, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        Form11.MSHFlexGrid1.set_ColWidth(7, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(7, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        Form11.MSHFlexGrid1.set_ColWidth(8, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(8, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        Form11.Label3.Font = New Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)
        Form11.text = "|| Monthy Summary Accounts Register ||"
        Form11.Label3.text = "STOCK BAL REPORT(Z) FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Shown before the loop, so the form is on screen while rows are added.
        Form11.Show

        '_______________________________________________________________

        If shwall = 1 Then
            ' With shwall 1 every listed code appears, even without sales, with the last purchase
            ' and sale rate taken from Stock grouped per product; no quantity comes from here, so
            ' period sales are queried per row.
            s = "SELECT product.pno1, product.pname,  purrate,  rate1 FROM product LEFT JOIN (select pno1, last(stock.purchaserate) as purrate, last(STOCK.salerate) as rate1  FROM   Stock group by pno1 order by pno1) as pp on product.pno1=pp.pno1 WHERE product.pno1 in (" & pno1 & ")  order by product.pname"
        Else
            'STL11/0232 IC02129 ON 4TH FEB 2008
            s = "SELECT pno1, pname, SUM(Qty1) as Qty,SUM(Free1) as Free,last(purrate2) as purrate, last(rate11) as rate1 from(SELECT product.pno1, product.pname,sale.csno, SUM(saledetail.quantity) AS Qty1,SUM(saledetail.freequantity) AS Free1, last(purrate1) as purrate2, last(saledetail.rate) as rate11  from  (((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  left join (select pno1,batchno, last(stock.purchaserate) as purrate1 FROM   Stock group by pno1,batchno) as pp  on (saledetail.batchno = pp.batchno) AND (saledetail.pno1 = pp.pno1)) where  product.pno1 in (" & pno1 & ")  " & " and  sale.invdate BETWEEN #" & p_Dt1 & "# AND #" & p_Dt2 & "# group by product.pno1, product.pname,sale.csno ORDER BY  product.pname) group by pno1, pname ORDER BY pname "
        End If

        ' Otherwise only products sold in the period appear: the inner query sums quantity and
        ' free quantity per product and csno, the outer adds them per product, and the purchase
        ' rate comes from the Stock row matching the sold batch.
        rst = Nothing : rst = New ADODB.Recordset : rst.Open(s, cn, CursorTypeEnum.adOpenStatic)
        ' rd is the displayed serial and x the grid row; both start at 1 because row 0 holds the
        ' headings.
        rd = 1 : x = 1
        While rst.State = 1 AndAlso rst.EOF = False
            ' Position 1 opens the progress window; on any later record a true pmsProcessStatus
            ' closes the recordsets and connection and leaves with no totals row or log entry.
            sno = rst.AbsolutePosition
            CURREC = sno
            MSG1 = "Monthly Sale Summary Report [DAILY-Z] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(CURREC) = 1 Then
                VBOX = pmsSetProcess("Please Wait !!! Preparing Report.....", MSG1)
            Else
                If pmsProcessStatus(VBOX, "") Then
                    If rsds.State = 1 Then rsds.Close()
                    rst.Close() : cn.Close()
                    Exit Sub
                End If
            End If
            MSG2 = "Gathering Information....."

            ' Zero-padded to four digits, so serial 7 shows as 0007.
            Form11.MSHFlexGrid1.set_TextMatrix(x, 0, Format(rd, "0000")) : rd = rd + 1
            Form11.MSHFlexGrid1.set_TextMatrix(x, 1, rst.Fields("pno1").Value)
            Form11.MSHFlexGrid1.set_TextMatrix(x, 2, rst.Fields("pname").Value)

            Form11.MSHFlexGrid1.set_TextMatrix(x, 3, Format(rst.Fields("purrate").Value, "######0.00"))
            Form11.MSHFlexGrid1.set_TextMatrix(x, 4, Format(rst.Fields("rate1").Value, "######0.00"))
            ' Opening stock on the day after the period end is the balance at its close; cdt2 of
            ' 31 March asks for 1 April.
            tempopenval = 0 : tempopenval = ReturnOpeningStock(rst.Fields("pno1").Value, cdt2.AddDays(1), constring, "", "")
            Form11.MSHFlexGrid1.set_TextMatrix(x, 5, Format(tempopenval, "######0.00"))

            ' Totals are summed back from the grid text, so they add the two-decimal figures as
            ' displayed.
            tempopend = tempopend + Val(Form11.MSHFlexGrid1.get_TextMatrix(x, 5))
            ' Value is last purchase rate times balance, e.g. 12.50 × 40 gives 500.00.
            Form11.MSHFlexGrid1.set_TextMatrix(x, 6, Format(Val(rst.Fields("purrate").Value) * tempopenval, "######0.00"))
            totval = totval + Val(Form11.MSHFlexGrid1.get_TextMatrix(x, 6))
            If shwall = 1 Then
                s = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & rst.Fields("pno1").Value & " and invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#"
                rsds = Nothing : rsds = New ADODB.Recordset : rsds.Open(s, cn, CursorTypeEnum.adOpenStatic)
                ' A product with no sales in the period gives a null sum, shown as 0.00.
                Form11.MSHFlexGrid1.set_TextMatrix(x, 7, IIf(IsDBNull(rsds.Fields("qtysale").Value), "0.00", Format(Val(rsds.Fields("qtysale").Value), "######0.00")))
            Else
                ' Only the summed sold quantity is shown; the Free sum from the query goes unused.
                Form11.MSHFlexGrid1.set_TextMatrix(x, 7, Format(Val(rst.Fields("Qty").Value), "######0.00"))
            End If
            cnt = cnt + Val(Form11.MSHFlexGrid1.get_TextMatrix(x, 7))

            ' CU SALE counts every sale up to the period end with no lower date bound.
            s = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & rst.Fields("pno1").Value & " and invdate <= #" & p_Dt2 & "#"
            rsds = Nothing : rsds = New ADODB.Recordset : rsds.Open(s, cn, CursorTypeEnum.adOpenStatic)
            Form11.MSHFlexGrid1.set_TextMatrix(x, 8, IIf(IsDBNull(rsds.Fields("qtysale").Value), "0.00", Format(Val(rsds.Fields("qtysale").Value), "######0.00")))
            cn1 = cn1 + Val(Form11.MSHFlexGrid1.get_TextMatrix(x, 8))
            ' Row index and grid size advance together, keeping the spare row ahead.
            x = x + 1
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

            rst.MoveNext()
        End While
        ' This extra step skips the spare row, leaving a blank row before the totals; three
        ' products fill rows 1 to 3 and the totals land on row 5.
        x = x + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' Each cell is selected through row and col before cellbackcolor, since the colour applies
        ' to the current cell; column 2 shows the product count.
        Form11.MSHFlexGrid1.row = x : Form11.MSHFlexGrid1.col = 2 : Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow : Form11.MSHFlexGrid1.set_TextMatrix(x, 2, "TOTAL : " & rst.RecordCount)
        Form11.MSHFlexGrid1.row = x : Form11.MSHFlexGrid1.col = 5 : Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow : Form11.MSHFlexGrid1.set_TextMatrix(x, 5, Format(tempopend, "########0.00"))
        Form11.MSHFlexGrid1.row = x : Form11.MSHFlexGrid1.col = 6 : Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow : Form11.MSHFlexGrid1.set_TextMatrix(x, 6, Format(totval, "########0.00"))
        Form11.MSHFlexGrid1.row = x : Form11.MSHFlexGrid1.col = 7 : Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow : Form11.MSHFlexGrid1.set_TextMatrix(x, 7, Format(cnt, "########0.00"))
        Form11.MSHFlexGrid1.row = x : Form11.MSHFlexGrid1.col = 8 : Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow : Form11.MSHFlexGrid1.set_TextMatrix(x, 8, Format(cn1, "########0.00"))
        x = x + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

        If Not IsNothing(rst) Then
            If rst.State = 1 Then rst.Close()
            rst = Nothing
        End If
        If Not IsNothing(rsds) Then
            If rsds.State = 1 Then rsds.Close()
            rsds = Nothing
        End If
        '_________________________________________________PROGRESSBAR CLOSE
        pmsCloseProcess(VBOX)


        ' The log keeps the form title and at most the first 200 characters of the heading.
        WriteUserlog(Form11.Text, Mid$(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close() : rsds = Nothing : rst = Nothing
        GC.Collect()
    End Sub
#End Region
End Class
