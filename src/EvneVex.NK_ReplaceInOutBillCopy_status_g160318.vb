' Builds a "Replacement In" bill copy register in the caller's MSHFlexGrid from replacein credit
' notes and their detail lines, limited to a date range, a list of party codes and a list of
' status codes. One query returns the lines already sorted, and a single pass over the recordset
' writes header rows, detail rows and subtotal rows as the sort keys change. Three sets of
' accumulators run side by side for the current status block, the current party and the whole
' report. When grp is true the report is grouped by party, each party holding its own status
' blocks; otherwise it is grouped by status alone. At the end the grid gets one fixed header row,
' the form's caption and label are set, and the form is shown.
Partial Public Class EvneVex
    Public Sub NK_ReplaceInOutBillCopy_status_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal STATUSS As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and execution continues, so a bad row or a failed query
        ' leaves a partial grid instead of raising an error.
        On Error Resume Next
        Dim e As Object
        Dim CompString As New ADODB.Connection
        CompString.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim ny As String
        With myform.MSHFlexGrid1
            ' FixedRows is set to 0 before Rows so the grid can be cut down to no rows at all.
            .FixedRows = 0
            .Rows = 0
            .set_Cols(20)
            ' In grouped mode an extra empty row follows the header, and the final cell selection
            ' later points at row 2 to skip it.
            If grp Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If
            .set_TextMatrix(0, 0, "NO")
            .set_ColWidth(0, 1000)
            ' Alignment 1 is left-centre and 7 is right-centre in the flex grid, so text columns
            ' sit left and the numeric columns from QTY on sit right.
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


            Dim sqlstring As String, orderstring As String

            ' Joins each replaceindetail line to its credit note, the credit note's party, the
            ' product and the product's company, which is itself a party row. PartyCode and
            ' STATUSS go into the IN lists as given, so they must already be comma-separated and,
            ' for status, quoted, such as 'E','B'. Dates use MM/dd/yyyy inside # literals, so the
            ' month always comes first whatever the locale.
            sqlstring = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city,  " _
            & "[product].[pname] AS ProductName, " _
            & "[Company].[pname] AS CompanyName,  " _
            & "replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree,  " _
            & "replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " _
            & " replaceindetail.taxtype, replaceindetail.taxamount,replaceindetail.[STATUS], replaceindetail.amount FROM " _
            & "(((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1) RIGHT OUTER JOIN " _
            & "(replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno) where replacein.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " _
            & "and #" & Format(cdt2, "MM/dd/yyyy") & "# and replacein.pcode in (" & PartyCode & ")" _
            & " AND replaceindetail.[STATUS] IN(" & STATUSS & ")"
            ' The loop below only closes a group when a sort key changes, so this order is what
            ' keeps each party's rows and each status's rows together.
            If grp Then
                orderstring = " order by pname,STATUS,creditdate,creditno"
            Else
                orderstring = " order by STATUS,creditdate,creditno"
            End If

            ' The outer select names its columns explicitly, and the loop reads fields by name, so
            ' the column order here does not have to match the grid.
            sqlstring = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount,STATUS from( " & sqlstring & " ) " & orderstring
            Dim j As Integer
            Dim RS As New ADODB.Recordset
            ' A static cursor makes RecordCount return the real row count, which the check on the
            ' next line relies on.
            RS.Open(sqlstring, CompString, ADODB.CursorTypeEnum.adOpenStatic)
            Dim cparty As String, cstatus As String
            If RS.RecordCount > 0 Then
                ' cid, cpp, cdd and cc hold the credit number, formatted date, party name and city
                ' last written, so repeated values on later lines of the same credit note are left
                ' blank.
                Dim cm As Integer, cum As Integer = 0, cu As Long = 0, cp As Integer = 0, cip As Integer = 0, cid As Long = 0, cpp As String = "", cdd As String = "", cc As String = ""
                ' Party-level totals, reset at each new party and printed as the Party Total row.
                Dim tqty As Double = 0, tfree As Double = 0, mrate As Double = 0, ttotqty As Double = 0, rdisamt As Double = 0, rtaxamt As Double = 0, rtotamt As Double = 0
                ' Report-wide totals, never reset, and printed as the Grand Total row.
                Dim ptqty As Double = 0, prqty As Double = 0, pramt As Double = 0, pttotqty As Double = 0, pddisamt As Double = 0, ptaxamt As Double = 0, ptotamt As Double = 0
                ' Status-block totals, reset at each new status heading and printed as the status
                ' Total row.
                Dim bqty As Double = 0, bfree As Double = 0, bamt As Double = 0, bttotqty As Double = 0, ddisamt As Double = 0, ttaxamt As Double = 0, ttotamt As Double = 0
                ' Each count goes up once per new credit number met; ipcount is report-wide,
                ' bipcount per status block and pipcount per party.
                Dim ipcount As Long = 0, bipcount As Long = 0, pipcount As Long = 0
                cparty = ""
                cm = 0
                Dim X As Integer
                Do While Not RS.EOF
                    ' In grouped mode a change of party name closes the previous party before
                    ' anything else on this record is handled.
                    If grp Then
                        If cparty = "" Or cparty <> RS!pname Then

                            ' The open status block of the previous party is closed first, then
                            ' its party total, so the subtotal rows appear in status-then-party
                            ' order.
                            If cparty <> "" Then
                                If cstatus <> "" Then
                                    ' A subtotal is only written when the block holds more than
                                    ' one credit note; a single note's own row already shows its
                                    ' amounts.
                                    If bipcount > 1 Then


                                        .Rows = .Rows + 1
                                        j = .Rows - 1

                                        If grp = True Then
                                            .set_TextMatrix(j, 4, cstatus & " Total: " & bipcount)
                                        Else
                                            .set_TextMatrix(j, 2, cstatus & " Total: " & bipcount)
                                        End If
                                        .set_TextMatrix(j, 8, CStr(bqty))
                                        .set_TextMatrix(j, 9, CStr(bfree))
                                        .set_TextMatrix(j, 10, CStr(bttotqty))
                                        .set_TextMatrix(j, 12, Format(bamt, "#0.00"))
                                        .set_TextMatrix(j, 15, Format(ddisamt, "#0.00"))
                                        .set_TextMatrix(j, 17, Format(ttaxamt, "#0.00"))
                                        .set_TextMatrix(j, 18, Format(ttotamt, "#0.00"))
                                        ' The whole subtotal row is italicised by moving the
                                        ' current cell across every column, since the cell font
                                        ' properties act on one cell at a time.
                                        For X = 0 To .get_Cols - 1
                                            .Col = X
                                            .Row = j
                                            .CellFontItalic = True
                                        Next
                                    End If
                                    bipcount = 0
                                End If

                                ' A party total needs more than one credit note and more than one
                                ' status block (cip); with a single block the status subtotal
                                ' already gives the same figures.
                                If pipcount > 1 Then
                                    If cip > 1 Then

                                        .Rows = .Rows + 1
                                        j = .Rows - 1
                                        .set_TextMatrix(j, 4, "Party Total: " & pipcount)
                                        .set_TextMatrix(j, 8, CStr(tqty))
                                        .set_TextMatrix(j, 9, CStr(tfree))
                                        .set_TextMatrix(j, 10, CStr(ttotqty))
                                        .set_TextMatrix(j, 12, Format(mrate, "#0.00"))
                                        .set_TextMatrix(j, 15, Format(rdisamt, "#0.00"))
                                        .set_TextMatrix(j, 17, Format(rtaxamt, "#0.00"))
                                        .set_TextMatrix(j, 18, Format(rtotamt, "#0.00"))
                                        For X = 0 To .get_Cols - 1
                                            .Col = X
                                            .Row = j
                                            .CellFontItalic = True
                                        Next

                                    End If
                                End If
                            End If

                            ' The party heading row carries only the party name, in column 4, with
                            ' a yellow bold cell.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 4, RS!pname)
                            cparty = RS!pname
                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            ' All party and status accumulators restart here, but the report-wide
                            ' p-totals and ipcount keep running.
                            cm = 0
                            cum = cum + 1

                            tqty = 0
                            tfree = 0
                            mrate = 0
                            ttotqty = 0
                            rdisamt = 0
                            rtaxamt = 0
                            rtotamt = 0

                            bqty = 0
                            bfree = 0
                            bamt = 0
                            bttotqty = 0
                            ddisamt = 0
                            ttaxamt = 0
                            ttotamt = 0

                            cp = 0
                            ' Clearing cstatus forces a fresh status heading for the first status
                            ' of the new party even when it matches the last party's status.
                            cstatus = ""
                            cip = 0
                            cid = 0
                            cpp = ""
                            cdd = ""
                            cc = ""

                            pipcount = 0
                        End If

                        ' cip counts the status blocks within the current party; because cstatus
                        ' was just cleared, the first record of a party always sets it to 1.
                        If cparty = RS!pname Then
                            If cstatus <> RS!STATUS Then
                                cip = cip + 1
                            End If
                        End If
                    End If
                    '************************************************************


                    If cstatus = "" Or cstatus <> RS!STATUS Then
                        ' When the status changes inside the same party (or at all, in ungrouped
                        ' mode), the previous status block is closed with the same
                        ' more-than-one-note rule used above.
                        If cstatus <> "" Then


                            If bipcount > 1 Then


                                .Rows = .Rows + 1
                                j = .Rows - 1
                                If grp = True Then
                                    .set_TextMatrix(j, 4, cstatus & " Total: " & bipcount)
                                Else
                                    .set_TextMatrix(j, 2, cstatus & " Total: " & bipcount)
                                End If
                                .set_TextMatrix(j, 8, CStr(bqty))
                                .set_TextMatrix(j, 9, CStr(bfree))
                                .set_TextMatrix(j, 10, CStr(bttotqty))
                                .set_TextMatrix(j, 12, Format(bamt, "#0.00"))
                                .set_TextMatrix(j, 15, Format(ddisamt, "#0.00"))
                                .set_TextMatrix(j, 17, Format(ttaxamt, "#0.00"))
                                .set_TextMatrix(j, 18, Format(ttotamt, "#0.00"))

                                For X = 0 To .get_Cols - 1
                                    .Col = X
                                    .Row = j
                                    .CellFontItalic = True
                                Next

                            End If
                            bipcount = 0
                        End If
                        ' A status heading row is added, in column 4 for grouped mode and column 2
                        ' otherwise, matching where the total labels go.
                        If (cstatus <> RS!STATUS) Then
                            .Rows = .Rows + 1
                            j = 0
                            j = .Rows - 1
                            ' B is shown as BREAKAGE, E as EXPIRY, and any other code as PRICE
                            ' DIFF.
                            If RS!STATUS = "B" Then
                                e = "BREAKAGE"
                            Else
                                If RS!STATUS = "E" Then
                                    e = "EXPIRY"
                                Else
                                    If RS!STATUS = "P" Then
                                        e = "PRICE DIFF"
                                    Else
                                        e = "PRICE DIFF"
                                    End If
                                End If
                            End If

                            If grp Then
                                .set_TextMatrix(j, 4, e)
                                .Col = 4
                            Else
                                .set_TextMatrix(j, 2, e)
                                .Col = 2
                            End If
                            .Row = j
                            .CellFontBold = True
                            .CellFontItalic = True
                        End If
                        cstatus = RS!STATUS

                        bqty = 0
                        bfree = 0
                        bamt = 0
                        bttotqty = 0
                        ddisamt = 0
                        ttaxamt = 0
                        ttotamt = 0

                        ' Clearing cid means the first line under a new status heading shows its
                        ' credit number again, and a credit note with lines in two statuses is
                        ' counted once in each block and twice in ipcount.
                        cp = 0
                        cid = 0
                        cpp = ""
                        cdd = ""
                        cc = ""
                    End If


                    ' Every record gets its own grid row; only the credit number, date, party and
                    ' city cells may be left blank.
                    .Rows = .Rows + 1
                    j = 0
                    j = .Rows - 1

                    ' A new credit number starts a new bill copy: its number is written and the
                    ' date, party and city trackers are cleared so those cells are filled on its
                    ' first row.
                    If cid = 0 Or cid <> RS!creditno Then
                        .set_TextMatrix(j, 0, RS!creditno)
                        cid = RS!creditno

                        cpp = ""
                        cdd = ""
                        cc = ""

                        ipcount = ipcount + 1
                        bipcount = bipcount + 1
                        pipcount = pipcount + 1

                    End If
                    ' Comparing the dd/MM/yy text means two lines of one credit note show the date
                    ' only once.
                    If cpp = "" Or cpp <> Format(RS!creditdate, "dd/MM/yy") Then


                        .set_TextMatrix(j, 1, Format(RS!creditdate, "dd/MM/yy"))

                        cpp = Format(RS!creditdate, "dd/MM/yy")

                    End If
                    ' In ungrouped mode this puts the party name on the first row of each credit
                    ' note; in grouped mode the column is later hidden.
                    If cdd = "" Or cdd <> RS!pname Then


                        .set_TextMatrix(j, 2, RS!pname)

                        cdd = RS!pname

                    End If
                    ' A null city is treated as an empty string both for display and for the
                    ' comparison.
                    If cc = "" Or cc <> IIf(IsDBNull(RS!city), "", RS!city) Then


                        .set_TextMatrix(j, 3, IIf(IsDBNull(RS!city), "", RS!city))

                        cc = IIf(IsDBNull(RS!city), "", RS!city)

                    End If

                    .set_TextMatrix(j, 4, RS!productname)
                    .set_TextMatrix(j, 5, RS!companyname)
                    .set_TextMatrix(j, 6, IIf(IsDBNull(RS!batchno), "", RS!batchno))
                    .set_TextMatrix(j, 7, IIf(IsDBNull(RS!scheme), "", RS!scheme))
                    ' Whole quantities print as they are, and fractional ones use up to four
                    ' decimals, so 3 prints as 3 and 2.5 as 2.5.
                    If CInt(RS!quantity) <> CDbl(RS!quantity) Then
                        .set_TextMatrix(j, 8, Format(RS!quantity, "#0.0###"))
                    Else
                        .set_TextMatrix(j, 8, RS!quantity)
                    End If

                    ' Each quantity feeds all three tiers at once: party (tqty), report (ptqty)
                    ' and status block (bqty).
                    tqty = tqty + RS!quantity
                    ptqty = ptqty + RS!quantity
                    bqty = bqty + RS!quantity

                    If CInt(RS!quantityfree) <> CDbl(RS!quantityfree) Then
                        .set_TextMatrix(j, 9, Format(RS!quantityfree, "#0.0###"))
                    Else
                        .set_TextMatrix(j, 9, RS!quantityfree)

                    End If
                    tfree = tfree + RS!quantityfree
                    prqty = prqty + RS!quantityfree
                    bfree = bfree + RS!quantityfree
                    ' TOT QTY is paid plus free quantity, for example 10 plus 2 gives 12.
                    .set_TextMatrix(j, 10, RS!quantity + RS!quantityfree)


                    ' The sum is read back from the cell and rewritten with up to four decimals
                    ' only when it is not whole.
                    If CInt(Val(.get_TextMatrix(j, 10))) <> Val(.get_TextMatrix(j, 10)) Then


                        .set_TextMatrix(j, 10, Format(Val(.get_TextMatrix(j, 10)), "#0.0###"))
                    End If

                    ' Totals are built from the cell text through Val, so they add the figures as
                    ' displayed rather than the raw field values.
                    ttotqty = ttotqty + Val(.get_TextMatrix(j, 10))
                    pttotqty = pttotqty + Val(.get_TextMatrix(j, 10))
                    bttotqty = bttotqty + Val(.get_TextMatrix(j, 10))

                    .set_TextMatrix(j, 11, Format(RS!mrp, "#0.00"))
                    ' MRP VALUE is total quantity times MRP, so 12 units at 15.50 give 186.00.
                    .set_TextMatrix(j, 12, Format((RS!quantity + RS!quantityfree) * RS!mrp, "#0.00"))

                    ' Adding the two-decimal cell text keeps the MRP value totals equal to the sum
                    ' of the visible rows.
                    mrate = mrate + Val(.get_TextMatrix(j, 12))
                    pramt = pramt + Val(.get_TextMatrix(j, 12))
                    bamt = bamt + Val(.get_TextMatrix(j, 12))

                    .set_TextMatrix(j, 13, Format(RS!netrate, "#0.00"))
                    .set_TextMatrix(j, 14, IIf(IsDBNull(RS!discountper), "", RS!discountper))

                    .set_TextMatrix(j, 15, Format(RS!discount, "#0.00"))
                    rdisamt = rdisamt + Val(.get_TextMatrix(j, 15))
                    pddisamt = pddisamt + Val(.get_TextMatrix(j, 15))
                    ddisamt = ddisamt + Val(.get_TextMatrix(j, 15))

                    .set_TextMatrix(j, 16, IIf(IsDBNull(RS!taxtype), "", RS!taxtype))
                    .set_TextMatrix(j, 17, Format(RS!taxamount, "#0.00"))
                    rtaxamt = rtaxamt + Val(.get_TextMatrix(j, 17))
                    ptaxamt = ptaxamt + Val(.get_TextMatrix(j, 17))
                    ttaxamt = ttaxamt + Val(.get_TextMatrix(j, 17))
                    .set_TextMatrix(j, 18, Format(RS!amount, "#0.00"))
                    rtotamt = rtotamt + Val(.get_TextMatrix(j, 18))
                    ptotamt = ptotamt + Val(.get_TextMatrix(j, 18))
                    ttotamt = ttotamt + Val(.get_TextMatrix(j, 18))

                    ' The STATUS column uses the same code-to-label mapping as the status
                    ' headings.
                    If RS!STATUS = "B" Then
                        e = "BREAKAGE"
                    Else
                        If RS!STATUS = "E" Then
                            e = "EXPIRY"
                        Else
                            If RS!STATUS = "P" Then
                                e = "PRICE DIFF"
                            Else
                                e = "PRICE DIFF"
                            End If
                        End If
                    End If



                    .set_TextMatrix(j, 19, e)


                    cm = cm + 1
                    ' cu counts every detail row and is what the ungrouped grand total checks for.
                    cu = cu + 1
                    cp = cp + 1
                    RS.MoveNext()
                Loop
                ' The last status block never sees a following status change, so it is closed here
                ' under the same more-than-one-note rule.
                If bipcount > 1 Then


                    .Rows = .Rows + 1
                    j = .Rows - 1


                    If grp = True Then
                        .set_TextMatrix(j, 4, cstatus & " Total: " & bipcount)
                    Else
                        .set_TextMatrix(j, 2, cstatus & " Total: " & bipcount)
                    End If
                    .set_TextMatrix(j, 8, bqty)
                    .set_TextMatrix(j, 9, bfree)
                    .set_TextMatrix(j, 10, bttotqty)
                    .set_TextMatrix(j, 12, Format(bamt, "#0.00"))
                    .set_TextMatrix(j, 15, Format(ddisamt, "#0.00"))
                    .set_TextMatrix(j, 17, Format(ttaxamt, "#0.00"))
                    .set_TextMatrix(j, 18, Format(ttotamt, "#0.00"))

                    For X = 0 To .get_Cols - 1
                        .Col = X
                        .Row = j
                        .CellFontItalic = True
                    Next


                End If
                'Grand Total Print
                If grp = True Then
                    ' The last party is likewise closed here, with the same two conditions as at a
                    ' party change.
                    If pipcount > 1 Then


                        If cip > 1 Then

                            .Rows = .Rows + 1
                            j = .Rows - 1
                            .set_TextMatrix(j, 4, "Party Total: " & pipcount)
                            .set_TextMatrix(j, 8, tqty)
                            .set_TextMatrix(j, 9, tfree)
                            .set_TextMatrix(j, 10, ttotqty)
                            .set_TextMatrix(j, 12, Format(mrate, "#0.00"))
                            .set_TextMatrix(j, 15, Format(rdisamt, "#0.00"))
                            .set_TextMatrix(j, 17, Format(rtaxamt, "#0.00"))
                            .set_TextMatrix(j, 18, Format(rtotamt, "#0.00"))
                            For X = 0 To .get_Cols - 1
                                .Col = X
                                .Row = j
                                .CellFontItalic = True
                            Next

                        End If

                    End If
                    ' Three rows are added and the total goes in the middle one, leaving a blank
                    ' row before and after the Grand Total.
                    If ipcount > 0 Then
                        .Rows = .Rows + 3
                        j = .Rows - 2
                        .set_TextMatrix(j, 4, "Grand Total: " & ipcount)
                        .set_TextMatrix(j, 8, ptqty)
                        .set_TextMatrix(j, 9, prqty)
                        .set_TextMatrix(j, 10, pttotqty)
                        .set_TextMatrix(j, 12, Format(pramt, "#0.00"))
                        .set_TextMatrix(j, 15, Format(pddisamt, "#0.00"))
                        .set_TextMatrix(j, 17, Format(ptaxamt, "#0.00"))
                        .set_TextMatrix(j, 18, Format(ptotamt, "#0.00"))

                        ' The grand total label and each summed column are highlighted yellow and
                        ' bold, one cell at a time.
                        .Row = j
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

                    ' Party name and city columns are hidden by zero width, since in grouped mode
                    ' the party appears in its heading row.
                    .set_ColWidth(2, 0)
                    .set_ColWidth(3, 0)
                Else

                    ' The ungrouped grand total uses column 2 for its label, the same column its
                    ' status headings use.
                    If cu > 0 Then

                        .Rows = .Rows + 3

                        j = .Rows - 2

                        .set_TextMatrix(j, 2, "Grand Total: " & ipcount)
                        .set_TextMatrix(j, 8, ptqty)
                        .set_TextMatrix(j, 9, prqty)
                        .set_TextMatrix(j, 10, pttotqty)
                        .set_TextMatrix(j, 12, Format(pramt, "#0.00"))
                        .set_TextMatrix(j, 15, Format(pddisamt, "#0.00"))
                        .set_TextMatrix(j, 17, Format(ptaxamt, "#0.00"))
                        .set_TextMatrix(j, 18, Format(ptotamt, "#0.00"))

                        .Row = j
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

            RS.Close()

            ' Row 0 becomes the only fixed row, so the header stays in place while scrolling.
            .FixedCols = 0
            .FixedRows = 1

            ' The starting cell is the first data row: row 2 in grouped mode, after the blank row,
            ' or row 1 otherwise.
            If grp Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With

        ny = "Replacement In"
        ' The label shows the range as dd/MM/yy even though the query used MM/dd/yyyy.
        myform.Label3.Text = ny & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Text = ny + " Bill Copy Register"
        myform.Show()
        ' The connection is closed only after the recordset is closed and the form shown.
        If CompString.State = 1 Then CompString.Close()

    End Sub

End Class
