Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
    Function V4Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' With this in force, a statement that raises an error is abandoned and the next one runs.
        ' For example, when a lookup returns no rows, the Fields read fails and that grid cell is
        ' simply left unwritten.
        On Error Resume Next

        Dim Errlog As New clsPmsErrorLog

        Dim db As New ADODB.Connection

        ' The connection string is also stored in ADOStrcnn, which is later handed to
        ' ReturnDiscountBalance_p for the opening balance.
        ADOStrcnn = Constring

        db.Open(Constring)

        Dim rspara As New ADODB.Recordset
        Dim rspary As New ADODB.Recordset
        Dim rsmoney As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset


        Dim strSQL, inacctype, accountname, mparty As String
        Dim ctr, rowsr, rowspur, rowswhl, row, rowm, rowv, rowj, rowroy, rowoth As Integer
        Dim rstransferin, rstransferout, rscredit, rsdebit, rssale As New ADODB.Recordset
        Dim rspurchase, rswholesale, rsmoneydetail, rsvoucherdetail, rsjournaldetail As New ADODB.Recordset
        Dim rspty, rsstxn, rstxn, rsfooterdetail, rsmjournaldetail As New ADODB.Recordset


        Dim p(7) As String

        Dim dt1, dt2, amt, amt1 As Double
        Dim rstotals As New ADODB.Recordset

        ' Only the current (first) PARAMETER row is read later; it supplies the tinreportword and
        ' toutreportword prefixes for transfer voucher numbers.
        strSQL = "SELECT * FROM PARAMETER"

        rstotals = Nothing
        rstotals = New ADODB.Recordset
        rstotals.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The whole Party table stays open so each posted row can find its party name through
        ' Filter instead of a new query.
        strSQL = "SELECT * FROM Party"
        rspty = Nothing
        rspty = New ADODB.Recordset
        rspty.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        strSQL = "SELECT * FROM [money]"
        rsmoney = Nothing
        rsmoney = New ADODB.Recordset
        rsmoney.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        strSQL = "SELECT * FROM voucher"
        rsvoucher = Nothing
        rsvoucher = New ADODB.Recordset
        rsvoucher.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        strSQL = "SELECT * FROM journal"
        rsjournal = Nothing
        rsjournal = New ADODB.Recordset
        rsjournal.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' PC is concatenated as a number, so no quotes are needed around it.
        strSQL = "Select * from Party Where party.pcode= " & (PC) & ""
        rspary = Nothing
        rspary = New ADODB.Recordset
        rspary.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' With no matching party, the user gets a message box, the connection is closed and the
        ' function returns without touching the grid.
        If rspary.RecordCount > 0 Then
            mparty = rspary.Fields("pname").Value
            inacctype = rspary.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            db.Close()
            Exit Function
        End If

        Dim rscompany As New ADODB.Recordset
        rscompany = Nothing
        rscompany = New ADODB.Recordset
        ' Only the first company row is used; its yearfrom is the start date from which the
        ' opening balance is accumulated up to p_dt11.
        rscompany.Open("select * from company", db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim dt12 As Date
        dt12 = rscompany.Fields("yearfrom").Value
        'recompute Opening balances for this partyt 19/7/2006 for enabling change in the dates outside this module

        'opening is clear now.. through a function
        ' be advised to give date1 as yearfrom in the parameter for correct data else opening wille shwon wrong
        ' as the function starts from here to from beginning

        dt1 = ReturnDiscountBalance_p(PC, dt12, p_dt11, Nothing, ADOStrcnn)

        ' The grid is forced visible before rows are added to it.
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        rowsr = 0

        ' The sale query has no party filter, so every sale in the range is loaded. The day loop
        ' later selects rows by date, in invdate then autoinc order.
        strSQL = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        rssale = Nothing
        rssale = New ADODB.Recordset
        rssale.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rssale.RecordCount > 0 Then
            rssale.MoveFirst()
            Do While Not rssale.EOF
                rowsr = rowsr + 1
                rssale.MoveNext()
            Loop
        End If

        ' The counting loop leaves the cursor at EOF, so the recordset is rewound here; the same
        ' pattern follows each counted query.
        If rssale.RecordCount > 0 Then rssale.MoveFirst()

        'purchase module
        strSQL = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [sdate],val(sno)"
        ' Ordering by val(sno) sorts the numbers numerically, so within a day "10" comes after "9"
        ' rather than after "1".
        rspurchase = Nothing
        rspurchase = New ADODB.Recordset
        rspurchase.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rspurchase.RecordCount > 0 Then
            rspurchase.MoveFirst()
            Do While Not rspurchase.EOF
                rowspur = rowspur + 1
                rspurchase.MoveNext()
            Loop
        End If
        If rspurchase.RecordCount > 0 Then rspurchase.MoveFirst()

        'Wholesale module
        rowsr = 0
        strSQL = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        rswholesale = Nothing
        rswholesale = New ADODB.Recordset
        rswholesale.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rswholesale.RecordCount > 0 Then
            rswholesale.MoveFirst()
            Do While Not rswholesale.EOF
                rowsr = rowsr + 1
                rswholesale.MoveNext()
            Loop
        End If
        If rswholesale.RecordCount > 0 Then rswholesale.MoveFirst()

        'transferout module
        'changed the above to against postinginaccount = true

        amt = 0
        ' Only transfers out flagged postinginaccount = true are loaded, so unposted transfers
        ' never reach the ledger.
        strSQL = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],autoinc"

        rstransferout = Nothing
        rstransferout = New ADODB.Recordset
        rstransferout.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rstransferout.RecordCount > 0 Then
            rstransferout.MoveFirst()
            Do While Not rstransferout.EOF
                rowsr = rowsr + 1
                rstransferout.MoveNext()
            Loop
        End If
        If rstransferout.RecordCount > 0 Then rstransferout.MoveFirst()
        'changed on 26/5/2015 for branch postingin accounts
        'so as to updated only accountsposted Transfer out
        rowroy = 0
        ' Transfers in are filtered the same way on postinginaccount and use sdate and sno like
        ' purchases, so they can share the purchase pass in the day loop.
        strSQL = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"


        rstransferin = Nothing
        rstransferin = New ADODB.Recordset
        rstransferin.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rstransferin.RecordCount > 0 Then
            rstransferin.MoveFirst()
            Do While Not rstransferin.EOF
                rowroy = rowroy + 1
                rstransferin.MoveNext()
            Loop
        End If
        If rstransferin.RecordCount > 0 Then rstransferin.MoveFirst()


        'Credit
        rowoth = 0
        ' Credit notes are limited to posted rows and ordered by creditdate and the numeric value
        ' of creditno.
        strSQL = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rscredit = Nothing
        rscredit = New ADODB.Recordset
        rscredit.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rscredit.RecordCount > 0 Then
            rscredit.MoveFirst()
            Do While Not rscredit.EOF
                rowoth = rowoth + 1
                rscredit.MoveNext()
            Loop
        End If
        If rscredit.RecordCount > 0 Then rscredit.MoveFirst()
        'changed on 26/5/2015 for branch posting in accounts
        'so as to updated only accounts posted Debits

        'Debit
        Dim RowDR As Integer
        RowDR = 0
        ' The debit table uses the same creditdate and creditno column names as the credit table.
        strSQL = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsdebit = Nothing
        rsdebit = New ADODB.Recordset
        rsdebit.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsdebit.RecordCount > 0 Then
            rsdebit.MoveFirst()
            Do While Not rsdebit.EOF
                RowDR = RowDR + 1
                rsdebit.MoveNext()
            Loop
        End If
        If rsdebit.RecordCount > 0 Then rsdebit.MoveFirst()
        'changed on 26/5/2015 for branch posting in accounts
        'so as to updated only accounts posted Debits

        rowm = 0
        ' VB.LTrim(Val(PC)) turns the party code into text without a leading space. This restricts
        ' money detail lines to this party.
        strSQL = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & VB.LTrim(Val(PC)) & " order by [mdate],val(mno)"
        rsmoneydetail = Nothing
        rsmoneydetail = New ADODB.Recordset
        rsmoneydetail.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsmoneydetail.RecordCount > 0 Then
            rsmoneydetail.MoveFirst()
            Do While Not rsmoneydetail.EOF
                rowm = rowm + 1
                rsmoneydetail.MoveNext()
            Loop
        End If

        rowv = 0
        ' The LEFT JOIN keeps every voucher detail line of the party even without a header row;
        ' only the detail columns are selected.
        strSQL = "select voucherdetail.* from ( voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO=VOUCHER.MNO) WHERE VOUCHERDETAIL.pcode IN (" & VB.LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        rsvoucherdetail = Nothing
        rsvoucherdetail = New ADODB.Recordset
        rsvoucherdetail.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsvoucherdetail.RecordCount > 0 Then
            rsvoucherdetail.MoveFirst()
            Do While Not rsvoucherdetail.EOF
                rowv = rowv + 1
                rsvoucherdetail.MoveNext()
            Loop
        End If

        rowj = 0
        ' Journal detail lines are selected the same way, restricted to the party and the date
        ' range and ordered by date and numeric mno.
        strSQL = "select journaldetail.* from ( journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)where JOURNALDETAIL.pcode IN (" & VB.LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rsjournaldetail = Nothing
        rsjournaldetail = New ADODB.Recordset
        rsjournaldetail.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsjournaldetail.RecordCount > 0 Then
            rsjournaldetail.MoveFirst()
            Do While Not rsjournaldetail.EOF
                rowv = rowv + 1
                rsjournaldetail.MoveNext()
            Loop
        End If

        ' Footer detail lines are filtered on pcode here, but later they find their counter-party
        ' through a partycode column instead.
        strSQL = "select footerdetail.* from  footerdetail where  pcode IN ( " & VB.LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        rsfooterdetail = Nothing
        rsfooterdetail = New ADODB.Recordset
        rsfooterdetail.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' These two recordsets are only positioned on their first row, not counted.
        If rsfooterdetail.RecordCount > 0 Then
            rsfooterdetail.MoveFirst()
        End If

        ' Mjournal detail lines follow the same party, date and order rules as the journal
        ' details.
        strSQL = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO) WHERE MJOURNALDETAIL.pcode IN (" & VB.LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        rsmjournaldetail = Nothing
        rsmjournaldetail = New ADODB.Recordset
        rsmjournaldetail.Open(strSQL, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsmjournaldetail.RecordCount > 0 Then
            rsmjournaldetail.MoveFirst()
        End If

        myform.MSHFlexGrid1.Rows = I + 1
        Dim dt As Date
        ' dt is the day cursor. Every source row is matched by exact equality with it, so a row
        ' appears only on the day its date equals dt.
        dt = p_dt11

        ' dt2 collects debit-column totals and amt1 collects credit-column totals. amt1 starts at
        ' 0 from its Double declaration. Every posting keeps dt1 equal to the opening balance plus
        ' dt2 minus amt1.
        dt2 = 0
        myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "Op. Bal. :")

        ' A positive balance is shown as Dr. and a negative one as Cr. with the sign dropped, so
        ' -250 is shown as "250.00 Cr.". A zero opening balance leaves column 8 empty.
        If dt1 > 0 Then
            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
        ElseIf dt1 < 0 Then
            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
        End If
        I = I + 1

        'printing cost (containing Narration Billno vouchers)
        'PUR-.. According to a/c by new condition

        'changed Exit While to=> EXIT DO as VB no lnger supports... 3/10/2005
        'According to date
        Do While True
            ' The end date is inclusive. Each day rescans every recordset from the start, so a
            ' 30-day range reads each one 30 times. If p_dt11 is after p_dt22, only the opening
            ' and total rows are written.
            If (dt > p_dt22) Then Exit Do
            'checking condition
            'purchase and transfer in module
            Dim sourcers As ADODB.Recordset
            Dim typestr, damkambal, vchrnoshow As String
            Dim z1 As Integer

            sourcers = Nothing
            typestr = " "
            vchrnoshow = " "
            ' Pass 1 reads purchases and pass 2 reads transfers in. Both have sdate, sno, pcode,
            ' gross and remarks, so one body serves them and only the voucher prefix differs.
            For z1 = 1 To 2
                If z1 = 1 Then
                    sourcers = rspurchase
                    typestr = "purchasedetail"
                    vchrnoshow = "PUR-"
                ElseIf z1 = 2 Then
                    sourcers = rstransferin
                    typestr = "transferindetail"
                    ' The transfer-in prefix is the tinreportword text from PARAMETER followed by
                    ' a dash.
                    vchrnoshow = rstotals.Fields("tinreportword").Value + "-"
                End If

                ' Each pass rewinds the recordset because the previous day's scan left it at EOF.
                If sourcers.RecordCount > 0 Then
                    sourcers.MoveFirst()
                End If
                Do While Not sourcers.EOF
                    If (sourcers.Fields("sdate").Value = dt) Then

                        ' The discount column name is assigned only when PC is 9.
                        If PC = 9 Then
                            damkambal = "cashdiscountamount"
                        End If

                        amt = 0
                        ' Formatting to two decimals and storing back into a Double rounds the
                        ' discount, so 40.126 becomes 40.13. A zero discount produces no row.
                        amt = VB.Format(sourcers.Fields(damkambal).Value, "########0.00")
                        If amt <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 0, VB.Format(dt, "dd/MM/yy"))
                            ' The filter narrows the open Party recordset to the row's party. Its
                            ' name and the gross amount in brackets form the "By - " narration.
                            rspty.Filter = "pcode=" & sourcers.Fields("pcode").Value
                            If rspty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "By - " & VB.LTrim(rspty.Fields("pname").Value) & "  (" & Val(sourcers.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 2, vchrnoshow & VB.LTrim(sourcers.Fields("sno").Value))

                            ' On the purchase side, a positive discount goes to the credit column
                            ' and lowers the balance, while a negative one goes to the debit
                            ' column. For example, a balance of 150 and a discount of 40 gives 40
                            ' in column 7 and "110.00 Dr.".
                            If PC = 9 Then
                                'changed on 11/8/2006 for col 6 earlier to col 8/11
                                'cash discount shows in a separate column... if the account selected is slae/pur
                                If amt > 0 Then
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 7, amt)
                                    amt1 = amt1 + amt  'total cost make for next order row
                                    dt1 = dt1 - amt
                                Else
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 6, amt * -1)
                                    dt2 = dt2 + (amt * -1) 'total cost make for next order row
                                    dt1 = dt1 + (amt * -1)

                                End If
                            End If

                            ' Unlike the opening row, a running balance of exactly zero is shown
                            ' here as "0.00 Cr.".
                            If dt1 > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
                            End If

                            ' Column 9 carries the source row's remarks.
                            myform.MSHFlexGrid1.Set_TextMatrix(I, 9, sourcers.Fields("remarks").Value)
                            I = I + 1

                        End If
                    End If
                    sourcers.MoveNext()
                Loop
            Next z1

            sourcers = Nothing
            typestr = " "
            vchrnoshow = " "
            ' Pass 1 reads sales, pass 2 wholesale and pass 3 transfers out. All three are matched
            ' on invdate and numbered by invno.
            For z1 = 1 To 3
                If z1 = 1 Then
                    sourcers = rssale
                    typestr = "saledetail"
                    vchrnoshow = "SALE-"
                ElseIf z1 = 2 Then
                    sourcers = rswholesale
                    typestr = "wholesaledetail"
                    vchrnoshow = "WHL-"
                ElseIf z1 = 3 Then
                    sourcers = rstransferout
                    typestr = "transferoutdetail"
                    ' The transfer-out prefix comes from toutreportword in PARAMETER.
                    vchrnoshow = rstotals.Fields("toutreportword").Value + "-"
                End If
                If sourcers.RecordCount > 0 Then
                    sourcers.MoveFirst()
                End If
                Do While Not sourcers.EOF

                    If (sourcers.Fields("invdate").Value = dt) Then

                        If PC = 9 Then
                            ' Sale-side tables hold their discount in a column named cashdiscount,
                            ' unlike the purchase side.
                            damkambal = "cashdiscount"
                        End If

                        amt = 0
                        amt = VB.Format(sourcers.Fields(damkambal).Value, "########0.00")
                        If amt <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 0, VB.Format(dt, "dd/MM/yy"))

                            rspty.Filter = "pcode=" & sourcers.Fields("pcode").Value
                            If rspty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "To - " & VB.LTrim(rspty.Fields("pname").Value) & "  (" & Val(sourcers.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 2, vchrnoshow & VB.LTrim(sourcers.Fields("invno").Value))

                            ' The sign works the other way from purchases. A positive discount is
                            ' a debit that raises the balance, and the other column is blanked.
                            ' For example, a balance of 110 and a discount of 25 gives 25 in
                            ' column 6 and "135.00 Dr.".
                            If PC = 9 Then
                                If amt > 0 Then
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 6, amt)
                                    dt2 = dt2 + amt  'total cost make for next order row
                                    dt1 = dt1 + amt
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 7, "")
                                Else
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 7, amt * -1)
                                    amt1 = amt1 + (amt * -1) 'total cost make for next order row
                                    dt1 = dt1 - (amt * -1)
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 6, "")
                                End If
                            End If
                            If dt1 > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 9, sourcers.Fields("remarks").Value)


                            I = I + 1
                        End If
                    End If
                    sourcers.MoveNext()

                Loop
            Next z1

            'for credit note cash discount
            If rscredit.RecordCount > 0 Then rscredit.MoveFirst()
            ' Credit notes are posted like purchases: a positive cashdiscountamt goes to credit
            ' and lowers the balance, and the row is numbered CDT- plus creditno.
            Do While Not rscredit.EOF

                If (rscredit.Fields("creditdate").Value = dt) Then

                    If PC = 9 Then
                        damkambal = "cashdiscountamt"
                    End If

                    amt = 0
                    amt = VB.Format(rscredit.Fields(damkambal).Value, "########0.00")
                    If amt <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        myform.MSHFlexGrid1.Set_TextMatrix(I, 0, VB.Format(dt, "dd/MM/yy"))

                        rspty.Filter = "pcode=" & rscredit.Fields("pcode").Value
                        If rspty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "By - " & VB.LTrim(rspty.Fields("pname").Value) & "  (" & Val(rscredit.Fields("gross").Value) & ")")
                        End If

                        myform.MSHFlexGrid1.Set_TextMatrix(I, 2, "CDT-" & VB.LTrim(rscredit.Fields("creditno").Value))

                        If PC = 9 Then
                            If amt > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 7, amt)
                                amt1 = amt1 + amt  'total cost make for next order row
                                dt1 = dt1 - amt
                            Else
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 6, amt * -1)
                                dt2 = dt2 + (amt * -1) 'total cost make for next order row
                                dt1 = dt1 + (amt * -1)

                            End If
                        End If

                        If dt1 > 0 Then
                            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
                        End If

                        myform.MSHFlexGrid1.Set_TextMatrix(I, 9, rscredit.Fields("remarks").Value)
                        I = I + 1

                    End If
                End If
                rscredit.MoveNext()

            Loop
            'end of credit note


            'start receipt
            'one is searched for voucher, journal and money
            'added mjournal

            Dim typestr1, accmodestr As String
            sourcers = Nothing
            typestr = " "
            vchrnoshow = " "
            accmodestr = " "
            ' The five passes read money, journal, voucher, footer and mjournal detail lines.
            ' Footer lines (pass 4) have no prefix and no header table, and take their prefix from
            ' their own type column.
            For z1 = 1 To 5

                If z1 = 1 Then
                    sourcers = rsmoneydetail
                    rsstxn = rsmoney
                    typestr = "moneydetail"
                    accmodestr = "[Money]"
                    vchrnoshow = "MRT-"

                ElseIf z1 = 2 Then
                    sourcers = rsjournaldetail
                    rsstxn = rsjournal
                    typestr = "journaldetail"
                    accmodestr = "Journal"
                    vchrnoshow = "JRL-"

                ElseIf z1 = 3 Then
                    sourcers = rsvoucherdetail
                    rsstxn = rsvoucher
                    typestr = "voucherdetail"
                    accmodestr = "Voucher"
                    vchrnoshow = "VHR-"
                ElseIf z1 = 4 Then
                    sourcers = rsfooterdetail
                    rsstxn = Nothing
                    typestr = "footerdetail"
                    accmodestr = ""
                    vchrnoshow = ""
                ElseIf z1 = 5 Then
                    sourcers = rsmjournaldetail
                    rsstxn = Nothing
                    typestr = "mjournaldetail"
                    accmodestr = "Mjournal"
                    vchrnoshow = ""
                End If
                If sourcers.RecordCount > 0 Then
                    sourcers.MoveFirst()
                End If
                Do While Not sourcers.EOF

                    Dim mymno As String
                    ' A line is posted only when it is dated dt and belongs to PC. Its amount
                    ' comes from dramount or cramount according to acctype.
                    If sourcers.Fields("mdate").Value = dt Then
                        If sourcers.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.Set_TextMatrix(I, 0, VB.Format(dt, "dd/MM/yy"))
                            If z1 <> 4 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 2, vchrnoshow & VB.LTrim(sourcers.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 2, sourcers.Fields("type").Value & "-" & VB.LTrim(sourcers.Fields("mno").Value))
                            End If
                            mymno = VB.LTrim(sourcers.Fields("mno").Value)

                            ' For a DR line, the narration names the other side of the same entry:
                            ' the first CR line (by autoinc) with the same mno in the same detail
                            ' table. Footer lines instead join on partycode and look for the DR
                            ' line.
                            If UCase(sourcers.Fields("acctype").Value) = "DR" Then

                                rspara = Nothing
                                rspara = New ADODB.Recordset
                                If z1 <> 4 Then
                                    rspara.Open("select " & typestr & ".pcode,party.pname as p2str from  " & typestr & " inner join party on " & typestr & ".pcode = party.pcode where mno ='" & VB.LTrim(mymno) & "' and ucase(acctype) = 'CR' order by autoinc ", db, ADODB.CursorTypeEnum.adOpenStatic)
                                Else
                                    rspara.Open("select " & typestr & ".partycode,party.pname as p2str from  " & typestr & " inner join party on " & typestr & ".partycode = party.pcode where mno ='" & VB.LTrim(mymno) & "' and ucase(acctype) = 'DR' order by autoinc ", db, ADODB.CursorTypeEnum.adOpenStatic)
                                End If
                                ' Only the first row of the counter-party lookup is used, even
                                ' when the entry has several opposite lines.
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "To " & rspara.Fields("p2str").Value)

                                myform.MSHFlexGrid1.Set_TextMatrix(I, 7, "")
                                ' A debit adds to both the debit total and the balance. For
                                ' example, a balance of 135 and a dramount of 500 makes it 635.
                                dt2 = dt2 + sourcers.Fields("dramount").Value
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 6, sourcers.Fields("dramount").Value)
                                dt1 = dt1 + sourcers.Fields("dramount").Value
                            Else
                                ' Lines whose acctype is neither DR nor CR get no narration or
                                ' amount, but still receive a date, a number and a balance.
                                If UCase(sourcers.Fields("acctype").Value) = "CR" Then

                                    rspara = Nothing
                                    rspara = New ADODB.Recordset
                                    If z1 <> 4 Then
                                        rspara.Open("select " & typestr & ".pcode,party.pname as p2str from  " & typestr & " inner join party on " & typestr & ".pcode = party.pcode where mno ='" & VB.LTrim(mymno) & "' and ucase(acctype) = 'DR' order by autoinc ", db, ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        rspara.Open("select " & typestr & ".partycode,party.pname as p2str from  " & typestr & " inner join party on " & typestr & ".partycode = party.pcode where mno ='" & VB.LTrim(mymno) & "' and ucase(acctype) = 'CR' order by autoinc ", db, ADODB.CursorTypeEnum.adOpenStatic)
                                    End If
                                    ' For a CR line the counter-party is looked up the opposite
                                    ' way and shown with "By".
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "By " & rspara.Fields("p2str").Value)

                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 7, sourcers.Fields("cramount").Value)
                                    ' A credit adds to amt1 and lowers the balance by the same
                                    ' amount.
                                    amt1 = amt1 + sourcers.Fields("cramount").Value
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 6, "")
                                    dt1 = dt1 - sourcers.Fields("cramount").Value
                                End If
                            End If

                            If dt1 > 0 Then
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
                            End If

                            ' For every pass except footers, the header row with the same mno is
                            ' read from the table named by accmodestr; it supplies the narration
                            ' in column 9.
                            If z1 <> 4 Then
                                rstxn = Nothing
                                rstxn = New ADODB.Recordset
                                rstxn.Open("select " & accmodestr & ".* from  " & accmodestr & " where mno='" & VB.LTrim(sourcers.Fields("mno").Value) & "'", db, ADODB.CursorTypeEnum.adOpenStatic)
                                If rstxn.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.Set_TextMatrix(I, 9, rstxn.Fields("narration").Value)
                                    ' For any mode of payment other than "C", column 11 shows the
                                    ' instrument number, its date, payee, bank and clearing date,
                                    ' each date as dd/MM/yy.
                                    If rstxn.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.Set_TextMatrix(I, 11, "No. " & VB.LTrim(VB.RTrim(rstxn.Fields("mopno").Value)) & " Dt." & VB.Format(rstxn.Fields("mopdate").Value, "dd/MM/yy") & ", " & VB.LTrim(VB.RTrim(rstxn.Fields("moppay").Value)) & ", " & VB.LTrim(VB.RTrim(rstxn.Fields("mopbank").Value)) & " C. Dt." & VB.Format(rstxn.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If

                            Else
                                ' Footer lines have no header, so their own remarks fill column 9.
                                myform.MSHFlexGrid1.Set_TextMatrix(I, 9, sourcers.Fields("remarks").Value)
                            End If

                            I = I + 1

                        End If
                    End If
                    sourcers.MoveNext()
                Loop
            Next z1
            ' Advancing by exactly one day means every row is found only on the day its date
            ' equals dt.
            dt = dt.AddDays(1)
        Loop

        'CLOSING

        I = I + 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        ' Column 0 of the row just above the totals is given a blue background.
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.Set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True

        ' Column 7 totals every credit posted, including the purchase-side and credit-note
        ' discounts.
        myform.MSHFlexGrid1.Set_TextMatrix(I, 7, amt1)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        ' Column 6 totals every debit posted.
        myform.MSHFlexGrid1.Set_TextMatrix(I, 6, dt2)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance is the opening balance plus debits minus credits. For example, an
        ' opening of 150 Dr. with 25 of debits and 40 of credits closes at "135.00 Dr.".
        If dt1 > 0 Then
            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.Set_TextMatrix(I, 8, VB.Format(Val(dt1 * -1), "########0.00") & " Cr.")
        End If

        ' The caller gets the index of the totals row and can continue filling the grid below it.
        V4Ledger_withp = I

        ' The form's caption and at most the first 200 characters of Label3 are written to the
        ' user log before the connection is closed.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
        db.Close()

    End Function

End Class
