' Fills the report form's grid with a ledger for each salesman whose party code is in the
' comma-separated p_tprod1 list, one block per salesman in name order. For each one, summed
' transactions dated before p_Dt1 give an opening balance. The rows between p_Dt1 and p_Dt2 are
' then listed with a running balance that credits raise and debits lower. The grid row counter cnt
' is shared across blocks, so each block is appended below the previous one. A progress display
' opened on each block's first detail row lets the user cancel, which ends the whole report at
' once.
Partial Public Class EvneVex

    Public Sub NK_SALESMANLEDGER(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed query or grid call
        ' leaves blank or default values rather than stopping the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim cnt, j, cnt2, n As Integer
        Dim tmpamt1, tmpamt2, GrandTotaldbt, GrandTotalcdt As Double
        Dim tstr, RptHead, RptHead4 As String
        Dim cnt1, cnt6 As Long
        Dim tmpCD As Double
        Dim SmRsPcode, smstr As String
        Dim RS As New ADODB.Recordset
        Dim rng As New ADODB.Recordset
        ' letterformat 0 shows the form; any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| Sales Man Wise Ledger Detail (Special Report) ||"
        ' Heading dates use the day-first short form, so 1 April 2023 shows as "01/04/23", while
        ' the SQL below receives p_Dt1 and p_Dt2 exactly as passed.
        myform.Label3.Text = "Sales Man Wise Ledger Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        cnt = 0
        ' Seven columns, indexes 0 to 6, are set up in order through cnt. Alignment 1 is
        ' left-centred and 7 right-centred in the flex grid, so the three amount columns line up
        ' on the right.
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.Rows = 2
        myform.mshflexgrid1.fixedrows = 1


        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 1)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "SALESMAN / PARTICULAR")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 1)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "NO")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 1)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "DEBIT AMT")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 7)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "CREDIT AMT")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 7)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 7)
        cnt = cnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "NARATION")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 1)
        cnt = cnt + 1


        ' From here cnt tracks the last written grid row, not a column. Row 1 of the initial two
        ' rows stays blank, because each block first adds a row and moves cnt to 2 or beyond.
        cnt = 1


        ' p_tprod1 goes into the IN list as given, so it must already be a comma-separated list of
        ' codes in SQL form; the ORDER BY sets the order of the blocks by salesman name.
        smstr = "select party.pname,party.pcode from party where party.pcode in(" & p_tprod1 & ") order by party.pname"
        rng = Nothing
        rng = New ADODB.Recordset
        rng.Open(smstr, con, ADODB.CursorTypeEnum.adOpenStatic)
        cnt6 = rng.RecordCount
        ' The loop runs only while the recordset is open; if the query failed, rng stays closed
        ' and no block is built.
        Do While rng.State = 1 AndAlso rng.EOF = False
            tmpCD = 0
            SmRsPcode = rng.Fields("pcode").Value
            ' Opening balance: one summed row per source, dated before p_Dt1. TYPE1 2 marks the
            ' debit-side sources (purchase, transfer-in, debit notes, money DR lines, journal DR
            ' lines) and TYPE1 1 the credit-side ones (sale, transfer-out, credit notes, voucher
            ' CR lines, journal CR lines).
            tstr = "SELECT 2 AS TYPE1, SUM(purchase.gross) AS AMT FROM purchase LEFT JOIN party ON party.pcode=purchase.pcode WHERE PURCHASE.SDATE < # " & p_Dt1 & "#  " & " and purchase.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 2 AS TYPE1, SUM(TRANSFERIN.gross) AS AMT FROM TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode WHERE TRANSFERIN.SDATE < # " & p_Dt1 & "#  and transferin.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 2 AS TYPE1,SUM(debit.amount) AS AMT FROM DEBIT LEFT JOIN party ON party.pcode=debit.pcode WHERE DEBIT.CREDITDATE < # " & p_Dt1 & "#  and debit.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " UNION ALL SELECT 2 AS TYPE1,SUM(moneydetail.Dramount) AS AMT FROM (moneydetail LEFT JOIN party ON party.pcode=moneydetail.pcode) left join [money] on [money].mno=moneydetail.mno WHERE MONEYDETAIL.MDATE < # " & p_Dt1 & "#  " & "AND UCASE(moneydetail.acctype)='DR' and money.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " UNION ALL SELECT 2 AS TYPE1,SUM(journaldetail.Dramount) AS AMT FROM (journaldetail LEFT JOIN party ON party.pcode=journaldetail.pcode) LEFT JOIN journal ON journal.mno=journaldetail.mno WHERE JOURNALDETAIL.MDATE < # " & p_Dt1 & "#  " & "AND UCASE(journaldetail.acctype)='DR' and journal.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 1 AS TYPE1, SUM(sale.gross) AS AMT FROM (sale LEFT JOIN party ON party.pcode=sale.pcode)WHERE SALE.INVDATE < # " & p_Dt1 & "#  and sale.salespersonno in (" & SmRsPcode & ") "
            tstr = tstr + " UNION ALL  SELECT 1 AS TYPE1, SUM(TRANSFEROUT.gross) AS AMT FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE < # " & p_Dt1 & "#  and transferout.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 1 AS TYPE1,SUM(credit.amount) AS AMT FROM credit LEFT JOIN party ON party.pcode=credit.pcode WHERE CREDIT.CREDITDATE < # " & p_Dt1 & "#  and credit.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " UNION ALL SELECT 1 AS TYPE1,SUM(voucherdetail.cramount) AS AMT FROM (voucherdetail LEFT JOIN party ON party.pcode=voucherdetail.pcode) left join voucher on voucher.mno=voucherdetail.mno WHERE VOUCHERDETAIL.MDATE < # " & p_Dt1 & "#  " & "AND UCASE(voucherdetail.acctype)='CR' and voucher.salespersonno in (" & SmRsPcode & ")"
            ' UNION ALL takes column names from the first SELECT, so this part's CDT alias is
            ' still read back as AMT.
            tstr = tstr & " UNION ALL SELECT 1 AS TYPE1 , SUM(journaldetail.cramount) AS CDT FROM (journaldetail LEFT JOIN party ON party.pcode=journaldetail.pcode) LEFT JOIN journal ON journal.mno=journaldetail.mno WHERE JOURNALDETAIL.MDATE < # " & p_Dt1 & "#  " & "AND UCASE(journaldetail.acctype)='CR' and journal.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " ORDER BY TYPE1"
            RS = Nothing
            RS = New ADODB.Recordset
            RS.Open(tstr, con, ADODB.CursorTypeEnum.adOpenStatic)
            If RS.RecordCount > 0 Then
                RS.MoveFirst()
            End If
            ' Debit sums lower tmpCD and credit sums raise it; a source with no rows sums to Null
            ' and is skipped. Example: sales of 500 and purchases of 200 before the start date
            ' give an opening balance of 300.
            Do Until RS.EOF
                If RS.Fields("TYPE1").Value = 2 Then
                    If IsDBNull(RS.Fields("AMT").Value) = False Then
                        tmpCD = tmpCD - RS.Fields("AMT").Value
                    End If
                End If
                If RS.Fields("TYPE1").Value = 1 Then
                    If IsDBNull(RS.Fields("AMT").Value) = False Then
                        tmpCD = tmpCD + RS.Fields("AMT").Value
                    End If
                End If

                RS.MoveNext()
            Loop
            If IsNothing(RS) = False Then
                If RS.State = 1 Then RS.Close()
                RS = Nothing
            End If
            ' Period detail rows. Debit-side sources carry TYPE1 7 to 12, with the amount in DBT
            ' and 0 in CDT. Credit-side sources carry TYPE1 1 to 6, with the amount in CDT. Each
            ' INVNO gets a short prefix per source, such as "PUR-" or "SALE-".
            tstr = "SELECT 7 AS TYPE1,'PUR-'+purchase.sno AS INVNO,purchase.sdate AS INVDATE, purchase.gross AS DBT, 0 AS CDT,party.pname,purchase.remarks AS REM FROM purchase LEFT JOIN party ON party.pcode=purchase.pcode WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and purchase.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 8 AS TYPE1,'TIN-'+TRANSFERIN.sno AS INVNO,TRANSFERIN.sdate AS INVDATE, TRANSFERIN.gross AS DBT, 0 AS CDT,party.pname,TRANSFERIN.remarks AS REM FROM TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TRANSFERIN.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 9 AS TYPE1,'DBT-'+debit.creditno AS INVNO,debit.creditdate AS INVDATE,debit.amount AS DBT,0 AS CDT,party.pname,debit.remarks AS REM FROM DEBIT LEFT JOIN party ON party.pcode=debit.pcode WHERE DEBIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and DEBIT.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " UNION ALL SELECT 10 AS TYPE1,'MRT-'+moneydetail.mno AS INVNO, moneydetail.mdate AS INVDATE,moneydetail.Dramount AS DBT, 0 AS CDT,party.pname ,[money].narration AS REM FROM (moneydetail LEFT JOIN party ON party.pcode=moneydetail.pcode) LEFT JOIN [money] ON [money].mno=moneydetail.mno WHERE MONEYDETAIL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND UCASE(moneydetail.acctype)='DR' and [MONEY].salespersonno in (" & SmRsPcode & ")"
            tstr = tstr & " UNION ALL SELECT 12 AS TYPE1,'JUR-'+journaldetail.mno AS INVNO, journaldetail.mdate AS INVDATE,journaldetail.Dramount AS DBT, 0 AS CDT, party.pname ,journal.narration AS REM FROM (journaldetail LEFT JOIN party ON party.pcode=journaldetail.pcode) LEFT JOIN journal ON journal.mno=journaldetail.mno WHERE JOURNALDETAIL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND UCASE(journaldetail.acctype)='DR' and JOURNAL.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 1 AS TYPE1,'SALE-'+sale.invno AS INVNO,sale.invdate AS INVDATE,0 AS DBT, sale.gross AS CDT, party.pname,sale.remarks AS REM FROM (sale LEFT JOIN party ON party.pcode=sale.pcode)WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and SALE.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL  SELECT 2 AS TYPE1,'TOUT-'+TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,0 AS DBT, TRANSFEROUT.gross AS CDT, party.pname,TRANSFEROUT.remarks AS REM FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and TRANSFEROUT.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 3 AS TYPE1,'CDT-'+credit.creditno AS INVNO,credit.creditdate AS INVDATE,0 AS DBT,credit.amount AS CDT,party.pname,credit.remarks AS REM FROM credit LEFT JOIN party ON party.pcode=credit.pcode WHERE CREDIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and CREDIT.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 5 AS TYPE1,'VHR-'+voucherdetail.mno AS INVNO, voucherdetail.mdate AS INVDATE,0 AS DBT,voucherdetail.cramount AS CDT,party.pname ,voucher.narration AS REM FROM (voucherdetail LEFT JOIN party ON party.pcode=voucherdetail.pcode)LEFT JOIN voucher ON voucher.mno=voucherdetail.mno WHERE VOUCHERDETAIL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND UCASE(voucherdetail.acctype)='CR' and VOUCHER.salespersonno in (" & SmRsPcode & ")"
            tstr = tstr + " UNION ALL SELECT 6 AS TYPE1,'JUR-'+journaldetail.mno AS INVNO, journaldetail.mdate AS INVDATE,0 AS DBT, journaldetail.cramount AS CDT, party.pname ,journal.narration AS REM FROM (journaldetail LEFT JOIN party ON party.pcode=journaldetail.pcode) LEFT JOIN journal ON journal.mno=journaldetail.mno WHERE JOURNALDETAIL.MDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND UCASE(journaldetail.acctype)='CR' and JOURNAL.salespersonno in (" & SmRsPcode & ")"
            ' Sorting by date and then TYPE1 puts credit-side rows before debit-side rows on the
            ' same day, which fixes the order in which the running balance moves.
            tstr = tstr & " ORDER BY  INVDATE,TYPE1"
            RS = Nothing
            RS = New ADODB.Recordset
            RS.Open(tstr, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A salesman gets a block only if there are period rows or a non-zero opening balance.
            ' The block opens with a yellow row holding the salesman's name in column 1 and the
            ' opening balance in column 5.
            If RS.RecordCount > 0 Or tmpCD <> 0 Then
                RS.MoveFirst()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, rng.Fields("PNAME").Value)
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(tmpCD, "#######0.00"))
            End If

            Do Until RS.EOF
                ' AbsolutePosition is 1 on each block's first row, so a fresh progress display is
                ' opened per salesman. On later rows, a True from pmsProcessStatus closes both
                ' recordsets and the connection and leaves the sub, abandoning the rest of the
                ' report.
                n = RS.AbsolutePosition
                cnt1 = n
                RptHead = "SalesMan Wise Ledger Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(cnt1) = 1 Then
                    j = pmsSetProcess("Please Wait !!! Preparing Report.....", RptHead)
                ElseIf pmsProcessStatus(j, "") = True Then
                    If RS.State = 1 Then RS.Close()
                    If rng.State = 1 Then rng.Close()
                    con.Close()
                    Exit Sub
                End If
                RptHead4 = "Gathering Information....."
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
                cnt2 = 0
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, Format(RS.Fields("INVDATE").Value, "dd/MM/yy"))
                cnt2 = cnt2 + 1
                ' This column shows the party name from each transaction's joined party row, not
                ' the salesman.
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, RS.Fields("PNAME").Value)
                cnt2 = cnt2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, RS.Fields("INVNO").Value)
                cnt2 = cnt2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, Format(RS.Fields("DBT").Value, "#######0.00"))
                tmpamt1 = tmpamt1 + RS.Fields("DBT").Value
                cnt2 = cnt2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, Format(RS.Fields("CDT").Value, "#######0.00"))
                tmpamt2 = tmpamt2 + RS.Fields("CDT").Value
                cnt2 = cnt2 + 1
                ' Running balance = previous balance + credit − debit, rounded to two places
                ' through Format before being stored back in the Double. For example, opening
                ' 300.00 and then a row with DBT 120 and CDT 0 gives 180.00.
                tmpCD = Format(tmpCD + RS.Fields("CDT").Value - RS.Fields("DBT").Value, "#########0.00")
                myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, Format(tmpCD, "#######0.00"))
                cnt2 = cnt2 + 1
                ' The narration cell is filled only when REM is not Null; otherwise it stays
                ' blank.
                If IsDBNull(RS.Fields("REM").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, cnt2, RS.Fields("REM").Value)
                    cnt2 = cnt2 + 1
                End If
                RS.MoveNext()
            Loop
            ' A blank row separates this block from the next one.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cnt = cnt + 1
            ' The yellow TOTAL row appears only for blocks with two or more period rows. It shows
            ' summed debits, summed credits and the closing balance, then adds another blank row.
            ' The block sums are also added to GrandTotaldbt and GrandTotalcdt.
            If RS.RecordCount > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : ")
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, Format(tmpamt1, "#########0.00"))
                GrandTotaldbt = GrandTotaldbt + tmpamt1
                tmpamt1 = 0
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, Format(tmpamt2, "#########0.00"))
                GrandTotalcdt = GrandTotalcdt + tmpamt2
                tmpamt2 = 0
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(tmpCD, "#######0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
            End If
            ' The sums are cleared here as well, so a block without a TOTAL row does not carry its
            ' amounts into the next salesman.
            tmpamt1 = 0
            tmpamt2 = 0
            ' Closes the progress display whose handle j was last returned by pmsSetProcess.
            pmsCloseProcess(j)
            If IsNothing(RS) = False Then
                If RS.State = 1 Then RS.Close()
                RS = Nothing
            End If
            rng.MoveNext()
        Loop

        ' Logs the report title and at most the first 200 characters of the heading against the
        ' operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        If IsNothing(rng) = False Then
            If rng.State = 1 Then rng.Close()
            rng = Nothing
        End If
        con.Close()
        RS = Nothing
        rng = Nothing
        GC.Collect()
    End Sub


End Class
