' Builds a ledger for one party with one line per document, writing rows straight into the
' MSHFlexGrid1 of the passed form. It reads the party's account type and opening balance, then
' loads the header recordsets for the whole date range once. It then walks day by day from cdt1 to
' cdt2. For each day it sums the detail lines of each matching document whose tax plan is mapped
' to the party, then posts the money, journal, voucher, footer and mjournal lines that name the
' party. A running balance in slb is updated after every posted row and shown as Dr or Cr, and a
' bold footer row carries the debit and credit totals and the closing balance. The method also
' sets the shared ADOStrcnn before calling ReturnBalance_p, and rewrites the form's caption and
' Label3.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Partial Public Class EvneVex

    Function VLedger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' Any runtime error skips only the failing statement and execution carries on. For
        ' example, reading P2STR from an empty counterpart recordset fails and leaves that grid
        ' cell blank instead of stopping the report.
        On Error Resume Next
        Dim objLog As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        ' ADOStrcnn is shared class state, set here so that ReturnBalance_p below receives the
        ' same connection string.
        ADOStrcnn = Constring
        cnn.Open(Constring)
        ' The dates may arrive with or without # delimiters. They are stripped so that every query
        ' below can wrap them in exactly one pair of #, the Access date literal form.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim sqlstr, mrno, prefix, rpostfix, coflg As String
        Dim mrnoint, bli, tablename, LBillNo1, chk As Integer
        Dim mrrno As Integer
        Dim mrdate As Date
        Dim tbltno, PAMT, RAMT, tdiscper, IRAMT As Double
        Dim LINAME, tunit, tmunit, tnarr, cleardt, acctype, rtype As String
        Dim tdaft, tskip, expensetype, masterac As String
        Dim TQTY, ramount As Double
        Dim trno, LBillNo As Integer
        Dim Rs1 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim Rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset
        Dim rs18 As New ADODB.Recordset
        Dim rs19 As New ADODB.Recordset
        Dim rs20 As New ADODB.Recordset
        Dim rs21 As New ADODB.Recordset
        Dim rs22 As New ADODB.Recordset
        Dim rs23 As New ADODB.Recordset
        Dim rs24 As New ADODB.Recordset
        Dim Rsfg As New ADODB.Recordset

        Dim pmonth(7) As String
        Dim astring As String
        Dim ADate1 As Date
        Dim slb As Double
        Dim rs01 As New ADODB.Recordset
        Dim mIdentification, badDataRow, ptablename, aType As String
        Dim tpcode As Integer


        ' PARAMETER supplies tinreportword and toutreportword, the number prefixes for transfer
        ' rows. Only the row the static cursor opens on is read.
        sqlstr = "SELECT * FROM PARAMETER"
        rs01 = Nothing
        rs01 = New ADODB.Recordset
        rs01.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)

        ' PC is concatenated into the SQL as a number. The first matching row's accounttype
        ' decides which document tables are loaded below.
        sqlstr = "Select * from Party Where party.pcode= " & PC & ""
        Rs21 = Nothing
        Rs21 = New ADODB.Recordset
        Rs21.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs21.RecordCount > 0 Then
            ptablename = Rs21.Fields("pname").Value
            aType = Rs21.Fields("accounttype").Value
        Else
            ' With no party row there is no ledger: the connection is closed and Nothing is
            ' returned before any grid row is touched.
            MsgBox("party Not Found")
            cnn.Close()
            Return Nothing
        End If

        ' slb starts as the balance at p_dt11 and serves as the running balance for the whole
        ' report. Positive values print as Dr and negative ones as Cr.
        slb = ReturnBalance_p(PC, p_dt11, Nothing, ADOStrcnn)

        Dim PTTLCMP, TTLP, TLB As Integer
        PTTLCMP = 0

        ' Account type 13 loads the sale side (sale, wholesale, transfer out, credit notes) and
        ' type 12 the purchase side (purchase, transfer in, debit notes). Any other type loads
        ' neither set, so the day walk posts only the money and journal-style lines.
        If aType = 13 Then


            ' Headers are loaded for every party in the range, not just PC; the party filter is
            ' applied later, through the tax plan on each detail line. Ordering by invdate then
            ' autoinc fixes the order of rows within a day.
            sqlstr = "select sale.*,party.pname from  (sale left join party on party.pcode=sale.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [invdate],autoinc"
            Rs14 = Nothing
            Rs14 = New ADODB.Recordset
            Rs14.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs14.RecordCount > 0 Then
                Rs14.MoveFirst()
                Do While Not Rs14.EOF
                    PTTLCMP = PTTLCMP + 1
                    Rs14.MoveNext()
                Loop

            End If
            ' Counting to EOF leaves the cursor past the last row, so it is rewound to the first
            ' record here. The same rewind follows each counting loop below.
            If Rs14.RecordCount > 0 Then Rs14.MoveFirst()

            PTTLCMP = 0
            sqlstr = "select wholesale.*,party.pname from  (wholesale left join party on party.pcode=wholesale.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [invdate],[invno]"
            Rs16 = Nothing
            Rs16 = New ADODB.Recordset
            Rs16.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs16.RecordCount > 0 Then
                Rs16.MoveFirst()
                Do While Not Rs16.EOF
                    PTTLCMP = PTTLCMP + 1
                    Rs16.MoveNext()
                Loop

            End If
            If Rs16.RecordCount > 0 Then Rs16.MoveFirst()
            ramount = 0
            ' Only transfers flagged postinginaccount are loaded. val(invno) sorts numeric invoice
            ' numbers by value, so 9 comes before 10.
            sqlstr = "select transferout.*,party.pname from  (transferout left join party on party.pcode=transferout.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
            Rs18 = Nothing
            Rs18 = New ADODB.Recordset
            Rs18.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs18.RecordCount > 0 Then
                Rs18.MoveFirst()
                Do While Not Rs18.EOF
                    PTTLCMP = PTTLCMP + 1
                    Rs18.MoveNext()
                Loop

            End If
            If Rs18.RecordCount > 0 Then Rs18.MoveFirst()

            TTLP = 0
            ' Credit notes are dated by creditdate and, like transfers, limited to
            ' postinginaccount rows.
            sqlstr = "select credit.*,party.pname from  (credit left join party on party.pcode=credit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
            Rs13 = Nothing
            Rs13 = New ADODB.Recordset
            Rs13.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs13.RecordCount > 0 Then
                Rs13.MoveFirst()
                Do While Not Rs13.EOF

                    TTLP = TTLP + 1
                    Rs13.MoveNext()
                Loop

            End If
            If Rs13.RecordCount > 0 Then Rs13.MoveFirst()
        Else
            If aType = 12 Then
                TLB = 0

                ' Purchase and transfer-in headers are keyed by sno and dated by sdate, and like
                ' the sale side they cover all parties.
                sqlstr = "select purchase.*, party.pname from  (purchase left join party on party.pcode=purchase.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by [sdate]"
                Rs10 = Nothing
                Rs10 = New ADODB.Recordset
                Rs10.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                If Rs10.RecordCount > 0 Then
                    Rs10.MoveFirst()
                    Do While Not Rs10.EOF
                        TLB = TLB + 1
                        Rs10.MoveNext()
                    Loop

                End If
                If Rs10.RecordCount > 0 Then Rs10.MoveFirst()

                TTLP = 0
                sqlstr = "select transferin.*,party.pname from  (transferin left join party on party.pcode=transferin.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [sdate],val(sno)"
                Rs17 = Nothing
                Rs17 = New ADODB.Recordset
                Rs17.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                If Rs17.RecordCount > 0 Then
                    Rs17.MoveFirst()
                    Do While Not Rs17.EOF
                        TLB = TLB + 1
                        Rs17.MoveNext()
                    Loop
                End If
                If Rs17.RecordCount > 0 Then Rs17.MoveFirst()


                PTTLCMP = 0

                ' Debit notes use the same creditdate and creditno column names as the credit
                ' table.
                sqlstr = "select debit.*,party.pname from  (debit left join party on party.pcode=debit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
                Rs22 = Nothing
                Rs22 = New ADODB.Recordset
                Rs22.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                If Rs22.RecordCount > 0 Then
                    Rs22.MoveFirst()
                    Do While Not Rs22.EOF

                        PTTLCMP = PTTLCMP + 1
                        Rs22.MoveNext()
                    Loop

                End If
                If Rs22.RecordCount > 0 Then Rs22.MoveFirst()
            End If
        End If

        TTLP = 0
        ' Unlike the document headers, money lines are filtered on pcode directly, so every row
        ' here belongs to PC.
        sqlstr = "select moneydetail.* from  moneydetail where mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        Rs11 = Nothing
        Rs11 = New ADODB.Recordset
        Rs11.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs11.RecordCount > 0 Then
            Rs11.MoveFirst()
            Do While Not Rs11.EOF
                TTLP = TTLP + 1
                Rs11.MoveNext()
            Loop

        End If

        PTTLCMP = 0

        ' The innermost subquery picks each voucher number that has a detail line for PC, and the
        ' middle one keeps those dated in range. The outer query then returns every line of those
        ' vouchers, including other parties' lines, which the day walk drops by checking pcode
        ' again.
        sqlstr = "select voucherdetail.* from  voucherdetail where mno in (select voucher.mno from  voucher where mno in (select voucherdetail.mno from  voucherdetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"
        Rs15 = Nothing
        Rs15 = New ADODB.Recordset
        Rs15.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs15.RecordCount > 0 Then
            Rs15.MoveFirst()
            Do While Not Rs15.EOF
                PTTLCMP = PTTLCMP + 1
                Rs15.MoveNext()
            Loop

        End If
        TTLP = 0

        ' Same three-level selection as vouchers, applied to journals.
        sqlstr = "select journaldetail.* from  journaldetail where mno in (select journal.mno from  journal where mno in (select journaldetail.mno from  journaldetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"
        Rs19 = Nothing
        Rs19 = New ADODB.Recordset
        Rs19.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs19.RecordCount > 0 Then
            Rs19.MoveFirst()
            Do While Not Rs19.EOF
                PTTLCMP = PTTLCMP + 1
                Rs19.MoveNext()
            Loop

        End If

        ' Footer lines are matched on their own pcode and mdate, so the date filter applies to the
        ' detail rows rather than to a header.
        sqlstr = "select footerdetail.* from  footerdetail where mno in (select footerdetail.mno from  footerdetail where pcode = " & LTrim(Val(PC)) & " and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"
        Rs23 = Nothing
        Rs23 = New ADODB.Recordset
        Rs23.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs23.RecordCount > 0 Then
            Rs23.MoveFirst()
        End If

        ' Rs24 is still the New recordset from its declaration, so it is opened without being
        ' recreated.
        sqlstr = "select mjournaldetail.* from  mjournaldetail where mno in (select mjournal.mno from  mjournal where mno in (select mjournaldetail.mno from  mjournaldetail where pcode = " & LTrim(Val(PC)) & ") and  mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#) order by [mdate],val(mno)"
        Rs24.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs24.RecordCount > 0 Then
            Rs24.MoveFirst()
        End If


        ' cdt1 and cdt2 are class fields, not the parameters. The walk covers each day from cdt1
        ' through cdt2 inclusive.
        ADate1 = cdt1
        RAMT = 0
        ' The opening balance goes in row I, with bold text in columns 1 and 8. The grid is sized
        ' to I + 1 rows so that row exists.
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        ' Zero counts as Dr here, while the per-row checks below use slb > 0 and show zero as Cr.
        ' Example: slb = -250.5 prints 250.50 Cr., because the sign is removed before formatting.
        If slb >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
        ElseIf slb < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
        End If
        I = CInt(I) + 1

        myform.MSHFlexGrid1.Rows = I + 1
        ' Every header recordset is rewound and scanned in full for each day, so the work grows
        ' with days times records. Within a day, document rows come first, then the entry lines.
        Do While (ADate1 <= cdt2)
            If aType = 12 Then
                rs8 = Nothing
                mIdentification = " "
                ptablename = " "
                tablename = 1
                ' Pass 1 posts purchases and pass 2 transfers in. Both reuse one loop body by
                ' pointing rs8, the number prefix and the detail table name at the current source.
                Do While tablename <= 2
                    If tablename = 1 Then
                        rs8 = rs10
                        ptablename = "PUR-"
                        mIdentification = "purchasedetail"
                    Else
                        If tablename = 2 Then
                            rs8 = Rs17
                            ' The transfer-in prefix comes from PARAMETER; for example, a
                            ' tinreportword of TIN shows document 15 as TIN-15.
                            ptablename = rs01.Fields("tinreportword").Value + "-"
                            mIdentification = "transferindetail"
                        End If
                    End If
                    If rs8.RecordCount > 0 Then rs8.MoveFirst()
                    Do While Not rs8.EOF
                        ' A record is posted only when its stored date equals ADate1 exactly,
                        ' since the test is plain equality.
                        If rs8.Fields("sdate").Value = ADate1 Then
                            mrno = Replace(rs8.Fields("sno").Value, "'", "''")
                            ' Quotes in the document number are doubled before it goes into the
                            ' string literal. The sum covers only detail lines whose taxper names
                            ' a tax plan with taxplanaccount equal to PC. Example: total 1000,
                            ' excisecstamt 50, kotamount 0 and discountamount 30 give 1020.
                            sqlstr = "select sum(total+excisecstamt+kotamount-discountamount) as TSale from  " & mIdentification & "  where sno ='" & LTrim(mrno) & "' and taxper in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "
                            Rsfg = Nothing
                            Rsfg = New ADODB.Recordset
                            Rsfg.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' SUM over no matching lines returns Null, so a document with no lines
                            ' under this party's tax plans produces no grid row at all.
                            If Not IsDBNull(Rsfg.Fields("TSALE").Value) Then
                                ' Purchase-side amounts go in column 6 and add to PAMT, the debit
                                ' total shown in the footer.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rsfg.Fields("TSALE").Value)
                                PAMT = PAMT + Rsfg.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((ADate1), "dd/MM/yy"))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs8.Fields("pname").Value)) & " (" & Val(rs8.Fields("gross").Value) & " )")
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, (ptablename) & LTrim(RTrim(rs8.Fields("sno").Value)))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, (""))
                                ' Purchases push the balance toward Dr. Example: an opening
                                ' balance of -500 (Cr) plus a 1020 purchase gives 520.00 Dr.
                                slb = slb + Rsfg.Fields("TSALE").Value
                                If slb > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs8.Fields("remarks").Value)
                                I = CInt(I) + 1
                            End If
                            ' The per-document sum recordset is closed and released before the
                            ' next header is read.
                            If Not IsNothing(Rsfg) Then
                                If Rsfg.State = 1 Then Rsfg.Close()
                                Rsfg = Nothing
                            End If
                        End If
                        rs8.MoveNext()
                    Loop
                    tablename = tablename + 1
                Loop

                ' Debit notes are posted only after both purchase passes for the same day have
                ' finished.
                If Rs22.RecordCount > 0 Then Rs22.MoveFirst()
                Do While Not Rs22.EOF

                    If Rs22.Fields("creditdate").Value = ADate1 Then
                        mrno = Replace(Rs22.Fields("creditno").Value, "'", "''")
                        ' Each debit note sums amount minus discount over its debitdetail lines
                        ' whose taxtype belongs to the party's tax plans.
                        sqlstr = "select sum(amount-discount) as TSale from  debitdetail  where creditno ='" & LTrim(RTrim(mrno)) & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                        Rsfg = Nothing
                        Rsfg = New ADODB.Recordset
                        Rsfg.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rsfg.Fields("TSALE").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, (Rsfg.Fields("TSALE").Value))
                            TQTY = TQTY + Rsfg.Fields("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((ADate1), "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(Rs22.Fields("pname").Value)) & " " & Val(Rs22.Fields("gross").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(Rs22.Fields("creditno").Value)))
                            ' Debit notes work opposite to purchases: they go in column 7, add to
                            ' TQTY (the credit total) and lower the balance.
                            slb = slb - Rsfg.Fields("TSALE").Value

                            If slb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rs22.Fields("remarks").Value)

                            I = CInt(I) + 1
                        End If
                        If Not IsNothing(Rsfg) Then
                            If Rsfg.State = 1 Then Rsfg.Close()
                            Rsfg = Nothing
                        End If
                    End If
                    Rs22.MoveNext()
                Loop
            Else
                If aType = 13 Then
                    rs8 = Nothing
                    mIdentification = " "
                    ptablename = " "
                    tablename = 1
                    ' Three passes run in turn: sale, then wholesale, then transfer out. Each
                    ' reads invdate and invno from its header and sums its own detail table.
                    Do While tablename <= 3
                        If tablename = 1 Then
                            rs8 = Rs14
                            ptablename = "SALE-"
                            mIdentification = "saledetail"
                            rs20 = rs7
                        Else
                            If tablename = 2 Then
                                rs8 = Rs16
                                ptablename = "WHL-"
                                mIdentification = "wholesaledetail"
                                rs20 = rs7
                            Else
                                If tablename = 3 Then
                                    rs8 = Rs18
                                    ' The transfer-out prefix comes from toutreportword in
                                    ' PARAMETER.
                                    ptablename = rs01.Fields("toutreportword").Value + "-"
                                    mIdentification = "transferoutdetail"
                                    rs20 = Rs6
                                End If
                            End If
                        End If
                        If rs8.RecordCount > 0 Then rs8.MoveFirst()
                        Do While Not rs8.EOF
                            If rs8.Fields("invdate").Value = ADate1 Then
                                mrno = Replace(rs8.Fields("invno").Value, "'", "''")
                                sqlstr = "select sum(iif(taxplan.afterbefore=1,((saledetail.amount-saledetail.discount)*taxplan.percent/100),saledetail.amount*taxplan.percent /100)) as taxv from " & " saledetail inner join " & " taxplan on saledetail.taxper = taxplan.taxname where (saledetail.taxper in (select taxplan.taxname from taxplan where taxplanaccount = " & LTrim(Str(PC)) & ")) And saledetail.invno ='" & LTrim(RTrim(mrno)) & "'"
                                Rs12 = Nothing
                                Rs12 = New ADODB.Recordset
                                Rs12.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                ' The pass's detail table name is spliced into the column and
                                ' table names. The query sums amount minus discount for the
                                ' document's lines, again limited to tax plans mapped to PC.
                                sqlstr = "select sum(" & mIdentification & ".amount - " & mIdentification & ".discount) as TSale from  " & mIdentification & "  where invno ='" & LTrim(RTrim(mrno)) & "' and taxper in (select taxplan.taxname from  taxplan where  taxplanaccount =" & LTrim((Val(PC))) & ")"
                                Rsfg = Nothing
                                Rsfg = New ADODB.Recordset
                                Rsfg.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not IsDBNull(Rsfg.Fields("TSALE").Value) Then

                                    ' Sale-side documents are credits. They go in column 7, add to
                                    ' TQTY and are subtracted from slb; for example, a balance of
                                    ' 520 less a 700 sale prints 180.00 Cr.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, (Rsfg.Fields("TSALE").Value))
                                    TQTY = TQTY + Rsfg.Fields("TSALE").Value
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((ADate1), "dd/MM/yy"))
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, ("To - " & LTrim(rs8.Fields("pname").Value) & " (" & Val(rs8.Fields("gross").Value) & ")"))
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, (ptablename) & LTrim(rs8.Fields("invno").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, (""))
                                    slb = slb - Rsfg.Fields("TSALE").Value

                                    If slb > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs8.Fields("remarks").Value)
                                    I = CInt(I) + 1
                                End If
                                If Not IsNothing(Rsfg) Then
                                    If Rsfg.State = 1 Then Rsfg.Close()
                                    Rsfg = Nothing
                                End If
                            End If
                            rs8.MoveNext()
                        Loop
                        tablename = tablename + 1
                    Loop

                    ' Credit notes are posted after the three sale passes. They work the other
                    ' way: column 6, PAMT, and a rise in the balance.
                    If Rs13.RecordCount > 0 Then Rs13.MoveFirst()
                    Do While Not Rs13.EOF


                        If Rs13.Fields("creditdate").Value = ADate1 Then
                            mrno = Replace(Rs13.Fields("creditno").Value, "'", "''")
                            ' creditdetail lines are matched by creditno and filtered by taxtype
                            ' against the party's tax plans.
                            sqlstr = "select sum(amount-discount) as TSale from  creditdetail  where creditno ='" & LTrim(RTrim(mrno)) & "' and taxtype in (select taxplan.taxname from  taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "
                            Rsfg = Nothing
                            Rsfg = New ADODB.Recordset
                            Rsfg.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                            If Not IsDBNull(Rsfg.Fields("TSALE").Value) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, (Rsfg.Fields("TSALE").Value))
                                PAMT = PAMT + Rsfg.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((ADate1), "dd/MM/yy"))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(Rs13.Fields("pname").Value)) & " " & Val(Rs13.Fields("gross").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(Rs13.Fields("creditno").Value)))
                                slb = slb + Rsfg.Fields("TSALE").Value

                                If slb > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rs13.Fields("remarks").Value)

                                I = CInt(I) + 1
                            End If
                            If Not IsNothing(Rsfg) Then
                                If Rsfg.State = 1 Then Rsfg.Close()
                                Rsfg = Nothing
                            End If
                        End If
                        Rs13.MoveNext()
                    Loop
                End If
            End If
            rs8 = Nothing
            mIdentification = " "
            ptablename = " "
            badDataRow = " "
            tablename = 1
            ' These five passes run for every account type, after the day's document rows: money,
            ' journal, voucher, footer, then mjournal. badDataRow names the header table later
            ' read for narration and payment mode.
            Do While tablename <= 5
                If tablename = 1 Then
                    rs8 = Rs11
                    mIdentification = "moneydetail"
                    badDataRow = "[Money]"
                    ptablename = "MRT-"
                ElseIf tablename = 2 Then
                    rs8 = Rs19
                    mIdentification = "journaldetail"
                    badDataRow = "Journal"
                    ptablename = "JRL-"
                ElseIf tablename = 3 Then
                    rs8 = Rs15
                    mIdentification = "voucherdetail"
                    badDataRow = "Voucher"
                    ptablename = "VHR-"
                ElseIf tablename = 4 Then
                    rs8 = Rs23
                    rs20 = Nothing
                    mIdentification = "footerdetail"
                    ' Footers have no header table or fixed prefix; their number prefix and
                    ' remarks come from the detail row itself.
                    badDataRow = ""
                    ptablename = ""
                ElseIf tablename = 5 Then
                    rs8 = Rs24
                    rs20 = Nothing
                    mIdentification = "mjournaldetail"
                    badDataRow = "Mjournal"
                    ptablename = ""
                End If
                If rs8.RecordCount > 0 Then rs8.MoveFirst()
                Do While Not rs8.EOF
                    ' Both tests are needed because the voucher, journal, footer and mjournal
                    ' recordsets hold every line of a matched entry. Only PC's own lines are
                    ' posted.
                    If rs8.Fields("mdate").Value = ADate1 Then
                        If rs8.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format((ADate1), "dd/MM/yy"))
                            ' Footer rows take their number prefix from their own type column
                            ' instead of a fixed prefix.
                            If tablename <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, ptablename & LTrim((rs8.Fields("mno").Value)))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs8.Fields("type").Value & "-" & LTrim((rs8.Fields("mno").Value)))
                            End If
                            coflg = Replace(LTrim(rs8.Fields("mno").Value), "'", "''")
                            ' acctype, in any letter case, decides the side. DR lines add dramount
                            ' to column 6 and CR lines add cramount to column 7. A line with any
                            ' other acctype still gets a row with date, number and balance, but no
                            ' amount.
                            If UCase(rs8.Fields("acctype").Value) = "DR" Then

                                ' The counterpart is the first line, by autoinc, on the opposite
                                ' side of the same entry. Footer lines instead look on the same
                                ' side and join party through partycode.
                                If tablename <> 4 Then
                                    sqlstr = "select " & mIdentification & ".pcode,party.pname as p2str from  " & mIdentification & " inner join party on " & mIdentification & ".pcode = party.pcode" & " where mno ='" & LTrim(coflg) & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    sqlstr = "select " & mIdentification & ".partycode,party.pname as p2str from  " & mIdentification & " inner join party on " & mIdentification & ".partycode = party.pcode" & " where mno ='" & LTrim(coflg) & "' and ucase(acctype) = 'DR' order by autoinc "
                                End If

                                Rs9 = Nothing
                                Rs9 = New ADODB.Recordset
                                Rs9.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, ("To " + Rs9.Fields("P2STR").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, (""))

                                ' dramount adds to both the debit total and the running balance.
                                PAMT = PAMT + rs8.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs8.Fields("dramount").Value)

                                slb = slb + rs8.Fields("dramount").Value

                                If Not IsNothing(Rs9) Then
                                    If Rs9.State = 1 Then Rs9.Close()
                                    Rs9 = Nothing
                                End If
                            ElseIf UCase(rs8.Fields("acctype").Value) = "CR" Then
                                If tablename <> 4 Then
                                    sqlstr = "select " & mIdentification & ".pcode,party.pname as p2str from  " & mIdentification & " inner join party on " & mIdentification & ".pcode = party.pcode" & " where mno ='" & LTrim(coflg) & "' and ucase(acctype) = 'DR' order by autoinc "
                                Else
                                    sqlstr = "select " & mIdentification & ".partycode,party.pname as p2str from  " & mIdentification & " inner join party on " & mIdentification & ".partycode = party.pcode" & " where mno ='" & LTrim(coflg) & "' and ucase(acctype) = 'CR' order by autoinc "
                                End If
                                Rs9 = Nothing
                                Rs9 = New ADODB.Recordset
                                Rs9.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)

                                ' For CR lines the counterpart is the first DR line of the entry,
                                ' shown as By plus its party name.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, ("By " + Rs9.Fields("P2STR").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, (rs8.Fields("cramount").Value))

                                TQTY = TQTY + rs8.Fields("cramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, (""))

                                slb = slb - rs8.Fields("cramount").Value
                                If Not IsNothing(Rs9) Then
                                    If Rs9.State = 1 Then Rs9.Close()
                                    Rs9 = Nothing
                                End If

                            End If
                            ' The balance is shown after every entry row. Exactly zero prints as
                            ' 0.00 Cr. because the test is strictly greater than zero.
                            If slb > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
                            End If
                            ' The header is fetched by mno from the table named in badDataRow, and
                            ' its narration goes to column 9.
                            If tablename <> 4 Then
                                sqlstr = "select " & badDataRow & ".* from  " & badDataRow & " where mno='" & Replace(LTrim(rs8.Fields("mno").Value), "'", "''") & "'"
                                Rs3 = Nothing
                                Rs3 = New ADODB.Recordset
                                Rs3.Open(sqlstr, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Rs3.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, Rs3.Fields("narration").Value)
                                    ' When the payment mode is anything but C, column 11 gets the
                                    ' instrument number and date, moppay, the bank and the
                                    ' clearing date. Dates are formatted as dd/MM/yy.
                                    If Rs3.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(Rs3.Fields("mopno").Value)) & " Dt." & Format(Rs3.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(Rs3.Fields("moppay").Value)) & ", " & LTrim(RTrim(Rs3.Fields("mopbank").Value)) & " C. Dt." & Format(Rs3.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs8.Fields("remarks").Value)
                            End If
                            I = CInt(I) + 1
                        End If
                    End If
                    rs8.MoveNext()
                Loop

                tablename = tablename + 1
            Loop
            ' The day advances by one. When cdt1 is later than cdt2 the loop never runs, and the
            ' grid holds only the opening and total rows.
            ADate1 = ADate1.AddDays(1)
        Loop

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The footer index is taken from the grid after one more row is added. Example: with Rows
        ' = 11 here, Rows becomes 12 and the totals go in row 11, leaving row 10 empty as a
        ' spacer.
        I = myform.MSHFlexGrid1.Rows - 1

        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.cellfontbold = True
        ' Totals are written without formatting. TQTY is the column 7 credit total and PAMT the
        ' column 6 debit total, and both start at zero as unassigned Doubles.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, (TQTY))
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, (PAMT))
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True
        ' The closing balance uses the same strict test, so zero shows as Cr.
        If slb > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(slb * -1), "########0.00") & " Cr.")
        End If

        ' Label3 becomes bold while keeping its font face and size. The caption and label report
        ' the cdt1..cdt2 range that the walk covered.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The returned value is the grid's Rows count, one past the totals row.
        I = myform.MSHFlexGrid1.Rows
        cnn.Close()
        Return I

    End Function
End Class
