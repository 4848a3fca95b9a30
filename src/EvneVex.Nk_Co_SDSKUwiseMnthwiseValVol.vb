' Builds a product-by-month report in a grid on a caller-supplied form. For each product number in
' a comma-separated list, and for each month stepped from cdt1 up to cdt2, it queries received
' stock and company orders and writes count, quantity and value for each, plus their sums. Header
' rows 0 to 3 are laid out first, with nine columns per month, and each data row then fills those
' columns in the same order, so the header loop and the data loop must step through months
' identically. P_RTYPE picks the received source: purchases, transfers in, or both combined. A
' progress indicator is opened on the first product, polled on later ones, and closed at the end
' along with a user-log entry.
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' myform must expose Show, Hide, Text, Label3 and MSHFlexGrid1, since every step writes
    ''' through it; P_NO1 is read as a comma-separated list of product numbers.
    ''' </summary>
    Sub Nk_Co_SDSKUwiseMnthwiseValVol(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_NO1 As Object, ByVal h_cdt1 As Date, ByVal NET_AMT As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, a statement that raises an error is skipped and execution continues
        ' with the next one, so the loops below keep running past a failed query or field read.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim mycon As New ADODB.Connection
        mycon.Open(constring)
        Dim mysql, mysql1, mysql2, myhead, myTitle, sqlstr As String
        Dim slno, cnt, coln, xrow, num1, nos3 As Integer
        Dim amt, qty, total, xtotal As Double
        Dim dt1, dt3 As Date
        Dim NETAMT1, NOS1, QTY1, AMT1, total1, total2, total3 As Double
        Dim RS, rs1 As New ADODB.Recordset
        Dim x As Long

        ' A letterformat of 0 shows the form; any other value fills the grid while the form stays
        ' hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "|| CO-SD SKU Wise Monthwise Val Vol (Special Report) ||"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "CO-SD SKU Wise Monthwise Val Vol" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "CO-SD SKU Wise Monthwise Val Vol" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If


        ' Rows and columns are set to zero before the three fixed columns are created, so nothing
        ' from an earlier report remains in the grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.MSHFlexGrid1.set_Cols(3)

        coln = 0


        ' The four header rows hold the month caption, the group (received, transit or total), a
        ' count caption and the measure name; data rows start at row 4.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_TextMatrix(0, coln, "SL")
        myform.MSHFlexGrid1.set_ColWidth(coln, 800)
        myform.MSHFlexGrid1.set_ColAlignment(coln, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 1)
        coln = coln + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, coln, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(coln, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(coln, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 1)
        coln = coln + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, coln, "SKU")
        myform.MSHFlexGrid1.set_ColWidth(coln, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(coln, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 1)
        coln = coln + 1

        ' dt1 keeps the day of cdt1 and moves one month at a time while it is not later than cdt2.
        ' If cdt1 is on the 15th and cdt2 is on the 10th two months later, dt1 lands on the 15th
        ' of the first and second months and then passes cdt2, so only two months get columns. A
        ' start on the 31st is clamped to the shorter month's last day and stays there afterwards.
        dt1 = cdt1
        dt3 = cdt2
        xrow = 0
        num1 = 0

        ' Each month adds nine columns: received, transit and total, each with count, quantity and
        ' value. Month m (counting from 0) starts at column 3 + 9m, so the second month starts at
        ' column 12.
        Do While (dt1 <= dt3)

            ' The grid starts with only the three fixed columns, so it grows by one column before
            ' each header cell is written.
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "RECEIVED")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "INV NO")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "RECEIVED")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS.:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "QTY")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "RECEIVED")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "VAL")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TRANSIT")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "INV NO")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TRANSIT")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "QTTY")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TRANSIT")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "VAL")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TOTAL")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "INV NO")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TOTAL")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "QTTY")
            coln = coln + 1

            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, coln, "MONTH:" & Format(dt1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(coln, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(coln, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, coln, "TOTAL")
            myform.MSHFlexGrid1.set_TextMatrix(2, coln, "NOS:")
            myform.MSHFlexGrid1.set_TextMatrix(3, coln, "VAL")
            coln = coln + 1

            ' This stepping must match the data loop's stepping, or data cells would land under
            ' the wrong month headers.
            dt1 = DateAdd(DateInterval.Month, 1, dt1)

        Loop

        ' This builds a parameterised IN list. Each entry of P_NO1 that parses as an
        ' invariant-culture number adds a "?" placeholder and a double parameter, and other
        ' entries are dropped. For "12, 7,abc" the list becomes "?,?" with the values 12 and 7.
        Dim pnoCmd As New ADODB.Command
        Dim pnoList As New System.Text.StringBuilder
        Dim pnoValue As Double
        pnoCmd.ActiveConnection = mycon
        pnoCmd.CommandType = CommandTypeEnum.adCmdText
        For Each pnoItem As String In Convert.ToString(P_NO1).Split(","c)
            If Double.TryParse(pnoItem.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pnoValue) Then
                If pnoList.Length > 0 Then pnoList.Append(",")
                pnoList.Append("?")
                ' The names p0, p1 and so on come from the running count. Values bind by position,
                ' in the same order as the placeholders.
                pnoCmd.Parameters.Append(pnoCmd.CreateParameter("p" & pnoCmd.Parameters.Count, DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, pnoValue))
            End If
        Next

        ' Ordering by product name sets both the order of the rows and the serial numbers.
        mysql = "select product.pno1, product.pname, product.rack from product where product.pno1 in(" & pnoList.ToString() & ") order by pname"
        pnoCmd.CommandText = mysql

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' A static cursor is used because the loop reads AbsolutePosition to detect the first
        ' record.
        rs1.Open(pnoCmd, , CursorTypeEnum.adOpenStatic)

        ' xrow is incremented before each write, so the first product lands on row 4, just below
        ' the headers.
        xrow = 3
        slno = 1

        ' The State check stops the loop before any row is read if the recordset did not open.
        Do While rs1.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs1.EOF = False
            nos3 = rs1.AbsolutePosition
            x = nos3
            myhead = "CO-SD SKU Wise Monthwise Val Vol" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' On the first record the progress indicator is opened and its handle is kept in cnt.
            ' On each later record it is polled, and a True result closes the recordset and the
            ' connection and leaves at once, without writing the log or closing the indicator.
            If Val(x) = 1 Then
                cnt = pmsSetProcess("Please Wait !!! Preparing Report.....", myhead)
            Else
                If pmsProcessStatus(cnt, "") Then
                    rs1.Close()
                    mycon.Close()
                    Exit Sub
                End If
            End If
            myTitle = "Gathering Information....."

            coln = 0
            total2 = 0
            total1 = 0
            xrow = xrow + 1
            ' The grid gains one row per product, so the row count is always 4 plus the number of
            ' products written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, slno)
            myform.MSHFlexGrid1.set_TextMatrix(xrow, 1, rs1.Fields("PNAME").Value)
            myform.MSHFlexGrid1.set_TextMatrix(xrow, 2, rs1.Fields("RACK").Value)

            ' coln goes back to 3 so that each product's month cells line up with the header
            ' columns built above.
            coln = 3
            dt1 = cdt1
            dt3 = cdt2


            Do While (dt1 <= dt3)

                ' Source rows are matched by comparing their date, formatted as 'MMM yy' text,
                ' with dt1 in the same format. Only month and two-digit year count, so a month is
                ' taken whole even when cdt1 or cdt2 falls mid-month.
                If P_RTYPE = 1 Then
                    mysql = "SELECT sum(purchasedetail.qtybilled+purchasedetail.qtyfree) AS qty, sum((purchasedetail.qtybilled+purchasedetail.qtyfree)*purchaserate) AS amt, count(purchasedetail.sno) AS nos11, purchasedetail.pno1 FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno where purchasedetail.pno1 in(" & rs1.Fields("pno1").Value & ") and format(purchase.sdate,'MMM yy') ='" & Format(dt1, "MMM yy") & "'  GROUP BY purchasedetail.pno1"
                ElseIf P_RTYPE = 2 Then
                    mysql = "SELECT sum(transferindetail.qtybilled+transferindetail.qtyfree) AS qty, sum((transferindetail.qtybilled+transferindetail.qtyfree)*purchaserate) AS amt, count(transferindetail.sno) AS nos11, transferindetail.pno1 FROM transferindetail LEFT JOIN transferin ON transferin.sno=transferindetail.sno where transferindetail.pno1 in(" & rs1.Fields("pno1").Value & ") and format(transferin.sdate,'MMM yy') ='" & Format(dt1, "MMM yy") & "'  GROUP BY transferindetail.pno1"
                Else
                    mysql1 = "SELECT sum(purchasedetail.qtybilled+purchasedetail.qtyfree) AS qty1, sum((purchasedetail.qtybilled+purchasedetail.qtyfree)*purchaserate) AS amt1, count(purchasedetail.sno) AS nos1, purchasedetail.pno1 FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno where purchasedetail.pno1 in(" & rs1.Fields("pno1").Value & ") and format(purchase.sdate,'MMM yy') ='" & Format(dt1, "MMM yy") & "'  GROUP BY purchasedetail.pno1"
                    mysql2 = "SELECT sum(transferindetail.qtybilled+transferindetail.qtyfree) AS qty1, sum((transferindetail.qtybilled+transferindetail.qtyfree)*purchaserate) AS amt1, count(transferindetail.sno) AS nos1, transferindetail.pno1 FROM transferindetail LEFT JOIN transferin ON transferin.sno=transferindetail.sno where transferindetail.pno1 in(" & rs1.Fields("pno1").Value & ") and format(transferin.sdate,'MMM yy') ='" & Format(dt1, "MMM yy") & "'  GROUP BY transferindetail.pno1"
                    ' For any other P_RTYPE, purchase and transfer aggregates are combined with
                    ' UNION ALL and summed again per product. Three purchase lines and two
                    ' transfer lines give a count of 5.
                    mysql = "select sum(qty1) as qty, sum(amt1) as amt, sum(nos1) as nos11,pno1 from (" & mysql1 & " union all " & mysql2 & ") group by pno1"
                End If

                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(mysql, mycon, CursorTypeEnum.adOpenStatic)
                ' These reset per month so that a month with no rows adds zero to the total
                ' columns.
                total = 0
                qty = 0
                amt = 0
                ' Grouping by a single product number gives at most one row. With no rows, three
                ' zero cells are written, and coln still advances by three.
                If rs.RecordCount > 0 Then


                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, rs.Fields("nos11").Value)
                    coln = coln + 1
                    total = rs.Fields("nos11").Value

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, rs.Fields("qty").Value)
                    coln = coln + 1
                    qty = rs.Fields("QTY").Value

                    ' Only the value is formatted to two decimals; the count and quantity are
                    ' written as returned.
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, Format(rs.Fields("amt").Value, "#######0.00"))
                    coln = coln + 1
                    amt = rs.Fields("AMT").Value
                Else

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1

                End If




                ' The recordset is closed before rs is reused for the company-order query.
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                    rs = Nothing
                End If

                ' The transit group comes from company orders: quantity plus free goods, priced at
                ' the order rate, matched on companyorder.date by month text.
                mysql = "SELECT sum(companyorderdetail.quantity+companyorderdetail.free) AS qty, sum((companyorderdetail.quantity+companyorderdetail.free)*rate) AS amt, count(companyorderdetail.sno) AS nos11, companyorderdetail.pno1 FROM companyorderdetail LEFT JOIN companyorder ON companyorder.sno=companyorderdetail.sno where companyorderdetail.pno1 in(" & rs1.Fields("pno1").Value & ") and format(companyorder.date,'MMM yy') ='" & Format(dt1, "MMM yy") & "'  GROUP BY companyorderdetail.pno1"

                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(mysql, mycon, CursorTypeEnum.adOpenStatic)
                NOS1 = 0
                QTY1 = 0
                AMT1 = 0
                If rs.RecordCount > 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, rs.Fields("nos11").Value)
                    coln = coln + 1
                    NOS1 = rs.Fields("nos11").Value

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, rs.Fields("qty").Value)
                    coln = coln + 1
                    QTY1 = rs.Fields("QTY").Value

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, Format(rs.Fields("amt").Value, "#########0.00"))
                    coln = coln + 1
                    AMT1 = rs.Fields("AMT").Value
                Else

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, 0)
                    coln = coln + 1

                End If

                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                    rs = Nothing
                End If

                ' The total columns add the received and transit figures. A received count of 5
                ' and a transit count of 2 show as "7.00", because counts also get two decimals
                ' here.
                myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, Format(Val(total + NOS1), "#######0.00"))
                coln = coln + 1

                myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, Format(Val(qty + QTY1), "#######0.00"))
                coln = coln + 1

                myform.MSHFlexGrid1.set_TextMatrix(xrow, coln, Format(Val(amt + AMT1), "#######0.00"))
                coln = coln + 1

                ' This advance must mirror the header loop so that each product row covers the
                ' same months.
                dt1 = DateAdd(DateInterval.Month, 1, dt1)

            Loop

            total1 = 0
            total2 = 0
            total3 = 0
            total = 0
            ' slno goes up by one for each product written, giving serial numbers 1, 2, 3 and so
            ' on in name order.
            slno = slno + 1
            rs1.MoveNext()

        Loop

        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
            rs1 = Nothing
        End If

        ' The fixed rows are set after the data is filled, so that the four header rows stay in
        ' view while scrolling.
        myform.MSHFlexGrid1.FixedRows = 4

        ' The log entry records the form caption and up to the first 200 characters of the label
        ' text.
        WriteUserlog((myform.Text), Mid((myform.Label3.Text), 1, 200), constring, LoginOperator)
        ' This closes the indicator opened on the first record; cnt is only assigned when at least
        ' one product row was read.
        pmsCloseProcess(cnt)
        mycon.Close()
        rs = Nothing
        rs1 = Nothing
        GC.Collect()
    End Sub
End Class
