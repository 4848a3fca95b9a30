' Builds a party-by-product sales summary for a date range into the form's MSHFlexGrid1, from
' sales, transfers out and credit notes read over ADODB. One SQL text per source is built, and
' qtype picks which of them are joined with UNION ALL into a single recordset sorted by party and
' product. A single pass over that recordset writes a yellow party heading, one row per product,
' and a bold TOTAL row when a party has two or more products. Three families of running sums are
' kept side by side: per product, per party and overall. The overall sums feed a GRAND TOTAL row
' when more than one party was listed. Progress is shown while rows are read, and a user-log entry
' is written at the end.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.DateTime
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class EvneVex
    ''' <summary>
    ''' Fills myform.Label3 and myform.MSHFlexGrid1 in place. p_Dt1 and p_Dt2 go into the SQL as
    ''' date literals, while cdt1 and cdt2 only feed the captions. P_TPROD1 holds the customer party
    ''' codes and p_tprod2 the company codes matched against product.company. Both are placed
    ''' verbatim inside IN (...), so they must already be list text the database accepts. qtype
    ''' selects the sources. A letterformat of 0 shows the form and a progress window.
    ''' </summary>
    Public Sub SK_CompanyPartySaleReport(ByVal myform As Object, ByVal constring As String, _
                                       ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                       ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, _
                                       ByVal P_TPROD1 As Object, ByVal p_tprod2 As Object, _
                                       ByVal h_cdt1 As Date, ByVal LoginOperator As String, _
                                       Optional ByVal RptMenuPath As String = "", _
                                       Optional ByVal RptLegend As String = "", _
                                       Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs. If the query cannot be opened,
        ' RecordCount cannot be read, rowclrclr stays 0 and only the header row is drawn.
        On Error Resume Next
        Dim log As New clsPmsErrorLog
        Dim myconnection As New ADODB.Connection
        ' The connection stays open for the whole report. It is closed either on the early exit
        ' inside the loop or in the final cleanup.
        myconnection.Open(constring)
        Dim recset As Long, tcount As Long
        Dim Org As String, degNSC As String, otprev As String, Product As String, Party As String, prevparty As String
        Dim sqlstr As String, Tsaleb As String, TReturnb As String, qstr As String, gtitle As String, otitle As String
        Dim ogrdrow As Integer, qtype1 As Integer, grdrow As Integer, procid As Integer, ginc As Integer
        Dim statusper As Integer, rowclrclr As Integer
        Dim atnAmt As Double, atnqty As Double
        ' Names ending in 11, 22, 33, 45, 66, 5, 6, 9 and 8 hold the current product's sums. tQty1
        ' to tQty4 and tamt11 to tamt41 hold the current party's sums. The ta prefix marks sums
        ' over the whole report.
        Dim tQty1 As Double, SQty As Double, tamt21 As Double, tQty3 As Double, tQty4 As Double
        Dim tQty11 As Double, tQty9 As Double, tamt11 As Double, tQty2 As Double, tamt31 As Double
        Dim SAmt As Double, tamt41 As Double, tAmt8 As Double, tAmt6 As Double, tQty5 As Double
        Dim tQty66 As Double, tamt45 As Double, tamt1 As Double, tQty22 As Double, tQty33 As Double
        Dim Qty1 As Double, Qty As Double
        Dim taQty2 As Double, taQty3 As Double, taAmt1 As Double, taAmt3 As Double, taQty4 As Double
        Dim taAmt4 As Double, taAmt2 As Double, taQty1 As Double
        Dim Amt1 As Double, Amt5 As Double, AMT11 As Double, AMT9 As Double, Qty7 As Double, Qty2 As Double
        Dim myrec As New ADODB.Recordset
        qtype1 = qtype
        ' Org keeps the company codes and degNSC the customer codes; both are used only inside the
        ' IN lists of the queries.
        Org = p_tprod2
        degNSC = P_TPROD1
        ' The caption text is the same in both branches. Only the bold font depends on h_cdt1
        ' matching cdt1.
        If h_cdt1 = cdt1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
            myform.Label3.Text = "Party Wise Company Sale Report From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Party Wise Company Sale Report From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "|| Comparative Analysis, Party Company Summary ||"
        ' Any letterformat other than 0 fills the grid with the form hidden and skips every
        ' progress call inside the loop.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' grdrow is still 0 here, so the headings go into row 0. Row 1 stays empty, because every
        ' data row is appended after the current Rows count, starting at row 2.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(11)
        'Column 0
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, "PARTY / PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        ' Alignment 1 keeps the name column left-aligned, while the numeric columns below use 7 to
        ' align right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        'Column 1
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 1, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        'Column 2
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 2, "FREE")
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        'Column 3
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 3, "RPL")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        'Column 4
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 4, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        'Column 5
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 5, "DISC")
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        'Column 6
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 6, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        'Column 7
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 7, "CDT QTY")
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        'Column 8
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 8, "CDT AMT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        'Column 9
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 9, "NET QTY")
        myform.MSHFlexGrid1.set_ColWidth(9, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        'Column 10
        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 10, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

        ' Sales lines grouped by customer name and product name. Amount is quantity times rate and
        ' Netamount subtracts the discount, so a line with qty 10, rate 50 and discount 20 gives
        ' 500 and 480. CQty and CAmt are literal '0' so the row shape matches the credit query in
        ' the UNION.
        sqlstr = "SELECT party_1.pname As Party, product.pname As Product, Sum(saledetail.quantity) AS Qty, " & _
                 "Sum(saledetail.freequantity) AS Free, " & _
                 "Sum(saledetail.repqty) AS RepQty, Sum(Saledetail.Quantity * Saledetail.Rate) AS Amount, " & _
                 "Sum(saledetail.discount) AS Discount, " & _
                 "Sum(Saledetail.Quantity * Saledetail.Rate - Saledetail.discount) AS Netamount,'0' As CQty,'0' As CAmt " & _
                 "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                 "INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
                 "INNER JOIN party ON product.company = party.pcode) " & _
                 "INNER JOIN party AS party_1 ON sale.pcode = party_1.pcode " & _
                 "Where party_1.PCODE In (" & degNSC & ") And party.PCODE In (" & Org & ") " & _
                 "And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                 "GROUP BY party_1.pname, product.pname"
        ' Same shape and grouping as the sales query, but read from Transferout and
        ' Transferoutdetail. This lets the two be stacked by UNION ALL without changing any
        ' column.
        Tsaleb = "SELECT party_1.pname As Party, product.pname As Product, Sum(Transferoutdetail.quantity) AS Qty, " & _
                 "Sum(Transferoutdetail.freequantity) AS Free, " & _
                 "Sum(Transferoutdetail.repqty) AS RepQty, Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate) AS Amount, " & _
                 "Sum(Transferoutdetail.discount) AS Discount, " & _
                 "Sum(Transferoutdetail.Quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Netamount,'0' As CQty,'0' As CAmt " & _
                 "FROM (((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) " & _
                 "INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) " & _
                 "INNER JOIN party ON product.company = party.pcode) " & _
                 "INNER JOIN party AS party_1 ON Transferout.pcode = party_1.pcode " & _
                 "Where party_1.PCODE In (" & degNSC & ") And party.PCODE In (" & Org & ") " & _
                 "And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                 "GROUP BY party_1.pname, product.pname"
        ' Credit notes in the same column order, with every sale column set to '0'. Only CQty and
        ' CAmt carry values, and the amount uses rate1 less the discount. A product with both
        ' sales and credits therefore arrives as two separate rows.
        TReturnb = "SELECT party_1.pname As Party, product.pname As Product, '0' AS Qty, " & _
                 "'0' AS Free, '0' AS RepQty, '0' AS Amount, " & _
                 "'0' AS Discount, '0' AS Netamount,Sum(Creditdetail.Quantity) As CQty,Sum(Creditdetail.Quantity * Creditdetail.rate1 - Creditdetail.discount) As CAmt " & _
                 "FROM (((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " & _
                 "INNER JOIN product ON Creditdetail.pno1 = product.pno1) " & _
                 "INNER JOIN party ON product.company = party.pcode) " & _
                 "INNER JOIN party AS party_1 ON Credit.pcode = party_1.pcode " & _
                 "Where party_1.PCODE In (" & degNSC & ") And party.PCODE In (" & Org & ") " & _
                 "And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                 "GROUP BY party_1.pname, product.pname"
        ' 1 stacks sales with credits, 2 stacks transfers with credits, and 3 stacks all three. No
        ' other value builds a query. The Order By is required: the loop finds a new party or
        ' product only by comparing each row with the one before it.
        If qtype1 = 1 Then
            qstr = sqlstr & " UNION ALL " & TReturnb & " Order By Party,Product"
        ElseIf qtype1 = 2 Then
            qstr = Tsaleb & " UNION ALL " & TReturnb & " Order By Party,Product"
        ElseIf qtype1 = 3 Then
            qstr = sqlstr & " UNION ALL " & Tsaleb & " UNION ALL " & TReturnb & " Order By Party,Product"
        End If
        myrec = Nothing
        myrec = New ADODB.Recordset
        ' A static cursor is used so that RecordCount and AbsolutePosition return real values for
        ' the empty check and the progress counter.
        myrec.Open(qstr, myconnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rowclrclr = myrec.RecordCount
        If rowclrclr > 0 Then
            recset = myrec.RecordCount
            Do While Not myrec.EOF
                If letterformat = 0 Then
                    ' The first record opens the progress window and stores its id in procid. Each
                    ' later record asks pmsProcessStatus about that id.
                    statusper = myrec.AbsolutePosition
                    tcount = statusper
                    otitle = "Company Party Sale Report From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                    If Val(tcount) = 1 Then
                        procid = pmsSetProcess("Please Wait !!! Preparing Report.....", otitle)
                    Else
                        ' When the status call returns True, the recordset and connection are
                        ' closed and the sub returns at once. No subtotal, grand total or user log
                        ' is written in that case.
                        If pmsProcessStatus(procid, "") Then myrec.Close() : myconnection.Close() : Exit Sub
                    End If
                    gtitle = "Gathering Information....."
                End If
                Party = myrec.Fields("Party").Value
                ' The party comparison ignores case. prevparty starts empty, so the first record
                ' always opens a party block unless its name is blank.
                If UCase(Party) <> UCase(prevparty) Then
                    ' ginc counts the products of the party being closed. A party with only one
                    ' product gets no TOTAL row, because its product row already shows the same
                    ' figures.
                    If ginc > 1 Then
                        ' ===================================== SUB TOTAL PARTY =========================
                        grdrow = myform.MSHFlexGrid1.Rows

                        myform.MSHFlexGrid1.Rows = grdrow + 1

                        ' Bold is set cell by cell: Row and col choose the current cell, and
                        ' CellFontBold then applies to that cell only.
                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, "TOTAL : ")

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 1, Val(tQty1))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 2, Val(tQty2))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 3, Val(tQty3))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 4, Format(Val(tamt11), "########0.00"))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 5, Format(Val(tamt21), "########0.00"))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 6, Format(Val(tamt31), "########0.00"))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 7, Val(tQty4))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 8, Format(Val(tamt41), "########0.00"))

                        ' The party's net quantity is qty plus free plus replacement minus credit
                        ' quantity, and its net amount is net amount minus credit amount. These
                        ' are the same formulas used on each product row.
                        SQty = Val(tQty1) + Val(tQty2) + Val(tQty3) - Val(tQty4)
                        tAmt8 = Val(tamt31) - Val(tamt41)
                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 9
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 9, Val(SQty))

                        myform.MSHFlexGrid1.Row = grdrow
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(grdrow, 10, Format(Val(tAmt8), "########0.00"))
                        ' ==================================================================
                    End If
                    ' Before every party except the first, an empty row is added as a separator.
                    If ginc > 0 Then
                        grdrow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = grdrow + 1
                    End If

                    ' The party name row gets a yellow background in column 0 only. Its numeric
                    ' cells stay empty.
                    grdrow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = grdrow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, myrec.Fields("Party").Value)
                    myform.MSHFlexGrid1.Row = grdrow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Yellow
                    ' All per-product and per-party sums start again at zero for the new party.
                    ' otprev is cleared so that the party's first product always opens a new row,
                    ' even when it has the same name as the previous party's last product.
                    tQty9 = 0
                    tQty11 = 0
                    tQty22 = 0
                    tQty33 = 0
                    tamt1 = 0
                    tamt45 = 0
                    tQty66 = 0
                    tQty5 = 0
                    tAmt6 = 0
                    tQty9 = 0
                    tAmt8 = 0
                    ginc = 0
                    Product = ""
                    otprev = ""
                    tQty1 = 0
                    tQty2 = 0
                    tQty3 = 0
                    tamt11 = 0
                    tamt21 = 0
                    tamt31 = 0
                    tQty4 = 0
                    tamt41 = 0
                    SQty = 0
                    SAmt = 0
                    ' ogrdrow counts the parties written. It decides below whether a grand total
                    ' is drawn and how the final TOTAL row is placed.
                    ogrdrow = ogrdrow + 1
                End If
                prevparty = myrec.Fields("Party").Value
                Product = myrec.Fields("Product").Value
                ' A new product row is appended and its sums are reset. grdrow keeps pointing at
                ' this row, so a credit row for the same product rewrites the same cells instead
                ' of adding a line.
                If UCase(Product) <> UCase(otprev) Then
                    grdrow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = grdrow + 1
                    myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, myrec.Fields("Product").Value)

                    tQty11 = 0
                    tQty22 = 0
                    tQty33 = 0
                    tamt1 = 0
                    tamt45 = 0
                    tQty66 = 0
                    tQty5 = 0
                    tAmt6 = 0
                    tQty9 = 0
                    tAmt8 = 0

                    ginc = ginc + 1
                End If
                otprev = myrec.Fields("Product").Value

                ' Each union row fills only one half of these values, the sale columns or the
                ' credit columns. The string '0' placeholders become 0 when stored in the Double
                ' variables.
                Qty1 = myrec.Fields("Qty").Value
                Qty2 = myrec.Fields("Free").Value
                Qty7 = myrec.Fields("RepQty").Value     '8.5.2014
                Amt1 = myrec.Fields("Amount").Value     '9.3.06
                AMT11 = myrec.Fields("Discount").Value  '9.3.06
                Amt5 = myrec.Fields("NetAmount").Value    '9.3.06
                Qty = myrec.Fields("CQty").Value
                AMT9 = myrec.Fields("CAmt").Value

                ' Running product sums across its union rows: for example, a sale row with Qty 10
                ' and a credit row with CQty 3 leave tQty11 = 10 and tQty5 = 3.
                tQty11 = Val(tQty11) + Val(Qty1)
                tQty22 = Val(tQty22) + Val(Qty2)
                tQty33 = Val(tQty33) + Val(Qty7) '8.5.2014
                tamt1 = Val(tamt1) + Val(Amt1)     '9.3.06
                tamt45 = Val(tamt45) + Val(AMT11)    '9.5.06
                tQty66 = Val(tQty66) + Val(Amt5)     '9.3.06
                tQty5 = Val(tQty5) + Val(Qty)
                tAmt6 = Val(tAmt6) + Val(AMT9)

                ' Example: Qty 10, Free 2, RepQty 1 and CQty 3 give a net quantity of 10;
                ' NetAmount 500 and CAmt 150 give a net amount of 350. The row is recomputed after
                ' each union row, so it always shows the latest totals.
                tQty9 = Val(tQty11) + Val(tQty22) + Val(tQty33) - Val(tQty5)
                tAmt8 = Val(tQty66) - Val(tAmt6)
                ' ========================================================
                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 1, Val(tQty11))
                ' Each raw value is also added to the party sum and the overall sum. Party and
                ' grand totals therefore come from source rows, not from the displayed product
                ' cells.
                tQty1 = Val(tQty1) + Val(Qty1)
                taQty1 = Val(taQty1) + Val(Qty1)

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 2, Val(tQty22))
                tQty2 = Val(tQty2) + Val(Qty2)
                taQty2 = Val(taQty2) + Val(Qty2)

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 3, Val(tQty33))
                tQty3 = Val(tQty3) + Val(Qty7) '8.5.2014
                taQty3 = Val(taQty3) + Val(Qty7)     '8.5.2014

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 4, Format(Val(tamt1), "########0.00"))  '9.3.06
                tamt11 = Val(tamt11) + Val(Amt1)   '9.3.06
                taAmt1 = Val(taAmt1) + Val(Amt1)             '9.3.06

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 5, Format(Val(tamt45), "########0.00")) '9.5.06
                tamt21 = Val(tamt21) + Val(AMT11)   '9.5.06
                taAmt2 = Val(taAmt2) + Val(AMT11)   '9.5.06

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 6, Format(Val(tQty66), "########0.00"))  '9.3.06
                tamt31 = Val(tamt31) + Val(Amt5)   '9.3.06
                taAmt3 = Val(taAmt3) + Val(Amt5)        '9.3.06

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 7, Val(tQty5))
                tQty4 = Val(tQty4) + Val(Qty)
                taQty4 = Val(taQty4) + Val(Qty)

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 8, Format(Val(tAmt6), "########0.00"))
                tamt41 = Val(tamt41) + Val(AMT9)
                taAmt4 = Val(taAmt4) + Val(AMT9)

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 9, Val(tQty9))
                ' ========================================================

                myform.MSHFlexGrid1.set_TextMatrix(grdrow, 10, Format(Val(tAmt8), "########0.00"))    '8.5.2014

                ' Moving to the next record after the grid is updated keeps grdrow and the running
                ' sums in step with the sorted order.
                myrec.MoveNext()
            Loop
        End If

        ' The recordset is closed only if it is still open, as state 1 indicates. This covers both
        ' the normal end of the loop and a query that never returned rows.
        If Not IsNothing(myrec) Then
            If myrec.State = 1 Then myrec.Close()
            myrec = Nothing
        End If
        ' The last party is never closed inside the loop, so its TOTAL row is written here under
        ' the same rule of two or more products.
        If ginc > 1 Then
            ' ==================================== SUB  TOTAL PARTY ===========================
            If ogrdrow = 1 Then
                grdrow = myform.MSHFlexGrid1.Rows
            End If
            myform.MSHFlexGrid1.Rows = grdrow + 1
            grdrow = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = grdrow + 1
            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, "TOTAL : ")

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 1, Val(tQty1))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 2, Val(tQty2))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 3, Val(tQty3))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 4, Format(Val(tamt11), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 5, Format(Val(tamt21), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 6, Format(Val(tamt31), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 7, Val(tQty4))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 8
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 8, Format(Val(tamt41), "########0.00"))

            SQty = Val(tQty1) + Val(tQty2) + Val(tQty3) - Val(tQty4)
            tAmt8 = Val(tamt31) - Val(tamt41)
            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 9
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 9, Val(SQty))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 10
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 10, Format(Val(tAmt8), "########0.00"))
        End If
        ' A grand total is drawn only when at least two parties were listed. For a single party it
        ' would repeat the party total.
        If ogrdrow > 1 Then
            ' An empty row is added first, then the GRAND TOTAL row. All eleven of its cells get a
            ' yellow background instead of bold text.
            grdrow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = grdrow + 1
            grdrow = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = grdrow + 1

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 0, "GRAND TOTAL : ")

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 1, Val(taQty1))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 2, Val(taQty2))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 3, Val(taQty3))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 4, Format(Val(taAmt1), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 5, Format(Val(taAmt2), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 6, Format(Val(taAmt3), "########0.00"))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 7
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 7, Val(taQty4))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 8
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 8, Format(Val(taAmt4), "########0.00"))

            ' Uses the same net formulas as the party and product rows, applied to the overall
            ' sums: quantities plus free plus replacement minus credit quantity, and net amount
            ' minus credit amount.
            atnqty = Val(taQty1) + Val(taQty2) + Val(taQty3) - Val(taQty4)
            atnAmt = Val(taAmt3) - Val(taAmt4)
            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 9
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 9, Val(atnqty))

            myform.MSHFlexGrid1.Row = grdrow
            myform.MSHFlexGrid1.col = 10
            myform.MSHFlexGrid1.CellBackColor = Yellow
            myform.MSHFlexGrid1.set_TextMatrix(grdrow, 10, Format(Val(atnAmt), "########0.00"))
        End If


        ' One more row is appended at the end. FixedRows of 1 keeps the heading row in place while
        ' the grid is scrolled.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Col = 1
        ' The log entry stores the form caption and at most the first 200 characters of the report
        ' title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' procid is 0 when no progress window was opened, for example when letterformat is not 0
        ' or no rows were read.
        pmsCloseProcess(procid)
        ' myform was passed ByVal, so clearing it only drops this method's reference. The caller's
        ' form and the filled grid are unaffected.
        myform = Nothing
        myconnection.Close()
        myrec = Nothing
        GC.Collect()
    End Sub

End Class
