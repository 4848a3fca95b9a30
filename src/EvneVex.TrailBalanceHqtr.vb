' Builds a headquarters-wise trial balance in the flex grid of the passed form. For each district
' name in the temp table it looks up the district number, walks that district's parties, and gives
' each party an opening balance, debit and credit totals for the period, and a closing balance
' drawn from the sales, purchase, transfer, credit, debit, money, voucher and journal tables.
' Party figures add into per-HQtr subtotals, and those add into grand totals written after the
' last HQtr. A progress indicator opens on the first HQtr and is polled on later ones so the run
' can be cancelled. Every query shares one ADODB connection opened from the given string, and the
' run ends by writing the user log.
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound and must expose Text, Label3, MSHFlexGrid1, Show and Hide. cdt1 and
    ''' cdt2 bound every period query inclusively through SQL between. constring opens the local
    ''' connection and is also passed to the helper functions that compute balances and special
    ''' totals.
    ''' </summary>
    Public Sub TrailBalanceHqtr(ByVal myform As Object, ByVal constring As String, cdt1 As Date, cdt2 As Date, p_Dt1 As String, p_Dt2 As String, ByVal dCode As Object, ByVal LoginOperator As String)
        ' A failing statement, such as a query that errors or a field read on an empty recordset,
        ' is skipped and execution goes on with the next one. Variables keep whatever value they
        ' held before, so one bad row can carry earlier figures forward instead of stopping the
        ' report.
        On Error Resume Next
        Dim tp As Object, tb As Object
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        ' This single connection serves every recordset below and stays open until the grand total
        ' and user log are written.
        conn.Open(constring)
        Dim dt As Date
        ' Per party, dtotamt sums the DEBIT AMT column, dtotbil sums the CREDIT AMT column, and
        ' dtotcl is the running closing balance, positive meaning debit. dproddisc is the running
        ' closing total of the current HQtr.
        Dim dtotbil, dtotamt, dtotcl, dproddisc As Double
        Dim dstdate As Date
        Dim dendate As Date
        ' dtotap, dtotcr, dtotdr and dtotl collect grand totals of opening, debit column, credit
        ' column and closing across all HQtrs. They start at the default zero of a Double and are
        ' never reset inside the loops.
        Dim dtotap, dtotdr, dtotl, dtotcr, dtotfreight As Double
        Dim dnumdays, dgrouptax As Integer
        Dim dgh1, d1 As String
        ' dtotgst, dnetdr and dnetcr hold the current HQtr's opening, debit and credit subtotals.
        ' They are zeroed after each HQtr's total row.
        Dim dnetcr, dtottax, dnetdr, dtotgst As Double
        Dim dtran, dgroup, pdist As Integer
        Dim dpname, da As String
        Dim rsdist As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rscredit As New ADODB.Recordset
        Dim rsdebit As New ADODB.Recordset
        Dim rspurchase As New ADODB.Recordset
        Dim rscreditlist As New ADODB.Recordset
        Dim rsmoneyto As New ADODB.Recordset
        Dim rsmoneyfrom As New ADODB.Recordset
        Dim rsvouto As New ADODB.Recordset
        Dim rsjouto As New ADODB.Recordset
        Dim rsjoufrom As New ADODB.Recordset
        Dim rsdebitlist As New ADODB.Recordset
        Dim rssaleact As New ADODB.Recordset
        Dim rstransferin As New ADODB.Recordset
        Dim rstransferout As New ADODB.Recordset
        Dim rsac As New ADODB.Recordset
        Dim rspactot As New ADODB.Recordset
        Dim rspactot1 As New ADODB.Recordset
        Dim rspactot2 As New ADODB.Recordset
        Dim rspactot3 As New ADODB.Recordset
        Dim rspactot4 As New ADODB.Recordset
        Dim rspactot5 As New ADODB.Recordset
        Dim rspactot6 As New ADODB.Recordset
        Dim rsdist1 As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        ' Headers are stored from index 1, so grid column c takes arr(c + 1) in the loop below.
        ' Index 0 and indexes above 12 stay empty.
        Dim arr(15) As String
        Dim irow As Integer
        Dim pcod As Integer
        Dim tstr, tstr1 As String
        Dim iprocess, pgno As Integer
        Dim pagework As Long
        If tp = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Account Special Party Summary (Special Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, Drawing.FontStyle.Bold)
        myform.Label3.Text = "HQtr Trial Balance Report " + LTrim(RTrim(dgh1)) + " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The grid starts with two rows: the fixed header row 0 and one spare row. Each data write
        ' later adds one more row so there is always a row ready beyond the current index.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.fixedRows = 1
        dproddisc = 0
        irow = 1
        arr(irow) = "PCODE"
        irow = irow + 1
        arr(irow) = "HQtr / PARTY"
        irow = irow + 1
        arr(irow) = "ADDRESS"
        irow = irow + 1
        arr(irow) = "CITY"
        irow = irow + 1
        arr(irow) = "OP BALANCE"
        irow = irow + 1
        arr(irow) = "DEBIT AMT"
        irow = irow + 1
        arr(irow) = "CREDIT AMT"
        irow = irow + 1
        arr(irow) = "CL BALANCE"
        irow = irow + 1
        arr(irow) = "CONTACT PERSON"
        irow = irow + 1
        arr(irow) = "PHONE"
        irow = irow + 1
        arr(irow) = "TRANSPORT"
        irow = irow + 1
        arr(irow) = "CREATION DT"

        For tb = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, tb, arr(tb + 1))
        Next tb
        ' Widths are in twips, as MSHFlexGrid uses. The name column is widest at 3000.
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)
        myform.MSHFlexGrid1.set_ColWidth(8, 2000)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)

        ' Alignment 1 is left-center and 7 is right-center. Only the four amount columns, 4 to 7,
        ' are right-aligned, for both fixed and normal cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
        rsdist1 = Nothing
        rsdist1 = New ADODB.Recordset
        ' A static cursor is used so RecordCount and AbsolutePosition are reliable. Ordering by
        ' dstring fixes the order in which HQtr blocks appear.
        rsdist1.Open("select * from temp order by temp.dstring", conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsdist1.RecordCount > 0 Then
            rsdist1.MoveFirst()
        End If
        ' irow points at the last row used. Starting at 1 means the first HQtr header lands on row
        ' 2, leaving row 1 blank under the header row.
        irow = 1
        dtotgst = 0
        dnetdr = 0
        dnetcr = 0
        dproddisc = 0
        While rsdist1.EOF = False
            ' AbsolutePosition is 1-based, so the first HQtr creates the progress window and every
            ' later HQtr only polls it.
            pgno = CInt(rsdist1.AbsolutePosition)
            pagework = pgno
            tstr = "HQtr Wise Trail Balance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(pagework) = 1 Then
                iprocess = pmsSetProcess("Please Wait !!! Preparing Report.....", tstr)
            Else
                ' A True status means the user asked to cancel. The routine leaves at once, so no
                ' total rows, grand total or user log are written for that run.
                If pmsProcessStatus(iprocess, "") = True Then
                    Exit Sub
                End If
            End If
            tstr1 = "Gathering Information....."
            rscreditlist = Nothing
            rscreditlist = New ADODB.Recordset
            ' Single quotes in the name are doubled so the SQL literal stays intact. Appending an
            ' empty string turns a Null name into text before Replace runs.
            rscreditlist.Open("select * from district where district.districtname='" & Replace(rsdist1.Fields("dstring").Value & "", "'", "''") & "'", conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' If no district row matches the name, this read fails, is skipped under Resume Next,
            ' and pdist keeps its value from the previous HQtr.
            pdist = CInt(rscreditlist.Fields("districtno").Value)
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Parties are listed alphabetically, with pcode breaking ties between equal names.
            rsparty.Open("select party.* from party where partydistrict =" + LTrim(RTrim(Str(pdist))) + "  order by pname,pcode", conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The header row is added only when the HQtr has parties. Trace: with Rows at 2 and
            ' irow at 1, Rows becomes 3 and the header goes on row 2. Rows then becomes 4 and irow
            ' becomes 3, ready for the first party.
            If rsparty.RecordCount > 0 Then
                rsparty.MoveFirst()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
                irow = irow + 1
                ' Setting row and col makes that cell current, since cellbackcolor only colours
                ' the current cell.
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(irow, 1, "HQtr : " + rsdist1.Fields("dstring").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
                irow = irow + 1
            End If
            While rsparty.EOF = False
                ' Period figures and dtran are reset for every party. dtottax is not reset here;
                ' it is overwritten only when the party is found again below.
                dtotbil = 0
                dtotamt = 0
                dtotcl = 0
                dtran = 0

                pcod = CInt(rsparty.Fields("pcode").Value)
                rsac = Nothing
                rsac = New ADODB.Recordset
                ' The party is re-read by code to get its district name into da and its name into
                ' dpname. A missing row shows a message box and leaves these values, and the
                ' opening balance, unchanged.
                rsac.Open("select * from party where party.pcode=" & pcod, conn, ADODB.CursorTypeEnum.adOpenStatic)
                da = " "
                If rsac.RecordCount > 0 Then
                    rscreditlist = Nothing
                    rscreditlist = New ADODB.Recordset
                    rscreditlist.Open("select * from district where district.districtno=" & rsac.Fields("partydistrict").Value, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rscreditlist.RecordCount > 0 Then
                        da = rscreditlist.Fields("districtname").Value
                    Else
                        da = " "
                    End If
                    If IsNothing(rscreditlist) = False Then
                        If rscreditlist.State = 1 Then
                            rscreditlist.Close()
                        End If
                        rscreditlist = Nothing
                    End If
                    ' The balance returned for the party at the start date becomes its opening
                    ' figure. It seeds dtotcl and is added into the HQtr's closing total
                    ' dproddisc. dtottax keeps a copy for the OP BALANCE column.
                    dtotcl = ReturnBalance(pcod, cdt1, constring)
                    dproddisc = dproddisc + dtotcl
                    dtottax = dtotcl
                    dpname = CStr(rsac.Fields("pname").Value)
                Else
                    MsgBox("Party Not Found...")
                End If
                If IsNothing(rsac) = False Then
                    If rsac.State = 1 Then
                        rsac.Close()
                    End If
                    rsac = Nothing
                End If
                ' A few party codes get extra totals summed over all parties' transactions, not
                ' just their own: purchases and transfers in for 2, net credits for 7, net sales
                ' for 3, debits for 6, stock values for 4, and helper-computed amounts for 8, 9
                ' and 10. These are added before the per-party queries below, which still run for
                ' these codes too.
                If pcod = 2 Then
                    rspactot = Nothing
                    rspactot = New ADODB.Recordset
                    ' The date literal is cut out of the date's text form by position: characters
                    ' 4-5, then 1-2, then 7-10. A date whose text reads dd/MM/yyyy becomes
                    ' #MM-dd-yyyy#. Any other regional format or single-digit parts would give a
                    ' wrong literal.
                    rspactot.Open("select sum(purchase.invamt) as puractot from purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ' SUM returns one row holding Null when no rows match, which is why every
                    ' aggregate is checked with IsDBNull before it is added.
                    If Not IsDBNull(rspactot.Fields("puractot").Value) Then
                        dtotamt = dtotamt + rspactot.Fields("puractot").Value
                        dtotcl = dtotcl + rspactot.Fields("puractot").Value
                        dproddisc = dproddisc + rspactot.Fields("puractot").Value
                    End If
                    If IsNothing(rspactot) = False Then
                        If rspactot.State = 1 Then
                            rspactot.Close()
                        End If
                        rspactot = Nothing
                    End If
                    rspactot1 = Nothing
                    rspactot1 = New ADODB.Recordset
                    ' Only transfers in flagged postinginaccount are counted. This flag also
                    ' filters transfers out, credits and debits, but not sales, wholesale or
                    ' purchases.
                    rspactot1.Open("select sum(transferin.invamt) as puractot from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true ", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot1.Fields("puractot").Value) Then
                        dtotamt = dtotamt + rspactot1.Fields("puractot").Value
                        dtotcl = dtotcl + rspactot1.Fields("puractot").Value
                        dproddisc = dproddisc + rspactot1.Fields("puractot").Value
                    End If
                    If IsNothing(rspactot1) = False Then
                        If rspactot1.State = 1 Then
                            rspactot1.Close()
                        End If
                        rspactot1 = Nothing
                    End If
                ElseIf pcod = 7 Then
                    rspactot2 = Nothing
                    rspactot2 = New ADODB.Recordset
                    ' The credit total is taken net of lessdiscount and goes to the debit side,
                    ' raising the closing balance.
                    rspactot2.Open("select sum(credit.amount - credit.lessdiscount) as puractot from credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot2.Fields("puractot").Value) Then
                        dtotamt = dtotamt + rspactot2.Fields("puractot").Value
                        dtotcl = dtotcl + rspactot2.Fields("puractot").Value
                        dproddisc = dproddisc + rspactot2.Fields("puractot").Value
                    End If
                    If IsNothing(rspactot2) = False Then
                        If rspactot2.State = 1 Then
                            rspactot2.Close()
                        End If
                        rspactot2 = Nothing
                    End If
                ElseIf pcod = 3 Then
                    rspactot3 = Nothing
                    rspactot3 = New ADODB.Recordset
                    ' For code 3 the three sales sources, each net of prodwisediscount, go to the
                    ' credit column and lower the closing balance. Example: sales 1000 less
                    ' discount 50 gives 950 credit, so an opening of 2000 Dr moves to 1050 Dr.
                    rspactot3.Open("select sum(sale.total - sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot3.Fields("saleactot").Value) Then
                        dtotbil = dtotbil + rspactot3.Fields("saleactot").Value
                        dtotcl = dtotcl - rspactot3.Fields("saleactot").Value
                        dproddisc = dproddisc - rspactot3.Fields("saleactot").Value
                    End If
                    If IsNothing(rspactot3) = False Then
                        If rspactot3.State = 1 Then
                            rspactot3.Close()
                        End If
                        rspactot3 = Nothing
                    End If

                    rspactot4 = Nothing
                    rspactot4 = New ADODB.Recordset
                    rspactot4.Open("select sum(wholesale.total - wholesale.prodwisediscount) as saleactot from wholesale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot4.Fields("saleactot").Value) Then
                        dtotbil = dtotbil + rspactot4.Fields("saleactot").Value
                        dtotcl = dtotcl - rspactot4.Fields("saleactot").Value
                        dproddisc = dproddisc - rspactot4.Fields("saleactot").Value
                    End If
                    If IsNothing(rspactot4) = False Then
                        If rspactot4.State = 1 Then
                            rspactot4.Close()
                        End If
                        rspactot4 = Nothing
                    End If
                    rspactot5 = Nothing
                    rspactot5 = New ADODB.Recordset
                    rspactot5.Open("select sum(transferout.total - transferout.prodwisediscount) as saleactot from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true ", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot5.Fields("saleactot").Value) Then
                        dtotbil = dtotbil + rspactot5.Fields("saleactot").Value
                        dtotcl = dtotcl - rspactot5.Fields("saleactot").Value
                        dproddisc = dproddisc - rspactot5.Fields("saleactot").Value
                    End If
                    If IsNothing(rspactot5) = False Then
                        If rspactot5.State = 1 Then
                            rspactot5.Close()
                        End If
                        rspactot5 = Nothing
                    End If
                ElseIf pcod = 6 Then
                    rspactot6 = Nothing
                    rspactot6 = New ADODB.Recordset
                    rspactot6.Open("select sum(debit.gross) as saleactot from debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true", conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rspactot6.Fields("saleactot").Value) Then
                        dtotbil = dtotbil + rspactot6.Fields("saleactot").Value
                        dtotcl = dtotcl - rspactot6.Fields("saleactot").Value
                        dproddisc = dproddisc - rspactot6.Fields("saleactot").Value
                    End If
                    If IsNothing(rspactot6) = False Then
                        If rspactot6.State = 1 Then
                            rspactot6.Close()
                        End If
                        rspactot6 = Nothing
                    End If
                ElseIf pcod = 4 Then
                    ' Mode 2 of the stock helper goes to the debit side. Mode 3 is negated into
                    ' the credit column, so the credit column falls by that value while dtotcl and
                    ' dproddisc rise by it. Example: a mode 3 value of 400 gives credit -400 and
                    ' raises closing by 400.
                    dgrouptax = 0
                    dgrouptax = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2)
                    dtotamt = dtotamt + dgrouptax
                    dtotcl = dtotcl + dgrouptax
                    dproddisc = dproddisc + dgrouptax
                    dgrouptax = 0
                    dgrouptax = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)
                    dtotbil = dtotbil + (dgrouptax * -1)
                    dtotcl = dtotcl - (dgrouptax * -1)
                    dproddisc = dproddisc - (dgrouptax * -1)
                ElseIf pcod = 8 Then
                    ' Setting dtran to 1 keeps the money, voucher and journal detail sums below
                    ' out of this party's figures, for codes 8, 9 and 10.
                    dtran = 1
                    dstdate = cdt1
                    dendate = cdt2
                    dtotfreight = 0
                    dgrouptax = ReturnRound(constring, pcod, dstdate, dendate, 1)
                    ' Format returns text that is converted back to a number when added, so each
                    ' amount is rounded to two decimals first. For example, 12.3456 becomes 12.35.
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    dtotamt = dtotamt + Format(dtotfreight, "#########0.00")
                    dtotcl = dtotcl + Format(dtotfreight, "##########0.00")
                    dproddisc = dproddisc + Format(dtotfreight, "##########0.00")
                    dtotfreight = 0
                    dgrouptax = ReturnRound(constring, pcod, dstdate, dendate, 2)
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    ' The mode 2 amount is negated into the credit column. The closing balance and
                    ' HQtr total therefore rise by that amount, the same sign handling as the
                    ' stock values for code 4.
                    dtotbil = dtotbil + Format(dtotfreight * -1, "#########0.00")
                    dtotcl = dtotcl - Format(dtotfreight * -1, "##########0.00")
                    dproddisc = dproddisc - Format(dtotfreight * -1, "#########0.00")
                ElseIf pcod = 9 Then
                    dtran = 1
                    dstdate = cdt1
                    dendate = cdt2
                    dtotfreight = 0
                    dgrouptax = ReturnDiscount(constring, pcod, dstdate, dendate, 1)
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    dtotamt = dtotamt + Format(dtotfreight, "#########0.00")
                    dtotcl = dtotcl + Format(dtotfreight, "##########0.00")
                    dproddisc = dproddisc + Format(dtotfreight, "##########0.00")
                    dtotfreight = 0
                    dgrouptax = ReturnDiscount(constring, pcod, dstdate, dendate, 2)
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    dtotbil = dtotbil + Format(dtotfreight * -1, "#########0.00")
                    dtotcl = dtotcl - Format(dtotfreight * -1, "##########0.00")
                    dproddisc = dproddisc - Format(dtotfreight * -1, "#########0.00")
                ElseIf pcod = 10 Then
                    dtran = 1
                    dstdate = cdt1
                    dendate = cdt2
                    dtotfreight = 0
                    ' Freight amounts are added without the two-decimal Format step used for codes
                    ' 8 and 9.
                    dgrouptax = ReturnFreight(constring, pcod, dstdate, dendate, 1)
                    dtotfreight = dtotfreight + dgrouptax
                    dtotamt = dtotamt + dtotfreight
                    dtotcl = dtotcl + dtotfreight
                    dproddisc = dproddisc + dtotfreight
                    dtotfreight = 0
                    dgrouptax = ReturnFreight(constring, pcod, dstdate, dendate, 2)
                    dtotfreight = dtotfreight + dgrouptax
                    dtotbil = dtotbil + (dtotfreight * -1)
                    dtotcl = dtotcl - (dtotfreight * -1)
                    dproddisc = dproddisc - (dtotfreight * -1)
                End If
                If dgroup = 20 Then
                    dtran = 1
                    dstdate = cdt1
                    dendate = cdt2
                    dtotfreight = 0
                    dgrouptax = ReturnTax(constring, pcod, dstdate, dendate, 1)
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    dtotamt = dtotamt + Format(dtotfreight, "#########0.00")
                    dtotcl = dtotcl + Format(dtotfreight, "##########0.00")
                    dproddisc = dproddisc + Format(dtotfreight, "##########0.00")
                    dtotfreight = 0
                    dgrouptax = ReturnTax(constring, pcod, dstdate, dendate, 2)
                    dtotfreight = dtotfreight + Format(dgrouptax, "##########0.00")
                    dtotbil = dtotbil + Format(dtotfreight * -1, "#########0.00")
                    dtotcl = dtotcl - Format(dtotfreight * -1, "##########0.00")
                    dproddisc = dproddisc - Format(dtotfreight * -1, "#########0.00")
                End If
                rssale = Nothing
                rssale = New ADODB.Recordset

                ' Each of these queries sums one table's column for this party within the period.
                ' They are opened together, used below, then closed as a group.
                rssale.Open("select sum(sale.gross) as saletot from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rssaleact = Nothing
                rssaleact = New ADODB.Recordset
                rssaleact.Open("select sum(wholesale.gross) as saletot from wholesale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rstransferout = Nothing
                rstransferout = New ADODB.Recordset
                rstransferout.Open("select sum(transferout.gross) as saletot from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)

                rsmoneyfrom = Nothing
                rsmoneyfrom = New ADODB.Recordset
                ' Money detail is read twice, once for credit amounts and once for debit amounts.
                ' Voucher and journal detail follow the same pattern, with rspactot reused here
                ' for voucher credits.
                rsmoneyfrom.Open("select sum(moneydetail.cramount) as mtotfrom from moneydetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rsmoneyto = Nothing
                rsmoneyto = New ADODB.Recordset
                rsmoneyto.Open("select sum(moneydetail.dramount) as mtotto from moneydetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rspactot = Nothing
                rspactot = New ADODB.Recordset
                rspactot.Open("select sum(voucherdetail.cramount) as mtotfrom from voucherdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rsvouto = Nothing
                rsvouto = New ADODB.Recordset
                rsvouto.Open("select sum(voucherdetail.dramount) as mtotto from voucherdetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rsjoufrom = Nothing
                rsjoufrom = New ADODB.Recordset
                rsjoufrom.Open("select sum(journaldetail.cramount) as mtotfrom from journaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rsjouto = Nothing
                rsjouto = New ADODB.Recordset
                rsjouto.Open("select sum(journaldetail.dramount) as mtotto from journaldetail where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rspurchase = Nothing
                rspurchase = New ADODB.Recordset
                rspurchase.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rstransferin = Nothing
                rstransferin = New ADODB.Recordset
                rstransferin.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                rsdebit = Nothing
                rsdebit = New ADODB.Recordset
                ' Despite their names, rsdebit reads the credit table and rscredit reads the debit
                ' table. Below, the credit-table gross goes to the credit column and the
                ' debit-table gross to the debit column.
                rsdebit.Open("select sum(credit.gross) as credittot from credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and pcode = " & LTrim(Str(pcod)) + " and postinginaccount = true", conn, ADODB.CursorTypeEnum.adOpenStatic)
                rscredit = Nothing
                rscredit = New ADODB.Recordset
                rscredit.Open("select sum(debit.gross) as credittot from debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(pcod)), conn, ADODB.CursorTypeEnum.adOpenStatic)
                ' Only parties without a helper-computed special total take money, voucher and
                ' journal amounts. Debit amounts raise closing and credit amounts lower it.
                If dtran = 0 Then
                    If Not IsDBNull(rsmoneyto.Fields("mtotto").Value) Then
                        ' Example: opening 1000 Dr, money debits 200 and money credits 500 give
                        ' DEBIT AMT 200, CREDIT AMT 500 and closing 700 Dr.
                        dtotamt = dtotamt + rsmoneyto.Fields("mtotto").Value
                        dtotcl = dtotcl + rsmoneyto.Fields("mtotto").Value
                        dproddisc = dproddisc + rsmoneyto.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(rsmoneyfrom.Fields("mtotfrom").Value) Then
                        dtotbil = dtotbil + rsmoneyfrom.Fields("mtotfrom").Value
                        dtotcl = dtotcl - rsmoneyfrom.Fields("mtotfrom").Value
                        dproddisc = dproddisc - rsmoneyfrom.Fields("mtotfrom").Value
                    End If

                    If Not IsDBNull(rsvouto.Fields("mtotto").Value) Then
                        dtotamt = dtotamt + rsvouto.Fields("mtotto").Value
                        dtotcl = dtotcl + rsvouto.Fields("mtotto").Value
                        dproddisc = dproddisc + rsvouto.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(rspactot.Fields("mtotfrom").Value) Then
                        dtotbil = dtotbil + rspactot.Fields("mtotfrom").Value
                        dtotcl = dtotcl - rspactot.Fields("mtotfrom").Value
                        dproddisc = dproddisc - rspactot.Fields("mtotfrom").Value
                    End If

                    If Not IsDBNull(rsjouto.Fields("mtotto").Value) Then
                        dtotamt = dtotamt + rsjouto.Fields("mtotto").Value
                        dtotcl = dtotcl + rsjouto.Fields("mtotto").Value
                        dproddisc = dproddisc + rsjouto.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(rsjoufrom.Fields("mtotfrom").Value) Then
                        dtotbil = dtotbil + rsjoufrom.Fields("mtotfrom").Value
                        dtotcl = dtotcl - rsjoufrom.Fields("mtotfrom").Value
                        dproddisc = dproddisc - rsjoufrom.Fields("mtotfrom").Value
                    End If
                End If

                ' Gross sales from the sale, wholesale and posted transfer-out tables all go to
                ' the debit column and raise the closing balance.
                If Not IsDBNull(rssale.Fields("saletot").Value) Then
                    dtotamt = dtotamt + rssale.Fields("saletot").Value
                    dtotcl = dtotcl + rssale.Fields("saletot").Value
                    dproddisc = dproddisc + rssale.Fields("saletot").Value
                End If
                If Not IsDBNull(rssaleact.Fields("saletot").Value) Then
                    dtotamt = dtotamt + rssaleact.Fields("saletot").Value
                    dtotcl = dtotcl + rssaleact.Fields("saletot").Value
                    dproddisc = dproddisc + rssaleact.Fields("saletot").Value
                End If
                If Not IsDBNull(rstransferout.Fields("saletot").Value) Then
                    dtotamt = dtotamt + rstransferout.Fields("saletot").Value
                    dtotcl = dtotcl + rstransferout.Fields("saletot").Value
                    dproddisc = dproddisc + rstransferout.Fields("saletot").Value
                End If

                ' Purchase and posted transfer-in invoice amounts go to the credit column and
                ' lower the closing balance.
                If Not IsDBNull(rspurchase.Fields("purtot").Value) Then
                    dtotbil = dtotbil + rspurchase.Fields("purtot").Value
                    dtotcl = dtotcl - rspurchase.Fields("purtot").Value
                    dproddisc = dproddisc - rspurchase.Fields("purtot").Value
                End If
                If Not IsDBNull(rstransferin.Fields("purtot").Value) Then
                    dtotbil = dtotbil + rstransferin.Fields("purtot").Value
                    dtotcl = dtotcl - rstransferin.Fields("purtot").Value
                    dproddisc = dproddisc - rstransferin.Fields("purtot").Value
                End If

                If Not IsDBNull(rsdebit.Fields("credittot").Value) Then
                    dtotbil = dtotbil + rsdebit.Fields("credittot").Value
                    dtotcl = dtotcl - rsdebit.Fields("credittot").Value
                    dproddisc = dproddisc - rsdebit.Fields("credittot").Value
                End If
                If Not IsDBNull(rscredit.Fields("credittot").Value) Then
                    dtotamt = dtotamt + rscredit.Fields("credittot").Value
                    dtotcl = dtotcl + rscredit.Fields("credittot").Value
                    dproddisc = dproddisc + rscredit.Fields("credittot").Value
                End If

                ' Each per-party recordset is closed only if open (State 1) and then released, so
                ' the next party reopens it fresh.
                If IsNothing(rssale) = False Then
                    If rssale.State = 1 Then
                        rssale.Close()
                    End If
                    rssale = Nothing
                End If
                If IsNothing(rspactot) = False Then
                    If rspactot.State = 1 Then
                        rspactot.Close()
                    End If
                    rspactot = Nothing
                End If
                If IsNothing(rstransferout) = False Then
                    If rstransferout.State = 1 Then
                        rstransferout.Close()
                    End If
                    rstransferout = Nothing
                End If
                If IsNothing(rsmoneyfrom) = False Then
                    If rsmoneyfrom.State = 1 Then
                        rsmoneyfrom.Close()
                    End If
                    rsmoneyfrom = Nothing
                End If
                If IsNothing(rstransferin) = False Then
                    If rstransferin.State = 1 Then
                        rstransferin.Close()
                    End If
                    rstransferin = Nothing
                End If

                If IsNothing(rspurchase) = False Then
                    If rspurchase.State = 1 Then
                        rspurchase.Close()
                    End If
                    rspurchase = Nothing
                End If
                If IsNothing(rscredit) = False Then
                    If rscredit.State = 1 Then
                        rscredit.Close()
                    End If
                    rscredit = Nothing
                End If
                If IsNothing(rsdebit) = False Then
                    If rsdebit.State = 1 Then
                        rsdebit.Close()
                    End If
                    rsdebit = Nothing
                End If
                If IsNothing(rsvouto) = False Then
                    If rsvouto.State = 1 Then
                        rsvouto.Close()
                    End If
                    rsvouto = Nothing
                End If
                If IsNothing(rsmoneyto) = False Then
                    If rsmoneyto.State = 1 Then
                        rsmoneyto.Close()
                    End If
                    rsmoneyto = Nothing
                End If
                If IsNothing(rsjoufrom) = False Then
                    If rsjoufrom.State = 1 Then
                        rsjoufrom.Close()
                    End If
                    rsjoufrom = Nothing
                End If
                If IsNothing(rssaleact) = False Then
                    If rssaleact.State = 1 Then
                        rssaleact.Close()
                    End If
                    rssaleact = Nothing
                End If
                If IsNothing(rsjouto) = False Then
                    If rsjouto.State = 1 Then
                        rsjouto.Close()
                    End If
                    rsjouto = Nothing
                End If

                ' The party row is written at irow, which the header block or the previous party
                ' has already moved onto a spare row.
                myform.MSHFlexGrid1.set_TextMatrix(irow, 0, LTrim(RTrim(Str(rsparty.Fields("pcode").Value))))
                myform.MSHFlexGrid1.set_TextMatrix(irow, 1, LTrim(RTrim(CStr(rsparty.Fields("pname").Value))))
                d1 = ""
                ' Address1 and address2 are joined with a space, and empty or blank parts are left
                ' out. If address1 is blank, a non-blank address2 is preceded by a single space.
                If Len(LTrim(RTrim(rsparty.Fields("address1").Value.ToString))) > 0 Then
                    d1 = rsparty.Fields("address1").Value
                End If
                If Len(LTrim(RTrim(rsparty.Fields("address2").Value.ToString))) > 0 Then
                    d1 = d1 + " " + rsparty.Fields("address2").Value
                End If
                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, d1)
                myform.MSHFlexGrid1.set_TextMatrix(irow, 3, LTrim(RTrim(rsparty.Fields("city").Value.ToString)))
                ' Zero counts as credit here. Str puts a leading space before non-negative
                ' numbers, so an opening of 250 shows as " 250 Dr." while the other amounts use
                ' Format.
                If dtottax > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Str(dtottax) & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Str(dtottax * -1) & " Cr.")
                End If
                ' Each column's figure goes into its matching HQtr subtotal as it is written:
                ' opening into dtotgst, debit into dnetdr, credit into dnetcr.
                dtotgst = dtotgst + dtottax
                myform.MSHFlexGrid1.set_TextMatrix(irow, 5, Format(dtotamt, "########0.00"))
                dnetdr = dnetdr + dtotamt
                myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(dtotbil, "########0.00"))
                dnetcr = dnetcr + dtotbil

                ' The closing sign is chosen like the opening. Example: -340.5 shows as "340.50
                ' Cr." and 0 shows as "0.00 Cr.".
                If dtotcl > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dtotcl, "########0.00") & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dtotcl * -1, "########0.00") & " Cr.")
                End If

                myform.MSHFlexGrid1.set_TextMatrix(irow, 8, rsparty.Fields("contactperson").Value)
                ' Each non-empty phone is followed by a comma except phone3. Phones 111, empty and
                ' 333 give "111,333", while 111 alone gives "111,".
                myform.MSHFlexGrid1.set_TextMatrix(irow, 9, IIf(IsDBNull(rsparty.Fields("phone1").Value.ToString) Or rsparty.Fields("phone1").Value.ToString = "", "", rsparty.Fields("phone1").Value.ToString + ",") & _
                                                    IIf(IsDBNull(rsparty.Fields("phone2").Value.ToString) Or rsparty.Fields("phone2").Value.ToString = "", "", rsparty.Fields("phone2").Value.ToString + ",") & _
                                                    IIf(IsDBNull(rsparty.Fields("phone3").Value.ToString) Or rsparty.Fields("phone3").Value.ToString = "", "", rsparty.Fields("phone3").Value.ToString))
                myform.MSHFlexGrid1.set_TextMatrix(irow, 10, rsparty.Fields("transport").Value)
                ' The creation date shows only month and two-digit year. A Null date leaves the
                ' cell empty.
                If IsDBNull(rsparty.Fields("cdate").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 11, Format(rsparty.Fields("cdate").Value, "MMM/yy"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 11, "")
                End If
                ' Rows and irow grow together after each party, keeping one spare row beyond the
                ' last written one.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
                irow = irow + 1
                dt = cdt1
                dnumdays = 0

                rsparty.MoveNext()
            End While
            ' The party recordset is released per HQtr because the next HQtr opens a new one for
            ' its own district.
            If IsNothing(rsparty) = False Then
                If rsparty.State = 1 Then
                    rsparty.Close()
                End If
                rsparty = Nothing
            End If
            ' This second increment leaves one blank row between the last party and the total.
            ' Trace: last party on row 5, irow at 6 after the loop step, then 7 for TOTAL.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
            irow = irow + 1

            ' The HQtr opening subtotal rolls into the grand opening total before the TOTAL row is
            ' written.
            dtotap = dtotap + dtotgst
            myform.MSHFlexGrid1.row = irow
            myform.MSHFlexGrid1.col = 1
            ' cellfontbold acts only on the current cell, so row and col are set before each bold
            ' write.
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(irow, 1, "TOTAL : ")
            If dtotgst > 0 Then
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Format(dtotgst, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Format(dtotgst * -1, "########0.00") & " Cr.")
            End If

            myform.MSHFlexGrid1.row = irow
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(irow, 5, Format(dnetdr, "########0.00"))
            ' The HQtr debit subtotal feeds dtotcr and the credit subtotal feeds dtotdr. The grand
            ' total row writes dtotcr under DEBIT AMT and dtotdr under CREDIT AMT.
            dtotcr = dtotcr + dnetdr
            myform.MSHFlexGrid1.row = irow
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(dnetcr, "########0.00"))
            dtotdr = dtotdr + dnetcr
            ' dproddisc already holds the sum of every party's closing balance, because each
            ' opening and each adjustment was mirrored into it. It rolls into dtotl and is shown
            ' Dr or Cr by sign.
            dtotl = dtotl + dproddisc
            If dproddisc > 0 Then
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dproddisc, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dproddisc * -1, "########0.00") & " Cr.")
            End If
            ' Subtotals are cleared so the next HQtr starts from zero. The grand totals are left
            ' untouched.
            dtotgst = 0
            dnetdr = 0
            dnetcr = 0
            dproddisc = 0
            ' Another spare row follows each TOTAL row, so the next HQtr header sits after a blank
            ' line.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
            irow = irow + 1

            rsdist1.MoveNext()
        End While
        ' rscreditlist was also opened per HQtr for the district number lookup, and that last
        ' instance is closed here.
        If IsNothing(rscreditlist) = False Then
            If rscreditlist.State = 1 Then
                rscreditlist.Close()
            End If
            rscreditlist = Nothing
        End If
        If IsNothing(rsdist1) = False Then
            If rsdist1.State = 1 Then
                rsdist1.Close()
            End If
            rsdist1 = Nothing
        End If

        ' The grand total goes one row below the spare row left by the last HQtr, and its cells
        ' are highlighted yellow rather than bold.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
        irow = irow + 1
        myform.MSHFlexGrid1.row = irow
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(irow, 1, "GRAND TOTAL : ")

        ' The grand opening, debit, credit and closing figures use the same sign rule as the
        ' subtotals: positive is Dr, and zero or negative is Cr with the sign removed.
        If dtotap > 0 Then
            myform.MSHFlexGrid1.row = irow
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Format(dtotap, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.row = irow
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Format(dtotap * -1, "########0.00") & " Cr.")
        End If
        myform.MSHFlexGrid1.row = irow
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(irow, 5, Format(dtotcr, "########0.00"))
        myform.MSHFlexGrid1.row = irow
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(dtotdr, "########0.00"))
        If IsDBNull(dtotl) = False And IsNothing(dtotl) = False Then
            If dtotl > 0 Then
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dtotl, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = irow
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(dtotl * -1, "########0.00") & " Cr.")
            End If
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows() + 1
        irow = irow + 1

        ' The log entry records the window title and up to 200 characters of the report heading,
        ' including the date range, for the logged-in operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' This closes the progress window opened on the first HQtr. If there were no HQtrs,
        ' iprocess is still zero when passed.
        pmsCloseProcess(iprocess)
        ' The connection is closed only on this normal end path, after all recordsets built on it
        ' are finished.
        conn.Close()
        rssale = Nothing
        rssaleact = Nothing
        rsvouto = Nothing
        rstransferout = Nothing
        rsjouto = Nothing
        rsjoufrom = Nothing
        rstransferin = Nothing
        rsdebit = Nothing
        rscredit = Nothing
        rsdebitlist = Nothing
        rscreditlist = Nothing
        rspurchase = Nothing
        rsmoneyfrom = Nothing
        rsmoneyto = Nothing
        rspactot = Nothing
        rspactot1 = Nothing
        rspactot2 = Nothing
        rspactot3 = Nothing
        rspactot4 = Nothing
        rspactot5 = Nothing
        rspactot6 = Nothing
        rsac = Nothing
        rsdist1 = Nothing
        rsparty = Nothing
        rsdist = Nothing
        ' After the references are dropped, a forced collection lets the runtime reclaim the
        ' recordset wrappers now rather than later.
        GC.Collect()
    End Sub

End Class
