' Builds a ledger report in the caller's form grid, MSHFlexGrid1, starting at grid row I. It
' returns the index of the TOTAL row it writes last. One ADO connection loads every source
' recordset for the date range up front. Purchases, transfers, sales, credit notes and debit notes
' are loaded for all parties, and their line amounts come from taxcal_p. Money, journal, voucher,
' footer and mjournal detail rows are loaded only for party PC. A day loop then runs from
' Module1.cdt1 while it is on or before cdt2, rescanning each recordset and posting the rows dated
' that day. Each posting moves a running balance that starts from ReturnTaxBalance_p. Column 3
' postings raise it, column 4 postings lower it, and column 5 shows it unsigned with Dr. or Cr.
Partial Public Class EvneVex


    Public Function V2Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, _
                                ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' A connection that fails to open shows its error and hands back I unchanged. Past it, any
        ' failing statement is skipped and the next one runs. A failed query, a missing party or a
        ' null field read straight leaves earlier values in place and the report keeps going.
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        ' ADOStrcnn is set from Constring so that the opening balance call below runs against the
        ' same database as this connection.
        ADOStrcnn = Constring
        ' Clearing first makes the check below react only to a failure of Open, not to an error
        ' left over from earlier code.
        Err.Clear()
        cn1.Open(Constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            V2Ledger_p = I
            Exit Function
        End If

        ' Any # is stripped because each value is later wrapped in # delimiters to form an
        ' Access/Jet date literal. An input that already carried them would otherwise end up as
        ' ##date##.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' pa holds one document's total, built from per-line amounts in ps (invoices) or pan
        ' (notes). rta and rta1 carry the effective rate of a credit or debit line.
        Dim ps, paid, it, pf, ex, pta, ta, otherexp, otheradd, final As Double
        Dim pa, orgmrp, tmrp, rta, pan, cvs1, gf, vpd As Double
        Dim rta1 As Double
        Dim vrc1 As Integer
        Dim x As Integer
        Dim qur As String
        Dim st As String
        Dim pff As String
        Dim pfl As Long
        Dim cvs As Integer
        Dim cdt1 As Date
        Dim yfrom As Date
        ' tcr accumulates everything written to column 3 and tdr everything written to column 4.
        ' Both print on the TOTAL row.
        Dim tdr As Double = 0
        Dim tcr As Double = 0
        Dim lcdat As String
        Dim gname As String
        Dim state As String
        Dim add1, add2, add3 As String
        Dim trf, trf1 As String
        Dim trs As String
        Dim rst As New ADODB.Recordset
        Dim rst1 As New ADODB.Recordset
        Dim rst2 As New ADODB.Recordset
        Dim rst3 As New ADODB.Recordset
        Dim rst4 As New ADODB.Recordset
        Dim rst5 As New ADODB.Recordset
        Dim rst6 As New ADODB.Recordset
        Dim rst7 As New ADODB.Recordset
        Dim rst8 As New ADODB.Recordset
        Dim rst9 As New ADODB.Recordset
        Dim rst11 As New ADODB.Recordset
        Dim rst12 As New ADODB.Recordset
        Dim rst13 As New ADODB.Recordset
        Dim rst14 As New ADODB.Recordset
        Dim rst15 As New ADODB.Recordset
        Dim rst16 As New ADODB.Recordset
        Dim rst17 As New ADODB.Recordset
        Dim rst18 As New ADODB.Recordset
        Dim rst19 As New ADODB.Recordset
        Dim rst20 As New ADODB.Recordset
        Dim rst21 As New ADODB.Recordset
        Dim rst22 As New ADODB.Recordset
        Dim rst23 As New ADODB.Recordset
        Dim rst24 As New ADODB.Recordset
        Dim rst25 As New ADODB.Recordset
        Dim rst26 As New ADODB.Recordset

        Dim rst27 As New ADODB.Recordset
        Dim rst28 As New ADODB.Recordset


        Dim itms(7) As String
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t4 As Integer

        ' The whole Party table stays open so each posting can find the document party's name by
        ' setting a Filter on it, instead of running a query per row.
        qur = "SELECT * FROM Party"
        rst27 = Nothing
        rst27 = New ADODB.Recordset
        rst27.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        qur = "SELECT * FROM [money]"
        rst11 = Nothing
        rst11 = New ADODB.Recordset
        rst11.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        qur = "SELECT * FROM voucher"
        rst16 = Nothing
        rst16 = New ADODB.Recordset
        rst16.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        qur = "SELECT * FROM journal"
        rst14 = Nothing
        rst14 = New ADODB.Recordset
        rst14.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        ' The company's yearfrom marks where the opening-balance period begins.
        rst.Open("select * from company", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        yfrom = rst.Fields("yearfrom").Value


        Dim bal As Double
        ' The opening balance covers yfrom up to p_dt11. A positive value prints as Dr. and a
        ' negative one as Cr., and every later posting adds to or subtracts from this same bal.
        bal = ReturnTaxBalance_p(PC, yfrom, p_dt11, Nothing, ADOStrcnn)

        ' The grid is shown before any rows are written, in case the caller hid it.
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If


        t1 = 0
        t3 = 1

        ' Purchases are ordered by date, then by Val(sno), so that text invoice numbers sort
        ' numerically: "9" comes before "10", where a plain text sort would put "10" first.
        qur = "select purchase.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
            & " (purchase LEFT JOIN PARTY ON PARTY.PCODE=PURCHASE.PCODE) " _
            & " where PURCHASE.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
            & " order by PURCHASE.[sdate],val(PURCHASE.sno)"
        rst19 = Nothing
        rst19 = New ADODB.Recordset
        rst19.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        ' This walk counts the rows; the second block then rewinds the cursor. The day loop
        ' rewinds again on its own, but counting leaves the cursor at EOF.
        If rst19.RecordCount > 0 Then
            rst19.MoveFirst()
            While Not rst19.EOF
                t3 = t3 + 1
                rst19.MoveNext()
            End While
        End If

        If rst19.RecordCount > 0 Then
            rst19.MoveFirst()
        End If

        Dim vrc As Integer
        vrc = 0
        ' Only transfer-in documents flagged postinginaccount are loaded, so unposted transfers
        ' never reach the ledger.
        qur = "select transferin.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
             & " (transferin LEFT JOIN PARTY ON PARTY.PCODE =TRANSFERIN.PCODE)" _
             & " where TRANSFERIN.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
             & " and postinginaccount = true " _
             & "Order by TRANSFERIN.[sdate],val(TRANSFERIN.sno)"
        rst22 = Nothing
        rst22 = New ADODB.Recordset
        rst22.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst22.RecordCount > 0 Then
            rst22.MoveFirst()
            While Not rst22.EOF
                t1 = t1 + 1
                rst22.MoveNext()
            End While
        End If

        If rst22.RecordCount > 0 Then
            rst22.MoveFirst()
        End If

        ' Sales carry their date in invdate and their number in invno, unlike purchases. The sale
        ' loop below reads those column names for sales, wholesale and transfer-outs alike.
        qur = "select sale.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
     & " (sale LEFT JOIN PARTY ON PARTY.PCODE = SALE.PCODE)" _
     & " where SALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
     & " order by SALE.[invdate],SALE.autoinc"
        rst25 = Nothing
        rst25 = New ADODB.Recordset
        rst25.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst25.RecordCount > 0 Then
            rst25.MoveFirst()
            While Not rst25.EOF
                t1 = t1 + 1
                rst25.MoveNext()
            End While
        End If

        If rst25.RecordCount > 0 Then
            rst25.MoveFirst()
        End If

        t1 = 0

        qur = "select wholesale.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
             & " (wholesale LEFT JOIN PARTY ON PARTY.PCODE =WHOLESALE.PCODE)" _
             & " where WHOLESALE.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
             & " order by WHOLESALE.[invdate],WHOLESALE.[invno]"
        rst26 = Nothing
        rst26 = New ADODB.Recordset
        rst26.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst26.RecordCount > 0 Then
            rst26.MoveFirst()
            While Not rst26.EOF
                t1 = t1 + 1
                rst26.MoveNext()
            End While
        End If

        If rst26.RecordCount > 0 Then
            rst26.MoveFirst()
        End If


        Dim tat As Double
        tat = 0

        ' Transfer-outs are also limited to postinginaccount rows and share the
        ' invdate/invno/gross columns used by the sale loop.
        qur = "select transferout.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
        & " (transferout LEFT JOIN PARTY ON PARTY.PCODE = TRANSFEROUT.PCODE)" _
        & " where TRANSFEROUT.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
        & " and TRANSFEROUT.postinginaccount = true " _
        & "Order by TRANSFEROUT.[invdate],val(TRANSFEROUT.invno)"
        rst23 = Nothing
        rst23 = New ADODB.Recordset
        rst23.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst23.RecordCount > 0 Then
            rst23.MoveFirst()
            While Not rst23.EOF
                t1 = t1 + 1
                rst23.MoveNext()
            End While
        End If

        If rst23.RecordCount > 0 Then
            rst23.MoveFirst()
        End If

        Dim pb1 As Integer
        pb1 = 0

        ' Credit notes keep their date and number in creditdate and creditno, and only rows posted
        ' in accounts are loaded.
        qur = "select credit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from" _
            & " ( credit LEFT JOIN PARTY ON PARTY.PCODE =CREDIT.PCODE)" _
            & " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
            & " and postinginaccount = true" _
            & " order by [creditdate],val(creditno)"
        rst17 = Nothing
        rst17 = New ADODB.Recordset
        rst17.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst17.RecordCount > 0 Then
            rst17.MoveFirst()
            While Not rst17.EOF
                pb1 = pb1 + 1
                rst17.MoveNext()
            End While
        End If

        If rst17.RecordCount > 0 Then
            rst17.MoveFirst()
        End If


        Dim pb As Integer
        pb = 0

        ' Debit notes reuse the creditdate and creditno column names, so the debit loop below
        ' reads the same fields as the credit loop.
        qur = "select debit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from" _
              & " ( debit LEFT JOIN PARTY ON PARTY.PCODE= DEBIT.PCODE)" _
              & " where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
              & " and postinginaccount = true" _
              & " order by [creditdate],val(creditno)"
        rst24 = Nothing
        rst24 = New ADODB.Recordset
        rst24.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst24.RecordCount > 0 Then
            rst24.MoveFirst()
            While Not rst24.EOF
                pb = pb + 1
                rst24.MoveNext()
            End While
        End If

        If rst24.RecordCount > 0 Then
            rst24.MoveFirst()
        End If

        t4 = 0
        ' LTrim(Str(PC)) is needed because Str puts a leading space before a non-negative number:
        ' Str(42) gives " 42", which LTrim turns into "42".
        qur = "select moneydetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
             & " (moneydetail LEFT JOIN [MONEY] ON MONEYDETAIL.MNO = MONEY.MNO)" _
             & "LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE" _
             & " where MONEYDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
             & " and MONEYDETAIL.pcode = " & LTrim(Str(PC)) _
             & " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno)"
        rst3 = Nothing
        rst3 = New ADODB.Recordset
        rst3.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst3.RecordCount > 0 Then
            rst3.MoveFirst()
            While Not rst3.EOF
                t4 = t4 + 1
                rst3.MoveNext()
            End While

        End If

        If rst3.RecordCount > 0 Then
            rst3.MoveFirst()
        End If


        Dim t10 As Integer
        t10 = 0
        ' Voucher detail rows are restricted to PC through IN with a single value, which matches
        ' equality.
        qur = "select voucherdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
             & " (voucherdetail LEFT JOIN VOUCHER ON VOUCHER.MNO = VOUCHERDETAIL.MNO)" _
             & "LEFT JOIN PARTY ON PARTY.PCODE=VOUCHERDETAIL.PCODE" _
             & " where VOUCHERDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and " _
             & " VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
             & " order by VOUCHERDETAIL.mdate,VAL(VOUCHERDETAIL.mno)"
        rst18 = Nothing
        rst18 = New ADODB.Recordset
        rst18.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

        If rst18.RecordCount > 0 Then
            rst18.MoveFirst()
            While Not rst18.EOF
                t10 = t10 + 1
                rst18.MoveNext()
            End While
        End If

        If rst18.RecordCount > 0 Then
            rst18.MoveFirst()
        End If


        Dim t8 As Integer
        t8 = 0

        qur = "select journaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
              & " (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO = JOURNALDETAIL.MNO)" _
              & "LEFT JOIN PARTY ON PARTY.PCODE=JOURNALDETAIL.PCODE" _
              & " WHERE JOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and " _
              & " JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
              & " order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rst21 = Nothing
        rst21 = New ADODB.Recordset
        rst21.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)


        If rst21.RecordCount > 0 Then
            rst21.MoveFirst()
            While Not rst21.EOF
                t10 = t10 + 1
                rst21.MoveNext()
            End While
        End If

        If rst21.RecordCount > 0 Then
            rst21.MoveFirst()
        End If

        ' Footer detail is joined only to PARTY, so mdate and mno are left unqualified. Its rows
        ' name the counter party in partycode rather than pcode.
        qur = "select footerdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
              & " (footerdetail LEFT JOIN PARTY ON PARTY.PCODE=FOOTERDETAIL.PCODE )" _
              & "where FOOTERDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and " _
              & " mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
              & " order by [mdate],val(mno)"
        rst9 = Nothing
        rst9 = New ADODB.Recordset
        rst9.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)


        If rst9.RecordCount > 0 Then
            rst9.MoveFirst()
        End If

        ' Mjournal detail follows the same pattern as journal detail, and it is rewound here
        ' because the day loop reads it without counting first.
        qur = "select mjournaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from " _
              & " (Mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO = MJOURNALDETAIL.MNO)" _
              & "LEFT JOIN PARTY ON PARTY.PCODE=MJOURNALDETAIL.PCODE" _
              & " where MJOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & ") and " _
              & " MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#" _
              & " order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        rst28 = Nothing
        rst28 = New ADODB.Recordset
        rst28.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)


        If rst28.RecordCount > 0 Then
            rst28.MoveFirst()
        End If


        ' The party's own name goes into gname when PC exists. If there is no match, cvs stays 0
        ' and gname keeps its previous value.
        qur = "select pname from party where pcode = " & LTrim(Str(Val(PC)))
        rst6 = Nothing
        rst6 = New ADODB.Recordset
        rst6.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)
        cvs = 0
        cvs = rst6.RecordCount


        If cvs > 0 Then
            gname = rst6.Fields("pname").Value
        End If

        ' The loop's start date comes from the shared Module1.cdt1, not from the parameters. Its
        ' end is cdt2, so both must be set before this call to match p_Dt1 and p_Dt2.
        cdt1 = Module1.cdt1
        final = 0

        myform.MSHFlexGrid1.Rows = I + 1

        myform.MSHFlexGrid1.TextMatrix(I, 1) = "OP BALANCE : "


        ' A zero opening balance prints as "0.00 Dr." here. The posting rows below test bal > 0,
        ' so a balance of exactly zero there prints as "0.00 Cr.". For example, bal = -125.5
        ' prints "125.50 Cr.".
        If bal >= 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
        ElseIf bal < 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
        End If

        I = I + 1

        ' Each day rescans every recordset from the start, so the run time grows with days
        ' multiplied by rows. Within a day, postings appear in this order: purchases,
        ' transfer-ins, sales, wholesale, transfer-outs, credit notes, debit notes, then money,
        ' journal, voucher, footer and mjournal rows.
        While cdt1 <= cdt2

            rst4 = Nothing
            trf1 = " "
            trf = " "

            ' Purchases (x = 1) and transfer-ins (x = 2) share column names, so one body serves
            ' both. Only the header recordset, detail table and number prefix change.
            For x = 1 To 2

                If x = 1 Then
                    rst4 = rst19
                    trf1 = "purchasedetail"
                    trf = "PUR-"

                ElseIf x = 2 Then
                    rst4 = rst22
                    trf1 = "transferindetail"
                    trf = "TIN-"
                End If

                ps = 0

                ' Rewinding here matters because the previous day's scan left this recordset at
                ' EOF.
                If rst4.RecordCount > 0 Then
                    rst4.MoveFirst()
                End If


                While Not rst4.EOF
                    pa = 0

                    ' Only headers dated exactly on the current day are priced; all other rows are
                    ' stepped past.
                    If rst4.Fields("sdate").Value = cdt1 Then

                        ' Detail lines are matched by sno as text. Doubling any single quote keeps
                        ' a number like O'1 inside the SQL string literal.
                        qur = "select " & trf1 & ".* from  " & trf1 & " where sno ='" & Replace(LTrim(rst4.Fields("sno").Value), "'", "''") & "'"
                        rst2 = Nothing
                        rst2 = New ADODB.Recordset
                        rst2.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)


                        If rst2.RecordCount > 0 Then
                            rst2.MoveFirst()
                            While Not rst2.EOF
                                it = rst2.Fields("total").Value
                                ta = rst2.Fields("discountamount").Value
                                pf = 0
                                otheradd = 0
                                otherexp = it
                                pf = otherexp
                                ps = 0
                                ex = 0
                                pta = 0
                                paid = 0
                                orgmrp = 0
                                ' A non-zero orgmrp takes priority over mrp. For example, orgmrp 0
                                ' with mrp 50 gives tmrp 50, while orgmrp 48 gives tmrp 48
                                ' whatever mrp holds.
                                orgmrp = rst2.Fields("orgmrp").Value
                                If orgmrp <> 0 Then
                                    tmrp = orgmrp
                                Else
                                    tmrp = rst2.Fields("mrp").Value
                                End If

                                ' Val(field & "") turns a null or blank field into 0 before it
                                ' reaches taxcal_p. Excise and CST are summed into one argument:
                                ' excise null plus CST 2 gives 2. The line's result lands in ps
                                ' and is added to the document total pa.
                                ps = taxcal_p(rst2.Fields("purchaserate").Value, tmrp, rst2.Fields("qtybilled").Value, Val(rst2.Fields("qtyfree").Value & ""), Val(rst2.Fields("discountper").Value & ""), rst2.Fields("taxper").Value, Val(rst2.Fields("excise").Value & "") + Val(rst2.Fields("cstsuffered").Value & ""), PC, 0, 0, Nothing, Constring)

                                pa = pa + ps
                                rst2.MoveNext()
                            End While
                            rst2.Close()
                        End If

                        ' Only documents whose lines total more than zero get a row. A zero or
                        ' negative total leaves no trace in the grid or in the sums.
                        If pa > 0 Then


                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1, "dd/MM/yy")

                            ' The Filter positions rst27 on the document's party, so the pname
                            ' read next belongs to that party. The header shows the document
                            ' amount in brackets after the name.
                            rst27.Filter = "pcode=" & rst4.Fields("pcode").Value

                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rst27.Fields("pname").Value)) & " ( " & Val(rst4.Fields("invamt").Value) & " )"
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = trf & LTrim(RTrim(rst4.Fields("sno").Value))
                            ' Purchase-side amounts go to column 3, count toward tcr and raise
                            ' bal.
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = pa

                            tcr = tcr + pa
                            bal = bal + pa

                            If bal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
                            End If

                            ' Remarks come from the document header, so every line of one purchase
                            ' or transfer-in is condensed into this single row.
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rst4.Fields("remarks").Value
                            I = I + 1
                        End If

                    End If

                    rst4.MoveNext()
                End While

                ' The header recordset is released from rst4 before the next x, so a missing
                ' source leaves nothing from the previous pass in place.
                rst4 = Nothing
                trf1 = " "
                trf = " "
            Next x

            rst4 = Nothing
            trf1 = " "
            trf = " "

            ' Sales (x = 1), wholesale (x = 2) and transfer-outs (x = 3) share invdate, invno,
            ' gross, pcode and remarks, so one loop body prices all three.
            For x = 1 To 3

                If x = 1 Then
                    rst4 = rst25
                    trf1 = "saledetail"
                    trf = "SALE-"
                ElseIf x = 2 Then
                    rst4 = rst26
                    trf1 = "wholesaledetail"
                    trf = "WHL-"
                ElseIf x = 3 Then
                    rst4 = rst23
                    trf1 = "transferoutdetail"
                    trf = "TOUT-"
                End If


                If rst4.RecordCount > 0 Then
                    rst4.MoveFirst()
                End If


                While Not rst4.EOF

                    pa = 0

                    If rst4.Fields("invdate").Value = cdt1 Then

                        qur = "select " & trf1 & ".* from  " & trf1 & " where invno ='" & Replace(LTrim(rst4.Fields("invno").Value), "'", "''") & "'"
                        rst2 = Nothing
                        rst2 = New ADODB.Recordset
                        rst2.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                        If rst2.RecordCount > 0 Then
                            rst2.MoveFirst()
                            While Not rst2.EOF
                                orgmrp = 0
                                orgmrp = rst2.Fields("orgmrp").Value
                                If orgmrp <> 0 Then
                                    tmrp = orgmrp
                                Else
                                    tmrp = rst2.Fields("mrp").Value
                                End If

                                ' Sale-side lines pass 0 in the excise slot. The flat discounts
                                ' disfornet and discountrs are summed into the tenth argument; for
                                ' example, 5 and null give 5.
                                ps = taxcal_p(rst2.Fields("rate").Value, tmrp, rst2.Fields("quantity").Value, Val(rst2.Fields("freequantity").Value & ""), Val(rst2.Fields("discountper").Value & ""), rst2.Fields("taxper").Value, 0, PC, 0, Val(rst2.Fields("disfornet").Value & "") + Val(rst2.Fields("discountrs").Value & ""), Nothing, Constring)
                                pa = pa + ps

                                rst2.MoveNext()
                            End While
                            rst2.Close()
                        End If

                        ' As with purchases, only a positive document total is posted, here to
                        ' column 4 with the "To -" label.
                        If pa > 0 Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1, "dd/MM/yy")

                            rst27.Filter = "pcode=" & rst4.Fields("pcode").Value

                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(RTrim(rst27.Fields("pname").Value)) & " ( " & Val(rst4.Fields("gross").Value) & " )"
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = trf & LTrim(RTrim(rst4.Fields("invno").Value))
                            myform.MSHFlexGrid1.TextMatrix(I, 4) = pa

                            tdr = tdr + pa
                            myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                            ' Sale-side amounts are the reverse of purchase-side ones: they add to
                            ' tdr and lower bal, and column 3 is blanked on the row.
                            bal = bal - pa

                            If bal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
                            End If

                            myform.MSHFlexGrid1.TextMatrix(I, 6) = rst4.Fields("remarks").Value
                            I = I + 1
                        End If
                    End If

                    rst4.MoveNext()
                End While

                rst4 = Nothing
                trf1 = " "
                trf = " "
            Next x

            ' Credit notes are priced line by line like invoices, but the rate of each line is
            ' first derived from its status and scheme.
            If rst17.RecordCount > 0 Then
                rst17.MoveFirst()
            End If

            While Not rst17.EOF
                If rst17.Fields("creditdate").Value = cdt1 Then

                    pa = 0
                    pan = 0

                    qur = "select creditdetail.* from  creditdetail where creditno ='" & Replace(LTrim(rst17.Fields("creditno").Value), "'", "''") & "'"
                    rst2 = Nothing
                    rst2 = New ADODB.Recordset
                    rst2.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                    If rst2.RecordCount > 0 Then
                        rst2.MoveFirst()
                        While Not rst2.EOF
                            ' For status F, B or E, a scheme written as "a+b" means only a of
                            ' every a+b units are charged. For example, scheme "10+2", rate1 60
                            ' and quantity 12 give cvs1 10, gf 2, vpd 12, rta = 10*60/12*12 = 600
                            ' and rta1 = 50. Without a "+" the rate is simply rate1.
                            If rst2.Fields("status").Value = "F" Or rst2.Fields("status").Value = "B" Or rst2.Fields("status").Value = "E" Then
                                st = rst2.Fields("scheme").Value & ""

                                If st = "" Or InStr(st, "+") = 0 Then
                                    rta = rst2.Fields("rate1").Value * rst2.Fields("quantity").Value
                                Else
                                    ' pff holds the position of the "+" as a string and is
                                    ' converted back to a number where it is used. pfl, the
                                    ' trimmed length, serves only as an upper bound, so Mid
                                    ' returns everything after the "+".
                                    pff = InStr(st, "+")
                                    pfl = Len(LTrim(RTrim(st)))
                                    cvs1 = Val(Mid(st, 1, pff - 1))
                                    gf = Val(Mid(st, pff + 1, pfl))
                                    vpd = cvs1 + gf
                                    rta = cvs1 * rst2.Fields("rate1").Value / vpd * rst2.Fields("quantity").Value
                                End If

                                rta1 = rta / rst2.Fields("quantity").Value

                            ElseIf rst2.Fields("status").Value = "P" Then
                                ' Status P prices only the rate difference: rate2 120 and rate1
                                ' 100 give rta1 = 20. Any other status leaves rta1 as the previous
                                ' line set it.
                                rta1 = rst2.Fields("rate2").Value - rst2.Fields("rate1").Value
                            End If

                            orgmrp = 0
                            orgmrp = rst2.Fields("orgmrp").Value
                            If orgmrp <> 0 Then
                                tmrp = orgmrp
                            Else
                                tmrp = rst2.Fields("mrp").Value
                            End If


                            ' Credit lines pass taxtype in the tax slot and 0 for excise and flat
                            ' discount. Only lines with a non-zero result count toward vrc1 and
                            ' pa.
                            pan = taxcal_p(rta1, tmrp, rst2.Fields("quantity").Value, Val(rst2.Fields("quantityfree").Value & ""), Val(rst2.Fields("discountper").Value & ""), rst2.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)
                            If pan <> 0 Then
                                vrc1 = vrc1 + 1
                                pa = pa + pan
                            End If

                            rst2.MoveNext()
                        End While
                    End If

                    ' Unlike invoices, a note with a negative total is still posted, as long as
                    ' its total is non-zero and vrc1 is positive.
                    If vrc1 > 0 And pa <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1, "dd/MM/yy")
                        rst27.Filter = "pcode=" & rst17.Fields("pcode").Value

                        myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rst27.Fields("pname").Value)) & " ( " & Val(rst17.Fields("gross").Value) & " )"
                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "CDT - " & LTrim(RTrim(rst17.Fields("creditno").Value))
                        myform.MSHFlexGrid1.TextMatrix(I, 3) = pa
                        tcr = tcr + pa
                        myform.MSHFlexGrid1.TextMatrix(I, 4) = ""
                        ' Credit notes sit on the same side as purchases: column 3, tcr, and an
                        ' increase in bal.
                        bal = bal + pa

                        If bal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
                        End If

                        myform.MSHFlexGrid1.TextMatrix(I, 6) = rst17.Fields("remarks").Value
                        I = I + 1
                    End If
                End If

                rst17.MoveNext()
            End While

            If rst24.RecordCount > 0 Then
                rst24.MoveFirst()
            End If

            ' Debit notes mirror the credit-note pricing. vrc1 is reset for each note before its
            ' lines are counted.
            While Not rst24.EOF
                If rst24.Fields("creditdate").Value = cdt1 Then

                    pa = 0
                    pan = 0
                    vrc1 = 0
                    qur = "select debitdetail.* from  debitdetail where creditno ='" & Replace(LTrim(rst24.Fields("creditno").Value), "'", "''") & "'"
                    rst2 = Nothing
                    rst2 = New ADODB.Recordset
                    rst2.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                    If rst2.RecordCount > 0 Then
                        rst2.MoveFirst()
                        While Not rst2.EOF
                            If rst2.Fields("status").Value = "F" Or rst2.Fields("status").Value = "B" Or rst2.Fields("status").Value = "E" Then
                                st = rst2.Fields("scheme").Value & ""

                                If st = "" Or InStr(st, "+") = 0 Then
                                    rta = rst2.Fields("rate1").Value * rst2.Fields("quantity").Value
                                Else
                                    pff = InStr(st, "+")
                                    pfl = Len(LTrim(RTrim(st)))
                                    cvs1 = Val(Mid(st, 1, pff - 1))
                                    gf = Val(Mid(st, pff + 1, pfl))
                                    vpd = cvs1 + gf
                                    rta = cvs1 * rst2.Fields("rate1").Value / vpd * rst2.Fields("quantity").Value
                                End If

                                rta1 = rta / rst2.Fields("quantity").Value

                            ElseIf rst2.Fields("status").Value = "P" Then
                                rta1 = rst2.Fields("rate2").Value - rst2.Fields("rate1").Value
                            End If

                            orgmrp = 0
                            orgmrp = rst2.Fields("orgmrp").Value
                            If orgmrp <> 0 Then
                                tmrp = orgmrp
                            Else
                                tmrp = rst2.Fields("mrp").Value
                            End If

                            pan = taxcal_p(rta1, tmrp, rst2.Fields("quantity").Value, Val(rst2.Fields("quantityfree").Value & ""), Val(rst2.Fields("discountper").Value & ""), rst2.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)

                            If pan <> 0 Then
                                vrc1 = vrc1 + 1
                                pa = pa + pan
                            End If

                            rst2.MoveNext()
                        End While
                    End If

                    If vrc1 > 0 And pa <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1, "dd/MM/yy")
                        rst27.Filter = "pcode=" & rst24.Fields("pcode").Value

                        myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(RTrim(rst27.Fields("pname").Value)) & " ( " & Val(rst24.Fields("gross").Value) & " )"
                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "DBT - " & LTrim(RTrim(rst24.Fields("creditno").Value))
                        myform.MSHFlexGrid1.TextMatrix(I, 4) = pa
                        tdr = tdr + pa
                        myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                        ' Debit notes sit on the same side as sales: column 4, tdr, and a decrease
                        ' in bal.
                        bal = bal - pa

                        If bal > 0 Then
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
                        Else
                            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
                        End If

                        myform.MSHFlexGrid1.TextMatrix(I, 6) = rst24.Fields("remarks").Value
                        I = I + 1
                    End If
                End If

                rst24.MoveNext()
            End While

            rst4 = Nothing
            trf1 = " "
            trf = " "
            lcdat = " "

            ' x selects the accounting source: 1 money, 2 journal, 3 voucher, 4 footer, 5
            ' mjournal. lcdat names the header table that supplies the narration, and trf is the
            ' prefix for the number column. The footer has neither and takes its prefix from its
            ' own type field, and mjournal gets no prefix.
            For x = 1 To 5

                If x = 1 Then
                    rst4 = rst3
                    rst5 = rst11
                    trf1 = "moneydetail"
                    lcdat = "[Money]"
                    trf = "MRT-"
                ElseIf x = 2 Then
                    rst4 = rst21
                    rst5 = rst14
                    trf1 = "journaldetail"
                    lcdat = "Journal"
                    trf = "JRL-"
                ElseIf x = 3 Then
                    rst4 = rst18
                    rst5 = rst16
                    trf1 = "voucherdetail"
                    lcdat = "Voucher"
                    trf = "VHR-"
                ElseIf x = 4 Then
                    rst4 = rst9
                    rst5 = Nothing
                    trf1 = "footerdetail"
                    lcdat = ""
                    trf = ""
                ElseIf x = 5 Then
                    rst4 = rst28
                    rst5 = Nothing
                    trf1 = "mjournaldetail"
                    lcdat = "Mjournal"
                    trf = ""
                End If

                If rst4.RecordCount > 0 Then
                    rst4.MoveFirst()
                End If

                While Not rst4.EOF
                    If rst4.Fields("mdate").Value = cdt1 Then

                        ' Every detail query was already limited to PC, so this check repeats that
                        ' restriction at row level.
                        If rst4.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(cdt1, "dd/MM/yy")
                            If x <> 4 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = trf & LTrim(rst4.Fields("mno").Value)
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = rst4.Fields("type").Value & "-" & LTrim(rst4.Fields("mno").Value)
                            End If
                            ' The trimmed voucher number is kept in trs so the counter-party query
                            ' below can find the other lines of the same voucher.
                            trs = LTrim(rst4.Fields("mno").Value)

                            ' For a DR line, the counter party is the first CR line of the same
                            ' voucher, by autoinc. Footer rows instead look for a DR line keyed on
                            ' partycode. dramount then goes to column 3 and tcr and raises bal.
                            If UCase(rst4.Fields("acctype").Value) = "DR" Then
                                If x <> 4 Then
                                    qur = "select " & trf1 & ".pcode,party.pname as p2str from  " & trf1 & " inner join party on " & trf1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(trs), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    qur = "select " & trf1 & ".partycode,party.pname as p2str from  " & trf1 & " inner join party on " & trf1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(trs), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc"
                                End If

                                rst6 = Nothing
                                rst6 = New ADODB.Recordset
                                rst6.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & rst6.Fields("p2str").Value

                                myform.MSHFlexGrid1.TextMatrix(I, 4) = ""

                                tcr = tcr + rst4.Fields("dramount").Value
                                myform.MSHFlexGrid1.TextMatrix(I, 3) = rst4.Fields("dramount").Value
                                bal = bal + rst4.Fields("dramount").Value


                            Else
                                ' A CR line mirrors the DR case. The counter party comes from the
                                ' opposite side, except for footer rows, and cramount goes to
                                ' column 4 and tdr and lowers bal. An acctype that is neither DR
                                ' nor CR still produces a row with date and number, but no amount,
                                ' and bal is unchanged.
                                If UCase(rst4.Fields("acctype").Value) = "CR" Then
                                    If x <> 4 Then
                                        qur = "select " & trf1 & ".pcode,party.pname as p2str from  " & trf1 & " inner join party on " & trf1 & ".pcode = party.pcode where mno ='" & Replace(LTrim(trs), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        qur = "select " & trf1 & ".partycode,party.pname as p2str from  " & trf1 & " inner join party on " & trf1 & ".partycode = party.pcode where mno ='" & Replace(LTrim(trs), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If

                                    rst6 = Nothing
                                    rst6 = New ADODB.Recordset
                                    rst6.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & rst6.Fields("p2str").Value

                                    myform.MSHFlexGrid1.TextMatrix(I, 4) = rst4.Fields("cramount").Value

                                    tdr = tdr + rst4.Fields("cramount").Value
                                    myform.MSHFlexGrid1.TextMatrix(I, 3) = ""
                                    bal = bal - rst4.Fields("cramount").Value
                                End If
                            End If

                            If bal > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
                            End If

                            ' For every source except the footer, the header row by mno supplies
                            ' the narration. When its mop is anything but "C", column 8 also
                            ' receives the instrument number, date, payee, bank and clearing date.
                            If x <> 4 Then
                                qur = "select " & lcdat & ".* from  " & lcdat & " where mno='" & Replace(LTrim(rst4.Fields("mno").Value), "'", "''") & "'"
                                rst7 = Nothing
                                rst7 = New ADODB.Recordset
                                rst7.Open(qur, cn1, ADODB.CursorTypeEnum.adOpenStatic)

                                If rst7.RecordCount > 0 Then

                                    myform.MSHFlexGrid1.TextMatrix(I, 6) = rst7.Fields("narration").Value

                                    If rst7.Fields("mop").Value.ToString <> "C" Then
                                        myform.MSHFlexGrid1.TextMatrix(I, 8) = "No. " & LTrim(RTrim(rst7.Fields("mopno").Value)) & " Dt." & Format(rst7.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rst7.Fields("moppay").Value)) & ", " & LTrim(RTrim(rst7.Fields("mopbank").Value)) & " C. Dt." & Format(rst7.Fields("cleardate").Value, "dd/MM/yy")
                                    End If
                                End If
                            Else
                                ' Footer rows have no header table, so their own remarks serve as
                                ' the narration.
                                myform.MSHFlexGrid1.TextMatrix(I, 6) = rst4.Fields("remarks").Value
                            End If

                            I = I + 1
                        End If
                    End If

                    rst4.MoveNext()
                End While
            Next x

            ' The day counter advances by one calendar day, so days with no postings are scanned
            ' but add no rows.
            cdt1 = cdt1.AddDays(1)

        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        I = myform.MSHFlexGrid1.Rows - 1
        ' The row just above TOTAL gets a blue background in column 0. Setting Row and Col before
        ' each CellFontBold targets that one cell.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "TOTAL : "
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        ' tdr and tcr go to the same columns their postings used, so each total lines up under its
        ' own column.
        myform.MSHFlexGrid1.TextMatrix(I, 4) = tdr


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.TextMatrix(I, 3) = tcr

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance follows the same sign rule as the opening line, so zero prints as
        ' "0.00 Dr.".
        If bal >= 0 Then
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal), "########0.00") + " Dr."
        Else
            myform.MSHFlexGrid1.TextMatrix(I, 5) = Format(Val(bal * -1), "########0.00") + " Cr."
        End If

        ' The return value is the TOTAL row's index, so a caller can append further sections below
        ' it.
        V2Ledger_p = I
        ' The user log records the form's caption and at most the first 200 characters of Label3's
        ' text.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
        cn1.Close()

    End Function

End Class
