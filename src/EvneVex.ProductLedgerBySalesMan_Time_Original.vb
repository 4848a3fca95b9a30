' Fills myform's MSHFlexGrid1 with one salesman's road-challan ledger, reading the database
' through its own ADODB connection. The product rows come from the query passed in P_S, and the
' sub draws one of two grid layouts. The 9-column layout walks those rows in order and compares
' each one with the row after it, so that runs with the same product name and MRP share one grid
' line. The 12-column layout runs its own per-product queries for sale value, order-in quantity,
' company-order issue, sale quantity and opening balance. Either layout can be followed by a
' market-lift list of sales or transfer-out returns grouped by customer. The sub then shows the
' form, writes a user-log entry and closes the progress window.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' In the caller shown above, form11var receives one salesman pcode, C_BeforeAfter receives
    ''' cntr1, MarketLift cntr2, UseReadyStock cntr_25, P_S the product query, selectrate the rate
    ''' column expression, hhsale the bill result, qtype ik and Q_ucase cntr3. p_Dt1 and p_Dt2 are
    ''' the month-first date strings used inside # literals.
    ''' </summary>
    Public Sub ProductLedgerBySalesMan_Time_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal form11var As Object, ByVal C_BeforeAfter As Integer, ByVal MarketLift As Object, ByVal UseReadyStock As Object, ByVal P_S As Object, ByVal selectrate As Object, ByVal hhsale As String, ByVal qtype As Integer, ByVal Q_ucase As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        Dim ctr As Object
        Dim Salesman As String
        ' In VB.NET all three names here are Integer. row starts at 0 and is the grid row
        ' currently being written. procId keeps the progress-window handle between loop passes and
        ' is passed to pmsCloseProcess at the end.
        Dim noofcase, row, procId As Integer
        ' T_Sqty adds up sale quantities across consecutive product rows that are merged into one
        ' grid line, and is reset only when that line is written.
        Dim pno1, T_Sqty As Double
        ' Any failing statement is skipped and the next one runs. The open of P_S below is the
        ' only place where Err is checked explicitly.
        On Error Resume Next

        Dim oErrorLog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        Dim s, retSql, custName, toutRetSql, compOrderSql, qtyStr, mrpSql, billsUsed, statusMsg, toutMrpSql, saleStr, prodName As String
        Dim recPos, retCount As Integer
        Dim recPosL As Long
        Dim rate, totalAmt, returnQty, issueQty, qty, compQty, diffQty, saleQty, balQty, sQty, lamt, orderQty, amount, custCount, qtyTotal, custAmt, custQty, grandAmt, grandCount, balanceQty, opIssueQty, opBal, totalMrpAmt, saleAmt, totalSaleAmt, totalBalAmt, prodCount, orderCount, mrp As Double
        Dim recCount As Long
        Dim issueStr As Object
        ''''''record set''''''
        Dim Rs As New ADODB.Recordset
        Dim rsSaleAmt As New ADODB.Recordset
        Dim rsProducts As New ADODB.Recordset
        Dim rsOrderCount As New ADODB.Recordset
        Dim rsProdCount As New ADODB.Recordset
        Dim rsReturns As New ADODB.Recordset
        Dim rsCompOrder As New ADODB.Recordset
        Dim rsRate As New ADODB.Recordset
        Dim rscate As New ADODB.Recordset
        Dim rsProd As New ADODB.Recordset
        Dim rsSaleValue As New ADODB.Recordset
        Dim rsOrderIn As New ADODB.Recordset
        Dim rsCompIssue As New ADODB.Recordset
        Dim rsSaleQty As New ADODB.Recordset
        ''''''''''''''''''''''
        Dim Arr(12) As String
        Dim returnStr, balanceStr As Object
        Dim arr1(2) As String

        rsProdCount = Nothing
        rsProdCount = New ADODB.Recordset
        rsProdCount.Open("select count(*) as PCount from product", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        prodCount = 0
        prodCount = CDbl(rsProdCount.Fields("PCount").Value)
        rsProducts = Nothing
        rsProducts = New ADODB.Recordset
        ' Err is cleared first, so the check below sees only a failure of this open and not an
        ' earlier skipped error.
        Err.Clear()
        rsProducts.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A product query that fails to open shows the error text, closes the connection and
        ' leaves the grid with no rows or columns.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If
        ' MoveFirst runs only when there are rows. With an empty result neither product loop runs,
        ' and only headers and total lines are drawn.
        If rsProducts.RecordCount > 0 Then
            rsProducts.MoveFirst()
        End If

        ' With the caller's flags, the 12-column branch runs only when cntr_25 is 1 and cntr1 is
        ' 0. In that case the caller's product list carries only pno1 and prod, and that branch
        ' reads nothing else from it. Every other combination uses the 9-column layout, which
        ' needs the qwe2, qwe5, msale and noofcase fields.
        If UseReadyStock <> 1 Or C_BeforeAfter <> 0 Then
            ' row is a local that starts at 0, so the header is always drawn on entry.
            If row = 0 Then
                myform.MSHFlexGrid1.Rows = 2
                myform.MSHFlexGrid1.Cols = 9
                myform.MSHFlexGrid1.Fixedrows = 1
                Arr(1) = "PRODUCT NAME"
                myform.MSHFlexGrid1.ColWidth(0) = 3500
                myform.MSHFlexGrid1.ColAlignment(0) = 1
                myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
                Arr(2) = "AMT"
                myform.MSHFlexGrid1.ColWidth(1) = 1500
                myform.MSHFlexGrid1.ColAlignment(1) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7
                Arr(3) = "ISSUE"
                myform.MSHFlexGrid1.ColWidth(2) = 1200
                myform.MSHFlexGrid1.ColAlignment(2) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7
                Arr(4) = "RETURN"
                myform.MSHFlexGrid1.ColWidth(3) = 1500
                myform.MSHFlexGrid1.ColAlignment(3) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7
                Arr(5) = "SALE"
                myform.MSHFlexGrid1.ColWidth(4) = 1500
                myform.MSHFlexGrid1.ColAlignment(4) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7
                Arr(6) = "BALANCE"
                myform.MSHFlexGrid1.ColWidth(5) = 1500
                myform.MSHFlexGrid1.ColAlignment(5) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7
                Arr(7) = "MRP"
                myform.MSHFlexGrid1.ColWidth(6) = 1500
                myform.MSHFlexGrid1.ColAlignment(6) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7
                Arr(8) = "BALANCE AMT"
                myform.MSHFlexGrid1.ColWidth(7) = 1700
                myform.MSHFlexGrid1.ColAlignment(7) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7
                Arr(9) = "RATE"
                myform.MSHFlexGrid1.ColWidth(8) = 1500
                myform.MSHFlexGrid1.ColAlignment(8) = 7
                myform.MSHFlexGrid1.ColAlignmentFixed(8) = 7
                ' row doubles as the loop index here. Arr(1) to Arr(9) go into header columns 0 to
                ' 8, and row is set back to 1 afterwards for the first data line.
                For row = 1 To 9
                    myform.MSHFlexGrid1.TextMatrix(0, row - 1) = Arr(row)
                Next
                myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
                myform.Text = "|| Special Report Salesman Wise Road Challan Report ||"
                myform.Label3.Text = "Road Challan Salesman Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                row = 1
            End If
            totalAmt = 0
            billsUsed = ""
            ' When a bill result is present, row 1 is given to the BILLS USED text, and product
            ' lines start on row 2.
            If hhsale <> "" Then
                billsUsed = Sk_GetCompOrderBilldetails(constring, hhsale, 2)
                myform.MSHFlexGrid1.TextMatrix(row, 0) = "BILLS USED : " & billsUsed
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
            End If
            totalBalAmt = 0
            orderCount = 0
            rsOrderCount = Nothing
            rsOrderCount = New ADODB.Recordset
            rsOrderCount.Open("select count(*) as c_count from orderindetail", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rsOrderCount.Fields("c_count").Value) Then
                orderCount = CDbl(rsOrderCount.Fields("c_count").Value)
            End If
            ' Each pass handles one product row. The pass moves the cursor itself in the middle of
            ' the body, because the decisions about what to write depend on the row that comes
            ' next.
            Do While Not rsProducts.EOF
                recPos = rsProducts.AbsolutePosition
                recPosL = recPos
                s = "Road Challan SalesMan Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The progress window is opened on the first record only. Every later record asks
                ' pmsProcessStatus, and a True answer closes the connection and leaves the grid as
                ' far as it got, without showing the form or writing the log.
                If Val(recPosL) = 1 Then
                    procId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", s)
                ElseIf SK_ModGlobal.pmsProcessStatus(procId, "") Then
                    cn.Close()
                    Exit Sub
                End If
                statusMsg = "Gathering Information....."
                pno1 = CDbl(rsProducts.Fields("PNO1").Value)
                ' A blank or zero case size is forced to 1, so CaseConvFull never receives 0 as
                ' the case size.
                noofcase = Val(rsProducts.Fields("noofcase").Value & "")
                If noofcase = 0 Then
                    noofcase = 1
                End If
                ' rate is reset to 0 before the lookup, so a product with no stock row keeps 0 and
                ' its RATE cell stays blank.
                rate = 0
                If rsRate.State = 1 Then rsRate.Close()
                rsRate = Nothing
                rsRate = New ADODB.Recordset
                ' Stock rows are sorted by entdate descending, and only the first one is read, so
                ' the rate comes from the newest stock entry. selectrate is inserted as a column
                ' expression, for example purchaserate+Excise.
                rsRate.Open("select " & selectrate & " as Rate from stock where pno1 = " & LTrim(Str(pno1)) & " order by entdate desc", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(rsRate.Fields("rate").Value) Then
                    rate = CDbl(rsRate.Fields("rate").Value)
                Else
                    rate = 0
                End If
                mrpSql = "select distinct Mrp as M_Val from saledetail where ((invno in (select sale.invno from sale where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))"
                toutMrpSql = "select distinct Mrp as M_Val  from transferoutdetail where ((invno in (select transferout.invno from transferout where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno =" & LTrim(RTrim(Str(form11var))) & "))) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))"
                If rsCompOrder.State = 1 Then rsCompOrder.Close()
                rsCompOrder = Nothing
                rsCompOrder = New ADODB.Recordset
                ' Without a bill result, the issue quantity is quantity plus free from company
                ' orders in the date range for this salesman and product. With one, it covers only
                ' the company-order sno values listed in hhsale. The Mid pieces reorder CStr of
                ' the date into month-day-year, so 05/03/yyyy becomes #03-05-yyyy#.
                If hhsale = "" Then
                    compOrderSql = "select sum(quantity+free) as qwe1 from companyorderdetail where ((sno in (select companyorder.sno from companyorder where (date between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))"
                    rsCompOrder.Open(compOrderSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Else
                    compOrderSql = ""
                    compOrderSql = "select sum(quantity+free) as qwe1 from companyorderdetail where ((sno in (" & LTrim(hhsale) & ")) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))"
                    rsCompOrder.Open(compOrderSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If
                saleAmt = 0
                If rsSaleAmt.State = 1 Then rsSaleAmt.Close()
                rsSaleAmt = Nothing
                rsSaleAmt = New ADODB.Recordset
                If hhsale = "" Then
                    rsSaleAmt.Open("select sum(quantity*rate) as qwe51 from saledetail where ((invno in (select sale.invno from sale where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno =" & LTrim(RTrim(Str(form11var))) & "))) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Else
                    rsSaleAmt.Open("select sum(quantity*rate) as qwe51 from saledetail where (invno in (select temp.dstring from temp) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If
                amount = 0
                ' qwe5 is the product row's summed quantity times rate. It is added to totalAmt on
                ' every pass, including passes whose line is merged with the next one.
                amount = CDbl(rsProducts.Fields("qwe5").Value)
                totalAmt = totalAmt + amount
                orderQty = 0
                If Not IsDBNull(rsCompOrder.Fields("qwe1").Value) Then
                    orderQty = CDbl(rsCompOrder.Fields("qwe1").Value)
                End If
                qtyStr = ""
                sQty = 0
                If Not IsDBNull(rsProducts.Fields("qwe2").Value) Then
                    sQty = CDbl(rsProducts.Fields("qwe2").Value)
                End If
                qtyStr = ""
                ' sQty is added to the running T_Sqty before it is formatted. For two consecutive
                ' rows of the same product and MRP with 10 and then 5, nothing is written on the
                ' first pass and 15 is written on the second.
                T_Sqty = T_Sqty + sQty
                If Q_ucase = 1 Then
                    saleStr = CaseConvFull(noofcase, T_Sqty, 0)
                Else
                    saleStr = CStr(T_Sqty)
                End If
                compQty = orderQty
                If Q_ucase = 1 Then
                    issueStr = CaseConvFull(noofcase, compQty, 0)
                Else
                    issueStr = compQty
                End If
                lamt = 0
                qtyStr = ""
                ' diffQty is the issue quantity minus this row's sale quantity, and it fills the
                ' RETURN column. For issue 20 and sale 15 it is 5.
                diffQty = Val(orderQty) - Val(sQty)
                If Q_ucase = 1 Then
                    returnStr = CaseConvFull(noofcase, diffQty, 0)
                Else
                    returnStr = diffQty
                End If
                ' The name and the MRP, rounded to two decimals, are kept before MoveNext, because
                ' the tests below compare them with the fields of the row that comes next.
                prodName = rsProducts.Fields("prod").Value
                mrp = CDbl(Format(rsProducts.Fields("msale").Value, "######0.00"))
                rsProducts.MoveNext()
                ' A line is completed when the next row has a different product name, or the same
                ' name with a different MRP. Only then are the name and amount written. Until then
                ' the following rows land on the same grid row.
                If rsProducts.Fields("prod").Value = prodName And rsProducts.Fields("msale").Value <> Val(mrp) Or rsProducts.Fields("prod").Value <> prodName Then
                    myform.MSHFlexGrid1.TextMatrix(row, 0) = prodName
                    If amount <> 0 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 1) = Format(amount, "########0.00")
                    End If
                End If
                ' ISSUE is written only when the product name changes and not on an MRP change
                ' alone, so each run of one product shows the issue once.
                If rsProducts.Fields("prod").Value <> prodName Then
                    If orderQty <> 0 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 2) = issueStr
                    End If
                End If
                ' When C_BeforeAfter is 0, the SALE, BALANCE, RETURN and RATE columns are filled.
                ' When it is not 0, only name, amount, issue and MRP appear.
                If C_BeforeAfter = 0 Then
                    If rsProducts.Fields("prod").Value = prodName And rsProducts.Fields("msale").Value <> Val(mrp) Or rsProducts.Fields("prod").Value <> prodName Then
                        If sQty <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(row, 4) = saleStr
                        End If
                        T_Sqty = 0
                    End If
                    qty = 0
                    ' The balance uses only this row's sale quantity, not T_Sqty. For issue 20 and
                    ' sale 15 it is 5, and with rate 12 the BALANCE AMT cell shows 60.00.
                    balanceQty = orderQty - sQty
                    If Q_ucase = 1 Then
                        balanceStr = CaseConvFull(noofcase, balanceQty, 0)
                    Else
                        balanceStr = balanceQty
                    End If
                    If rsProducts.Fields("prod").Value <> prodName Then
                        arr1(0) = ""
                        arr1(1) = ""
                        If Q_ucase = 1 Then
                            ' In case units, a converted text longer than one character is split
                            ' on the hyphen and shown only when one of its two parts is above
                            ' zero. A one-character text is shown when it is not zero. A plain
                            ' quantity is shown whenever it is not zero.
                            If Len(balanceStr) > 1 Then
                                arr1 = Split(CStr(balanceStr), "-")
                                If Val(arr1(0)) > 0 Or Val(arr1(1)) > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(row, 5) = balanceStr
                                End If
                            ElseIf Val(balanceStr) <> 0 Then
                                myform.MSHFlexGrid1.TextMatrix(row, 5) = balanceStr
                            End If
                        ElseIf balanceQty <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(row, 5) = balanceStr
                        End If
                        arr1(0) = ""
                        arr1(1) = ""
                        ' The balance amount is added to totalBalAmt after it has been formatted
                        ' to two decimals. Each line therefore adds its rounded value and not the
                        ' raw product.
                        If Val(Val(balanceQty) * rate) <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(row, 7) = Format(Val(balanceQty) * rate, "#######0.00")
                            totalBalAmt = totalBalAmt + CDbl(Format(Val(balanceQty) * rate, "########.00"))
                        End If
                        If Q_ucase = 1 Then
                            If Len(returnStr) > 1 Then
                                arr1 = Split(CStr(returnStr), "-")
                                If Val(arr1(0)) > 0 Or Val(arr1(1)) > 0 Then
                                    myform.MSHFlexGrid1.TextMatrix(row, 3) = returnStr
                                End If
                            ElseIf Val(returnStr) <> 0 Then
                                myform.MSHFlexGrid1.TextMatrix(row, 3) = returnStr
                            End If
                        ElseIf Val(diffQty) <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(row, 3) = returnStr
                        End If
                        If rate <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(row, 8) = Format(rate, "#####0.00")
                        End If
                        ' These values are cleared only after a completed line. Within a merged
                        ' run they are recomputed from each row, so nothing carries over between
                        ' passes except T_Sqty.
                        compQty = 0
                        diffQty = 0
                        balanceQty = 0
                    End If
                End If
                ' The grid grows by one row only when a line is completed, under the same
                ' condition used for writing the name. This keeps row on the line that is still
                ' open during a merged run.
                If rsProducts.Fields("prod").Value = prodName And rsProducts.Fields("msale").Value <> Val(mrp) Or rsProducts.Fields("prod").Value <> prodName Then
                    If mrp <> 0 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 6) = Format(mrp, "#######0.00")
                    End If
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    row = row + 1
                End If
            Loop
            ' The total line sits one row below the last product line. Each bold cell is chosen by
            ' setting Col and Row first, because Cellfontbold acts on the current cell.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : "
            If totalAmt <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(row, 1) = Format(totalAmt, "########0.00")
            End If
            If totalBalAmt <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(row, 7) = Format(totalBalAmt, "########0.00")
            End If
        Else
            ' In the 12-column layout, each product's figures come from its own queries and not
            ' from the fields of the product list.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.Cols = 12
            myform.MSHFlexGrid1.Fixedrows = 1
            Arr(1) = "PRODUCT NAME"
            myform.MSHFlexGrid1.ColWidth(0) = 3500
            myform.MSHFlexGrid1.ColAlignment(0) = 1
            myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
            Arr(2) = "AMT"
            myform.MSHFlexGrid1.ColWidth(1) = 1500
            myform.MSHFlexGrid1.ColAlignment(1) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7
            Arr(3) = "OP BALANCE"
            myform.MSHFlexGrid1.ColWidth(2) = 1500
            myform.MSHFlexGrid1.ColAlignment(2) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7
            Arr(4) = "ISSUE"
            myform.MSHFlexGrid1.ColWidth(3) = 1000
            myform.MSHFlexGrid1.ColAlignment(3) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7
            Arr(5) = "OPBAL+ISSUE"
            myform.MSHFlexGrid1.ColWidth(4) = 1700
            myform.MSHFlexGrid1.ColAlignment(4) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7
            Arr(6) = "RETURN"
            myform.MSHFlexGrid1.ColWidth(5) = 1500
            myform.MSHFlexGrid1.ColAlignment(5) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7
            Arr(7) = "SALE"
            myform.MSHFlexGrid1.ColWidth(6) = 1500
            myform.MSHFlexGrid1.ColAlignment(6) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7
            Arr(8) = "BALANCE"
            myform.MSHFlexGrid1.ColWidth(7) = 1500
            myform.MSHFlexGrid1.ColAlignment(7) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7
            Arr(9) = "DEFAULT"
            myform.MSHFlexGrid1.ColWidth(8) = 1500
            myform.MSHFlexGrid1.ColAlignment(8) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(8) = 7
            Arr(10) = "MRP"
            myform.MSHFlexGrid1.ColWidth(9) = 1500
            myform.MSHFlexGrid1.ColAlignment(9) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(9) = 7
            Arr(11) = "BALANCE AMT"
            myform.MSHFlexGrid1.ColWidth(10) = 1700
            myform.MSHFlexGrid1.ColAlignment(10) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(10) = 7
            Arr(12) = "RATE"
            myform.MSHFlexGrid1.ColWidth(11) = 1500
            myform.MSHFlexGrid1.ColAlignment(11) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(11) = 7
            For row = 1 To 12
                myform.MSHFlexGrid1.TextMatrix(0, row - 1) = Arr(row)
            Next
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Text = "|| Product Wise Report For SalesMan Special Report ||"
            myform.Label3.Text = "Road Challan " & Salesman & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            totalAmt = 0
            billsUsed = ""
            ' row is set to 1, but each product line adds a grid row before writing. Without a
            ' bill result row 1 stays empty and the first product lands on row 2.
            row = 1
            If hhsale <> "" Then
                billsUsed = Sk_GetCompOrderBilldetails(constring, hhsale, 2)
                myform.MSHFlexGrid1.TextMatrix(row, 0) = "BILLS USED : " & billsUsed
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
            End If
            totalBalAmt = 0
            orderCount = 0
            rsOrderCount = Nothing
            rsOrderCount = New ADODB.Recordset
            rsOrderCount.Open("select count(*) as c_count from orderindetail", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rsOrderCount.Fields("c_count").Value) Then
                orderCount = CDbl(rsOrderCount.Fields("c_count").Value)
            End If
            totalMrpAmt = 0
            totalSaleAmt = 0
            recCount = rsProducts.RecordCount
            ' P_S now serves as a scratch SQL string for each per-product query. It is a ByVal
            ' copy, so the caller's query text does not change.
            Do While Not rsProducts.EOF
                pno1 = CDbl(rsProducts.Fields("pno1").Value)
                ' qtype 1 reads sale invoices and any other value reads transfer-out invoices.
                ' With a bill result, only sale invoices listed in the temp table are read, still
                ' within the date range.
                If hhsale = "" Then
                    If qtype = 1 Then
                        P_S = "select sum((saledetail.quantity+saledetail.freequantity+saledetail.repqty)*saledetail.rate) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & pno1 & " )"
                    Else
                        P_S = "select sum((transferoutdetail.quantity+transferoutdetail.freequantity+transferoutdetail.repqty)*transferoutdetail.rate) as amount from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1 in (" & pno1 & " )"
                    End If
                Else
                    P_S = "select sum((saledetail.quantity+saledetail.freequantity+saledetail.repqty)*saledetail.rate) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invno in(select temp.dstring from temp) and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & pno1 & " )"
                End If
                rsSaleValue = Nothing
                rsSaleValue = New ADODB.Recordset
                rsSaleValue.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The summed order-in quantity fills the RETURN column and also serves as
                ' returnQty in the DEFAULT figure below.
                P_S = "select sum(OrderIndetail.quantity+OrderIndetail.free)as isqty from OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno where OrderIn.salespersonno in(" & form11var & ") and OrderIn.date between # " & p_Dt1 & "# and # " & p_Dt2 & "# and OrderIndetail.pno1 in(" & pno1 & " )"
                rsOrderIn = Nothing
                rsOrderIn = New ADODB.Recordset
                rsOrderIn.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The summed company-order quantity is the ISSUE figure.
                P_S = "select sum(companyorderdetail.quantity+companyorderdetail.free)as isqty from companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno where companyorder.salespersonno in (" & form11var & ") and companyorder.date between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and companyorderdetail.pno1 in(" & pno1 & ")"
                rsCompIssue = Nothing
                rsCompIssue = New ADODB.Recordset
                rsCompIssue.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If hhsale = "" Then
                    If qtype = 1 Then
                        P_S = "select sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & pno1 & " )"
                    Else
                        P_S = "select sum(transferoutdetail.quantity+transferoutdetail.freequantity+transferoutdetail.repqty) as amount from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1 in (" & pno1 & " )"
                    End If
                Else
                    P_S = "select sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invno in(select temp.dstring from temp) and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & pno1 & " )"
                End If
                rsSaleQty = Nothing
                rsSaleQty = New ADODB.Recordset
                rsSaleQty.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                opBal = 0
                ' The opening balance is asked for with the period start date, the salesman and
                ' the product.
                opBal = Nk_OpennigBalance(cdt1, form11var, pno1, constring)
                ' A product gets a line only when its opening balance is not zero or one of the
                ' four sums is not Null. SUM over no matching rows returns Null, so a product with
                ' no activity and no opening balance is left out.
                If opBal <> 0 Or Not IsDBNull(rsSaleValue.Fields("amount").Value) Or Not IsDBNull(rsOrderIn.Fields("isqty").Value) Or Not IsDBNull(rsCompIssue.Fields("isqty").Value) Or Not IsDBNull(rsSaleQty.Fields("amount").Value) Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    row = row + 1
                    P_S = "select product.pname, product.noofcase from product where product.pno1 = " & pno1 & " "
                    rsProd = Nothing
                    rsProd = New ADODB.Recordset
                    rsProd.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    noofcase = Val(rsProd.Fields("noofcase").Value & "")
                    myform.MSHFlexGrid1.TextMatrix(row, 0) = rsProd.Fields("pname").Value
                    If noofcase = 0 Then
                        noofcase = 1
                    End If
                    If Not IsNothing(rsProd) Then
                        If rsProd.State = 1 Then
                            rsProd.Close()
                        End If
                        rsProd = Nothing
                    End If
                    If Not IsDBNull(rsSaleValue.Fields("amount").Value) Then
                        myform.MSHFlexGrid1.TextMatrix(row, 1) = rsSaleValue.Fields("amount").Value
                    Else
                        myform.MSHFlexGrid1.TextMatrix(row, 1) = 0
                    End If
                    ' The amount cell was set to 0 when the sum was Null, so adding the cell text
                    ' to totalSaleAmt counts such products as 0.
                    totalSaleAmt = totalSaleAmt + myform.MSHFlexGrid1.TextMatrix(row, 1)
                    If Q_ucase = 1 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 2) = CaseConvFull(noofcase, opBal, 0)
                    Else
                        myform.MSHFlexGrid1.TextMatrix(row, 2) = Val(opBal)
                    End If
                    If Q_ucase = 1 Then
                        If Not IsDBNull(rsOrderIn.Fields("isqty").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(row, 5) = CaseConvFull(noofcase, IIf(Not IsDBNull(rsOrderIn.Fields("isqty").Value), rsOrderIn.Fields("isqty").Value, 0), 0)
                        Else
                            myform.MSHFlexGrid1.TextMatrix(row, 5) = 0
                        End If
                    Else
                        If Not IsDBNull(rsOrderIn.Fields("isqty").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(row, 5) = rsOrderIn.Fields("isqty").Value
                        Else
                            myform.MSHFlexGrid1.TextMatrix(row, 5) = 0
                        End If
                    End If
                    If Not IsDBNull(rsOrderIn.Fields("isqty").Value) Then
                        returnQty = rsOrderIn.Fields("isqty").Value
                    Else
                        returnQty = 0
                    End If
                    If Q_ucase = 1 Then
                        If Not IsDBNull(rsCompIssue.Fields("isqty").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(row, 3) = CaseConvFull(noofcase, IIf(Not IsDBNull(rsCompIssue.Fields("isqty").Value), rsCompIssue.Fields("isqty").Value, 0), 0)
                        End If
                    ElseIf Not IsDBNull(rsCompIssue.Fields("isqty").Value) Then
                        myform.MSHFlexGrid1.TextMatrix(row, 3) = rsCompIssue.Fields("isqty").Value
                    End If
                    If Not IsDBNull(rsCompIssue.Fields("isqty").Value) Then
                        issueQty = rsCompIssue.Fields("isqty").Value
                    Else
                        issueQty = 0
                    End If
                    opIssueQty = 0
                    ' OPBAL+ISSUE is the issue plus the opening balance. An opening balance of 4
                    ' and an issue of 10 give 14.
                    opIssueQty = IIf(Not IsDBNull(issueQty), issueQty, 0) + opBal
                    If Q_ucase = 1 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 4) = CaseConvFull(noofcase, opIssueQty, 0)
                    Else
                        myform.MSHFlexGrid1.TextMatrix(row, 4) = Val(opIssueQty)
                    End If
                    If Q_ucase = 1 Then
                        If Not IsDBNull(rsSaleQty.Fields("amount").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(row, 6) = CaseConvFull(noofcase, rsSaleQty.Fields("amount").Value, 0)
                        Else
                            myform.MSHFlexGrid1.TextMatrix(row, 6) = 0
                        End If
                    Else
                        If Not IsDBNull(rsSaleQty.Fields("amount").Value) Then
                            myform.MSHFlexGrid1.TextMatrix(row, 6) = rsSaleQty.Fields("amount").Value
                        Else
                            myform.MSHFlexGrid1.TextMatrix(row, 6) = 0
                        End If
                    End If
                    If Not IsDBNull(rsSaleQty.Fields("amount").Value) Then
                        saleQty = rsSaleQty.Fields("amount").Value
                    Else
                        saleQty = 0
                    End If
                    If Q_ucase = 1 Then
                        myform.MSHFlexGrid1.TextMatrix(row, 7) = CaseConvFull(noofcase, Val(opIssueQty) - Val(saleQty), 0)
                    Else
                        myform.MSHFlexGrid1.TextMatrix(row, 7) = Val(opIssueQty) - Val(saleQty)
                    End If
                    ' BALANCE is OPBAL+ISSUE minus the sale quantity. With 14 and a sale of 9 it
                    ' is 5.
                    balQty = Val(opIssueQty) - Val(saleQty)
                    If Q_ucase = 1 Then
                        ' DEFAULT is the order-in quantity minus the balance. With 3 returned and
                        ' a balance of 5 it shows -2.
                        myform.MSHFlexGrid1.TextMatrix(row, 8) = CaseConvFull(noofcase, Val(IIf(Not IsDBNull(returnQty), returnQty, 0)) - Val(balQty), 0)
                    Else
                        myform.MSHFlexGrid1.TextMatrix(row, 8) = Val(IIf(Not IsDBNull(returnQty), returnQty, 0)) - Val(balQty)
                    End If
                    ' The MRP is taken from the first stock row that the database returns for the
                    ' product, because this query has no ordering.
                    P_S = "select stock.mrp as mrp from stock where stock.pno1 in(" & pno1 & ")"
                    rsProd = Nothing
                    rsProd = New ADODB.Recordset
                    rsProd.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    myform.MSHFlexGrid1.TextMatrix(row, 9) = rsProd.Fields("mrp").Value
                    If Not IsNothing(rsProd) Then
                        If rsProd.State = 1 Then
                            rsProd.Close()
                        End If
                        rsProd = Nothing
                    End If
                    ' The rate comes from the newest stock entry by entdate, the same lookup as in
                    ' the 9-column layout, and is left blank when it is Null.
                    P_S = "select " & selectrate & " as Rate from stock where pno1 = " & LTrim(Str(pno1)) & " order by entdate desc"
                    rsProd = Nothing
                    rsProd = New ADODB.Recordset
                    rsProd.Open(P_S, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not IsDBNull(rsProd.Fields("rate").Value) Then
                        myform.MSHFlexGrid1.TextMatrix(row, 11) = rsProd.Fields("rate").Value
                    End If
                    If Not IsNothing(rsProd) Then
                        If rsProd.State = 1 Then
                            rsProd.Close()
                        End If
                        rsProd = Nothing
                    End If
                    ' BALANCE AMT is the MRP cell times the balance. For MRP 20 and balance 5 it
                    ' is 100, and the same value is added to totalMrpAmt.
                    myform.MSHFlexGrid1.TextMatrix(row, 10) = Val(myform.MSHFlexGrid1.TextMatrix(row, 9)) * Val(balQty)
                    totalMrpAmt = totalMrpAmt + Val(myform.MSHFlexGrid1.TextMatrix(row, 9)) * Val(balQty)
                End If
                ' The four per-product recordsets are closed and released on every pass, whether
                ' or not the product got a line.
                If Not IsNothing(rsOrderIn) Then
                    If rsOrderIn.State = 1 Then
                        rsOrderIn.Close()
                    End If
                    rsOrderIn = Nothing
                End If
                If Not IsNothing(rsSaleValue) Then
                    If rsSaleValue.State = 1 Then
                        rsSaleValue.Close()
                    End If
                    rsSaleValue = Nothing
                End If
                If Not IsNothing(rsCompIssue) Then
                    If rsCompIssue.State = 1 Then
                        rsCompIssue.Close()
                    End If
                    rsCompIssue = Nothing
                End If
                If Not IsNothing(rsSaleQty) Then
                    If rsSaleQty.State = 1 Then
                        rsSaleQty.Close()
                    End If
                    rsSaleQty = Nothing
                End If
                rsProducts.MoveNext()
            Loop
            ' The first total line sits two rows below the last product, with yellow cells for the
            ' label, the sale amount total and the MRP-based balance total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            row = row + 2
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : "
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(row, 1) = Format(Val(totalSaleAmt), "########0.00")
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(row, 10) = Format(Val(totalMrpAmt), "########0.00")
            ' This second total line reads totalAmt and totalBalAmt. Both stay 0 in this layout,
            ' so its amount cells stay empty.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.Row = row
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : "
            If totalAmt <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(row, 1) = Format(totalAmt, "########0.00")
            End If
            If totalBalAmt <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(row, 7) = Format(totalBalAmt, "########0.00")
            End If
        End If
        ' The market-lift section is added after either layout when MarketLift is 1. Its header
        ' row puts party or product, batch, dates, MRP, rate, quantity and amount into columns 0
        ' and 2 to 8.
        If Val(MarketLift) = 1 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
            myform.MSHFlexGrid1.TextMatrix(row, 0) = "MARKET LIFT : "
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
            myform.MSHFlexGrid1.TextMatrix(row, 0) = "PARTY / PRODUCT"
            myform.MSHFlexGrid1.TextMatrix(row, 2) = "BATCH NO"
            myform.MSHFlexGrid1.TextMatrix(row, 3) = "MFG "
            myform.MSHFlexGrid1.TextMatrix(row, 4) = "EXP "
            myform.MSHFlexGrid1.TextMatrix(row, 5) = "MRP "
            myform.MSHFlexGrid1.TextMatrix(row, 6) = "RATE "
            myform.MSHFlexGrid1.TextMatrix(row, 7) = "QTY "
            myform.MSHFlexGrid1.TextMatrix(row, 8) = "AMT "
            ' When C_BeforeAfter is 1, the section gets 15 empty rows and a yellow TOTAL row with
            ' no figures.
            If C_BeforeAfter = 1 Then
                For ctr = 1 To 15
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    row = row + 1
                Next
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Row = row
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : "
            Else
                grandAmt = 0
                grandCount = 0
                If hhsale = "" Then
                    rsCompOrder = Nothing
                    rsCompOrder = New ADODB.Recordset
                    rsCompOrder.Open("select sum(quantity+free) as qwe1 from companyorderdetail where ((sno in (select companyorder.sno from companyorder where (date between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(pno1))) & "))", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' Without a bill result, qtype picks the returns. Values 3 and 1 both read
                    ' sales returns on invoices of this salesman in the range, and only 1 sorts
                    ' them by party name. A value of 2 reads transfer-out returns.
                    If qtype = 3 Then
                        retSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+salesreturndetail.quantityfree) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode   where ((invno in (select sale.invno from sale where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
                        toutRetSql = "select toutreturndetail.pno1,toutreturndetail.batchno,toutreturndetail.expdate,toutreturndetail.mrp,toutreturndetail.rate1,(toutreturndetail.quantity+toutreturndetail.quantityfree) as Qty,toutreturndetail.amount,product.pname,party.pname as Customer from ((toutreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode   where ((invno in (select sale.invno from sale where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
                        rsReturns = Nothing
                        rsReturns = New ADODB.Recordset
                        rsReturns.Open(retSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ElseIf qtype = 1 Then
                        retSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+salesreturndetail.quantityfree) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode   where ((invno in (select sale.invno from sale where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & "))))) ORDER BY PARTY.PNAME"
                        rsReturns = Nothing
                        rsReturns = New ADODB.Recordset
                        rsReturns.Open(retSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ElseIf qtype = 2 Then
                        retSql = "select toutreturndetail.pno1,toutreturndetail.batchno,toutreturndetail.expdate,toutreturndetail.mrp,toutreturndetail.rate1,(toutreturndetail.quantity+toutreturndetail.quantityfree) as Qty,toutreturndetail.amount,product.pname,party.pname as Customer from ((toutreturndetail inner join product on toutreturndetail.pno1 = product.pno1)left join transferout on toutreturndetail.creditno = transferout.invno) left join Party on transferout.pcode = party.pcode   where ((transferout.invno in (select transferout.invno from transferout where (invdate between #" & Mid(CStr(cdt1), 4, 2) & "-" & Mid(CStr(cdt1), 1, 2) & "-" & Mid(CStr(cdt1), 7, 4) & "# and #" & Mid(CStr(cdt2), 4, 2) & "-" & Mid(CStr(cdt2), 1, 2) & "-" & Mid(CStr(cdt2), 7, 4) & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
                        rsReturns = Nothing
                        rsReturns = New ADODB.Recordset
                        rsReturns.Open(retSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    End If
                Else
                    ' With a bill result, the list holds the sales returns whose credit number
                    ' matches an invoice listed in the temp table.
                    retSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+salesreturndetail.quantityfree) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode  where ( sale.invno in (select temp.dstring from temp))"
                    rsReturns = Nothing
                    rsReturns = New ADODB.Recordset
                    rsReturns.Open(retSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If
                retCount = 0
                ' The static cursor supplies RecordCount, and a count of 0 leaves the section with
                ' only its header.
                retCount = rsReturns.RecordCount
                If retCount > 0 Then
                    rsReturns.MoveFirst()
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    row = row + 1
                    custName = ""
                    custCount = 0
                    custAmt = 0
                    custQty = 0
                    qtyTotal = 0
                    Do While Not rsReturns.EOF
                        ' A change of customer starts a new group. The previous group gets a
                        ' subtotal line only when it had more than one return, and the new
                        ' customer's name goes on a yellow row of its own. For customers A, A, B,
                        ' a TOTAL : 2 line follows the two A lines. Only the qtype 1 list is
                        ' sorted by party, so otherwise one customer can open more than one group.
                        If custName <> rsReturns.Fields("customer").Value Then
                            If custCount > 1 Then
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.Row = row
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : " & custCount
                                myform.MSHFlexGrid1.Col = 8
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myform.MSHFlexGrid1.TextMatrix(row, 8) = Format(custAmt, "#####0.00")
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                row = row + 1
                            End If
                            custCount = 0
                            custAmt = 0
                            myform.MSHFlexGrid1.TextMatrix(row, 0) = rsReturns.Fields("customer").Value
                            myform.MSHFlexGrid1.Row = row
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            row = row + 1
                            custName = rsReturns.Fields("customer").Value
                        End If
                        myform.MSHFlexGrid1.TextMatrix(row, 0) = rsReturns.Fields("pname").Value
                        myform.MSHFlexGrid1.ColAlignmentBand(1, 1) = 1
                        myform.MSHFlexGrid1.TextMatrix(row, 2) = rsReturns.Fields("batchno").Value
                        myform.MSHFlexGrid1.TextMatrix(row, 3) = " "
                        myform.MSHFlexGrid1.TextMatrix(row, 4) = IIf(Not IsDBNull(rsReturns.Fields("expdate").Value), rsReturns.Fields("expdate").Value, "")
                        myform.MSHFlexGrid1.TextMatrix(row, 5) = Format(rsReturns.Fields("mrp").Value, "#####0.00")
                        myform.MSHFlexGrid1.TextMatrix(row, 6) = Format(rsReturns.Fields("rate1").Value, "#####0.00")
                        qtyStr = ""
                        qty = rsReturns.Fields("qty").Value
                        If Q_ucase = 1 Then
                            rsProd = New ADODB.Recordset
                            ' In case units, each return line looks up its product's case size
                            ' with a parameterised command, and a zero size is forced to 1 as
                            ' above.
                            rsProd.Open(Rpt_CmdT(cn, "select product.noofcase from product where product.pno1 = ?", rsReturns.Fields("pno1").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            noofcase = Val(rsProd.Fields("noofcase").Value & "")
                            rsProd.Close()
                            If noofcase = 0 Then
                                noofcase = 1
                            End If
                            qtyStr = CaseConvFull(noofcase, qty, 0)
                        Else
                            qtyStr = CStr(qty)
                        End If
                        myform.MSHFlexGrid1.TextMatrix(row, 7) = qtyStr
                        myform.MSHFlexGrid1.TextMatrix(row, 8) = Format(rsReturns.Fields("amount").Value, "#####0.00")
                        ' Each amount is rounded to two decimals through Format before it is added
                        ' to the customer and grand totals.
                        grandAmt = grandAmt + CDbl(Format(rsReturns.Fields("amount").Value, "#####0.00"))
                        custAmt = custAmt + CDbl(Format(rsReturns.Fields("amount").Value, "#####0.00"))
                        custCount = custCount + 1
                        grandCount = grandCount + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1
                        rsReturns.MoveNext()
                    Loop
                    ' The last customer's subtotal is written after the loop, under the same
                    ' more-than-one rule used when the customer changes.
                    If custCount > 1 Then
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(row, 0) = "TOTAL : " & custCount
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(row, 8) = Format(custAmt, "#####0.00")
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1
                    End If
                    ' A grand total line is added only when more than one return was listed in
                    ' total.
                    If grandCount > 1 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1
                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(row, 0) = "GRAND TOTAL : " & grandCount
                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.TextMatrix(row, 8) = Format(grandAmt, "#####0.00")
                    End If
                End If
            End If
        End If
        ' One spare row is added and the current cell is set to row 1, column 1 before the form is
        ' shown.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1
        myform.Show()
        ' The user log records the form caption and at most the first 200 characters of the report
        ' label.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(procId)
        cn.Close()
        Rs = Nothing
        rsSaleAmt = Nothing
        rsProducts = Nothing
        rsOrderCount = Nothing
        rsProdCount = Nothing
        rsReturns = Nothing
        rsCompOrder = Nothing
        rsRate = Nothing
        rscate = Nothing
        rsProd = Nothing
        rsSaleValue = Nothing
        rsOrderIn = Nothing
        rsCompIssue = Nothing
        rsSaleQty = Nothing
        ' A garbage collection is forced after all recordset references have been set to Nothing.
        GC.Collect()
    End Sub

End Class
