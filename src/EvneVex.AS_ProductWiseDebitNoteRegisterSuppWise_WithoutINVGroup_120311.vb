' Fills a flex grid on the passed form with a debit note register for the date range in cdt1 and
' cdt2, grouped by party and then by status. Selections come from the three grids and the check
' box on SK_FrmCusparty. Ticked rows, where column 1 equals 1, give the party codes, the
' product-side codes and the status letters, and a grid with nothing ticked counts as all of its
' rows. For each party code the method runs one grouped query over debit details, joined by UNION
' ALL with purchase-return and transfer-in-return details when PurRet or tinret is set. It then
' writes a party header, status headers, detail rows, status subtotals and a party total.
' Quantity, free and amount are summed for the status group, the party and the whole report at
' once, and the grand total is written after the last party, before the run is logged and the
' progress window is closed.
Partial Public Class EvneVex
    Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
        ' From here on any runtime error is skipped and the next statement runs, so a failed query
        ' or grid call only shows up as missing rows.
        On Error Resume Next
        Dim i As Object
        Dim k As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        ' This is the one error checked explicitly: without it the method would go on with a
        ' closed connection. The message is shown and nothing is drawn.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        ' PnoCol works as a 0 or 1 flag that records whether any row of the grid just scanned was
        ' ticked, and it is reset to 0 before each scan.
        Dim PNoCol As Double
        Dim ViewMode As Integer
        Dim g_slino As Integer
        Dim Status, electedYear, ProductString, SelectedDate, PartyString, PartyPNoString, ProductPNoString As String
        Dim FromClause1, FromClause2, FromClause3 As String
        Dim TotFreeAmount As String
        Dim PRODCOLL() As String
        Dim PrevStatus As String
        Dim totalAmount As Double
        Dim TotalPrdctAmount As Double
        Dim TotalPrdctQty, TotalPrdctFree As Double
        Dim Progress As Integer
        Dim ProductSlNo As Integer
        Dim Totalqty As Double
        Dim Totalfree As Double
        Dim Totalamt As Double
        Dim GTotalPrdctAmount As Double
        Dim GTotalPrdctQty, GTotalPrdctFree As Double
        Dim FilterString, supplierCode, tmpPartyperson As String
        Dim ProductCollection() As String
        Dim WhereClause, selectquery As String
        Dim PurRetQuery, cdisplayPerson, StatusCaption, CurStatus As String
        Dim PartyCollection() As String
        Dim tmpString As String
        Dim SuppWiseBatch As Boolean
        Dim rst As New ADODB.Recordset

        If ViewMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Company Wise / Supplier Wise Debit Note Register"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        ' The heading shows the range as day/month/two-digit year, while the SQL below writes the
        ' same range as month/day/year. This label text is also what WriteUserlog records at the
        ' end.
        myform.Label3.Text = "Supplier Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            SelectedDate = ""
            electedYear = ""
            Status = ""
            TotFreeAmount = ""
            PNoCol = 0
            ' A row counts as selected when column 1 holds 1. Column 3 values are joined with ':'
            ' so that Split can later give one entry per party; for example, ticked codes 12 and
            ' 40 give "12:40", and the report runs two queries.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If PartyString = "" Then
                        PartyString = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    Else
                        PartyString = PartyString & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    End If
                    PNoCol = 1
                End If
            Next
            ' When nothing is ticked, every data row of the grid is taken, so an empty selection
            ' means all parties rather than none.
            If PNoCol = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If PartyString = "" Then
                        PartyString = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    Else
                        PartyString = PartyString & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    End If
                Next
            End If
            PNoCol = 0
            ' The same grid is read again from column 2, with each value quoted, comma separated,
            ' and the same all-rows fallback.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 1) = 1 Then
                    If PartyPNoString = "" Then
                        PartyPNoString = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 2) & "'"
                    Else
                        PartyPNoString = PartyPNoString & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 2) & "'"
                    End If
                    PNoCol = 1
                End If
            Next
            If PNoCol = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If PartyPNoString = "" Then
                        PartyPNoString = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 2) & "'"
                    Else
                        PartyPNoString = PartyPNoString & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 2) & "'"
                    End If
                Next
            End If
            PNoCol = 0


            ' The second grid is scanned the same way, and its column 3 values are joined with
            ' commas into ProductString.
            For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If ProductString = "" Then
                        ProductString = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        ProductString = ProductString & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    PNoCol = 1
                End If
            Next
            If PNoCol = 0 Then
                For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If ProductString = "" Then
                        ProductString = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        ProductString = ProductString & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                Next
            End If
            PNoCol = 0
            ' Column 2 of the second grid is collected quoted and comma separated, again falling
            ' back to every row.
            For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If ProductPNoString = "" Then
                        ProductPNoString = "'" & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    Else
                        ProductPNoString = ProductPNoString & ",'" & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    End If
                    PNoCol = 1
                End If
            Next
            If PNoCol = 0 Then
                For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If ProductPNoString = "" Then
                        ProductPNoString = "'" & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    Else
                        ProductPNoString = ProductPNoString & ",'" & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If
            PNoCol = 0
            ' Because of the fallbacks, the method stops here only when both grids yield no column
            ' 3 text; if just one of them is empty, the code goes on.
            If PartyString = "" And ProductString = "" Then
                con.Close()
                Exit Sub
            End If
            ' Rows 1 to 3 of the third grid and Check1 map to the status letters F, B, E and P,
            ' which are matched against the status column of the detail tables.
            If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                SelectedDate = "F"
            Else
                SelectedDate = ""
            End If

            If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                electedYear = "B"
            Else
                electedYear = ""
            End If


            If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                Status = "E"
            Else
                Status = ""
            End If

            If sk_modcusparty.SK_FrmCusparty.Check1.Checked = True Then
                TotFreeAmount = "P"
            Else
                TotFreeAmount = ""
            End If


            FilterString = ""
            supplierCode = ""
            ProductCollection = Split(PartyPNoString, ":")
            PNoCol = 0

            ' Party column 3 values are collected again, this time comma separated, with the same
            ' fallback.
            For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If FilterString = "" Then
                        FilterString = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    Else
                        FilterString = FilterString & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    End If
                    PNoCol = 1
                End If
            Next i

            If PNoCol = 0 Then
                For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If FilterString = "" Then
                        FilterString = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    Else
                        FilterString = FilterString & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(CInt(i), 3)
                    End If
                Next i
            End If
            PNoCol = 0

            ' supplierCode holds the second grid's column 3 values, comma separated, and is placed
            ' unquoted in the pno1 IN list of every query branch.
            For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If supplierCode = "" Then
                        supplierCode = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(i), 3)
                    Else
                        supplierCode = supplierCode & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(i), 3)
                    End If
                    PNoCol = 1
                End If
            Next i

            If PNoCol = 0 Then
                For i = 1 To sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If supplierCode = "" Then
                        supplierCode = sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(i), 3)
                    Else
                        supplierCode = supplierCode & "," & sk_modcusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(CInt(i), 3)
                    End If
                Next i
            End If
            ' Check1 takes priority: when it is ticked, the status filter is just 'P' and the grid
            ' rows are ignored. Otherwise the ticked letters are quoted and joined, so rows 1 and
            ' 3 give 'F','E'. If none is ticked, tmpString stays empty and the queries take every
            ' status except 'P'.
            tmpString = ""
            If TotFreeAmount <> "" Then
                tmpString = "'" & TotFreeAmount & "'"
            Else
                tmpString = ""
                If SelectedDate <> "" Then
                    If tmpString = "" Then
                        tmpString = "'" & SelectedDate & "'"
                    Else
                        tmpString = tmpString & ",'" & SelectedDate & "'"
                    End If
                End If
                If electedYear <> "" Then
                    If tmpString = "" Then
                        tmpString = "'" & electedYear & "'"
                    Else
                        tmpString = tmpString & ",'" & electedYear & "'"
                    End If
                End If
                If Status <> "" Then
                    If tmpString = "" Then
                        tmpString = "'" & Status & "'"
                    Else
                        tmpString = tmpString & ",'" & Status & "'"
                    End If
                End If

            End If
            ' The grid is rebuilt with six columns and two rows. Row 0 is the header and row 1
            ' stays blank, so report rows start at row 2, which is where the cursor is placed at
            ' the end.
            With .MSHFlexGrid1
                .set_Cols(6)
                .Rows = 2
                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
                .set_ColWidth(0, "3500")
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)

                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1200")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)

                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)

                ' Columns 3 to 5 hold numbers and use a different alignment code from the text
                ' columns 0 to 2. Their order matches the three sums returned by the query.
                .set_TextMatrix(0, 3, "QTY")
                .set_ColWidth(3, "1000")
                .set_ColAlignment(3, 7)
                .set_ColAlignmentfixed(3, 7)

                .set_TextMatrix(0, 4, "FREE")
                .set_ColWidth(4, "1000")
                .set_ColAlignment(4, 7)
                .set_ColAlignmentfixed(4, 7)

                .set_TextMatrix(0, 5, "AMT")
                .set_ColWidth(5, "1600")
                .set_ColAlignment(5, 7)
                .set_ColAlignmentfixed(5, 7)


                selectquery = ""
                ' PRODCOLL has one entry per party code taken from PartyString, and each entry
                ' drives one query and one block of rows.
                PRODCOLL = Split(PartyString, ":")
                PartyCollection = Split(PartyPNoString, ":")
                ' Party totals start at zero here and are cleared after each party's total row.
                ' The grand totals are never cleared during a call.
                Totalqty = 0
                Totalfree = 0
                Totalamt = 0
                ' pmsSetProcess returns a handle kept in Progress, which is handed to
                ' pmsCloseProcess at the end.
                If ViewMode = 0 Then
                    tmpPartyperson = "Product Wise / Supplier Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    Progress = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpPartyperson)
                End If
                For ProductSlNo = LBound(PRODCOLL) To UBound(PRODCOLL)
                    SuppWiseBatch = False
                    ' The three WHERE clauses differ only in table names. The date is tested on
                    ' debit.creditdate for debit notes and on sdate for purchases and transfers
                    ' in; the header pcode must equal the current party code, and the detail pno1
                    ' must be in supplierCode. Dates are #-delimited in month/day/year order.
                    If tmpString <> "" Then
                        FromClause1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and debitdetail.pno1 in (" & supplierCode & ") AND debitdetail.status in (" & tmpString & ")"

                        FromClause2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and purreturndetail.pno1 in (" & supplierCode & ") AND purreturndetail.status in (" & tmpString & ")"

                        FromClause3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and tinreturndetail.pno1 in (" & supplierCode & ") AND tinreturndetail.status in (" & tmpString & ")"
                    Else
                        FromClause1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and debitdetail.pno1 in (" & supplierCode & ") AND debitdetail.status <>'P'"

                        FromClause2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and purreturndetail.pno1 in (" & supplierCode & ") AND purreturndetail.status <>'P'"

                        FromClause3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & PRODCOLL(ProductSlNo) & ") " & _
                                                 "and tinreturndetail.pno1 in (" & supplierCode & ") AND tinreturndetail.status <>'P'"
                    End If


                    ' Each branch returns the same nine columns in the same order, as UNION ALL
                    ' requires. The product RIGHT OUTER JOIN keeps a detail row whose pno1 has no
                    ' product, with null product columns, and the party join does the same for a
                    ' header with no matching party.
                    WhereClause = "SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
                                    " debitdetail.quantity AS TotalQty, debitdetail.amount AS TotalAmount, " & _
                                    " debitdetail.quantityfree AS TotalFree, debitdetail.status, party.pname AS SuppName FROM " & _
                                    " ((party RIGHT OUTER JOIN debit ON party.pcode = debit.pcode) LEFT OUTER JOIN " & _
                                    "(product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) " & _
                                    " ON debit.creditno = debitdetail.creditno) " & FromClause1

                    ' Purchase-return rows are added only when PurRet is True, linked through
                    ' Purchase.sno = PurReturnDetail.creditno.
                    If PurRet = True Then
                        PurRetQuery = "Union All SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
                                          " PurReturnDetail.quantity AS TotalQty, PurReturnDetail.amount AS TotalAmount, " & _
                                          " PurReturnDetail.quantityfree AS TotalFree, PurReturnDetail.status, party.pname AS SuppName FROM " & _
                                          " ((party RIGHT OUTER JOIN Purchase ON party.pcode = Purchase.pcode) LEFT OUTER JOIN " & _
                                          "(product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) " & _
                                          " ON Purchase.sno = PurReturnDetail.creditno) " & FromClause2
                    Else
                        PurRetQuery = ""
                    End If
                    ' Transfer-in return rows are added only when tinret is True, linked through
                    ' Transferin.sno = TinReturnDetail.creditno.
                    If tinret = True Then
                        cdisplayPerson = "Union All SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
                                        " TinReturnDetail.quantity AS TotalQty, TinReturnDetail.amount AS TotalAmount, " & _
                                        " TinReturnDetail.quantityfree AS TotalFree, TinReturnDetail.status, party.pname AS SuppName FROM " & _
                                        " ((party RIGHT OUTER JOIN Transferin ON party.pcode = Transferin.pcode) LEFT OUTER JOIN " & _
                                        "(product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) " & _
                                        " ON Transferin.sno = TinReturnDetail.creditno) " & FromClause3
                    Else
                        cdisplayPerson = ""
                    End If
                    ' The outer query sums quantity, free and amount per batch, product, supplier
                    ' and status. ORDER BY SuppName, Status must stay, because the loop below
                    ' starts a new status group whenever the status changes. UNION ALL keeps
                    ' identical rows from the debit and return branches before summing.
                    selectquery = "SELECT batchno, ProductName, ProdNo, ProdNo1, sum(TotalQty) as totalQty, " & _
                                    "sum(TotalAmount) as TotalAmount, " & _
                                    " sum(TotalFree) as TotalFree, SuppName, Status FROM ( " & WhereClause & " " & PurRetQuery & " " & cdisplayPerson & ") " & _
                                    "Group  By batchno, ProductName, ProdNo, ProdNo1, SuppName, Status " & _
                                    "ORDER BY SuppName, Status"

                    ' Any recordset still open from the previous party is closed and replaced. A
                    ' static cursor is used so that RecordCount gives the real row count needed by
                    ' the checks and by the company total.
                    If rst.State = 1 Then rst.Close()
                    rst = New ADODB.Recordset
                    rst.Open(selectquery, con, ADODB.CursorTypeEnum.adOpenStatic)

                    TotalPrdctQty = 0
                    TotalPrdctFree = 0
                    TotalPrdctAmount = 0
                    ' State 1 is adStateOpen. A query that failed under Resume Next, or one that
                    ' returned no rows, adds nothing for this party, so g_slino counts only
                    ' parties that produced rows.
                    If rst.State = 1 AndAlso rst.RecordCount > 0 Then
                        g_slino = g_slino + 1
                        .Rows = .Rows + 1
                        ' The party header takes SuppName from the first record, since every
                        ' record in this pass shares the one party code.
                        .set_TextMatrix(.Rows - 1, 0, rst.Fields("SuppName").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        CurStatus = ""
                        StatusCaption = ""
                        totalAmount = 0
                        PrevStatus = ""
                        Do While Not rst.EOF

                            ' Records arrive ordered by status, so a change of status closes the
                            ' previous group. PrevStatus is empty only before a party's first
                            ' record, which opens the first group without a subtotal.
                            If PrevStatus = "" Or PrevStatus <> rst.Fields("status").Value Then
                                ' totalAmount counts records in the group, not money, and a
                                ' subtotal is written only for groups of more than one record. For
                                ' example, statuses E, E, B give "TOTAL EXPIRED : 2" before the
                                ' BREAKAGE header, and the single B record gets no subtotal.
                                If totalAmount > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & StatusCaption & " : " & totalAmount)
                                    ' myform.MSHFlexGrid1 is the same grid as the With target.
                                    ' Setting Row and Col selects the cell whose CellFontBold is
                                    ' changed.
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 3, TotalPrdctQty)
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 4
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 4, TotalPrdctFree)
                                    myform.MSHFlexGrid1.Row = .Rows - 1
                                    myform.MSHFlexGrid1.Col = 5
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .set_TextMatrix(.Rows - 1, 5, Format(TotalPrdctAmount, "#0.00"))

                                    .Row = .Rows - 1
                                    .Col = 0
                                    .CellFontItalic = True
                                End If
                                ' Only these four letters set a caption; any other status keeps
                                ' the caption of the group before it.
                                CurStatus = rst.Fields("Status").Value
                                If CurStatus = "E" Then
                                    StatusCaption = "EXPIRED"
                                End If

                                If CurStatus = "B" Then
                                    StatusCaption = "BREAKAGE"
                                End If

                                If CurStatus = "F" Then
                                    StatusCaption = "PURCHASE RETURN"
                                End If

                                If CurStatus = "P" Then
                                    StatusCaption = "PRICE DIFF"
                                End If
                                ' The record count and the three group sums restart for the new
                                ' status group.
                                totalAmount = 0

                                TotalPrdctQty = 0
                                TotalPrdctFree = 0
                                TotalPrdctAmount = 0


                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, StatusCaption)

                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True

                                PrevStatus = rst.Fields("status").Value
                            End If
                            ' Each record adds its quantity, free and amount to three running
                            ' totals at once: the status group, the party and the grand total.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rst.Fields("ProductName").Value)

                            .set_TextMatrix(.Rows - 1, 1, rst.Fields("ProdNo").Value)
                            .set_TextMatrix(.Rows - 1, 2, rst.Fields("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, rst.Fields("TotalQty").Value)
                            TotalPrdctQty = TotalPrdctQty + rst.Fields("TotalQty").Value
                            Totalqty = Totalqty + rst.Fields("TotalQty").Value
                            GTotalPrdctQty = GTotalPrdctQty + rst.Fields("TotalQty").Value

                            .set_TextMatrix(.Rows - 1, 4, rst.Fields("totalFree").Value)
                            TotalPrdctFree = TotalPrdctFree + rst.Fields("totalFree").Value
                            Totalfree = Totalfree + rst.Fields("totalFree").Value
                            GTotalPrdctFree = GTotalPrdctFree + rst.Fields("totalFree").Value


                            ' Only the displayed amount is formatted, so 12.5 shows as 12.50,
                            ' while the sums keep full precision.
                            .set_TextMatrix(.Rows - 1, 5, Format(rst.Fields("totalAmount").Value, "#0.00"))
                            TotalPrdctAmount = TotalPrdctAmount + rst.Fields("totalAmount").Value
                            Totalamt = Totalamt + rst.Fields("totalAmount").Value
                            GTotalPrdctAmount = GTotalPrdctAmount + rst.Fields("totalAmount").Value
                            totalAmount = totalAmount + 1
                            rst.MoveNext()

                        Loop
                        ' The last group is closed here with the same more-than-one-record rule,
                        ' because no status change follows it.
                        If totalAmount > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & StatusCaption & " : " & totalAmount)
                            .set_TextMatrix(.Rows - 1, 3, TotalPrdctQty)
                            .set_TextMatrix(.Rows - 1, 4, TotalPrdctFree)
                            .set_TextMatrix(.Rows - 1, 5, Format(TotalPrdctAmount, "#0.00"))

                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True
                        End If
                        .Rows = .Rows + 1

                        ' The company total shows the number of grouped records returned for the
                        ' party, not the number of source rows, alongside the party sums. Those
                        ' sums are then cleared for the next party.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CStr(rst.RecordCount))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 3, CStr(Totalqty))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 4, CStr(Totalfree))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 5, Format(Totalamt, "#0.00"))
                        Totalqty = 0
                        Totalfree = 0
                        Totalamt = 0
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True

                        ' Clearing PrevStatus makes the next party's first record open a fresh
                        ' status group.
                        PrevStatus = ""
                    End If
                Next ProductSlNo

                ' The recordset is closed only if still open, and then released.
                If Not IsNothing(rst) Then
                    If rst.State = 1 Then rst.Close()
                    rst = Nothing
                End If

                ' Three rows are added and the grand total goes in the middle one, leaving a blank
                ' row before and after it.
                .Rows = .Rows + 3

                ' g_slino is the number of parties that returned rows, while the sums cover every
                ' record across all of them.
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & g_slino)

                .set_TextMatrix(.Rows - 2, 3, GTotalPrdctQty)
                .set_TextMatrix(.Rows - 2, 4, GTotalPrdctFree)
                .set_TextMatrix(.Rows - 2, 5, Format(GTotalPrdctAmount, "#0.00"))

                .Row = .Rows - 2
                .Col = 0
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 3
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 4
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 5
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                ' Only row 0 stays fixed as the header, and the cursor moves to row 2, the first
                ' report row.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
            End With

            ' The log entry holds the window title and at most 200 characters of the heading. It
            ' is written even when no party returned rows.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(Progress)
        End With
        ' The connection is closed here on the normal path; the early exit for empty grids closes
        ' it itself, and the exit on a failed Open has nothing to close.
        con.Close()
        rst = Nothing
        GC.Collect()


    End Sub
End Class
