' Builds a stock-movement grid on a form passed in by the caller. For each selected product it
' shows opening stock, then for each month the receipts, sales, a running closing balance and
' company-order figures, each as a count, a quantity and a value. The public method first lays out
' the header rows and twelve columns per month. It then reads the product list through
' FormatProductNumberList and fills one row per product, running one query per section per month
' over a single ADO connection. Column positions are tracked only by the counter i, so the header
' loop and the data loop must walk the same months in the same order. A progress window is opened
' on the first product and checked on each later one.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing

Partial Public Class EvneVex
    ''' <summary>
    ''' The form is reached by late binding, so it must expose Show, Hide, Text, Label3 and
    ''' MSHFlexGrid1. P_RTYPE picks the receipt source: 1 for purchases, 2 for transfers in, and any
    ''' other value for both added together. P_NO1 is a comma-separated list of product numbers.
    ''' </summary>
    Public Sub nk_SD_Mnthwse_SKUwise_Clsg_VolVal(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_NO1 As Object, ByVal h_cdt1 As Date, ByVal NET_AMT As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that fails is skipped and execution goes on with the next line. A failed
        ' query or a DBNull conversion can therefore leave blank or stale cells instead of raising
        ' an error.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim constr As New ADODB.Connection
        ' One connection serves every query below and is closed only after the product loop.
        constr.Open(constring)
        Dim i As Integer, j As Integer, k As Integer, l As Integer, l1 As Integer, I1 As Integer
        Dim nt As Double, nq As Double, nr As Double, oq As Double, op As Double, trnAmt As Double, trnQty As Double, trnNos As Double, n1 As Double, n2 As Double, n5 As Double
        Dim s As String, s1 As String, s2 As String, Tit As String, Tit1 As String
        Dim sno As Integer
        Dim n3 As Double, n6 As Double, n4 As Double
        Dim nl As Long
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim dt1 As Date, dt2 As Date
        Dim qty As Double, amt As Double, nt41 As Double, nt42 As Double, nt5 As Double, pr As Double

        ' A letterformat of 0 shows the form; any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| SD Mnthwse SKUwise Clsg Vol Val (Special Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "SD Mnthwse SKUwise Clsg Vol Val From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "SD Mnthwse SKUwise Clsg Vol Val From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        End If
        ' Clearing rows and columns first discards any earlier report on the same grid before the
        ' three fixed columns are recreated.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.MSHFlexGrid1.set_Cols(3)
        i = 0
        ' Rows 0 to 2 hold header text and row 3 stays empty. Data rows start at 4, and all four
        ' header rows are made fixed at the end.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "SL")
        myform.MSHFlexGrid1.set_ColWidth(i, 800)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(i, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "SKU")
        myform.MSHFlexGrid1.set_ColWidth(i, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        ' dt1 is the month cursor for the header loop. It is set back to cdt1 for every product so
        ' the data loop covers the same months.
        dt1 = cdt1
        dt2 = cdt2
        j = 0
        k = 0
        ' Columns 3 and 4 are filled later from the opening stock table (quantity and MRP value).
        ' These figures also seed the running balance of the first month.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "CLOSING (INCLUDE TRANSIT)")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
        myform.MSHFlexGrid1.set_TextMatrix(1, i, "")
        myform.MSHFlexGrid1.set_TextMatrix(2, i, "QTY")
        i = i + 1
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "CLOSING (iNCLUDE TRANSIT)")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
        myform.MSHFlexGrid1.set_TextMatrix(1, i, "")
        myform.MSHFlexGrid1.set_TextMatrix(2, i, "VAL")
        i = i + 1

        ' Each month adds twelve columns in four groups of three (count, quantity, value):
        ' receipts, outward, closing and transit. A month is listed only while the stepped date is
        ' not past cdt2. For example, with a start day of 20 and an end day of 10 two months
        ' later, only two months get columns.
        While dt1 <= dt2
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Receipt (Without Transit)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "INV NO")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Receipt (Without Transit)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "QTY")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Receipt (Without Transit)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "VAL")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Outward")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "INV NO")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Outward")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "QTY")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Outward")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "VAL")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Closing (Physical Stk)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "INV NO")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Closing (Physical Stk)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "QTY")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Closing (Physical Stk)")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "VAL")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Transit")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "INV NO")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Transit")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "QTY")
            i = i + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, i, "Transit")
            myform.MSHFlexGrid1.set_TextMatrix(2, i, "VAL")
            i = i + 1
            ' DateAdd moves a day that does not exist in the next month back to that month's last
            ' day, and later steps keep the smaller day. A start day of 31 therefore drifts to 30
            ' or below.
            dt1 = DateAdd(DateInterval.Month, 1, dt1)
        End While
        ' Only numeric entries of P_NO1 reach the IN list. Sorting by name fixes the row order,
        ' and the SKU column is filled from the rack field.
        s = "select product.pno1, product.pname, product.rack from product where product.pno1 in(" & FormatProductNumberList(P_NO1) & ") order by pname"
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(s, constr, ADODB.CursorTypeEnum.adOpenStatic)
        l = 3
        l1 = 1
        While Not rs5.EOF
            ' A static cursor gives a usable AbsolutePosition, and position 1 marks the first
            ' product, which opens the progress window.
            I1 = rs5.AbsolutePosition
            nl = I1
            Tit = "SD Mnthwse SKUwise Clsg Vol Val From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            If Val(nl) = 1 Then
                ' The handle returned here is reused by pmsProcessStatus for every later product
                ' and by pmsCloseProcess at the end.
                sno = pmsSetProcess("Please Wait !!! Preparing Report.....", Tit)
            Else
                ' When the status call returns True, the method returns at once. Rows already
                ' filled stay on the grid, and the progress close, user log and connection close
                ' after the loop are not run.
                If pmsProcessStatus(sno, "") Then Exit Sub
            End If
            Tit1 = "Gathering Information....."
            i = 0
            amt = 0
            qty = 0
            ' l is advanced before use, so the first product lands in row 4 and each product adds
            ' exactly one grid row.
            l = l + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' l1 is the serial number shown in column 0. It advances once per product,
            ' independently of the grid row index.
            myform.MSHFlexGrid1.set_TextMatrix(l, 0, l1)
            myform.MSHFlexGrid1.set_TextMatrix(l, 1, rs5.Fields("PNAME").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 2, rs5.Fields("RACK").Value)
            i = 3
            dt1 = cdt1
            dt2 = cdt2
            oq = 0
            op = 0
            ' An aggregate query without GROUP BY returns one row even when the product has no
            ' opening stock. The sums then come back as DBNull and the cells stay blank, but i
            ' still advances by two so the month columns line up.
            s = "SELECT sum((quantity+quantityfree)*mrp) AS amt, sum(quantity+quantityfree) as qty FROM prodstockopening where pno1 in(" & rs5.Fields("pno1").Value & ") "
            rs4 = Nothing
            rs4 = New ADODB.Recordset
            rs4.Open(s, constr, ADODB.CursorTypeEnum.adOpenStatic)
            If rs4.RecordCount > 0 Then
                If Not IsDBNull(rs4.Fields("qty").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("qty").Value)
                End If
                i = i + 1
                ' oq and op carry opening stock into the first month's closing balance only,
                ' because both are cleared at the end of each month.
                If Not IsDBNull(rs4.Fields("qty").Value) Then oq = rs4.Fields("qty").Value
                If Not IsDBNull(rs4.Fields("amt").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, Format(rs4.Fields("amt").Value, "#########0.00"))
                End If
                i = i + 1
                If Not IsDBNull(rs4.Fields("amt").Value) Then op = rs4.Fields("amt").Value
            Else
                myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                i = i + 1
            End If
            ' Each recordset is closed and released before rs4 is reused for the next query, so
            ' only one query result is held at a time.
            If Not IsNothing(rs4) Then
                If rs4.State = 1 Then
                    rs4.Close()
                End If
                rs4 = Nothing
            End If
            ' Each pass writes exactly twelve cells, moving i from column 5 in steps of twelve per
            ' month. This matches the header layout built above.
            While dt1 <= dt2
                ' Months are matched as text: the source date and dt1 are both formatted as
                ' abbreviated month and two-digit year. Every day of that calendar month matches,
                ' whatever day dt1 falls on. The third branch sums the purchase and transfer-in
                ' rows per product through the union.
                If P_RTYPE = 1 Then
                    s = "SELECT sum(purchasedetail.qtybilled+purchasedetail.qtyfree) AS qty, sum((purchasedetail.qtybilled+purchasedetail.qtyfree)*purchaserate) AS amt, count(purchasedetail.sno) AS nos11, purchasedetail.pno1 FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno where purchasedetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(purchase.sdate,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY purchasedetail.pno1"
                ElseIf P_RTYPE = 2 Then
                    s = "SELECT sum(transferindetail.qtybilled+transferindetail.qtyfree) AS qty, sum((transferindetail.qtybilled+transferindetail.qtyfree)*purchaserate) AS amt, count(transferindetail.sno) AS nos11, transferindetail.pno1 FROM transferindetail LEFT JOIN transferin ON transferin.sno=transferindetail.sno where transferindetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(transferin.sdate,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY transferindetail.pno1"
                Else
                    s1 = "SELECT sum(purchasedetail.qtybilled+purchasedetail.qtyfree) AS qty1, sum((purchasedetail.qtybilled+purchasedetail.qtyfree)*purchaserate) AS amt1, count(purchasedetail.sno) AS nos1, purchasedetail.pno1 FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno where purchasedetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(purchase.sdate,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY purchasedetail.pno1"
                    s2 = "SELECT sum(transferindetail.qtybilled+transferindetail.qtyfree) AS qty1, sum((transferindetail.qtybilled+transferindetail.qtyfree)*purchaserate) AS amt1, count(transferindetail.sno) AS nos1, transferindetail.pno1 FROM transferindetail LEFT JOIN transferin ON transferin.sno=transferindetail.sno where transferindetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(transferin.sdate,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY transferindetail.pno1"
                    s = "select sum(qty1) as qty, sum(amt1) as amt, sum(nos1) as nos11,pno1 from (" & s1 & " union " & s2 & ") group by pno1"
                End If

                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open(s, constr, ADODB.CursorTypeEnum.adOpenStatic)
                n1 = 0
                n2 = 0
                n5 = 0
                ' With GROUP BY, a month with no matching rows gives an empty recordset, so the
                ' Else branch writes three zeros and the counters stay 0.
                If rs4.RecordCount > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("nos11").Value)
                    i = i + 1
                    n1 = rs4.Fields("nos11").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("qty").Value)
                    i = i + 1
                    n2 = rs4.Fields("QTY").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, Format(rs4.Fields("amt").Value, "#######0.00"))
                    i = i + 1
                    n5 = rs4.Fields("AMT").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                End If
                If Not IsNothing(rs4) Then
                    If rs4.State = 1 Then
                        rs4.Close()
                    End If
                    rs4 = Nothing
                End If
                ' A sale's value is quantity times rate less the line discount. The count is the
                ' number of matching sale lines, not distinct invoices.
                s = "select SUM((saledetail.quantity * saledetail.rate) - saledetail.discount) as amt, sum(saledetail.quantity) as qty, count(saledetail.invno) AS nos11 from (sale left join saledetail on sale.invno=saledetail.invno) where saledetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(sale.invdate,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY saledetail.pno1"
                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open(s, constr, ADODB.CursorTypeEnum.adOpenStatic)
                n3 = 0
                n4 = 0
                n6 = 0
                If rs4.RecordCount > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("nos11").Value)
                    i = i + 1
                    n3 = rs4.Fields("nos11").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("qty").Value)
                    i = i + 1
                    n4 = rs4.Fields("QTY").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, Format(rs4.Fields("amt").Value, "#######0.00"))
                    i = i + 1
                    n6 = rs4.Fields("AMT").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                End If
                If Not IsNothing(rs4) Then
                    If rs4.State = 1 Then
                        rs4.Close()
                    End If
                    rs4 = Nothing
                End If

                ' nt, nq and nr are running balances carried across months for the current
                ' product. Opening stock enters only in the first month. For example, an opening
                ' quantity of 10 with receipts of 5 and sales of 3 gives 12; a second month with
                ' no receipts and sales of 4 gives 8. nt does the same with line counts and has no
                ' opening figure.
                nt = nt + n1 - n3    'total closing
                nq = nq + oq + n2 - n4   'total closing QTY
                nr = nr + op + n5 - n6
                ' The three closing cells are written as raw numbers, unlike the two-decimal
                ' format used for the other values.
                myform.MSHFlexGrid1.set_TextMatrix(l, i, nt)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(l, i, nq)
                i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(l, i, nr)  'total closing VAL
                i = i + 1
                ' The transit group comes from company orders dated in the same month. Quantity
                ' includes free units and value is priced at the order rate. These figures are
                ' shown but do not enter the closing balance.
                s = "SELECT sum(companyorderdetail.quantity+companyorderdetail.free) AS qty, sum((companyorderdetail.quantity+companyorderdetail.free)*rate) AS amt, count(companyorderdetail.sno) AS nos11, companyorderdetail.pno1 FROM companyorderdetail LEFT JOIN companyorder ON companyorder.sno=companyorderdetail.sno where companyorderdetail.pno1 in(" & rs5.Fields("pno1").Value & ") and format(companyorder.date,'MMM yy') ='" & VB.Format(dt1, "MMM yy") & "'  GROUP BY companyorderdetail.pno1"
                rs4 = Nothing
                rs4 = New ADODB.Recordset
                rs4.Open(s, constr, ADODB.CursorTypeEnum.adOpenStatic)
                trnNos = 0
                trnQty = 0
                trnAmt = 0
                If rs4.RecordCount > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("nos11").Value)
                    i = i + 1
                    trnNos = rs4.Fields("nos11").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, rs4.Fields("qty").Value)
                    i = i + 1
                    trnQty = rs4.Fields("QTY").Value
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, Format(rs4.Fields("amt").Value, "#########0.00"))
                    i = i + 1
                    trnAmt = rs4.Fields("AMT").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(l, i, 0)
                    i = i + 1
                End If
                If Not IsNothing(rs4) Then
                    If rs4.State = 1 Then
                        rs4.Close()
                    End If
                    rs4 = Nothing
                End If
                ' Clearing the opening figures here ensures the next month's balance builds only
                ' on the carried totals.
                oq = 0
                op = 0
                dt1 = DateAdd(DateInterval.Month, 1, dt1)
            End While
            ' Balances are reset per product so each row starts from its own opening stock. The
            ' first product relies on the default value of 0.
            nt = 0
            nq = 0
            nr = 0
            nt41 = 0
            nt42 = 0
            nt5 = 0
            pr = 0
            l1 = l1 + 1
            rs5.MoveNext()
        End While
        If Not IsNothing(rs5) Then
            If rs5.State = 1 Then
                rs5.Close()
            End If
            rs5 = Nothing
        End If
        ' Fixing four rows keeps the three header rows and the empty spacer row visible while
        ' scrolling.
        myform.MSHFlexGrid1.FixedRows = 4
        Call pmsCloseProcess(sno)
        ' The user log records the form title and the report label, cut to its first 200
        ' characters.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
        constr.Close()
        rs5 = Nothing
        rs4 = Nothing
        ' A forced collection runs after the ADO references are dropped, so released COM objects
        ' can be reclaimed right away.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Splits the input on commas, trims each entry and keeps only those that parse as numbers,
    ''' rewriting each in invariant-culture form. For example, "12, x , -3" gives "12,-3", and
    ''' "1,000" gives "1,0", since the comma splits it first. Decimal keeps its scale, so "7.50"
    ''' stays "7.50". Nothing or an input with no numeric entries returns an empty string.
    ''' </summary>
    Private Function FormatProductNumberList(ByVal values As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In Convert.ToString(values).Split(","c)
            Dim n As Decimal
            ' NumberStyles.Integer allows surrounding whitespace and a leading sign, and
            ' AllowDecimalPoint adds the period. No thousands separator is accepted.
            If Decimal.TryParse(item.Trim(), Globalization.NumberStyles.Integer Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, n) Then
                parts.Add(n.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts.ToArray())
    End Function

End Class
