' Builds a pending purchase order report in myform's grid. For each company and product ordered in
' the period, it sets ordered quantity and amount against what has been received and shows the
' difference. One grouped query gives the ordered figures. For each row,
' AS_GetDataFromPurchaseTIN_220511 is then called twice, or four times with includeTin, to fetch
' the received quantity and amount. Company and grand totals are kept in local counters while rows
' are appended, so the rows must arrive sorted by company name. With grpCmp set, each company gets
' a highlighted heading row and, when it has more than one item, a subtotal row.
Partial Public Class EvneVex

    Private Sub AS_CompanyWise_PendingPurchaseOrder_220511(ByVal myform As Object, _
                          ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, _
                          ByVal cdt2 As Date, ByVal cCode As String, ByVal pcode As String, Optional ByVal grpCmp As Boolean = False, _
                           Optional ByVal includeTin As Boolean = False, Optional ByVal SearchOn As String = "sdate", Optional ByVal LoginOperator As String = "", _
                           Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors are not raised, so a failing grid or field statement is simply skipped. The query
        ' open below checks Err itself.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        Dim procId As Integer, rowCount As Integer, absPos As Integer, rptTitle As String, strSql As String, compItems As Long, compOrdQty As Long, ibd As Double
        Dim compRecQty As Double, compPendQty As Double, compOrdAmt As Double, compRecAmt As Double, compPendAmt As Double, totItems As Long, totOrdQty As Long, totRecQty As Double
        Dim totPendQty As Double, totOrdAmt As Double, totRecAmt As Double, totPendAmt As Double, statusMsg As String, recPos As Long
        Dim rsAny As New ADODB.Recordset
        ' LetterFormat 0 shows the form while it fills; any other value keeps it hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Label3 keeps its font name and size but becomes bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        If grpCmp Then
            myform.Label3.Text = "Pending Purchase Order Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Pending Purchase Order From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "Pending Purchase Order Report"

        With myform
            With .MSHFlexGrid1
                ' In grouped mode row 1 stays empty, so the first company heading lands on row 2,
                ' which is the row selected at the end.
                If grpCmp Then
                    .Rows = 2
                Else
                    .Rows = 1
                End If
                ' The grid has eleven columns: 0 company name, 1 (headed PCODE but filled with
                ' product.pno), 2 pno1, 3 company heading or product name, 4 packing, and 5 to 10
                ' for quantities and amounts. Alignment 1 left-aligns the text columns and 7
                ' right-aligns the figures.
                .set_Cols(11)
                .set_TextMatrix(0, 0, "COMPANY NAME")
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)
                .set_ColWidth(0, 2000)
                .set_TextMatrix(0, 1, "PCODE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 1000)
                .set_TextMatrix(0, 2, "PNO1")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentFixed(2, 1)
                .set_ColWidth(2, 800)
                .set_TextMatrix(0, 3, "COMPANY / PRODUCT")
                .set_ColAlignment(3, 1)
                .set_ColAlignmentFixed(3, 1)
                .set_ColWidth(3, 2500)
                .set_TextMatrix(0, 4, "PACKING")
                .set_ColAlignment(4, 1)
                .set_ColAlignmentFixed(4, 1)
                .set_ColWidth(4, 1000)
                .set_TextMatrix(0, 5, "ORD QTY")
                .set_ColAlignment(5, 7)
                .set_ColAlignmentFixed(5, 7)
                .set_ColWidth(5, 1200)
                .set_TextMatrix(0, 6, "REC QTY")
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)
                .set_ColWidth(6, 1200)
                .set_TextMatrix(0, 7, "PEND QTY")
                .set_ColAlignment(7, 7)
                .set_ColAlignmentFixed(7, 7)
                .set_ColWidth(7, 1200)
                .set_TextMatrix(0, 8, "ORD AMT")
                .set_ColAlignment(8, 7)
                .set_ColAlignmentFixed(8, 7)
                .set_ColWidth(8, 1600)
                .set_TextMatrix(0, 9, "REC AMT")
                .set_ColAlignment(9, 7)
                .set_ColAlignmentFixed(9, 7)
                .set_ColWidth(9, 1600)
                .set_TextMatrix(0, 10, "PEND AMT")
                .set_ColAlignment(10, 7)
                .set_ColAlignmentFixed(10, 7)
                .set_ColWidth(10, 1600)

                Dim orderBy As String
                orderBy = ""
                orderBy = "order by party.pname, product.pname"
                ' The query sums ordered quantity plus free quantity (a null free counts as 0) and
                ' ordered amount per company and product, for orders dated in the range. Date
                ' literals are written month first between # signs. cCode and pcode go straight
                ' into the IN lists, so each must be a non-empty comma-separated list in SQL
                ' literal form. The sort by company name is what the heading and subtotal breaks
                ' below depend on.
                strSql = _
                             "SELECT party.pname AS CompanyName, companyorder.pcode, product.pname, product.pno1,product.pno, " & _
                             " SUM(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) AS OrdQty, SUM(companyorderdetail.amount) AS OrdAmt, " & _
                             " product.pack1, product.pack2 FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) " & _
                             "RIGHT OUTER JOIN (party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) ON companyorderdetail.sno = companyorder.sno) " & _
                             "where companyorder.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  companyorder.pcode in (" & cCode & ") " & _
                             "and companyorderdetail.pno1 in (" & pcode & ") " & _
                             "GROUP BY party.pname, companyorder.pcode, product.pname, product.pno1,product.pno, product.pack1, product.pack2 " & orderBy

                If rsAny.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsAny.Close()
                End If
                rsAny = Nothing
                rsAny = New ADODB.Recordset
                '~~> Opening Recordset.
                Err.Clear()
                rsAny.Open(strSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
                If Err.Number <> 0 Then
                    MsgBox(Err.Description)
                    If CN.State = ADODB.ObjectStateEnum.adStateOpen Then CN.Close()
                    Exit Sub
                End If
                Dim lastComp As String
                lastComp = ""
                compItems = 0
                compOrdQty = 0 : compRecQty = 0 : compPendQty = 0 : compOrdAmt = 0 : compRecAmt = 0 : compPendAmt = 0
                totItems = 0 : totOrdQty = 0 : totRecQty = 0 : totPendQty = 0 : totOrdAmt = 0 : totRecAmt = 0 : totPendAmt = 0
                ' A static cursor is used, so RecordCount holds the real row count. With no rows
                ' the loop is skipped and no totals appear.
                If rsAny.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rsAny.RecordCount > 0 Then
                    Do Until rsAny.EOF
                        ' AbsolutePosition is 1 only on the first row, so the progress window is
                        ' created once and every later row polls it. When pmsProcessStatus returns
                        ' True the run stops at once, skipping the totals, the user log and
                        ' pmsCloseProcess.
                        absPos = rsAny.AbsolutePosition : recPos = absPos
                        rptTitle = "Pending Purchase Order From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(recPos) = 1 Then
                            procId = pmsSetProcess("Please Wait !!! Preparing Report.....", rptTitle)
                        Else
                            If pmsProcessStatus(procId, "") Then
                                rsAny.Close()
                                CN.Close()
                                Exit Sub
                            End If
                        End If
                        statusMsg = "Gathering Information....."

                        If grpCmp Then
                            ' A heading row is added whenever the company name changes, and a null
                            ' name is shown and compared as "BLANK". In grouped mode rowCount
                            ' counts these headings, not items.
                            If lastComp = "" Or lastComp <> IIf(IsDBNull(rsAny.Fields("CompanyName").Value), "BLANK", rsAny.Fields("CompanyName").Value) Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rsAny.Fields("CompanyName").Value), "BLANK", rsAny.Fields("CompanyName").Value))
                                .Row = .Rows - 1
                                .Col = 3
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True

                                lastComp = IIf(IsDBNull(rsAny.Fields("CompanyName").Value), "BLANK", rsAny.Fields("CompanyName").Value)
                                compItems = 0
                                compOrdQty = 0 : compRecQty = 0 : compPendQty = 0 : compOrdAmt = 0 : compRecAmt = 0 : compPendAmt = 0
                                rowCount = rowCount + 1
                            End If
                        End If

                        ' Column 0 repeats the company name on every item row. In grouped mode it
                        ' is hidden at the end, because the heading rows show the name instead.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(rsAny.Fields("CompanyName").Value), "BLANK", rsAny.Fields("CompanyName").Value))
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rsAny.Fields("pno").Value), "", rsAny.Fields("pno").Value))
                        .set_TextMatrix(.Rows - 1, 2, rsAny.Fields("pno1").Value)
                        .set_TextMatrix(.Rows - 1, 3, rsAny.Fields("pname").Value)
                        .set_TextMatrix(.Rows - 1, 4, rsAny.Fields("pack1").Value & " X " & rsAny.Fields("pack2").Value)
                        .set_TextMatrix(.Rows - 1, 5, rsAny.Fields("ordQty").Value)
                        ' Each figure is added both to the company counters, which are cleared at
                        ' every company change, and to the grand totals, which run over the whole
                        ' report.
                        compOrdQty = compOrdQty + rsAny.Fields("ordqty").Value
                        totOrdQty = totOrdQty + rsAny.Fields("ordqty").Value
                        ibd = 0
                        ' Received quantity is billed plus free quantity from purchasedetail for
                        ' this product and company, with SearchOn passed through. With includeTin,
                        ' transfer-in quantity is added to it. For example, 100 ordered and 60
                        ' received shows 40 pending; receipts above the order give a negative
                        ' pending figure.
                        ibd = AS_GetDataFromPurchaseTIN_220511(rsAny.Fields("pno1").Value, rsAny.Fields("pcode").Value, "purchasedetail", "SUM(purchasedetail.qtybilled + iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree))", SearchOn, constring)
                        If includeTin Then
                            ibd = ibd + AS_GetDataFromPurchaseTIN_220511(rsAny.Fields("pno1").Value, rsAny.Fields("pcode").Value, "transferindetail", "SUM(transferindetail.qtybilled + iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree))", SearchOn, constring)
                        End If
                        .set_TextMatrix(.Rows - 1, 6, ibd)
                        compRecQty = compRecQty + ibd
                        totRecQty = totRecQty + ibd

                        .set_TextMatrix(.Rows - 1, 7, rsAny.Fields("ordQty").Value - ibd)
                        compPendQty = compPendQty + rsAny.Fields("ordQty").Value - ibd
                        totPendQty = totPendQty + rsAny.Fields("ordQty").Value - ibd
                        .set_TextMatrix(.Rows - 1, 8, Format(rsAny.Fields("ordamt").Value, "#0.00"))
                        compOrdAmt = compOrdAmt + rsAny.Fields("ordamt").Value
                        totOrdAmt = totOrdAmt + rsAny.Fields("ordamt").Value

                        ' Received amount is fetched the same way from the total columns. Pending
                        ' amount is ordered amount minus received amount, to two decimals; for
                        ' example, 1500 ordered less 900 received gives 600.00.
                        ibd = AS_GetDataFromPurchaseTIN_220511(rsAny.Fields("pno1").Value, rsAny.Fields("pcode").Value, "purchasedetail", "SUM(purchasedetail.total)", SearchOn, constring)
                        If includeTin Then
                            ibd = ibd + AS_GetDataFromPurchaseTIN_220511(rsAny.Fields("pno1").Value, rsAny.Fields("pcode").Value, "transferindetail", "SUM(transferindetail.total)", SearchOn, constring)
                        End If
                        .set_TextMatrix(.Rows - 1, 9, Format(ibd, "#0.00"))
                        compRecAmt = compRecAmt + ibd
                        totRecAmt = totRecAmt + ibd

                        .set_TextMatrix(.Rows - 1, 10, Format(rsAny.Fields("ordamt").Value - ibd, "#0.00"))
                        compPendAmt = compPendAmt + rsAny.Fields("ordamt").Value - ibd
                        totPendAmt = totPendAmt + rsAny.Fields("ordamt").Value - ibd
                        compItems = compItems + 1
                        totItems = totItems + 1
                        ' Outside grouped mode rowCount counts item rows, so the grand total
                        ' appears only with two or more items.
                        If Not grpCmp Then
                            rowCount = rowCount + 1
                        End If

                        ' After moving on, the next row's company (or "" at the end) is compared
                        ' with the current one to decide whether this company's block is finished.
                        ' This look-ahead lets the subtotal be written before the next heading.
                        rsAny.MoveNext()
                        If grpCmp Then
                            Dim tmpComp As String : tmpComp = ""
                            If rsAny.EOF Then
                                tmpComp = ""
                            Else
                                tmpComp = IIf(IsDBNull(rsAny.Fields("CompanyName").Value), "BLANK", rsAny.Fields("CompanyName").Value)
                            End If
                            If lastComp <> tmpComp Then
                                ' A company with a single item gets no subtotal row; in either
                                ' case the company counters are cleared. For example, three items
                                ' for one company end with "COMP TOTAL : 3" under them.
                                If compItems > 1 Then
                                    .Rows = .Rows + 1
                                    ' Cell formatting applies to the cell at the current Row and
                                    ' Col, so each cell is selected before it is made bold.
                                    .ROW = .Rows - 1
                                    .col = 3
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 3, "COMP TOTAL : " & compItems)

                                    .ROW = .Rows - 1
                                    .col = 5
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 5, CStr(compOrdQty))

                                    .ROW = .Rows - 1
                                    .col = 6
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 6, CStr(compRecQty))

                                    .ROW = .Rows - 1
                                    .col = 7
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 7, CStr(compPendQty))

                                    .ROW = .Rows - 1
                                    .col = 8
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 8, Format(compOrdAmt, "#0.00"))

                                    .ROW = .Rows - 1
                                    .col = 9
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 9, Format(compRecAmt, "#0.00"))

                                    .ROW = .Rows - 1
                                    .col = 10
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 10, Format(compPendAmt, "#0.00"))

                                    .Row = .Rows - 1
                                    .Col = 3
                                    .CellFontBold = True
                                    .CellFontItalic = True

                                    .Col = 5
                                    .CellFontItalic = True

                                    .Col = 6
                                    .CellFontItalic = True

                                    .Col = 7
                                    .CellFontItalic = True

                                    .Col = 8
                                    .CellFontItalic = True

                                    .Col = 9
                                    .CellFontItalic = True

                                    .Col = 10
                                    .CellFontItalic = True

                                End If
                                compItems = 0
                                compOrdQty = 0 : compRecQty = 0 : compPendQty = 0 : compOrdAmt = 0 : compRecAmt = 0 : compPendAmt = 0
                            End If
                        End If
                    Loop
                End If
                ' A grand total needs two or more company headings in grouped mode, or two or more
                ' items otherwise. Three rows are added and the totals go in the middle one,
                ' leaving a blank row on either side. With 10 rows the grid grows to 13 and the
                ' total sits on row 11.
                If rowCount > 1 Then
                    .Rows = .Rows + 3
                    ' Grouped mode puts the label in column 3 because column 0 is hidden below.
                    If grpCmp Then
                        .set_TextMatrix(.Rows - 2, 3, "G TOTAL : " & totItems)
                        .Row = .Rows - 2
                        .Col = 3
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                    Else
                        .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & totItems)
                        .Row = .Rows - 2
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                    End If
                    .set_TextMatrix(.Rows - 2, 5, CStr(totOrdQty))
                    .set_TextMatrix(.Rows - 2, 6, CStr(totRecQty))
                    .set_TextMatrix(.Rows - 2, 7, CStr(totPendQty))
                    .set_TextMatrix(.Rows - 2, 8, Format(totOrdAmt, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 9, Format(totRecAmt, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 10, Format(totPendAmt, "#0.00"))

                    .Row = .Rows - 2
                    .Col = 5
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 6
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 7
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 8
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 9
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 10
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                End If

                ' With column 0 hidden, the company name shows only on the heading rows.
                If grpCmp Then
                    .set_ColWidth(0, 0)
                End If
                ' Row 0 stays fixed as the header. The starting cell is the first company heading
                ' in grouped mode, or the first item otherwise.
                .FixedCols = 0
                .FixedRows = 1
                If grpCmp Then
                    .Col = 3
                    .Row = 2
                Else
                    .Col = 0
                    .Row = 1
                End If
            End With

            ' The log entry uses the window title and at most the first 200 characters of the
            ' label text.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' If the recordset had no rows, procId was never set and still holds 0.
            pmsCloseProcess(procId)
        End With
        CN.Close()

        rsAny = Nothing
        GC.Collect()

    End Sub


End Class
