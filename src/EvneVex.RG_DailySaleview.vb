' Fills Form11's 11-column grid with one row per product sold between p_Dt1 and p_Dt2, limited to
' the product codes in pno1, then adds a yellow totals row and records the run with WriteUserlog.
' A grouped query gives each product's summed sale and free quantity, plus one purchase rate and
' one sale rate. For each row, ReturnOpeningStock supplies the balance column and a second query
' on the same connection supplies the quantity sold from the first day of cdt1's month to p_Dt2.
' Running totals are summed from the cell text after formatting, so they add the figures as shown.
' A progress display opens on the first record and is polled on each later one, so the user can
' stop the report partway through.
Imports ADODB
Partial Public Class EvneVex
    Public Sub RG_DailySaleview(ByVal Form11 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, _
                      ByVal cdt2 As Date, ByVal pno1 As Object, ByVal frqty As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on, any failing statement is skipped and the next one runs, so a Null field or
        ' a failed query leaves its cell unchanged instead of ending the report.
        On Error Resume Next
        Dim prodt As Object
        Dim pmserrorlog As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        Dim s As Double, gtsno As Double, tqty As Double, tprofit1 As Double
        Dim j As Integer, ss As Integer, sql As String, sql1 As String
        Dim Lngrec As Long, str5 As Double, pmsProcess As String
        Dim pmsMsg As String, pmsProcessCt As Integer, cs As Integer
        Dim tipt As Double
        Dim myrs As New ADODB.Recordset, myrs1 As New ADODB.Recordset
        Dim tdss As Double, tops As Double
        Dim hdate As String
        ' aa(20) has 21 slots. ss counts the headers and ends at 11, which becomes the column
        ' count.
        Dim aa(20) As String
        ss = 0
        aa(ss) = "SNO" : ss = ss + 1
        aa(ss) = "CODE" : ss = ss + 1
        aa(ss) = "NAME" : ss = ss + 1
        aa(ss) = "DL SALE" : ss = ss + 1
        aa(ss) = "P PRICE" : ss = ss + 1
        aa(ss) = "P VALUE" : ss = ss + 1
        aa(ss) = "SL PRICE" : ss = ss + 1
        aa(ss) = "SL VALUE" : ss = ss + 1
        aa(ss) = "MARGIN" : ss = ss + 1
        aa(ss) = "BAL QTY" : ss = ss + 1
        aa(ss) = "CU SALE" : ss = ss + 1

        ' This is the header row plus one empty data row. The loop writes row j and then adds a
        ' row, so there is always a spare row for the next product.
        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.Cols = ss
        Form11.MSHFlexGrid1.fixedRows = 1
        For prodt = 0 To ss - 1
            Form11.MSHFlexGrid1.TextMatrix(0, prodt) = aa(prodt)
        Next
        Form11.MSHFlexGrid1.ColWidth(0) = 1000 : Form11.MSHFlexGrid1.ColAlignment(0) = 1 : Form11.MSHFlexGrid1.ColAlignmentfixed(0) = 1
        Form11.MSHFlexGrid1.ColWidth(1) = 1000 : Form11.MSHFlexGrid1.ColAlignment(1) = 1 : Form11.MSHFlexGrid1.ColAlignmentfixed(1) = 1
        Form11.MSHFlexGrid1.ColWidth(2) = 3000 : Form11.MSHFlexGrid1.ColAlignment(2) = 1 : Form11.MSHFlexGrid1.ColAlignmentFixed(2) = 1
        Form11.MSHFlexGrid1.ColWidth(3) = 1500 : Form11.MSHFlexGrid1.ColAlignment(3) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(3) = 7
        Form11.MSHFlexGrid1.ColWidth(4) = 1500 : Form11.MSHFlexGrid1.ColAlignment(4) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(4) = 7
        Form11.MSHFlexGrid1.ColWidth(5) = 1500 : Form11.MSHFlexGrid1.ColAlignment(5) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(5) = 7
        Form11.MSHFlexGrid1.ColWidth(6) = 1500 : Form11.MSHFlexGrid1.ColAlignment(6) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(6) = 7
        Form11.MSHFlexGrid1.ColWidth(7) = 1500 : Form11.MSHFlexGrid1.ColAlignment(7) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(7) = 7
        Form11.MSHFlexGrid1.ColWidth(8) = 1500 : Form11.MSHFlexGrid1.ColAlignment(8) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(8) = 7
        Form11.MSHFlexGrid1.ColWidth(9) = 1500 : Form11.MSHFlexGrid1.ColAlignment(9) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(9) = 7
        Form11.MSHFlexGrid1.ColWidth(10) = 1500 : Form11.MSHFlexGrid1.ColAlignment(10) = 7 : Form11.MSHFlexGrid1.ColAlignmentfixed(10) = 7


        Form11.Label3.Font = New Font(Form11.Label3.Font.name.ToString, Form11.Label3.Font.size, FontStyle.Bold)
        Form11.Text = "|| Daily Sale Summary Accounts Register ||"
        Form11.Label3.Text = "Daily Sale Summary (DAILY - Z) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Form11.Show()
        ' p_Dt1 and p_Dt2 go straight into Jet # literals, which Jet reads month first. pno1 must
        ' be a comma-separated list of numeric codes for the IN clause. Because rows are grouped
        ' per product, a product with no sale in the range gets no row.
        sql1 = "SELECT product.pno1, product.pname, SUM(saledetail.quantity) AS Qty,SUM(saledetail.freequantity) AS Free, last(stock.purchaserate) as purrate, last(saledetail.rate) as rate1 FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN stock ON (saledetail.batchno = stock.batchno) AND (saledetail.pno1 = stock.pno1)) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE sale.invdate BETWEEN #" & p_Dt1 & "# AND #" & p_Dt2 & "# and product.pno1 in (" & pno1 & ") group by product.pno1, product.pname ORDER BY  product.pname"
        myrs = Nothing
        myrs = New ADODB.Recordset
        myrs.Open(sql1, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        s = 1
        j = 1

        While (myrs.State = 1 AndAlso myrs.EOF = False)
            ' On a static cursor AbsolutePosition starts at 1, so the first record opens the
            ' progress display. On each later record, a True from pmsProcessStatus closes the
            ' recordsets and the connection, leaving the rows filled so far with no totals row.
            cs = myrs.AbsolutePosition
            Lngrec = cs
            pmsMsg = "Daily Sale Summary [DAILY-Z] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(Lngrec) = 1 Then
                pmsProcessCt = pmsSetProcess("Please Wait !!! Preparing Report.....", pmsMsg)
            Else
                If (pmsProcessStatus(pmsProcessCt, "")) Then
                    If (myrs1.State = 1) Then myrs1.Close()
                    myrs.Close()
                    cn1.Close()
                    Exit Sub
                End If
            End If
            pmsProcess = "Gathering Information....."
            Form11.MSHFlexGrid1.TextMatrix(j, 0) = Format(s, "0000")
            s = s + 1
            Form11.MSHFlexGrid1.TextMatrix(j, 1) = myrs.Fields("pno1").Value
            Form11.MSHFlexGrid1.TextMatrix(j, 2) = myrs.Fields("pname").Value
            ' When frqty is 1, the free quantity is added to column 3 and its total, with a Null
            ' free quantity counted as 0. The value columns still multiply by Qty only.
            If (frqty = 1) Then
                Dim FreeQty As Double = 0.0
                If Not IsDBNull(myrs.Fields("Free").Value) Then FreeQty = myrs.Fields("Free").Value
                Form11.MSHFlexGrid1.TextMatrix(j, 3) = Format(Val(myrs.Fields("Qty").Value + FreeQty), "######0.00")
                gtsno = gtsno + myrs.Fields("Qty").Value + FreeQty
            Else
                Form11.MSHFlexGrid1.TextMatrix(j, 3) = Format(myrs.Fields("Qty").Value, "######0.00")
                gtsno = gtsno + myrs.Fields("Qty").Value
            End If
            Form11.MSHFlexGrid1.TextMatrix(j, 4) = Format(myrs.Fields("purrate").Value, "######0.00")
            Form11.MSHFlexGrid1.TextMatrix(j, 5) = Format(myrs.Fields("purrate").Value * myrs.Fields("Qty").Value, "######0.00")
            tqty = tqty + Val(Form11.MSHFlexGrid1.TextMatrix(j, 5))
            Form11.MSHFlexGrid1.TextMatrix(j, 6) = Format(myrs.Fields("rate1").Value, "######0.00")
            Form11.MSHFlexGrid1.TextMatrix(j, 7) = Format(myrs.Fields("rate1").Value * myrs.Fields("Qty").Value, "######0.00")
            tipt = tipt + Val(Form11.MSHFlexGrid1.TextMatrix(j, 7))
            ' The margin comes from the already rounded text of columns 7 and 5. For example, rate
            ' 12.5 and Qty 4 give 50.00, purchase rate 9.875 gives 39.50, so the margin is 10.50.
            Form11.MSHFlexGrid1.TextMatrix(j, 8) = Val(Form11.MSHFlexGrid1.TextMatrix(j, 7)) - Val(Form11.MSHFlexGrid1.TextMatrix(j, 5))
            tprofit1 = tprofit1 + Val(Form11.MSHFlexGrid1.TextMatrix(j, 8))
            Form11.MSHFlexGrid1.TextMatrix(j, 8) = Format((Val(Form11.MSHFlexGrid1.TextMatrix(j, 8))), "########0.00")

            str5 = 0
            ' The balance column passes the day after cdt2, so the stock figure includes
            ' everything up to the end of the range.
            str5 = ReturnOpeningStock(CLng(myrs.Fields("pno1").Value), cdt2.AddDays(1), constring, "", "")
            Form11.MSHFlexGrid1.TextMatrix(j, 9) = Format(str5, "######0.00")
            tops = tops + Val(Form11.MSHFlexGrid1.TextMatrix(j, 9))

            ' This is the first day of cdt1's month, written month first to match the Jet literal.
            ' It is paired with p_Dt2 as the end date.
            hdate = Month(cdt1) & "/01/" & Year(cdt1)

            sql = "SELECT sum(saledetail.quantity) as qtysale FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno where pno1=" & myrs.Fields("pno1").Value & " and invdate between #" & hdate & "# and #" & p_Dt2 & "#"

            ' Each product's month-to-date query gets a fresh recordset object on the shared
            ' connection.
            myrs1 = Nothing
            myrs1 = New ADODB.Recordset
            myrs1.Open(sql, cn1, ADODB.CursorTypeEnum.adOpenStatic)

            Form11.MSHFlexGrid1.TextMatrix(j, 10) = Format(myrs1.Fields("qtysale").Value, "######0.00")
            tdss = tdss + Val(Form11.MSHFlexGrid1.TextMatrix(j, 10))

            j = j + 1
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1

            myrs.MoveNext()
        End While
        ' After the loop, j points at the spare empty row. For two products, rows grow 2 to 4 and
        ' j is 3, then this step makes 5 rows, so the totals land on row 4 and row 3 stays blank.
        j = j + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        ' CellBackColor colours only the current cell, so row and col are set before each use, and
        ' only the totals cells turn yellow.
        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 2
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' RecordCount of the static cursor equals the number of product rows written.
        Form11.MSHFlexGrid1.TextMatrix(j, 2) = "TOTAL : " & myrs.RecordCount
        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 3
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 3) = Format(gtsno, "######0.00")
        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 5
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 5) = Format(tqty, "########0.00")


        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 7
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 7) = Format(tipt, "########0.00")

        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 8
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 8) = Format(tprofit1, "########0.00")

        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 9
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 9) = Format(tops, "########0.00")

        Form11.MSHFlexGrid1.row = j
        Form11.MSHFlexGrid1.col = 10
        Form11.MSHFlexGrid1.cellbackcolor = Color.Yellow
        Form11.MSHFlexGrid1.TextMatrix(j, 10) = Format(tdss, "########0.00")

        ' Both recordsets are released before the final row is added and the progress display is
        ' closed.
        If (IsNothing(myrs) = False) Then
            If (myrs.State = 1) Then
                myrs.Close()
            End If
            myrs = Nothing
        End If
        If (IsNothing(myrs1) = False) Then
            If (myrs1.State = 1) Then
                myrs1.Close()
            End If
            myrs1 = Nothing
        End If
        j = j + 1
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        pmsCloseProcess(pmsProcessCt)
        ' Only the first 200 characters of the report label are logged, together with the window
        ' title and the operator.
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)

        cn1.Close()
        myrs = Nothing
        myrs1 = Nothing
        GC.Collect()
    End Sub
End Class
