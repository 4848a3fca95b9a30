' Builds a party-wise report in myform.MSHFlexGrid1 of unpaid invoices falling due between p_Dt1
' and p_Dt2, with interest worked out per invoice by nk_ReturnInterenst. One query, chosen by
' qtype, returns sales, transfer-outs or both, ordered by party. The loop writes a party header
' whenever the party changes. For each invoice with a positive interest rate, it fetches credit
' adjustments made before the due date and passes the reduced amount to the interest call. Running
' sums feed a bold total row per party and a yellow grand total row, and On Error Resume Next lets
' failed steps pass silently.
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 go into # date literals in the SQL. cdt1 and cdt2 are used for the labels,
    ''' the start of the adjustment window and the end date passed to the interest call.
    ''' </summary>
    Public Sub NK_interest_DueDate(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As Object, _
                                        ByVal INTEREST_TYPE As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        On Error Resume Next
        Dim ErrorFound As Boolean
        Dim Errorlog As clsPmsErrorLog
        Errorlog = New clsPmsErrorLog
        Dim rptcon As ADODB.Connection
        rptcon = New ADODB.Connection
        rptcon.Open(constring)
        Dim prgstring, TextmsgStr As String
        Dim IntProcessID, TotalRecProcess, ColCnt, FixedTotRec, RecPos, cnt, rptcnt, startrow As Integer
        Dim recposstart, intrst As Long
        Dim qry, tpqyr, tpqyr1, paiddt, tamt, ingtamt, gpartyname, xpartyname, tIngAddress1 As String
        Dim tratestr, tdaysstr As String
        Dim trate, tdays, tpamt, tpqyramt, tHdaypaid, tCreditadjamt As Double
        Dim tipqyrout, trateout As Double
        Dim tingbalamt, tbalamt, totgroamt, totpamt, totbalamt, tdaypaidtot, tctdbltot As Double
        Dim gAmt, gTotalAmt As Double
        Dim tDaypaid, tcrdbal As Double
        Dim cnstr As String
        Dim rsinsert As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim tempdate, tfdate1, ttdate1 As String
        Dim tempqry As String
        Dim tamtout, tzeroqrysr, tadjamt As Double
        Dim trsPartyBrCode As String
        Dim trsPartyRefNo As String
        Dim R_pname, R_pcode As String
        ' LetterFormat 0 shows the form, and any other value builds the grid with the form hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| OutStanding Interest Calculation (Account Special) ||"
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Party Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Date.Today, "dd/MM/yy")
        Else
            myform.Label3.Text = "Party Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Date.Today, "dd/MM/yy")
        End If
        ' Row 0 is the header and row 1 stays blank, because rptcnt starts at 2. Every row written
        ' adds a grid row, so the grid stays ahead of rptcnt.
        myform.MSHFlexGrid1.Rows = 3
        ' There are nine columns: invoice number, invoice date, due date or party text, gross,
        ' paid, balance, rate, interest amount and total due. Alignment 1 is left-centred and 7 is
        ' right-centred, so amounts line up on the right.
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.fixedRows = 1

        ColCnt = 0
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "INVNO")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1000)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 1)
        myform.MSHFlexGrid1.Set_ColAlignmentFixed(ColCnt, 1)
        ColCnt += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "INV DATE")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1100)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 1)
        myform.MSHFlexGrid1.Set_ColAlignmentFixed(ColCnt, 1)
        ColCnt += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "DUE DATE / PARTY")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 3000)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 1)
        myform.MSHFlexGrid1.Set_ColAlignmentFixed(ColCnt, 1)
        ColCnt += 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "AMT")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)
        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "PAID")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)

        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "BALANCE")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1600)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)

        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "INST RATE")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)

        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "INST AMT")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)
        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.Set_TextMatrix(0, ColCnt, "TOTAL DUE AMT")
        myform.MSHFlexGrid1.Set_ColWidth(ColCnt, 2000)
        myform.MSHFlexGrid1.Set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.Set_ColAlignmentfixed(ColCnt, 7)

        ColCnt = ColCnt + 1
        ' ColCnt is the column cursor for invoice rows and restarts at 0 for each one, while
        ' rptcnt is the next grid row to write.
        ColCnt = 0
        rptcnt = 2
        ' Each variant keeps only invoices with an invoicetype other than 1 and gross above paid,
        ' so fully paid invoices never appear. Each sorts by party name first, which the grouping
        ' in the loop needs. Any qtype other than 1, 2 or 3 leaves qry empty.
        If qtype = 1 Then 'all
            qry = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE" & _
                  " FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invoicetype<>1  AND sale.gross > sale.paid  " & _
                  "ORDER BY PARTY.PNAME,SALE.INVDATE,sale.invno"

        ElseIf qtype = 2 Then   'transfer out

            qry = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE" & _
                  " FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid  " & _
                  " ORDER BY PARTY.PNAME,TRANSFEROUT.INVDATE,TRANSFEROUT.invno"
        ElseIf qtype = 3 Then 'both

            qry = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE" & _
                  " FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invoicetype<>1 AND sale.gross > sale.paid  "
            ' The UNION's ORDER BY uses the output column names because it sorts the combined set.
            qry = qry & " UNION SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE" & _
                  " FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid  " & _
                  " ORDER BY PNAME,INVDATE,invno"
        End If

        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(qry, rptcon, ADODB.CursorTypeEnum.adOpenStatic)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()

            tpqyr = "Interest On Due Date From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            While Not rs.EOF

                ' AbsolutePosition 1 marks the first record, where the progress display starts. On
                ' each later record, a True status from pmsProcessStatus closes everything and
                ' leaves the sub without writing the user log entry or the grand total.
                FixedTotRec = rs.AbsolutePosition
                recposstart = FixedTotRec
                prgstring = "Outstanding Interest Calculation From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(recposstart) = 1 Then
                    IntProcessID = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", prgstring)
                Else
                    If SK_ModGlobal.pmsProcessStatus(IntProcessID, "") = True Then
                        rs.Close()
                        rsinsert.Close()
                        rptcon.Close()
                        Exit Sub

                    End If
                End If

                TextmsgStr = "Gathering Information....."

                xpartyname = rs.Fields("PNAME").Value
                ' Party names are compared case-insensitively, and a change closes the previous
                ' party's group. The total row puts the count in column 2, summed gross in 3, paid
                ' in 4, tDaypaid in 5, interest in 7 and total due in 8. It leaves column 6 empty,
                ' then skips a blank row.
                If UCase(xpartyname) <> UCase(gpartyname) Then
                    If cnt > 0 Then
                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, "TOTAL : " & Val(cnt))

                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 3, Format(gAmt, "#######0.00"))

                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 4, Format(gTotalAmt, "#######0.00"))

                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 5, Format(tDaypaid, "#######0.00"))

                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 7, Format(tHdaypaid, "#######0.00"))

                        myform.MSHFlexGrid1.row = rptcnt
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 8, Format(tCreditadjamt, "#######0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                        rptcnt = rptcnt + 2
                    End If

                    ' Group sums roll into the grand totals before being reset, so the grand
                    ' totals add up the party totals.
                    TotalRecProcess = TotalRecProcess + cnt
                    totgroamt = totgroamt + gAmt
                    totbalamt = totbalamt + gTotalAmt
                    totpamt = totpamt + tDaypaid
                    tbalamt = tbalamt + tHdaypaid
                    tctdbltot = tctdbltot + tCreditadjamt
                    cnt = 0
                    gAmt = 0
                    tDaypaid = 0
                    gTotalAmt = 0
                    tHdaypaid = 0
                    tCreditadjamt = 0
                    ' The name, address1 and city rows depend on the rate of the party's first
                    ' invoice. Each invoice row below checks its own rate.
                    If rs.Fields("intrate").Value > 0 Then

                        myform.MSHFlexGrid1.Row = rptcnt
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, rs.Fields("PNAME").Value)
                        ColCnt = ColCnt + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rptcnt = rptcnt + 1


                        myform.MSHFlexGrid1.Row = rptcnt
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.Cellfontbold = True
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, rs.Fields("ADDRESS1").Value)
                        ColCnt = ColCnt + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rptcnt = rptcnt + 1
                        myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, rs.Fields("CITY").Value)
                        ColCnt = ColCnt + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rptcnt = rptcnt + 1
                    End If

                End If
                gpartyname = rs.Fields("PNAME").Value
                ColCnt = 0
                ' Per-invoice values are reset so that nothing from the previous invoice carries
                ' over when a query or split step fails and is skipped.
                tingbalamt = 0
                tipqyrout = 0
                intrst = 0
                trate = 0
                tamtout = 0
                tadjamt = 0
                ttdate1 = ""
                tfdate1 = ""
                ' The adjustment window runs from cdt1 to the day before this invoice's due date,
                ' so a due date of 15 March gives an end of 14 March. Both dates are written month
                ' first for the # literals.
                tfdate1 = Format(cdt1, "MM/dd/yy")
                ttdate1 = Format(CDate(rs.Fields("DUEDATE").Value).AddDays(-1), "MM/dd/yy")
                If IsDBNull(ttdate1) = True Then
                Else
                    If ttdate1 <> "" Then
                        ' Sums the credit-side money entries of adjustment type 15 that are
                        ' matched to this invoice number in tono. Single quotes in the invoice
                        ' number are doubled so the text literal stays intact.
                        tempqry = "SELECT sum(amount) as amt FROM adjustvalue inner join moneydetail on adjustvalue.fromno=moneydetail.mno WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(rs.Fields("INVNO").Value & "", "'", "''") & "' and adjustvalue.type=15 and moneydetail.acctype='Cr' and mdate between #" & tfdate1 & "# and  #" & ttdate1 & "#"
                        rsinsert = Nothing
                        rsinsert = New ADODB.Recordset

                        rsinsert.Open(tempqry, rptcon, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsinsert.State = 1 Then
                            If rsinsert.RecordCount > 0 Then
                                If IsDBNull(rsinsert.Fields("amt").Value) = False Then
                                    tadjamt = rsinsert.Fields("amt").Value
                                End If
                            End If
                        End If
                    End If

                End If

                ' Only a positive adjustment lowers the base. For example, gross 5000 with 1200
                ' adjusted gives 3800 passed to nk_ReturnInterenst.
                If tadjamt > 0 Then
                    tamtout = rs.Fields("GROSS").Value - tadjamt
                Else
                    tamtout = rs.Fields("GROSS").Value
                End If

                tipqyrout = tamtout

                ' A Null rate counts as 0, and a rate of 0 or less skips the invoice entirely,
                ' leaving no row and adding nothing to the totals.
                trateout = IIf(IsDBNull(rs.Fields("intrate").Value) = False, rs.Fields("intrate").Value, 0)
                tdaypaidtot = 0

                ingtamt = ""
                If trateout > 0 Then
                    ' The result is text of the form first::second. The first part goes to
                    ' tdaypaidtot and the TOTAL DUE AMT column, and the second goes to tingbalamt
                    ' and the INST AMT column. If there is no second part, the index fails and
                    ' tingbalamt keeps the 0 from the reset above.
                    ingtamt = nk_ReturnInterenst(rs.Fields("INVNO").Value, cdt2, rs.Fields("DUEDATE").Value, tipqyrout, trateout, INTEREST_TYPE, tdaypaidtot, constring)
                    Dim str() As String
                    str = Split(ingtamt, "::")

                    tdaypaidtot = str(0)
                    tingbalamt = str(1)
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, rs.Fields("INVNO").Value)
                    ColCnt = ColCnt + 1

                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(rs.Fields("INVDATE").Value, "dd/MM/yy"))
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(rs.Fields("DUEDATE").Value, "dd/MM/yy"))
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(rs.Fields("GROSS").Value, "##########0.00"))
                    ColCnt = ColCnt + 1
                    ' tipqyrout is reused to hold total due minus interest, so "1100::100" gives
                    ' 1000. This is the figure that the column-5 total sums.
                    tipqyrout = Val(tdaypaidtot - tingbalamt)

                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(rs.Fields("paid").Value, "###########0.00"))
                    ColCnt = ColCnt + 1
                    ' The balance shown here is gross minus the paid field, independent of the
                    ' adjustments found above.
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(rs.Fields("GROSS").Value - rs.Fields("paid").Value, "###########0.00"))
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, rs.Fields("INTRATE").Value & "%")
                    ColCnt = ColCnt + 1
                    trate = tdaypaidtot
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(tingbalamt, "##########0.00"))
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, ColCnt, Format(trate, "##########0.00"))
                    ColCnt = ColCnt + 1
                    ' These are the per-party sums of gross, paid, total due minus interest,
                    ' interest and total due, in the order of total-row columns 3, 4, 5, 7 and 8.
                    gAmt = gAmt + rs.Fields("GROSS").Value
                    gTotalAmt = gTotalAmt + rs.Fields("paid").Value
                    tDaypaid = tDaypaid + tipqyrout
                    tHdaypaid = tHdaypaid + tingbalamt
                    tCreditadjamt = tCreditadjamt + trate
                    cnt = cnt + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rptcnt = rptcnt + 1
                End If


                rs.MoveNext()

            End While
            ' After the last record, the final party's total row is written with a one-row step
            ' rather than two, and its sums join the grand totals.
            If cnt > 0 Then

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, "TOTAL : " & Val(cnt))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 3, Format(gAmt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 4, Format(gTotalAmt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 5, Format(tDaypaid, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 7, Format(tHdaypaid, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 8, Format(tCreditadjamt, "#######0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rptcnt = rptcnt + 1
            End If
            TotalRecProcess = TotalRecProcess + cnt
            totgroamt = totgroamt + gAmt
            totbalamt = totbalamt + gTotalAmt
            totpamt = totpamt + tDaypaid
            tbalamt = tbalamt + tHdaypaid
            tctdbltot = tctdbltot + tCreditadjamt
            cnt = 0
            gAmt = 0
            gTotalAmt = 0
            tDaypaid = 0
            tHdaypaid = 0
            tCreditadjamt = 0
            ' The grand total appears only when at least one invoice row was printed, and the Rows
            ' and rptcnt step first leaves a blank row above it. TotalRecProcess counts printed
            ' invoices, not parties.
            If TotalRecProcess > 0 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rptcnt = rptcnt + 1
                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 2, "GRAND TOTAL : " & Val(TotalRecProcess))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 3, Format(totgroamt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 4, Format(totbalamt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 5, Format(totpamt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 7, Format(tbalamt, "#######0.00"))

                myform.MSHFlexGrid1.row = rptcnt
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.Set_TextMatrix(rptcnt, 8, Format(tctdbltot, "#######0.00"))

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rptcnt = rptcnt + 1
            End If
        End If

        ' The log receives the form title and at most the first 200 characters of Label3.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(IntProcessID)
        rptcon.Close()
        rs = Nothing
        rsinsert = Nothing
        GC.Collect()
    End Sub

End Class
