' Fills a form's grid with a register of replacement-in and replacement-out bill lines for chosen
' parties and dates, then sets the captions, logs the report and shows the form. One query is
' built per source table, and rptFrom picks one of them or a union of both. The ordered recordset
' is walked once, writing a detail row per record. The last-seen party, record type and bill
' number act as break keys for inserting header and subtotal rows. Party, type and grand totals
' are summed side by side; each level is written and reset when its key changes, and the groups
' still open are closed after the loop.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound, so MSHFlexGrid1, Label3, Text and Show are looked up at run time. cdt1
    ''' and cdt2 give the date range for both the query and the caption; p_Dt1 and p_Dt2 are not
    ''' read here. rptFrom 1 selects replacement-in, 2 selects replacement-out, and any other value
    ''' selects both. grp switches to the party-grouped layout with party headers and party totals.
    ''' </summary>
    Public Sub AS_ReplaceInOutBillCopyRegister_150911(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal LoginOperator As String)
        ' Any run-time error makes execution continue with the next statement, so a failing field
        ' read or grid call leaves that cell unchanged and the loop goes on.
        On Error Resume Next
        Dim ss As String
        Dim clserr As New clsPmsErrorLog
        Dim mysn As New ADODB.Connection
        Dim cnt As Integer
        Dim irow As Integer
        ' Last party name written as a party header; it is only used as a break key in grouped
        ' mode.
        Dim prevLpname As String
        ' Last record type seen, taken from the tbltype literal. It starts as Nothing, which VB
        ' compares equal to an empty string, so the first record always opens a type group.
        Dim prevothf As String
        Dim sqlstring As String
        Dim sqlstringReplacein As String
        Dim sqlstringReplaceout As String
        Dim sqlorder As String
        ' The connection stays open until the end of the method, after the recordset has been
        ' closed.
        mysn.Open(constring)

        With myform.MSHFlexGrid1
            ' FixedRows is cleared before Rows is set to 0 so the grid can be emptied completely
            ' of any earlier report; the header row is made fixed again only after all rows are
            ' written.
            .FixedRows = 0
            .Rows = 0
            .Cols = 19

            ' In grouped mode an extra blank row follows the header, so data starts at row 2
            ' instead of row 1; the final cursor placement relies on this.
            If (grp) Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If

            .TextMatrix(0, 0) = "NO"
            .ColWidth(0) = 1000
            ' Alignment 1 left-aligns text columns; the numeric columns below use 7 to
            ' right-align.
            .ColAlignment(0) = 1

            .TextMatrix(0, 1) = "DATE"
            .ColWidth(1) = 1100
            .ColAlignment(1) = 1

            .TextMatrix(0, 2) = "PNAME"
            .ColWidth(2) = 3000
            .ColAlignment(2) = 1

            .TextMatrix(0, 3) = "CITY"
            .ColWidth(3) = 1800
            .ColAlignment(3) = 1

            .TextMatrix(0, 4) = "PRODUCT"
            .ColWidth(4) = 3000
            .ColAlignment(4) = 1

            .TextMatrix(0, 5) = "COMPANY"
            .ColWidth(5) = 2500
            .ColAlignment(5) = 1

            .TextMatrix(0, 6) = "BATCH"
            .ColWidth(6) = 1000
            .ColAlignment(6) = 1

            .TextMatrix(0, 7) = "SCHEME"
            .ColWidth(7) = 1000
            .ColAlignment(7) = 1

            .TextMatrix(0, 8) = "QTY"
            .ColWidth(8) = 1200
            .ColAlignment(8) = 7

            .TextMatrix(0, 9) = "FREE"
            .ColWidth(9) = 1200
            .ColAlignment(9) = 7

            .TextMatrix(0, 10) = "TOT QTY"
            .ColWidth(10) = 1200
            .ColAlignment(10) = 7

            .TextMatrix(0, 11) = "MRP"
            .ColWidth(11) = 1200
            .ColAlignment(11) = 7

            .TextMatrix(0, 12) = "MRP VALUE"
            .ColWidth(12) = 1200
            .ColAlignment(12) = 7

            .TextMatrix(0, 13) = "RATE"
            .ColWidth(13) = 1200
            .ColAlignment(13) = 7

            .TextMatrix(0, 14) = "DIS%"
            .ColWidth(14) = 1000
            .ColAlignment(14) = 7

            .TextMatrix(0, 15) = "DIS AMT"
            .ColWidth(15) = 1200
            .ColAlignment(15) = 7

            .TextMatrix(0, 16) = "TAX"
            .ColWidth(16) = 1000
            .ColAlignment(16) = 1

            .TextMatrix(0, 17) = "TAX AMT"
            .ColWidth(17) = 1200
            .ColAlignment(17) = 7

            .TextMatrix(0, 18) = "TOTAL AMT"
            .ColWidth(18) = 1500
            .ColAlignment(18) = 7

            ' Every IN row is tagged with a literal type, so rows from both tables can still be
            ' told apart after a union and ordered by type.
            sqlstringReplacein = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, "
            sqlstringReplacein = sqlstringReplacein + "party.pname, party.city,  [product].[pname] AS ProductName, [Company].[pname] AS CompanyName,  "
            sqlstringReplacein = sqlstringReplacein + "replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree,  "
            sqlstringReplacein = sqlstringReplacein + "replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount,  "
            sqlstringReplacein = sqlstringReplacein + "replaceindetail.taxtype, replaceindetail.taxamount, replaceindetail.amount "
            ' Product is left-joined to the party table under the alias Company to get the maker
            ' name. The detail table is right-joined, so detail lines with no matching product
            ' still appear with null names. The header is then right-joined to that chain, so a
            ' header with no detail lines still yields one row with null detail columns.
            sqlstringReplacein = sqlstringReplacein + "FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1) "
            sqlstringReplacein = sqlstringReplacein + "RIGHT OUTER JOIN (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno) "
            ' The range is inclusive at both ends and is written as #-delimited month-first
            ' literals, whatever the machine's date format. The party filter is an IN list built
            ' from PartyCode through Rpt_Items and Rpt_Marks.
            sqlstringReplacein = sqlstringReplacein + "where replacein.creditdate between #" + Format(cdt1, "MM/dd/yyyy") + "# and #" + Format(cdt2, "MM/dd/yyyy") + "# and replacein.pcode in (" + Rpt_Marks(Rpt_Items(PartyCode)) + ")"

            ' Columns are renamed to the IN query's names (invno to creditno, freequantity to
            ' quantityfree, rate to netrate, taxper to taxtype, tax to taxamount). This lets the
            ' two selects line up column for column in a union, and the outer select names them
            ' once.
            sqlstringReplaceout = "SELECT 'Replacement OUT' as tbltype,replaceout.invno as creditno, replaceout.invdate as creditdate, "
            sqlstringReplaceout = sqlstringReplaceout + "party.pname, party.city,  "
            sqlstringReplaceout = sqlstringReplaceout + "[product].[pname] AS ProductName, Company.pname AS CompanyName, "
            sqlstringReplaceout = sqlstringReplaceout + "replaceoutdetail.batchno,  replaceoutdetail.scheme, replaceoutdetail.quantity, replaceoutdetail.freequantity "
            sqlstringReplaceout = sqlstringReplaceout + "as quantityfree,  replaceoutdetail.mrp, replaceoutdetail.rate as netrate,"
            sqlstringReplaceout = sqlstringReplaceout + "replaceoutdetail.discountper , replaceoutdetail.discount,  replaceoutdetail.taxper AS taxtype ,"
            sqlstringReplaceout = sqlstringReplaceout + "replaceoutdetail.tax as taxamount,replaceoutdetail.amount "
            sqlstringReplaceout = sqlstringReplaceout + "FROM  (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) "
            sqlstringReplaceout = sqlstringReplaceout + "RIGHT OUTER JOIN replaceoutdetail ON [product].[pno1] = replaceoutdetail.pno1) "
            sqlstringReplaceout = sqlstringReplaceout + "RIGHT OUTER JOIN (replaceout LEFT OUTER JOIN party ON replaceout.pcode = party.pcode) ON replaceoutdetail.invno = replaceout.invno) "
            sqlstringReplaceout = sqlstringReplaceout + "where replaceout.invdate between #" + Format(cdt1, "MM/dd/yyyy") + "# and #" + Format(cdt2, "MM/dd/yyyy") + "# and replaceout.pcode in (" + Rpt_Marks(Rpt_Items(PartyCode)) + ")"

            ' Break detection needs equal keys to sit next to each other. Grouped mode sorts by
            ' party first, so each party's lines are contiguous. Both modes then sort by type, so
            ' IN lines come before OUT lines ("Replacement IN" sorts before "Replacement OUT"),
            ' and finally by date and bill number.
            If grp Then
                sqlorder = " order by pname,tbltype,creditdate,creditno"
            Else
                sqlorder = " order by tbltype,creditdate,creditno"
            End If

            ' The outer select wraps the chosen query so the ORDER BY can use the aliased column
            ' names. Union all keeps every line from both tables, including identical ones.
            If rptFrom = 1 Then
                sqlstring = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " + sqlstringReplacein + " ) " + sqlorder
            ElseIf rptFrom = 2 Then
                sqlstring = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " + sqlstringReplaceout + " ) " + sqlorder
            Else
                sqlstring = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " + sqlstringReplacein + " union all " + sqlstringReplaceout + " ) " + sqlorder
            End If

            Dim rs As New ADODB.Recordset
            ' Rpt_CmdT receives the connection, the SQL and the party items. The union text
            ' contains the party filter twice, and only in that case are the party items passed a
            ' second time. A static cursor is used because a forward-only ADO cursor reports
            ' RecordCount as -1, which would skip the whole body.
            rs.Open(Rpt_CmdT(mysn, sqlstring, Rpt_Items(PartyCode), If(rptFrom = 1 Or rptFrom = 2, New Object() {}, Rpt_Items(PartyCode))), , ADODB.CursorTypeEnum.adOpenStatic)
            ' With no records the grid keeps only its header rows and no totals are added.
            If rs.RecordCount > 0 Then
                Dim totpartybills As Long
                Dim partytypes As Integer
                Dim prevEntry As Long
                Dim ldate As String
                Dim lpname As String
                Dim lcity As String
                ' Three levels sum the same seven figures: party* over the current party, grand*
                ' over the whole report, and prev* over the current type group.
                Dim partyqty As Double, partyfree As Double, partymrpval As Double, partytotqty As Double
                Dim partydisamt As Double, partytaxamt As Double, partytotamt As Double
                Dim grandq As Double, grandf As Double, grandmrpval As Double, grandtotqty As Double
                Dim granddisamt As Double, granddtaxamt As Double, grandtotamt As Double
                Dim prevQty As Double, prevFreeQty As Double, prevAmt As Double, prevTotQty As Double
                Dim prevDisAmt As Double, prevTaxAmt As Double, prevTotAmt As Double
                ' grandd counts bills, not lines: it grows only when the bill number changes.
                Dim grandd As Long
                ' TypeTotalentries and PartyTotalentries count bills in the current type and
                ' party. Subtotals are printed only when the count is above 1, since a single
                ' bill's lines already show its figures.
                Dim TypeTotalentries As Long
                Dim PartyTotalentries As Long

                totpartybills = 0
                partytypes = 0
                prevEntry = 0
                ldate = ""
                lpname = ""
                lcity = ""
                partyqty = 0
                partyfree = 0
                partymrpval = 0
                partytotqty = 0
                partydisamt = 0
                partytaxamt = 0
                partytotamt = 0
                grandq = 0
                grandf = 0
                grandmrpval = 0
                grandtotqty = 0
                granddisamt = 0
                granddtaxamt = 0
                grandtotamt = 0
                prevQty = 0
                prevFreeQty = 0
                prevAmt = 0
                prevTotQty = 0
                prevDisAmt = 0
                prevTaxAmt = 0
                prevTotAmt = 0
                grandd = 0
                TypeTotalentries = 0
                PartyTotalentries = 0
                prevLpname = ""

                While Not rs.EOF

                    If grp Then

                        ' A party break happens on the very first record or whenever the party
                        ' name changes. The previous party's open type subtotal and party total
                        ' must be written before the new header, or they would land under the
                        ' wrong party.
                        If (prevLpname = "") Or (prevLpname <> rs("pname").Value) Then

                            If prevLpname <> "" Then

                                ' This repeats the general type-break subtotal here because
                                ' prevothf is cleared for the new party. Without it, the later
                                ' type-break check would see no previous type to close and that
                                ' subtotal would be lost.
                                If prevothf <> "" Then
                                    If TypeTotalentries > 1 Then

                                        .Rows = .Rows + 1

                                        irow = .Rows - 1

                                        If grp Then
                                            .TextMatrix(irow, 4) = prevothf + " Total: " & TypeTotalentries
                                        Else
                                            .TextMatrix(irow, 2) = prevothf + " Total: " & TypeTotalentries
                                        End If

                                        .TextMatrix(irow, 8) = prevQty
                                        .TextMatrix(irow, 9) = CStr(prevFreeQty)
                                        .TextMatrix(irow, 10) = prevTotQty
                                        .TextMatrix(irow, 12) = Format(prevAmt, "#0.00")
                                        .TextMatrix(irow, 15) = Format(prevDisAmt, "#0.00")
                                        .TextMatrix(irow, 17) = Format(prevTaxAmt, "#0.00")
                                        .TextMatrix(irow, 18) = Format(prevTotAmt, "#0.00")

                                        ' CellFontItalic affects only the current cell, so the
                                        ' loop moves the cell across every column of the subtotal
                                        ' row.
                                        For cnt = 0 To .Cols - 1
                                            .Col = cnt
                                            .Row = irow
                                            .CellFontItalic = True
                                        Next

                                    End If

                                    TypeTotalentries = 0
                                End If

                                ' A party total appears only when the party has more than one bill
                                ' and lines of both types. Example: two IN bills and one OUT bill
                                ' give PartyTotalentries 3 and partytypes 2, so "Party Total: 3"
                                ' is written; a party with only IN bills is already covered by its
                                ' type subtotal.
                                If PartyTotalentries > 1 Then
                                    If partytypes > 1 Then

                                        .Rows = .Rows + 1
                                        irow = .Rows - 1

                                        .TextMatrix(irow, 4) = "Party Total: " & PartyTotalentries

                                        .TextMatrix(irow, 8) = partyqty
                                        .TextMatrix(irow, 9) = CStr(partyfree)
                                        .TextMatrix(irow, 10) = partytotqty
                                        .TextMatrix(irow, 12) = Format(partymrpval, "#0.00")
                                        .TextMatrix(irow, 15) = Format(partydisamt, "#0.00")
                                        .TextMatrix(irow, 17) = Format(partytaxamt, "#0.00")
                                        .TextMatrix(irow, 18) = Format(partytotamt, "#0.00")

                                        For cnt = 0 To .Cols - 1
                                            .Col = cnt
                                            .Row = irow
                                            .CellFontItalic = True
                                        Next
                                    End If
                                End If

                            End If

                            ' The party header row puts the name in the product column and
                            ' highlights it; the party-name and city columns are hidden at the end
                            ' in this mode.
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 4) = rs("pname").Value
                            prevLpname = rs("pname").Value
                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            ' All per-party and per-type figures restart, along with the bill,
                            ' date, name and city trackers. prevothf is cleared so the first
                            ' record of the new party opens a fresh type group.
                            partyqty = 0
                            partyfree = 0
                            partymrpval = 0
                            partytotqty = 0
                            partydisamt = 0
                            partytaxamt = 0
                            partytotamt = 0
                            prevQty = 0
                            prevFreeQty = 0
                            prevAmt = 0
                            prevTotQty = 0
                            prevDisAmt = 0
                            prevTaxAmt = 0
                            prevTotAmt = 0
                            prevothf = ""
                            partytypes = 0
                            prevEntry = 0
                            ldate = ""
                            lpname = ""
                            lcity = ""
                            PartyTotalentries = 0
                        End If

                        ' partytypes counts how many type groups the party contains. Lines are
                        ' ordered by type within a party, so each change of tbltype is a new type.
                        ' The check runs before the type-break block below updates prevothf.
                        If prevLpname = rs("pname").Value Then
                            If prevothf <> rs("tbltype").Value Then
                                partytypes = partytypes + 1
                            End If
                        End If

                    End If

                    ' Type break: the previous type's subtotal is written if it had more than one
                    ' bill, a type heading is added when both sources are shown, and the
                    ' type-level figures are reset.
                    If (prevothf = "") Or (prevothf <> rs("tblType").Value) Then

                        If prevothf <> "" Then
                            If TypeTotalentries > 1 Then

                                .Rows = .Rows + 1

                                irow = .Rows - 1

                                If grp Then
                                    .TextMatrix(irow, 4) = prevothf + " Total: " & TypeTotalentries
                                Else
                                    .TextMatrix(irow, 2) = prevothf + " Total: " & TypeTotalentries
                                End If

                                .TextMatrix(irow, 8) = prevQty
                                .TextMatrix(irow, 9) = prevFreeQty
                                .TextMatrix(irow, 10) = prevTotQty
                                .TextMatrix(irow, 12) = Format(prevAmt, "#0.00")
                                .TextMatrix(irow, 15) = Format(prevDisAmt, "#0.00")
                                .TextMatrix(irow, 17) = Format(prevTaxAmt, "#0.00")
                                .TextMatrix(irow, 18) = Format(prevTotAmt, "#0.00")

                                For cnt = 0 To .Cols - 1
                                    .Col = cnt
                                    .Row = irow
                                    .CellFontItalic = True
                                Next

                            End If

                            TypeTotalentries = 0
                        End If

                        ' A heading row with the type name appears only when rptFrom is 3; with a
                        ' single source every row has the same type. In grouped mode the heading
                        ' goes in column 4 under the party header, otherwise in column 2.
                        If rptFrom = 3 Then
                            .Rows = .Rows + 1
                            irow = 0
                            irow = .Rows - 1

                            If grp Then
                                .TextMatrix(irow, 4) = rs("tbltype").Value
                                .Col = 4
                            Else
                                .TextMatrix(irow, 2) = rs("tbltype").Value
                                .Col = 2
                            End If

                            .Row = irow

                            .CellFontBold = True
                            .CellFontItalic = True
                        End If

                        prevothf = rs("tbltype").Value

                        prevQty = 0
                        prevFreeQty = 0
                        prevAmt = 0
                        prevTotQty = 0
                        prevDisAmt = 0
                        prevTaxAmt = 0
                        prevTotAmt = 0
                        ' Clearing the bill, date, name and city trackers makes the first line of
                        ' the new type show all its identifying text, even if its bill number
                        ' matches the previous one.
                        prevEntry = 0
                        ldate = ""
                        lpname = ""
                        lcity = ""
                    End If

                    .Rows = .Rows + 1
                    irow = 0
                    irow = .Rows - 1

                    ' Bill number, date, party name and city are shown only on the first line of
                    ' each bill, so later lines of the same bill are blank in those columns. A new
                    ' bill also resets the date, name and city trackers and is counted once at the
                    ' grand, type and party levels.
                    If (prevEntry = 0) Or (prevEntry <> rs("creditno").Value) Then
                        .TextMatrix(irow, 0) = rs("creditno").Value
                        prevEntry = rs("creditno").Value
                        ldate = ""
                        lpname = ""
                        lcity = ""

                        grandd = grandd + 1
                        TypeTotalentries = TypeTotalentries + 1
                        PartyTotalentries = PartyTotalentries + 1
                    End If

                    ' The date is compared in its displayed dd/MM/yy form, so two times on the
                    ' same day count as one date.
                    If (ldate = "") Or (ldate <> Format(rs("creditdate").Value, "dd/MM/yy")) Then
                        .TextMatrix(irow, 1) = Format(rs("creditdate").Value, "dd/MM/yy")

                        ldate = Format(rs("creditdate").Value, "dd/MM/yy")
                    End If

                    If (lpname = "") Or (lpname <> rs("pname").Value) Then
                        .TextMatrix(irow, 2) = rs("pname").Value

                        lpname = rs("pname").Value
                    End If

                    ' A null city is treated as an empty string both when comparing and when
                    ' displaying.
                    If (lcity = "") Or (lcity <> IIf(IsDBNull(rs("city").Value), "", rs("city").Value)) Then
                        .TextMatrix(irow, 3) = IIf(IsDBNull(rs("city").Value), "", rs("city").Value)

                        lcity = IIf(IsDBNull(rs("city").Value), "", rs("city").Value)
                    End If

                    .TextMatrix(irow, 4) = rs("productname").Value

                    .TextMatrix(irow, 5) = rs("companyname").Value

                    .TextMatrix(irow, 6) = IIf(IsDBNull(rs("batchno").Value), "", rs("batchno").Value)

                    .TextMatrix(irow, 7) = IIf(IsDBNull(rs("scheme").Value), "", rs("scheme").Value)

                    ' Whole quantities are shown as stored and fractional ones with one to four
                    ' decimals: 5 shows as 5, 2.5 as 2.5 and 1.125 as 1.125. CInt rounds, so any
                    ' fraction makes the two sides differ.
                    If CInt(rs("quantity").Value) = CDbl(rs("quantity").Value) Then
                        .TextMatrix(irow, 8) = rs("quantity").Value
                    Else
                        .TextMatrix(irow, 8) = Format(rs("quantity").Value, "#0.0###")
                    End If

                    ' Each figure is added to the party, grand and type totals together, so the
                    ' three levels always agree on the lines they cover.
                    partyqty = partyqty + rs("quantity").Value
                    grandq = grandq + rs("quantity").Value
                    prevQty = prevQty + rs("quantity").Value

                    If CInt(rs("quantityfree").Value) = CDbl(rs("quantityfree").Value) Then
                        .TextMatrix(irow, 9) = rs("quantityfree").Value
                    Else
                        .TextMatrix(irow, 9) = Format(rs("quantityfree").Value, "#0.0###")
                    End If

                    partyfree = partyfree + rs("quantityfree").Value
                    grandf = grandf + rs("quantityfree").Value
                    prevFreeQty = prevFreeQty + rs("quantityfree").Value

                    ' Total quantity is paid plus free; for example, 10 plus 2 gives 12. The cell
                    ' text is reformatted if it is fractional and then read back with Val for the
                    ' totals.
                    .TextMatrix(irow, 10) = rs("quantity").Value + rs("quantityfree").Value

                    If CInt(Val(.TextMatrix(irow, 10))) <> Val(.TextMatrix(irow, 10)) Then
                        .TextMatrix(irow, 10) = Format(Val(.TextMatrix(irow, 10)), "#0.0###")
                    End If

                    partytotqty = partytotqty + Val(.TextMatrix(irow, 10))
                    grandtotqty = grandtotqty + Val(.TextMatrix(irow, 10))
                    prevTotQty = prevTotQty + Val(.TextMatrix(irow, 10))

                    .TextMatrix(irow, 11) = Format(rs("mrp").Value, "#0.00")

                    ' MRP value is (quantity plus free) times MRP, e.g. (10 + 2) x 12.50 = 150.00.
                    ' Totals add the two-decimal text read back with Val, so they match the
                    ' visible rows rather than the unrounded products.
                    .TextMatrix(irow, 12) = Format((rs("quantity").Value + rs("quantityfree").Value) * rs("mrp").Value, "#0.00")

                    partymrpval = partymrpval + Val(.TextMatrix(irow, 12))
                    grandmrpval = grandmrpval + Val(.TextMatrix(irow, 12))
                    prevAmt = prevAmt + Val(.TextMatrix(irow, 12))

                    .TextMatrix(irow, 13) = Format(rs("netrate").Value, "#0.00")

                    ' Discount percent and tax type are shown as stored, blank when null; they are
                    ' not summed.
                    .TextMatrix(irow, 14) = IIf(IsDBNull(rs("discountper").Value), "", rs("discountper").Value)

                    .TextMatrix(irow, 15) = Format(rs("discount").Value, "#0.00")

                    partydisamt = partydisamt + Val(.TextMatrix(irow, 15))
                    granddisamt = granddisamt + Val(.TextMatrix(irow, 15))
                    prevDisAmt = prevDisAmt + Val(.TextMatrix(irow, 15))

                    .TextMatrix(irow, 16) = IIf(IsDBNull(rs("taxtype").Value), "", rs("taxtype").Value)

                    .TextMatrix(irow, 17) = Format(rs("taxamount").Value, "#0.00")

                    partytaxamt = partytaxamt + Val(.TextMatrix(irow, 17))
                    granddtaxamt = granddtaxamt + Val(.TextMatrix(irow, 17))
                    prevTaxAmt = prevTaxAmt + Val(.TextMatrix(irow, 17))

                    .TextMatrix(irow, 18) = Format(rs("amount").Value, "#0.00")

                    partytotamt = partytotamt + Val(.TextMatrix(irow, 18))
                    grandtotamt = grandtotamt + Val(.TextMatrix(irow, 18))
                    prevTotAmt = prevTotAmt + Val(.TextMatrix(irow, 18))

                    ' Counts detail lines; the ungrouped grand total is written only when this is
                    ' above zero.
                    totpartybills = totpartybills + 1
                    rs.MoveNext()

                End While
                '''To print lasttotal group by 15 June 2004

                If TypeTotalentries > 1 Then

                    ' After the loop the last type group is still open, so its subtotal is written
                    ' here under the same more-than-one-bill rule.
                    .Rows = .Rows + 1
                    irow = .Rows - 1

                    If grp Then
                        .TextMatrix(irow, 4) = prevothf + " Total: " & TypeTotalentries
                    Else
                        .TextMatrix(irow, 2) = prevothf + " Total: " & TypeTotalentries
                    End If

                    .TextMatrix(irow, 8) = prevQty
                    .TextMatrix(irow, 9) = prevFreeQty
                    .TextMatrix(irow, 10) = prevTotQty
                    .TextMatrix(irow, 12) = Format(prevAmt, "#0.00")
                    .TextMatrix(irow, 15) = Format(prevDisAmt, "#0.00")
                    .TextMatrix(irow, 17) = Format(prevTaxAmt, "#0.00")
                    .TextMatrix(irow, 18) = Format(prevTotAmt, "#0.00")

                    For cnt = 0 To .Cols - 1
                        .Col = cnt
                        .Row = irow
                        .CellFontItalic = True
                    Next

                End If

                ' In grouped mode the last party's total follows, with the same bill and type
                ' conditions as at a party break.
                If grp Then
                    If PartyTotalentries > 1 Then
                        If partytypes > 1 Then

                            .Rows = .Rows + 1
                            irow = .Rows - 1

                            .TextMatrix(irow, 4) = "Party Total: " & PartyTotalentries

                            .TextMatrix(irow, 8) = CStr(partyqty)
                            .TextMatrix(irow, 9) = partyfree
                            .TextMatrix(irow, 10) = CStr(partytotqty)
                            .TextMatrix(irow, 12) = Format(partymrpval, "#0.00")
                            .TextMatrix(irow, 15) = Format(partydisamt, "#0.00")
                            .TextMatrix(irow, 17) = Format(partytaxamt, "#0.00")
                            .TextMatrix(irow, 18) = Format(partytotamt, "#0.00")

                            For cnt = 0 To .Cols - 1
                                .Col = cnt
                                .Row = irow
                                .CellFontItalic = True
                            Next
                        End If
                    End If

                    If grandd > 0 Then
                        ' Three rows are added and the total goes in the middle one, leaving a
                        ' blank row on each side. With 20 rows, the grid grows to 23 and the total
                        ' lands in row 21.
                        .Rows = .Rows + 3

                        irow = .Rows - 2

                        .TextMatrix(irow, 4) = "Grand Total: " & grandd
                        .TextMatrix(irow, 8) = grandq
                        .TextMatrix(irow, 9) = grandf
                        .TextMatrix(irow, 10) = grandtotqty
                        .TextMatrix(irow, 12) = Format(grandmrpval, "#0.00")
                        .TextMatrix(irow, 15) = Format(granddisamt, "#0.00")
                        .TextMatrix(irow, 17) = Format(granddtaxamt, "#0.00")
                        .TextMatrix(irow, 18) = Format(grandtotamt, "#0.00")

                        ' Only the label and the summed columns are highlighted. .Row is set once,
                        ' and each .Col change moves the styled cell along that row.
                        .Row = irow
                        .Col = 4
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

                        .Col = 12
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 15
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 17
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 18
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                    End If

                    ' Party name and city are hidden by giving them zero width, because the party
                    ' header rows already show the name.
                    .ColWidth(2) = 0
                    .ColWidth(3) = 0

                Else

                    ' The ungrouped grand total is keyed on the line count, but its label shows
                    ' the bill count grandd.
                    If totpartybills > 0 Then
                        .Rows = .Rows + 3

                        irow = .Rows - 2

                        .TextMatrix(irow, 2) = "Grand Total: " & grandd
                        .TextMatrix(irow, 8) = grandq
                        .TextMatrix(irow, 9) = grandf
                        .TextMatrix(irow, 10) = grandtotqty
                        .TextMatrix(irow, 12) = Format(grandmrpval, "#0.00")
                        .TextMatrix(irow, 15) = Format(granddisamt, "#0.00")
                        .TextMatrix(irow, 17) = Format(granddtaxamt, "#0.00")
                        .TextMatrix(irow, 18) = Format(grandtotamt, "#0.00")

                        .Row = irow
                        .Col = 2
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

                        .Col = 12
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 15
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 17
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 18
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                    End If

                End If

            End If

            ' The recordset is closed whether or not it returned rows.
            rs.Close()

            .FixedCols = 0
            ' The header row is made fixed only now, after Rows was raised above zero; in grouped
            ' mode the blank row 1 stays scrollable.
            .FixedRows = 1
            ' The current cell is placed on the first data row: the first party header (row 2,
            ' column 4) when grouped, otherwise row 1, column 0.
            If grp Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With

        ' The caption prefix follows rptFrom the same way the query choice does, with any value
        ' other than 1 or 2 meaning both.
        If rptFrom = 1 Then
            ss = "Replacement In"
        ElseIf rptFrom = 2 Then
            ss = "Replacement Out"
        Else
            ss = "Replacement In/Out"
        End If

        ' Keeps the label's font family and size but forces bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = ss + " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Text = ss + " Bill Copy Register"
        ' The user-log entry uses the window title and the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        myform.Show()

        ' The state is checked before closing because the open call at the start may not have
        ' succeeded, in which case execution went on past it.
        If mysn.State = ADODB.ObjectStateEnum.adStateOpen Then mysn.Close()
    End Sub

End Class
