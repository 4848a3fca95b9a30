' Builds a "Replacement In" bill-copy register on the passed form's flex grid, reading
' replacement-in bills and their detail lines through ADO for a date range, a party list and a
' status list, then sets the form's title and caption, logs the view and shows the form. One pass
' over the sorted rows adds a header row each time the status changes, and also each time the
' party changes when grp is True. It adds detail rows with repeated bill fields left blank, and
' italic subtotal rows. Three parallel sets of running sums feed the status, party and grand
' totals, and each set is reset at its own break.
Partial Public Class EvneVex
    Public Sub NK_ReplaceInOutBillCopy_status(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal STATUSS As Object, ByVal LoginOperator As String)
        ' With Resume Next, a failing statement is skipped and execution carries on. A failed open
        ' or query can therefore leave the grid partly built, and the form is still captioned,
        ' logged and shown.
        On Error Resume Next
        Dim pEd As New clsPmsErrorLog
        Dim Dcn1 As ADODB.Connection
        Dim Rs1 As ADODB.Recordset

        Dcn1 = New ADODB.Connection
        ' constring is passed straight to ADO. The same string is also handed to WriteUserlog at
        ' the end.
        Dcn1.Open(constring)

        Dim Sm As String
        Dim s As String
        With myform.MSHFlexGrid1
            ' FixedRows is dropped to 0 first so that Rows can be cut to 0, which clears any
            ' earlier report from the grid before it is rebuilt.
            .FixedRows = 0
            .Rows = 0
            .set_Cols(20)
            ' Row 0 becomes the header. In grouped mode a second, blank row is added, so the first
            ' party header lands on row 2. That is why the cursor is later placed on row 2 in this
            ' mode.
            If grp = True Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If
            .set_TextMatrix(0, 0, "NO")
            .set_ColWidth(0, 1000)
            ' Text columns use alignment 1 (left) and numeric columns use 7 (right), following the
            ' flex grid alignment constants.
            .set_ColAlignment(0, 1)
            .set_TextMatrix(0, 1, "DATE")
            .set_ColWidth(1, 1100)
            .set_ColAlignment(1, 1)
            .set_TextMatrix(0, 2, "PNAME")
            .set_ColWidth(2, 3000)
            .set_ColAlignment(2, 1)
            .set_TextMatrix(0, 3, "CITY")
            .set_ColWidth(3, 1800)
            .set_ColAlignment(3, 1)
            .set_TextMatrix(0, 4, "PRODUCT")
            .set_ColWidth(4, 3000)
            .set_ColAlignment(4, 1)
            .set_TextMatrix(0, 5, "COMPANY")
            .set_ColWidth(5, 2500)
            .set_ColAlignment(5, 1)
            .set_TextMatrix(0, 6, "BATCH")
            .set_ColWidth(6, 1000)
            .set_ColAlignment(6, 1)
            .set_TextMatrix(0, 7, "SCHEME")
            .set_ColWidth(7, 1000)
            .set_ColAlignment(7, 1)
            .set_TextMatrix(0, 8, "QTY")
            .set_ColWidth(8, 1200)
            .set_ColAlignment(8, 7)
            .set_TextMatrix(0, 9, "FREE")
            .set_ColWidth(9, 1200)
            .set_ColAlignment(9, 7)
            .set_TextMatrix(0, 10, "TOT QTY")
            .set_ColWidth(10, 1200)
            .set_ColAlignment(10, 7)
            .set_TextMatrix(0, 11, "MRP")
            .set_ColWidth(11, 1200)
            .set_ColAlignment(11, 7)
            .set_TextMatrix(0, 12, "MRP VALUE")
            .set_ColWidth(12, 1200)
            .set_ColAlignment(12, 7)
            .set_TextMatrix(0, 13, "RATE")
            .set_ColWidth(13, 1200)
            .set_ColAlignment(13, 7)
            .set_TextMatrix(0, 14, "DIS%")
            .set_ColWidth(14, 1000)
            .set_ColAlignment(14, 7)
            .set_TextMatrix(0, 15, "DIS AMT")
            .set_ColWidth(15, 1200)
            .set_ColAlignment(15, 7)
            .set_TextMatrix(0, 16, "TAX")
            .set_ColWidth(16, 1000)
            .set_ColAlignment(16, 1)
            .set_TextMatrix(0, 17, "TAX AMT")
            .set_ColWidth(17, 1200)
            .set_ColAlignment(17, 7)
            .set_TextMatrix(0, 18, "TOTAL AMT")
            .set_ColWidth(18, 1500)
            .set_ColAlignment(18, 7)

            .set_TextMatrix(0, 19, "STATUS")
            .set_ColWidth(19, 1200)
            .set_ColAlignment(19, 1)

            ' Detail lines are right-joined so that each replacement-in bill keeps its lines even
            ' when the product or company lookup fails. The header is left-joined to the party
            ' table. PartyCode and STATUSS are pasted into IN(...) as they stand, so callers must
            ' pass ready SQL list text, e.g. 'B','E'. Dates go out month-first between # signs.
            Dim str As String = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city, " _
               & " [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " _
               & " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, " _
               & " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " _
               & " replaceindetail.taxtype, replaceindetail.taxamount,replaceindetail.[STATUS], replaceindetail.amount FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode])" _
               & " RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1) RIGHT OUTER JOIN" _
               & " (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno)" _
               & " where replacein.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and replacein.pcode in (" & PartyCode & ") AND replaceindetail.[STATUS] IN(" & STATUSS & ")"


            Dim str1 As String
            ' The sort order drives every break test in the loop below. Grouped mode sorts by
            ' party name, then status, so parties and statuses arrive in contiguous runs.
            ' Otherwise, status comes first, so each status block spans all parties.
            If grp = True Then
                str1 = " order by pname,STATUS,creditdate,creditno"
            Else
                str1 = " order by STATUS,creditdate,creditno"
            End If

            ' Inside the wrapped query, pname means the party name, because product and company
            ' names were aliased apart in the inner select.
            Dim str2 As String = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, " _
             & "quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount,STATUS from( " & str & " ) " & str1

            Dim RCount As Integer

            Rs1 = New ADODB.Recordset
            ' A static cursor is requested so that RecordCount gives a real count for the empty
            ' check below.
            Rs1.Open(str2, Dcn1, ADODB.CursorTypeEnum.adOpenStatic)

            Dim inDex As String
            Dim CCount As String
            If Rs1.RecordCount > 0 Then

                Dim j As Integer = 0
                Dim InvNo As Integer
                Dim Dcount As Long = 0
                Dim TCount As Integer = 0
                Dim SCount As Integer = 0
                Dim CNDNO As Long = 0
                Dim [cdate] As String = ""
                Dim PName As String = ""
                Dim CITY As String = ""
                ' Each measure has three running sums. Quantity is in qty/qty7/qty14, free in
                ' qty1/qty8/qty15, total qty in qty3/qty10/qty17, MRP value in qty2/qty9/qty16,
                ' discount in qty4/qty11/qty18, tax in qty5/qty12/qty19 and amount in
                ' qty6/qty13/qty20. The first of each group is per party, the second grand, the
                ' third per status.
                Dim qty As Double = 0
                Dim qty1 As Double = 0
                Dim qty2 As Double = 0
                Dim qty3 As Double = 0
                Dim qty4 As Double = 0
                Dim qty5 As Double = 0
                Dim qty6 As Double = 0
                Dim qty7 As Double = 0
                Dim qty8 As Double = 0
                Dim qty9 As Double = 0
                Dim qty10 As Double = 0
                Dim qty11 As Double = 0
                Dim qty12 As Double = 0
                Dim qty13 As Double = 0
                Dim qty14 As Double = 0
                Dim qty15 As Double = 0
                Dim qty16 As Double = 0
                Dim qty17 As Double = 0
                Dim qty18 As Double = 0
                Dim qty19 As Double = 0
                Dim qty20 As Double = 0
                Dim qty21 As Double = 0
                Dim qty22 As Double = 0
                Dim qty23 As Double = 0
                Dim qty24 As Double = 0
                Dim qty25 As Double = 0
                Dim qty26 As Double = 0
                Dim qty27 As Double = 0
                ' GRDTotal1 counts bills across the report and GRDTotal3 counts bills in the
                ' current party. GRDTotal2 counts detail lines.
                Dim GRDTotal1 As Long = 0
                Dim GRDTotal2 As Long = 0
                Dim GRDTotal3 As Long = 0

                ' inDex holds the party name of the current group and CCount the current status
                ' code. An empty value means no group has started yet.
                inDex = ""
                InvNo = 0
                Dim jj As Integer
                While Rs1.EOF = False

                    ' A new party begins when the party name differs from inDex. Before its header
                    ' row is written, the previous party's pending subtotals are closed out.
                    If grp = True Then
                        If inDex = "" Or inDex <> Rs1.Fields("pname").Value Then
                            If inDex <> "" Then
                                If CCount <> "" Then


                                    ' A status subtotal is only written when the status block held
                                    ' more than one bill; a single bill needs no summary row.
                                    If Dcount > 1 Then

                                        .Rows = .Rows + 1
                                        RCount = .Rows - 1


                                        If grp = True Then
                                            .set_TextMatrix(RCount, 4, CCount & " Total: " & Dcount)
                                        Else
                                            .set_TextMatrix(RCount, 2, CCount & " Total: " & Dcount)
                                        End If

                                        .set_TextMatrix(RCount, 8, CStr(qty14))
                                        .set_TextMatrix(RCount, 9, CStr(qty15))
                                        .set_TextMatrix(RCount, 10, CStr(qty17))
                                        .set_TextMatrix(RCount, 12, Format(qty16, "#0.00"))
                                        .set_TextMatrix(RCount, 15, Format(qty18, "#0.00"))
                                        .set_TextMatrix(RCount, 17, Format(qty19, "#0.00"))
                                        .set_TextMatrix(RCount, 18, Format(qty20, "#0.00"))

                                        For jj = 0 To .get_Cols() - 1
                                            .Col = jj
                                            .Row = RCount
                                            .CellFontItalic = True
                                        Next jj


                                    End If
                                    ' Dcount is reset here as well because CCount is blanked
                                    ' below. That blanking stops the status-change branch from
                                    ' writing this same subtotal a second time.
                                    Dcount = 0
                                End If


                                ' A party total appears only when the party has more than one bill
                                ' spread over more than one status. With one status, the status
                                ' subtotal already shows the same figures.
                                If GRDTotal3 > 1 Then
                                    If SCount > 1 Then

                                        .Rows = .Rows + 1
                                        RCount = .Rows - 1


                                        .set_TextMatrix(RCount, 4, "Party Total: " & GRDTotal3)
                                        .set_TextMatrix(RCount, 8, CStr(qty))
                                        .set_TextMatrix(RCount, 9, CStr(qty1))
                                        .set_TextMatrix(RCount, 10, CStr(qty3))
                                        .set_TextMatrix(RCount, 12, Format(qty2, "#0.00"))
                                        .set_TextMatrix(RCount, 15, Format(qty4, "#0.00"))
                                        .set_TextMatrix(RCount, 17, Format(qty5, "#0.00"))
                                        .set_TextMatrix(RCount, 18, Format(qty6, "#0.00"))

                                        For jj = 0 To .get_Cols() - 1

                                            .Col = jj
                                            .Row = RCount

                                            .CellFontItalic = True

                                        Next jj

                                    End If

                                End If
                            End If

                            ' The party header row holds the party name in the PRODUCT column,
                            ' with a yellow background and bold text.
                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 4, Rs1.Fields("pname").Value)
                            inDex = Rs1.Fields("pname").Value
                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            ' Resetting the party and status sums and the repeat trackers gives
                            ' the new party a clean start. CCount = "" forces a status header for
                            ' its first row.
                            InvNo = 0
                            j = j + 1
                            qty = 0
                            qty1 = 0
                            qty2 = 0
                            qty3 = 0
                            qty4 = 0
                            qty5 = 0
                            qty6 = 0
                            qty14 = 0
                            qty15 = 0
                            qty16 = 0
                            qty17 = 0
                            qty18 = 0
                            qty19 = 0
                            qty20 = 0

                            TCount = 0
                            CCount = ""

                            SCount = 0
                            CNDNO = 0
                            [cdate] = ""
                            PName = ""
                            CITY = ""

                            GRDTotal3 = 0

                        End If

                        ' The party-change block has just run or was not needed, so this test
                        ' always holds in grouped mode. SCount counts the distinct statuses met
                        ' within the party; the first row counts as 1 because CCount is blank
                        ' after a party header.
                        If inDex = Rs1.Fields("pname").Value Then


                            If CCount <> Rs1.Fields("STATUS").Value Then

                                SCount = SCount + 1
                            End If

                        End If
                    End If

                    ' A status break is either the first row of the report or of a party (CCount
                    ' blank), or a new status code. The subtotal for the block that just ended is
                    ' written first.
                    If CCount = "" Or CCount <> Rs1.Fields("STATUS").Value Then
                        If CCount <> "" Then
                            If Dcount > 1 Then

                                .Rows = .Rows + 1
                                RCount = .Rows - 1

                                If grp = True Then
                                    .set_TextMatrix(RCount, 4, CCount & " Total: " & Dcount)
                                Else
                                    .set_TextMatrix(RCount, 2, CCount & " Total: " & Dcount)
                                End If

                                .set_TextMatrix(RCount, 8, CStr(qty14))
                                .set_TextMatrix(RCount, 9, CStr(qty15))
                                .set_TextMatrix(RCount, 10, CStr(qty17))
                                .set_TextMatrix(RCount, 12, Format(qty16, "#0.00"))
                                .set_TextMatrix(RCount, 15, Format(qty18, "#0.00"))
                                .set_TextMatrix(RCount, 17, Format(qty19, "#0.00"))
                                .set_TextMatrix(RCount, 18, Format(qty20, "#0.00"))

                                For jj = 0 To .get_Cols() - 1

                                    .Col = jj
                                    .Row = RCount

                                    .CellFontItalic = True

                                Next jj
                            End If
                            Dcount = 0
                        End If

                        ' Inside this branch the status always differs from CCount, so a status
                        ' header row is added here in every case. It is bold italic and goes under
                        ' PRODUCT when grouped, or under PNAME otherwise.
                        If CCount <> Rs1.Fields("STATUS").Value Then

                            .Rows = .Rows + 1
                            RCount = 0

                            RCount = .Rows - 1
                            ' B is shown as BREAKAGE and E as EXPIRY. P and any other code are
                            ' shown as PRICE DIFF.
                            If Rs1.Fields("STATUS").Value = "B" Then
                                Sm = "BREAKAGE"
                            ElseIf Rs1.Fields("STATUS").Value = "E" Then
                                Sm = "EXPIRY"
                            ElseIf Rs1.Fields("STATUS").Value = "P" Then
                                Sm = "PRICE DIFF"
                            Else
                                Sm = "PRICE DIFF"
                            End If
                            If grp = True Then
                                .set_TextMatrix(RCount, 4, Sm)
                                .Col = 4
                            Else
                                .set_TextMatrix(RCount, 2, Sm)
                                .Col = 2
                            End If

                            .Row = RCount
                            .CellFontBold = True
                            .CellFontItalic = True

                        End If
                        ' The repeat trackers are cleared along with the status sums. As a result,
                        ' the first detail row under a new status header shows its bill number,
                        ' date, party and city in full.
                        CCount = Rs1.Fields("STATUS").Value
                        qty14 = 0
                        qty15 = 0
                        qty16 = 0
                        qty17 = 0
                        qty18 = 0
                        qty19 = 0
                        qty20 = 0

                        TCount = 0
                        CNDNO = 0
                        [cdate] = ""
                        PName = ""
                        CITY = ""
                    End If

                    ' Each recordset row becomes one detail row. Bill-level fields are written
                    ' only when they change, so repeated values stay blank.
                    .Rows = .Rows + 1
                    RCount = 0

                    RCount = .Rows - 1
                    ' A new credit number is written once and counted once in the bill counters,
                    ' not per line. Because CNDNO is cleared at each status break, bill 101 with a
                    ' B line and an E line is counted under both statuses and adds 2 to GRDTotal1.
                    If CNDNO = 0 Or CNDNO <> Rs1.Fields("creditno").Value Then
                        .set_TextMatrix(RCount, 0, Rs1.Fields("creditno").Value)
                        CNDNO = Rs1.Fields("creditno").Value

                        [cdate] = ""
                        PName = ""
                        CITY = ""

                        GRDTotal1 = GRDTotal1 + 1
                        Dcount = Dcount + 1

                        GRDTotal3 = GRDTotal3 + 1
                    End If

                    ' Within a bill, the date is shown again only if it differs from the previous
                    ' row's date once formatted as dd/MM/yy.
                    If [cdate] = "" Or [cdate] <> Format(Rs1.Fields("creditdate").Value, "dd/MM/yy") Then
                        .set_TextMatrix(RCount, 1, Format(Rs1.Fields("creditdate").Value, "dd/MM/yy"))
                        [cdate] = Format(Rs1.Fields("creditdate").Value, "dd/MM/yy")

                    End If

                    If PName = "" Or PName <> Rs1.Fields("pname").Value Then
                        .set_TextMatrix(RCount, 2, Rs1.Fields("pname").Value)
                        PName = Rs1.Fields("pname").Value

                    End If

                    ' A null city is treated as empty text for both the comparison and the cell.
                    If CITY = "" Or CITY <> IIf(IsDBNull(Rs1.Fields("city").Value), "", Rs1.Fields("city").Value) Then
                        .set_TextMatrix(RCount, 3, IIf(IsDBNull(Rs1.Fields("city").Value), "", Rs1.Fields("city").Value))
                        CITY = IIf(IsDBNull(Rs1.Fields("city").Value), "", Rs1.Fields("city").Value)

                    End If

                    .set_TextMatrix(RCount, 4, Rs1.Fields("productname").Value)
                    .set_TextMatrix(RCount, 5, Rs1.Fields("companyname").Value)
                    .set_TextMatrix(RCount, 6, IIf(IsDBNull(Rs1.Fields("batchno").Value), "", Rs1.Fields("batchno").Value))
                    .set_TextMatrix(RCount, 7, IIf(IsDBNull(Rs1.Fields("scheme").Value), "", Rs1.Fields("scheme").Value))

                    ' Whole quantities are written as they are and fractional ones get up to four
                    ' decimals. For example, 3 stays "3", while 2.5 gives CInt 2, which is not
                    ' 2.5, so it becomes "2.5".
                    If CInt(Rs1.Fields("quantity").Value) = CDbl(Rs1.Fields("quantity").Value) Then

                        .set_TextMatrix(RCount, 8, Rs1.Fields("quantity").Value)
                    Else
                        .set_TextMatrix(RCount, 8, Format(Rs1.Fields("quantity").Value, "#0.0###"))

                    End If

                    ' Each line's quantity is added to the party, grand and status sums in one
                    ' step, so all three levels stay in step.
                    qty = qty + Rs1.Fields("quantity").Value
                    qty7 = qty7 + Rs1.Fields("quantity").Value
                    qty14 = qty14 + Rs1.Fields("quantity").Value

                    If CInt(Rs1.Fields("quantityfree").Value) = CDbl(Rs1.Fields("quantityfree").Value) Then
                        .set_TextMatrix(RCount, 9, Rs1.Fields("quantityfree").Value)
                    Else
                        .set_TextMatrix(RCount, 9, Format(Rs1.Fields("quantityfree").Value, "#0.0###"))

                    End If

                    qty1 = qty1 + Rs1.Fields("quantityfree").Value
                    qty8 = qty8 + Rs1.Fields("quantityfree").Value
                    qty15 = qty15 + Rs1.Fields("quantityfree").Value

                    ' The total-quantity cell is the sum of billed and free quantity. It is
                    ' reformatted to four decimals only when that sum is not whole.
                    .set_TextMatrix(RCount, 10, Rs1.Fields("quantity").Value + Rs1.Fields("quantityfree").Value)

                    If CInt(Val(.get_TextMatrix(RCount, 10))) <> Val(.get_TextMatrix(RCount, 10)) Then

                        .set_TextMatrix(RCount, 10, Format(Val(.get_TextMatrix(RCount, 10)), "#0.0###"))

                    End If

                    ' Total quantity, MRP value, discount, tax and amount are summed from the grid
                    ' text after formatting, so the totals add the two-decimal figures actually
                    ' shown.
                    qty3 = qty3 + Val(.get_TextMatrix(RCount, 10))
                    qty10 = qty10 + Val(.get_TextMatrix(RCount, 10))
                    qty17 = qty17 + Val(.get_TextMatrix(RCount, 10))

                    .set_TextMatrix(RCount, 11, Format(Rs1.Fields("mrp").Value, "#0.00"))
                    ' MRP value is (quantity + free) × MRP. For example, (10 + 2) × 12.125 =
                    ' 145.5, shown as "145.50", and Val adds 145.5 to the sums.
                    .set_TextMatrix(RCount, 12, Format((Rs1.Fields("quantity").Value + Rs1.Fields("quantityfree").Value) * Rs1.Fields("mrp").Value, "#0.00"))

                    qty2 = qty2 + Val(.get_TextMatrix(RCount, 12))
                    qty9 = qty9 + Val(.get_TextMatrix(RCount, 12))
                    qty16 = qty16 + Val(.get_TextMatrix(RCount, 12))

                    .set_TextMatrix(RCount, 13, Format(Rs1.Fields("netrate").Value, "#0.00"))
                    .set_TextMatrix(RCount, 14, IIf(IsDBNull(Rs1.Fields("discountper").Value), "", Rs1.Fields("discountper").Value))
                    .set_TextMatrix(RCount, 15, Format(Rs1.Fields("discount").Value, "#0.00"))

                    qty4 = qty4 + Val(.get_TextMatrix(RCount, 15))
                    qty11 = qty11 + Val(.get_TextMatrix(RCount, 15))
                    qty18 = qty18 + Val(.get_TextMatrix(RCount, 15))

                    .set_TextMatrix(RCount, 16, IIf(IsDBNull(Rs1.Fields("taxtype").Value), "", Rs1.Fields("taxtype").Value))
                    .set_TextMatrix(RCount, 17, Format(Rs1.Fields("taxamount").Value, "#0.00"))

                    qty5 = qty5 + Val(.get_TextMatrix(RCount, 17))
                    qty12 = qty12 + Val(.get_TextMatrix(RCount, 17))
                    qty19 = qty19 + Val(.get_TextMatrix(RCount, 17))

                    .set_TextMatrix(RCount, 18, Format(Rs1.Fields("amount").Value, "#0.00"))

                    qty6 = qty6 + Val(.get_TextMatrix(RCount, 18))
                    qty13 = qty13 + Val(.get_TextMatrix(RCount, 18))
                    qty20 = qty20 + Val(.get_TextMatrix(RCount, 18))

                    ' The STATUS column repeats the same code-to-label mapping that the status
                    ' header rows use.
                    If Rs1.Fields("STATUS").Value = "B" Then
                        Sm = "BREAKAGE"
                    ElseIf Rs1.Fields("STATUS").Value = "E" Then
                        Sm = "EXPIRY"
                    ElseIf Rs1.Fields("STATUS").Value = "P" Then
                        Sm = "PRICE DIFF"
                    Else
                        Sm = "PRICE DIFF"
                    End If
                    .set_TextMatrix(RCount, 19, Sm)

                    ' These counters advance once per detail line, unlike the bill counters above.
                    ' GRDTotal2 is what decides whether the non-grouped grand total is shown.
                    InvNo = InvNo + 1
                    GRDTotal2 = GRDTotal2 + 1
                    TCount = TCount + 1

                    Rs1.MoveNext()
                End While
                ' The last status block is never followed by a break inside the loop, so its
                ' subtotal is written here under the same more-than-one-bill rule.
                If Dcount > 1 Then

                    .Rows = .Rows + 1
                    RCount = .Rows - 1

                    If grp = True Then
                        .set_TextMatrix(RCount, 4, CCount & " Total: " & Dcount)
                    Else
                        .set_TextMatrix(RCount, 2, CCount & " Total: " & Dcount)
                    End If

                    .set_TextMatrix(RCount, 8, qty14)
                    .set_TextMatrix(RCount, 9, qty15)
                    .set_TextMatrix(RCount, 10, qty17)
                    .set_TextMatrix(RCount, 12, Format(qty16, "#0.00"))
                    .set_TextMatrix(RCount, 15, Format(qty18, "#0.00"))
                    .set_TextMatrix(RCount, 17, Format(qty19, "#0.00"))
                    .set_TextMatrix(RCount, 18, Format(qty20, "#0.00"))

                    For jj = 0 To .get_Cols() - 1

                        .Col = jj
                        .Row = RCount

                        .CellFontItalic = True

                    Next jj

                End If

                ' Likewise, the final party's total is written after the loop, under the same two
                ' conditions used at each party change.
                If grp = True Then
                    If GRDTotal3 > 1 Then

                        If SCount > 1 Then

                            .Rows = .Rows + 1
                            RCount = .Rows - 1

                            .set_TextMatrix(RCount, 4, "Party Total: " & GRDTotal3)

                            .set_TextMatrix(RCount, 8, qty)
                            .set_TextMatrix(RCount, 9, qty1)
                            .set_TextMatrix(RCount, 10, qty3)
                            .set_TextMatrix(RCount, 12, Format(qty2, "#0.00"))
                            .set_TextMatrix(RCount, 15, Format(qty4, "#0.00"))
                            .set_TextMatrix(RCount, 17, Format(qty5, "#0.00"))
                            .set_TextMatrix(RCount, 18, Format(qty6, "#0.00"))
                            For jj = 0 To .get_Cols() - 1

                                .Col = jj
                                .Row = RCount

                                .CellFontItalic = True

                            Next jj

                        End If

                    End If
                    ' Three rows are appended and the total is placed in the middle one, leaving a
                    ' blank row before it and after it. Only the label and the summed columns are
                    ' highlighted yellow and bold.
                    If GRDTotal1 > 0 Then

                        .Rows = .Rows + 3
                        RCount = .Rows - 2
                        .set_TextMatrix(RCount, 4, "Grand Total: " & GRDTotal1)

                        .set_TextMatrix(RCount, 8, qty7)
                        .set_TextMatrix(RCount, 9, qty8)
                        .set_TextMatrix(RCount, 10, qty10)
                        .set_TextMatrix(RCount, 12, Format(qty9, "#0.00"))
                        .set_TextMatrix(RCount, 15, Format(qty11, "#0.00"))
                        .set_TextMatrix(RCount, 17, Format(qty12, "#0.00"))
                        .set_TextMatrix(RCount, 18, Format(qty13, "#0.00"))

                        .Row = RCount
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

                    ' In grouped mode the party name already appears in each party header, so the
                    ' PNAME and CITY columns are hidden by giving them zero width.
                    .set_ColWidth(2, 0)
                    .set_ColWidth(3, 0)
                Else
                    ' Here the row is shown whenever any line exists, but its label reports
                    ' GRDTotal1, the bill count, rather than the line count.
                    If GRDTotal2 > 0 Then

                        .Rows = .Rows + 3
                        RCount = .Rows - 2
                        .set_TextMatrix(RCount, 2, "Grand Total: " & GRDTotal1)

                        .set_TextMatrix(RCount, 8, qty7)
                        .set_TextMatrix(RCount, 9, qty8)
                        .set_TextMatrix(RCount, 10, qty10)
                        .set_TextMatrix(RCount, 12, Format(qty9, "#0.00"))
                        .set_TextMatrix(RCount, 15, Format(qty11, "#0.00"))
                        .set_TextMatrix(RCount, 17, Format(qty12, "#0.00"))
                        .set_TextMatrix(RCount, 18, Format(qty13, "#0.00"))
                        .Row = RCount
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

            Rs1.Close()
            ' The header row is fixed only now, after the grid holds at least one row. This
            ' mirrors clearing FixedRows before the rows were reset.
            .FixedCols = 0
            .FixedRows = 1

            ' The cursor is placed on the first data cell, which is the first party header in
            ' grouped mode.
            If grp = True Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With

        s = "Replacement In"

        ' The label is made bold using its current font name and size. The date range is shown
        ' day-first, unlike the month-first literals in the query.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = s & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")

        myform.Text = s & " Bill Copy Register"
        ' The user-log entry takes the window caption, the label text cut to its first 200
        ' characters, the connection string and the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()
        ' State 1 is ADO's open state. The connection is closed only if it actually opened.
        If Dcn1.State = 1 Then Dcn1.Close()
    End Sub

End Class
