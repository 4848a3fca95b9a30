' Builds the same pending purchase order grid as the report above but splits each product by
' batch. The order query joins stock on product and batch number, and received quantity and amount
' come from AS_GetDataFromPurchaseTIN_withbat for each product, batch and company. Rows are
' appended in one pass over results sorted by company, product and batch, while company counters
' and grand-total counters run together. With grpCmp, company heading and subtotal rows break the
' list, and column 0 is hidden. The batch column moves every figure one place right, to columns 6
' to 11.
Imports System.Data.OleDb
Imports System.Math
Imports Microsoft.VisualBasic.ApplicationServices
Partial Public Class EvneVex

    Private Sub AS_CompanyWise_PendingPurchaseOrder_withbat(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object,
    ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cCode As String, ByVal pcode As String, Optional ByVal grpCmp As Boolean = False, Optional ByVal includeTin As Boolean = False,
    Optional ByVal SearchOn As String = "sdate", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "",
    Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' A failing statement is skipped. Nothing checks Err after the query opens, so a failed
        ' Open leaves the recordset closed and the grid with headers only.
        On Error Resume Next
        Dim Cerror As New clsPmsErrorLog
        Dim MyCn As New ADODB.Connection, CmdText As String
        MyCn.Open(constring)
        Dim ProcessNo As Integer, GoverBreak As Integer, ReportCounter As Integer, TotalReport As Long, MyKey As String
        Dim RsReports As New ADODB.Recordset, Status As Boolean, RecCur As String
        Dim CurRecord As Long, TotaOrdQty As Long
        Dim TotaOrdAmt As Double, PendItemAmt As Double, TotaPendQty As Double, PendAmt As Double, TotaPendAmt As Double
        Dim CurRate As Double, CurAmt As Double
        Dim CNTGoverner As Long, TotaOrdQtyGover As Long
        Dim PendItemAmtGED As Double, TotaPendQtyGover As Double, TotaOrdAmtGED As Double, PendAmtGED As Double, TotaPendAmtGED As Double
        Dim LineStr1 As String, LineStr2 As String
        Dim LineStr3 As String
        Dim RowPno1 As Object, RowBatchNo As Object, RowPcode As Object

        ' LetterFormat 0 shows the form and any other value hides it. The same choice is applied
        ' again after filling.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If grpCmp Then
            myform.Label3.Text = "Pending Purchase Order Company Wise" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Pending Purchase Order" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        myform.Text = "Pending Purchase Order Report"
        With myform
            With .MSHFlexGrid1
                ' Grouped mode leaves row 1 blank, so the first company heading is row 2.
                If grpCmp Then
                    .Rows = 2
                Else
                    .Rows = 1
                End If
                ' The grid has twelve columns. Column 4 is the batch column, headed by whatever
                ' BatchName returns for this connection, and unlike the others it gets no
                ' fixed-cell alignment. Column 1 is headed PCODE but is filled with product.pno.
                .set_Cols(12)
                .set_TextMatrix(0, 0, "COMPANY NAME") : .set_ColAlignment(0, 1) : .set_ColAlignmentFixed(0, 1) : .set_ColWidth(0, 2500)
                .set_TextMatrix(0, 1, "PCODE") : .set_ColAlignment(1, 1) : .set_ColAlignmentFixed(1, 1) : .set_ColWidth(1, 1000)
                .set_TextMatrix(0, 2, "PNO1") : .set_ColAlignment(2, 1) : .set_ColAlignmentFixed(2, 1) : .set_ColWidth(2, 800)
                .set_TextMatrix(0, 3, "PRODUCT NAME") : .set_ColAlignment(3, 1) : .set_ColAlignmentFixed(3, 1) : .set_ColWidth(3, 2500)
                .set_TextMatrix(0, 4, BatchName(constring)) : .set_ColAlignment(4, 1) : .set_ColWidth(4, 1000)
                .set_TextMatrix(0, 5, "PACKING") : .set_ColAlignment(5, 1) : .set_ColAlignmentFixed(5, 1) : .set_ColWidth(5, 1000)
                .set_TextMatrix(0, 6, "ORD QTY") : .set_ColAlignment(6, 7) : .set_ColAlignmentFixed(6, 7) : .set_ColWidth(6, 1200)
                .set_TextMatrix(0, 7, "REC QTY") : .set_ColAlignment(7, 7) : .set_ColAlignmentFixed(7, 7) : .set_ColWidth(7, 1200)
                .set_TextMatrix(0, 8, "PEND QTY") : .set_ColAlignment(8, 7) : .set_ColAlignmentFixed(8, 7) : .set_ColWidth(8, 1200)
                .set_TextMatrix(0, 9, "ORD AMT") : .set_ColAlignment(9, 7) : .set_ColAlignmentFixed(9, 7) : .set_ColWidth(9, 1600)
                .set_TextMatrix(0, 10, "REC AMT") : .set_ColAlignment(10, 7) : .set_ColAlignmentFixed(10, 7) : .set_ColWidth(10, 1600)
                .set_TextMatrix(0, 11, "PEND AMT") : .set_ColAlignment(11, 7) : .set_ColAlignmentFixed(11, 7) : .set_ColWidth(11, 1600)

                Dim CndGrp As String
                CndGrp = ""

                CndGrp = "order by party.pname, product.pname,stock.batchno"

                ' Ordered quantity (a null free counts as 0) and ordered amount are summed per
                ' company, product and batch for orders dated in the period, with date literals
                ' written month first. The left join takes the batch number from the stock row
                ' matching the order line's pno1 and batchno, so an order line with no match gets
                ' a null batch. cCode and pcode are inserted straight into the IN lists and must
                ' be non-empty comma-separated lists. The sort order drives the company breaks
                ' below.
                LineStr2 = "SELECT party.pname AS CompanyName, companyorder.pcode, product.pname,stock.batchno, product.pno1,product.pno, " _
                    & " SUM(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) AS OrdQty, SUM(companyorderdetail.amount) AS OrdAmt, " _
                    & " product.pack1, product.pack2" _
                    & " FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN (party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) ON companyorderdetail.sno = companyorder.sno)" _
                    & " left join stock on  companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno " _
                    & " where companyorder.[date] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and  companyorder.pcode in (" & cCode & ") and companyorderdetail.pno1 in (" & pcode & ") GROUP BY party.pname, companyorder.pcode, product.pname,stock.batchno, product.pno1,product.pno, product.pack1, product.pack2 " & CndGrp

                ' State 1 is adStateOpen.
                If RsReports.State = 1 Then RsReports.Close()
                RsReports = Nothing

                RsReports = New ADODB.Recordset
                RsReports.Open(LineStr2, MyCn, ADODB.CursorTypeEnum.adOpenStatic)

                RecCur = ""
                CurRecord = 0 : TotaOrdQty = 0
                PendItemAmt = 0 : TotaPendQty = 0
                TotaOrdAmt = 0 : PendAmt = 0 : TotaPendAmt = 0
                CNTGoverner = 0 : TotaOrdQtyGover = 0
                PendItemAmtGED = 0 : TotaPendQtyGover = 0
                TotaOrdAmtGED = 0 : PendAmtGED = 0 : TotaPendAmtGED = 0
                ' RecordCount is usable because the cursor is static. On an empty result or a
                ' failed Open, the loop and the totals are skipped.
                If RsReports.State = 1 AndAlso RsReports.RecordCount > 0 Then
                    Do While Not RsReports.EOF
                        ' Only the first row (position 1) creates the progress window, and later
                        ' rows poll it. A True status stops the run at once, without totals, user
                        ' log or closing the progress window.
                        ReportCounter = RsReports.AbsolutePosition
                        TotalReport = ReportCounter
                        LineStr1 = "Pending Purchase Order" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(TotalReport) = 1 Then
                            ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", LineStr1)
                        Else
                            If pmsProcessStatus(ProcessNo, "") Then
                                RsReports.Close()
                                RsReports = Nothing
                                MyCn.Close()
                                Exit Sub
                            End If
                        End If

                        LineStr3 = "Gathering Information....."

                        If grpCmp Then
                            ' A heading row is written whenever the company name changes, and
                            ' nulls become "BLANK". GoverBreak counts these headings in grouped
                            ' mode and item rows otherwise.
                            If RecCur = "" Or RecCur <> IIf(IsDBNull(RsReports.Fields("CompanyName").Value) = True, "BLANK", RsReports.Fields("CompanyName").Value) Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(RsReports.Fields("CompanyName").Value) = True, "BLANK", RsReports.Fields("CompanyName").Value))
                                .Row = .Rows - 1 : .Col = 3 : .CellBackColor = Color.Yellow : .CellFontBold = True
                                RecCur = IIf(IsDBNull(RsReports.Fields("CompanyName").Value) = True, "BLANK", RsReports.Fields("CompanyName").Value)
                                CurRecord = 0 : TotaOrdQty = 0
                                PendItemAmt = 0 : TotaPendQty = 0
                                TotaOrdAmt = 0 : PendAmt = 0 : TotaPendAmt = 0
                                GoverBreak = GoverBreak + 1
                            End If
                        End If
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(RsReports.Fields("CompanyName").Value) = True, "BLANK", RsReports.Fields("CompanyName").Value))
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(RsReports.Fields("pno").Value) = True, "", RsReports.Fields("pno").Value))
                        .set_TextMatrix(.Rows - 1, 2, RsReports.Fields("pno1").Value)
                        .set_TextMatrix(.Rows - 1, 3, RsReports.Fields("pname").Value)
                        ' A null batch shows as an empty cell, because DBNull converts to an empty
                        ' string.
                        .set_TextMatrix(.Rows - 1, 4, RsReports.Fields("batchno").Value.ToString)
                        .set_TextMatrix(.Rows - 1, 5, RsReports.Fields("pack1").Value & " X " & RsReports.Fields("pack2").Value)
                        .set_TextMatrix(.Rows - 1, 6, RsReports.Fields("ordQty").Value)
                        ' Variables with Gover or GED in their names hold grand totals over the
                        ' whole report. The others are company totals, cleared at each company
                        ' change.
                        TotaOrdQty = TotaOrdQty + RsReports.Fields("ordqty").Value
                        TotaOrdQtyGover = TotaOrdQtyGover + RsReports.Fields("ordqty").Value
                        ' Nulls are replaced before the lookup calls (pno1 and pcode by 0, batch
                        ' by ""), so each lookup gets a plain value.
                        RowPno1 = IIf(IsDBNull(RsReports.Fields("pno1").Value), 0, RsReports.Fields("pno1").Value)
                        RowBatchNo = IIf(IsDBNull(RsReports.Fields("batchno").Value), "", RsReports.Fields("batchno").Value)
                        RowPcode = IIf(IsDBNull(RsReports.Fields("pcode").Value), 0, RsReports.Fields("pcode").Value)
                        CurRate = 0
                        ' CurRate holds the received quantity: billed plus free quantity from
                        ' purchasedetail for this product, batch and company, plus transfer-in
                        ' quantity when includeTin is set. PendItemAmt and PendItemAmtGED add up
                        ' this quantity, not an amount. Pending quantity is ordered less received;
                        ' for example, 50 ordered and 20 received gives 30.
                        CurRate = AS_GetDataFromPurchaseTIN_withbat(RowPno1, RowBatchNo, RowPcode, "purchasedetail", "SUM(purchasedetail.qtybilled + iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree))", SearchOn, constring)
                        If includeTin Then CurRate = CurRate + AS_GetDataFromPurchaseTIN_withbat(RowPno1, RowBatchNo, RowPcode, "transferindetail", "SUM(transferindetail.qtybilled + iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree))", SearchOn, constring)
                        .set_TextMatrix(.Rows - 1, 7, CurRate)
                        PendItemAmt = PendItemAmt + CurRate
                        PendItemAmtGED = PendItemAmtGED + CurRate
                        .set_TextMatrix(.Rows - 1, 8, RsReports.Fields("ordQty").Value - CurRate)
                        TotaPendQty = TotaPendQty + RsReports.Fields("ordQty").Value - CurRate
                        TotaPendQtyGover = TotaPendQtyGover + RsReports.Fields("ordQty").Value - CurRate

                        .set_TextMatrix(.Rows - 1, 9, Format(RsReports.Fields("ordamt").Value, "#0.00"))
                        TotaOrdAmt = TotaOrdAmt + RsReports.Fields("ordamt").Value
                        TotaOrdAmtGED = TotaOrdAmtGED + RsReports.Fields("ordamt").Value
                        ' CurAmt is the received amount from the total columns, and PendAmt and
                        ' PendAmtGED add it up. TotaPendAmt holds ordered amount minus received
                        ' amount; for example, 800.00 less 500.00 gives 300.00.
                        CurAmt = AS_GetDataFromPurchaseTIN_withbat(RowPno1, RowBatchNo, RowPcode, "purchasedetail", "SUM(purchasedetail.total)", SearchOn, constring)
                        If includeTin Then CurAmt = CurAmt + AS_GetDataFromPurchaseTIN_withbat(RowPno1, RowBatchNo, RowPcode, "transferindetail", "SUM(transferindetail.total)", SearchOn, constring)
                        .set_TextMatrix(.Rows - 1, 10, Format(CurAmt, "#0.00"))
                        PendAmt = PendAmt + CurAmt
                        PendAmtGED = PendAmtGED + CurAmt
                        .set_TextMatrix(.Rows - 1, 11, Format(RsReports.Fields("ordamt").Value - CurAmt, "#0.00"))
                        TotaPendAmt = TotaPendAmt + RsReports.Fields("ordamt").Value - CurAmt
                        TotaPendAmtGED = TotaPendAmtGED + RsReports.Fields("ordamt").Value - CurAmt
                        CurRecord = CurRecord + 1
                        CNTGoverner = CNTGoverner + 1
                        If grpCmp = False Then
                            GoverBreak = GoverBreak + 1
                        End If
                        ' The next row's company, or "" past the end, decides whether the current
                        ' company's block closes here.
                        RsReports.MoveNext()
                        Dim RecCurNext As String
                        If grpCmp Then
                            RecCurNext = ""
                            If RsReports.EOF = True Then
                                RecCurNext = ""
                            Else
                                RecCurNext = IIf(IsDBNull(RsReports.Fields("CompanyName").Value) = True, "BLANK", RsReports.Fields("CompanyName").Value)
                            End If
                            If RecCur <> RecCurNext Then
                                ' A company with one item gets no subtotal row; the counters are
                                ' cleared either way. Each cell is selected through Row and Col
                                ' before its font is set, because cell formatting applies to the
                                ' current cell.
                                If CurRecord > 1 Then
                                    .Rows = .Rows + 1
                                    .ROW = .Rows - 1 : .col = 3
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 3, "COMP TOTAL : " & CStr(CurRecord))
                                    .ROW = .Rows - 1 : .col = 6
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 6, CStr(TotaOrdQty))
                                    .ROW = .Rows - 1 : .col = 7
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 7, CStr(PendItemAmt))
                                    .ROW = .Rows - 1 : .col = 8
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 8, CStr(TotaPendQty))
                                    .ROW = .Rows - 1 : .col = 9
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 9, Format(TotaOrdAmt, "#0.00"))
                                    .ROW = .Rows - 1 : .col = 10
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 10, Format(PendAmt, "#0.00"))
                                    .ROW = .Rows - 1 : .col = 11
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 11, Format(TotaPendAmt, "#0.00"))

                                    .Row = .Rows - 1 : .Col = 3
                                    .CellFontBold = True
                                    .CellFontItalic = True
                                    .Col = 6 : .CellFontItalic = True
                                    .Col = 7 : .CellFontItalic = True
                                    .Col = 8 : .CellFontItalic = True
                                    .Col = 9 : .CellFontItalic = True
                                    .Col = 10 : .CellFontItalic = True
                                    .Col = 11 : .CellFontItalic = True

                                End If
                                CurRecord = 0 : TotaOrdQty = 0
                                PendItemAmt = 0 : TotaPendQty = 0
                                TotaOrdAmt = 0 : PendAmt = 0 : TotaPendAmt = 0
                            End If
                        End If
                    Loop
                End If

                ' A grand total needs two or more company headings in grouped mode, or two or more
                ' items otherwise. Three rows are added and the totals go in the middle one,
                ' leaving a blank row on each side. CNTGoverner counts every item row across all
                ' companies.
                If GoverBreak > 1 Then
                    .Rows = .Rows + 3

                    ' The label goes in column 3 when grouped, because column 0 is hidden below.
                    If grpCmp Then
                        .set_TextMatrix(.Rows - 2, 3, "G TOTAL : " & CStr(CNTGoverner))
                        .Row = .Rows - 2 : .Col = 3 : .CellBackColor = Color.Yellow : .CellFontBold = True
                    Else
                        .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & CStr(CNTGoverner))
                        .Row = .Rows - 2 : .Col = 0 : .CellBackColor = Color.Yellow : .CellFontBold = True
                    End If
                    .set_TextMatrix(.Rows - 2, 6, CStr(TotaOrdQtyGover))
                    .set_TextMatrix(.Rows - 2, 7, CStr(PendItemAmtGED))
                    .set_TextMatrix(.Rows - 2, 8, CStr(TotaPendQtyGover))
                    .set_TextMatrix(.Rows - 2, 9, Format(TotaOrdAmtGED, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 10, Format(PendAmtGED, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 11, Format(TotaPendAmtGED, "#0.00"))

                    .Row = .Rows - 2 : .Col = 6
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
                    .Col = 11
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                End If
                If grpCmp Then .set_ColWidth(0, 0)

                ' Row 0 stays fixed as the header. The starting cell is the first company heading
                ' in grouped mode, or the first item otherwise.
                .FixedCols = 0
                .FixedRows = 1
                If grpCmp Then
                    .Col = 3 : .Row = 2
                Else
                    .Col = 0 : .Row = 1
                End If
            End With
            ' The log entry uses the window title and at most 200 characters of the label text.
            ' ProcessNo is still 0 if no row was read.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(ProcessNo)

            If LetterFormat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
        End With
        MyCn.Close()
        RsReports = Nothing
        GC.Collect()
    End Sub

End Class
