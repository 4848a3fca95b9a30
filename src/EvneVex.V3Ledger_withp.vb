' Builds a day-by-day ledger for one party code and writes it into a form's MSHFlexGrid1, reading
' the database through one ADODB connection with Jet/Access SQL (hash-delimited dates, Val and
' UCase inside queries). V3Ledger_withp first loads the parameter, party and company rows and
' every transaction recordset for the period. It then walks each date from cdt1 to cdt2. For each
' date it rescans purchases and transfer-ins, then sales, wholesale and transfer-outs, then credit
' and debit notes, and last the money, journal, voucher, footer and mjournal detail rows. Each
' matching row adds a grid line with a debit or credit amount and a running balance, starting from
' the value ReturnRoundBalance_p returns. A totals line closes the grid, and the index of that
' line is returned so the caller can keep appending.
Imports VB = Microsoft.VisualBasic
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

Partial Public Class EvneVex

    Public Function V3Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' From here on, a statement that raises a runtime error is skipped and execution continues
        ' with the next one, so a failed query or a missing field does not reach the caller as an
        ' exception.
        On Error Resume Next
        Dim Errlog As New clsPmsErrorLog
        '-----------------------------------------------------------------
        Dim rs_money As New ADODB.Recordset
        Dim rs_voucher As New ADODB.Recordset
        Dim rs_pass As New ADODB.Recordset
        Dim rs_journal As New ADODB.Recordset

        Dim SillyExcCon As New ADODB.Connection
        ' The same string is kept in ADOStrcnn, and that is the value passed to
        ' ReturnRoundBalance_p for the opening balance.
        ADOStrcnn = Constring
        SillyExcCon.Open(Constring)
        Dim StrExc0, StrExc1, StrExc2 As String
        Dim PA7, PD As String

        '------------------------------------------------------------------
        Dim col2amt, col1amt, vamt As Double

        Dim ext_var As Integer

        ' rcd_next holds the PARAMETER table and is never moved, so only its first row is read.
        ' That row supplies the tinreportword and toutreportword prefixes used on transfer
        ' entries.
        Dim rcd_next As New ADODB.Recordset
        col2amt = 0
        col1amt = 0
        ' These reference tables are read whole, once, before the date loop, and stay open for the
        ' whole method.
        StrExc0 = "SELECT * FROM PARAMETER"
        rcd_next = Nothing
        rcd_next = New ADODB.Recordset
        rcd_next.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        ' rs_pass holds every party. Later, each transaction row sets its Filter to one pcode, so
        ' the current record becomes that party's row for the name lookup.
        StrExc0 = "SELECT * FROM Party"
        rs_pass = Nothing
        rs_pass = New ADODB.Recordset
        rs_pass.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        StrExc0 = "SELECT * FROM [money]"
        rs_money = Nothing
        rs_money = New ADODB.Recordset
        rs_money.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        StrExc0 = "SELECT * FROM voucher"
        rs_voucher = Nothing
        rs_voucher = New ADODB.Recordset
        rs_voucher.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        StrExc0 = "SELECT * FROM journal"
        rs_journal = Nothing
        rs_journal = New ADODB.Recordset
        rs_journal.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)

        Dim rs_ppass As New ADODB.Recordset
        Dim rs_ppasstr As New ADODB.Recordset
        Dim rs_glumain As New ADODB.Recordset
        Dim rs_mn As New ADODB.Recordset
        Dim rs_vch As New ADODB.Recordset
        Dim rs_tempro As New ADODB.Recordset
        Dim c_tpdc As New ADODB.Recordset
        Dim rs_com As New ADODB.Recordset
        Dim StrArr(7) As String
        Dim op_bal As Double
        Dim rs_pur As New ADODB.Recordset
        Dim rs_tin As New ADODB.Recordset
        Dim rs_sale As New ADODB.Recordset
        Dim rs_whl As New ADODB.Recordset
        Dim rs_tout As New ADODB.Recordset
        Dim rs_credit As New ADODB.Recordset
        Dim rs_debit As New ADODB.Recordset
        Dim rs_glu As New ADODB.Recordset
        Dim rs_footer As New ADODB.Recordset
        Dim rs_mglu As New ADODB.Recordset
        Dim rs_party As New ADODB.Recordset
        Dim rs_Comp As New ADODB.Recordset

        ' PC is an Integer, so concatenating it keeps the WHERE clause numeric. If no party
        ' matches, the user is told, the connection is closed and the function leaves before its
        ' name is assigned, so the caller gets Nothing rather than a row index.
        StrExc0 = "Select * from Party Where party.pcode= " & PC & ""
        rs_party = Nothing
        rs_party = New ADODB.Recordset
        rs_party.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_party.RecordCount > 0 Then
            PA7 = rs_party.Fields("pname").Value
            PD = rs_party.Fields("accounttype").Value
        Else
            MsgBox("Party Not Found...!!!")
            SillyExcCon.Close()
            Exit Function
        End If


        Dim dbs As Date
        rs_Comp = Nothing
        rs_Comp = New ADODB.Recordset
        ' Only the first company row is read. Its yearfrom date and p_dt11 are passed to
        ' ReturnRoundBalance_p as the range for the balance brought forward.
        rs_Comp.Open("select * from company", SillyExcCon, adOpenStatic, adLockUnspecified)
        dbs = rs_Comp.Fields("yearfrom").Value
        op_bal = ReturnRoundBalance_p(PC, dbs, p_dt11, Nothing, ADOStrcnn)
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        Dim icnt As Integer
        icnt = 0
        Dim icnt1 As Integer
        icnt1 = 0
        ' Purchases in the period for all parties, not only PC, ordered by date and then by
        ' numeric serial. The counting loop leaves the cursor at EOF, which is why it is rewound
        ' with MoveFirst right after.
        StrExc0 = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# Order by [sdate],val(sno)"
        rs_pur = Nothing
        rs_pur = New ADODB.Recordset
        rs_pur.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_pur.RecordCount > 0 Then
            rs_pur.MoveFirst()
            While rs_pur.EOF = False
                icnt1 = icnt1 + 1
                rs_pur.MoveNext()
            End While
        End If
        If rs_pur.RecordCount > 0 Then
            rs_pur.MoveFirst()
        End If
        Dim icnt2 As Integer
        icnt2 = 0
        ' Transfer-ins are limited to rows flagged postinginaccount; the same count-then-rewind
        ' pattern follows.
        StrExc0 = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        rs_tin = Nothing
        rs_tin = New ADODB.Recordset
        rs_tin.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_tin.RecordCount > 0 Then
            rs_tin.MoveFirst()
            While rs_tin.EOF = False
                icnt2 = icnt2 + 1
                rs_tin.MoveNext()
            End While
        End If
        If rs_tin.RecordCount > 0 Then
            rs_tin.MoveFirst()
        End If

        ' Sales are ordered by invoice date and then autoinc, so same-day invoices appear in entry
        ' order.
        StrExc0 = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        rs_sale = Nothing
        rs_sale = New ADODB.Recordset
        rs_sale.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_sale.RecordCount > 0 Then
            rs_sale.MoveFirst()
            While rs_sale.EOF = False
                icnt = icnt + 1
                rs_sale.MoveNext()
            End While

        End If
        If rs_sale.RecordCount > 0 Then
            rs_sale.MoveFirst()

        End If

        ' icnt restarts at zero here, so after the transfer-out loop it holds the wholesale plus
        ' transfer-out row count only.
        icnt = 0
        StrExc0 = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        rs_whl = Nothing
        rs_whl = New ADODB.Recordset
        rs_whl.Open(StrExc0, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_whl.RecordCount > 0 Then
            rs_whl.MoveFirst()
            While rs_whl.EOF = False
                icnt = icnt + 1
                rs_whl.MoveNext()
            End While
        End If
        If rs_whl.RecordCount > 0 Then
            rs_whl.MoveFirst()
        End If
        Dim temrounded As Double
        temrounded = 0
        StrExc1 = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        rs_tout = Nothing
        rs_tout = New ADODB.Recordset
        rs_tout.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_tout.RecordCount > 0 Then
            rs_tout.MoveFirst()
            While rs_tout.EOF = False
                icnt = icnt + 1
                rs_tout.MoveNext()
            End While

        End If
        If rs_tout.RecordCount > 0 Then
            rs_tout.MoveFirst()
        End If

        Dim icnt4 As Integer
        icnt4 = 0
        ' Credit notes and debit notes both use the creditdate and creditno columns, and both keep
        ' only posted rows.
        StrExc1 = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rs_credit = Nothing
        rs_credit = New ADODB.Recordset
        rs_credit.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_credit.RecordCount > 0 Then
            rs_credit.MoveFirst()
            While rs_credit.EOF = False
                icnt4 = icnt4 + 1
                rs_credit.MoveNext()
            End While

        End If
        If rs_credit.RecordCount > 0 Then
            rs_credit.MoveFirst()
        End If
        Dim icnt5 As Integer
        icnt5 = 0
        StrExc1 = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rs_debit = Nothing
        rs_debit = New ADODB.Recordset
        rs_debit.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_debit.RecordCount > 0 Then
            rs_debit.MoveFirst()
            While rs_debit.EOF = False
                icnt5 = icnt5 + 1
                rs_debit.MoveNext()
            End While
        End If
        If rs_debit.RecordCount > 0 Then
            rs_debit.MoveFirst()
        End If
        Dim icnt3 As Integer
        icnt3 = 0

        ' Unlike the sales and purchase sets, the money details are already filtered to PC.
        ' LTrim(Val(PC)) renders the code as plain digits, for example 8 becomes "8".
        StrExc2 = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        rs_mn = Nothing
        rs_mn = New ADODB.Recordset
        rs_mn.Open(StrExc2, SillyExcCon, adOpenStatic, adLockUnspecified)

        If rs_mn.RecordCount > 0 Then
            rs_mn.MoveFirst()
            While rs_mn.EOF = False
                icnt3 = icnt3 + 1
                rs_mn.MoveNext()
            End While
        End If

        Dim icnt6 As Integer
        icnt6 = 0
        ' Only detail columns are selected, so the left join to voucher adds no fields. Rows are
        ' ordered by date and numeric voucher number.
        StrExc1 = "select voucherdetail.* from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode  in( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucherdetail.mno)"
        rs_vch = Nothing
        rs_vch = New ADODB.Recordset
        rs_vch.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_vch.RecordCount > 0 Then
            rs_vch.MoveFirst()
            While rs_vch.EOF = False
                icnt6 = icnt6 + 1
                rs_vch.MoveNext()
            End While
        End If
        Dim icnt7 As Integer
        icnt7 = 0
        StrExc1 = "select journaldetail.* from (journaldetail left join journal on journaldetail.mno = journal.mno) where  journaldetail.pcode in (" & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        rs_glu = Nothing
        rs_glu = New ADODB.Recordset
        rs_glu.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_glu.RecordCount > 0 Then
            rs_glu.MoveFirst()
            While rs_glu.EOF = False
                icnt6 = icnt6 + 1
                rs_glu.MoveNext()
            End While
        End If
        ' Footer details are filtered to PC by their pcode column, but their counter-party lookup
        ' later joins on partycode.
        StrExc1 = "select footerdetail.* from  footerdetail  where pcode in (" & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        rs_footer = Nothing
        rs_footer = New ADODB.Recordset
        rs_footer.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_footer.RecordCount > 0 Then
            rs_footer.MoveFirst()
        End If

        StrExc1 = "select mjournaldetail.* from ( mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        rs_mglu = Nothing
        rs_mglu = New ADODB.Recordset
        rs_mglu.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)
        If rs_mglu.RecordCount > 0 Then
            rs_mglu.MoveFirst()

        End If



        myform.MSHFlexGrid1.Rows = I + 1
        Dim dD1 As Date
        ' dD1 starts at cdt1 and is advanced one day per pass of the outer loop.
        dD1 = cdt1

        vamt = 0
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")

        ' A positive balance prints as Dr. and a negative one as its magnitude with Cr., so -250.5
        ' gives "250.50 Cr.". A zero opening balance leaves column 8 blank here. The per-entry
        ' blocks below use a plain Else, so they print zero as "0.00 Cr.".
        If op_bal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
        ElseIf op_bal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")
        End If
        Dim C_AT As String
        Dim C_TP As String
        Dim sdate1 As String
        Dim T_pt As Double
        I = I + 1
        ' One pass per calendar day, including cdt2. Each pass rewinds and scans every recordset
        ' from its start and keeps only rows dated dD1. Entries therefore come out grouped by date
        ' and, within a day, in the fixed order of the blocks below and each recordset's ORDER BY.
        While dD1 <= cdt2

            c_tpdc = Nothing
            C_AT = " "
            C_TP = " "
            ext_var = 1
            ' ext_var 1 and then 2 point c_tpdc at purchases and then transfer-ins, so one body
            ' handles both. C_TP is the reference prefix written to column 2; the transfer-in
            ' prefix comes from the PARAMETER row.
            Do While ext_var <= 2
                If ext_var = 1 Then
                    c_tpdc = rs_pur
                    C_TP = "PUR-"
                    C_AT = "purchasedetail"
                ElseIf ext_var = 2 Then
                    c_tpdc = rs_tin
                    C_TP = rcd_next.Fields("tinreportword").Value + "-"
                    C_AT = "transferindetail"
                End If

                If c_tpdc.RecordCount > 0 Then
                    c_tpdc.MoveFirst()
                End If
                While c_tpdc.EOF = False
                    If c_tpdc.Fields("sdate").Value = dD1 Then

                        Dim Ctemp1 As String
                        ' Ctemp1 names the amount column read next. It is set to roundedoff only
                        ' when PC is 8, and the debit and credit posting further down is likewise
                        ' limited to PC 8.
                        If PC = 8 Then
                            Ctemp1 = "roundedoff"
                        End If
                        T_pt = c_tpdc.Fields(Ctemp1).Value
                        If T_pt = 0 Then
                            GoTo Skip1
                        End If
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, VB.Format(dD1, "dd/MM/yy"))

                        ' After filtering, RecordCount counts only the matching party rows, so the
                        ' name and the gross amount in parentheses are written only when the row's
                        ' pcode exists in Party.
                        rs_pass.Filter = "pcode=" & c_tpdc.Fields("pcode").Value
                        If rs_pass.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(rs_pass.Fields("pname").Value) & "  (" & Val(c_tpdc.Fields("gross").Value) & ")")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, C_TP & LTrim(c_tpdc.Fields("sno").Value))

                        ' On the purchase side, a positive amount goes to debit column 6 and
                        ' raises the balance. A negative amount goes, as its magnitude, to credit
                        ' column 7 and lowers the balance. With op_bal 100 and T_pt -0.3, column 7
                        ' shows 0.30 and the balance becomes 99.70 Dr.
                        If PC = 8 Then
                            If T_pt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, T_pt)
                                col1amt = col1amt + T_pt
                                op_bal = op_bal + T_pt
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, VB.Format((T_pt * -1), "#########0.00"))
                                col2amt = col2amt + T_pt * -1
                                op_bal = op_bal - T_pt * -1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                            End If
                        End If
                        If op_bal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, c_tpdc.Fields("remarks").Value)
                        I = I + 1
Skip1:
                    End If
                    c_tpdc.MoveNext()

                End While
                ext_var = ext_var + 1
            Loop
            ' The shared slots are reset before the sales group, so nothing from the purchase pass
            ' carries over.
            c_tpdc = Nothing
            C_AT = " "
            C_TP = " "
            ext_var = 1
            ' ext_var 1 to 3 select sales, wholesale and transfer-outs. These use invdate for the
            ' day match and invno for the reference in column 2.
            Do While ext_var <= 3
                If ext_var = 1 Then
                    c_tpdc = rs_sale
                    C_TP = "SALE-"
                    C_AT = "saledetail"
                ElseIf ext_var = 2 Then
                    c_tpdc = rs_whl
                    C_TP = "WHL-"
                    C_AT = "wholesaledetail"
                ElseIf ext_var = 3 Then
                    c_tpdc = rs_tout
                    C_TP = rcd_next.Fields("toutreportword").Value + "-"
                    C_AT = "transferoutdetail"
                End If
                If c_tpdc.RecordCount > 0 Then
                    c_tpdc.MoveFirst()
                End If
                While c_tpdc.EOF = False
                    If c_tpdc.Fields("invdate").Value = dD1 Then

                        Dim Ctemp1 As String
                        If PC = 8 Then
                            Ctemp1 = "roundedoff"
                        End If
                        T_pt = c_tpdc.Fields(Ctemp1).Value
                        If T_pt = 0 Then
                            GoTo Skip21
                        End If
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, VB.Format(dD1, "dd/MM/yy"))

                        rs_pass.Filter = "pcode=" & c_tpdc.Fields("pcode").Value
                        If rs_pass.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(rs_pass.Fields("pname").Value) & "  (" & Val(c_tpdc.Fields("gross").Value) & ")")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, C_TP & LTrim(c_tpdc.Fields("invno").Value))


                        ' The sales side mirrors purchases: a positive amount is credited in
                        ' column 7 and lowers the balance, and a negative one is debited. With
                        ' op_bal 50 and T_pt 0.4, column 7 shows 0.4 and the balance becomes 49.60
                        ' Dr.
                        If PC = 8 Then
                            If T_pt > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, T_pt)
                                col2amt = col2amt + T_pt
                                op_bal = op_bal - T_pt

                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, T_pt * -1)
                                col1amt = col1amt + T_pt * -1

                                op_bal = op_bal + T_pt * -1

                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")

                            End If
                        End If

                        If op_bal > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, c_tpdc.Fields("remarks").Value)
                        I = I + 1
Skip21:
                    End If
                    c_tpdc.MoveNext()

                End While
                ext_var = ext_var + 1
            Loop

            ' Credit notes are posted like purchases: positive amounts are debited and raise the
            ' balance.
            If rs_credit.RecordCount > 0 Then
                rs_credit.MoveFirst()
            End If
            While rs_credit.EOF = False

                If rs_credit.Fields("creditdate").Value = dD1 Then
                    Dim Ctemp1 As String
                    If PC = 8 Then
                        Ctemp1 = "roundedoff"
                    End If
                    T_pt = rs_credit.Fields(Ctemp1).Value
                    If T_pt = 0 Then
                        GoTo Skip22
                    End If
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, VB.Format(dD1, "dd/MM/yy"))
                    rs_pass.Filter = "pcode=" & rs_credit.Fields("pcode").Value
                    ' The name and gross amount come from the credit row's own pname and gross
                    ' columns, separated by a space instead of parentheses.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs_credit.Fields("pname").Value)) & " " & Val(rs_credit.Fields("gross").Value))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rs_credit.Fields("creditno").Value)))
                    If PC = 8 Then
                        If T_pt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, T_pt)

                            col1amt = col1amt + T_pt
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                            op_bal = op_bal + T_pt
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, T_pt * -1)
                            col2amt = col2amt + T_pt * -1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                            op_bal = op_bal - T_pt * -1
                        End If
                    End If
                    If op_bal > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")

                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs_credit.Fields("remarks").Value)
                    I = I + 1
Skip22:

                End If
                rs_credit.MoveNext()

            End While

            ' Debit notes are posted like sales: positive amounts are credited and lower the
            ' balance.
            If rs_debit.RecordCount > 0 Then
                rs_debit.MoveFirst()
            End If
            While rs_debit.EOF = False

                If rs_debit.Fields("creditdate").Value = dD1 Then
                    Dim Ctemp1 As String
                    If PC = 8 Then
                        Ctemp1 = "roundedoff"
                    End If
                    T_pt = rs_debit.Fields(Ctemp1).Value
                    If T_pt = 0 Then
                        GoTo Skip23
                    End If


                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, VB.Format(dD1, "dd/MM/yy"))
                    rs_pass.Filter = "pcode=" & rs_debit.Fields("pcode").Value
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rs_debit.Fields("pname").Value)) & " " & Val(rs_debit.Fields("gross").Value))


                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT- " & LTrim(RTrim(rs_debit.Fields("creditno").Value)))

                    If PC = 8 Then
                        If T_pt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, T_pt)
                            col2amt = col2amt + T_pt
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                            op_bal = op_bal - T_pt
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, T_pt * -1)
                            col1amt = col1amt + T_pt * -1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                            op_bal = op_bal + T_pt * -1
                        End If
                    End If
                    If op_bal > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs_debit.Fields("remarks").Value)
                    I = I + 1
Skip23:

                End If
                rs_debit.MoveNext()


            End While


            c_tpdc = Nothing
            C_AT = " "
            C_TP = " "
            sdate1 = " "
            ext_var = 1

            ' ext_var 1 to 5 select money, journal, voucher, footer and mjournal detail rows.
            ' sdate1 is the header table looked up by mno for narration and payment details, and
            ' C_TP is the reference prefix. The footer pass (4) has no header table and builds its
            ' reference from its own type column instead.
            Do While ext_var <= 5
                If ext_var = 1 Then
                    c_tpdc = rs_mn
                    rs_com = rs_money
                    C_AT = "moneydetail"
                    sdate1 = "[Money]"
                    C_TP = "MRT-"
                ElseIf ext_var = 2 Then
                    c_tpdc = rs_glu
                    rs_com = rs_journal

                    C_AT = "journaldetail"
                    sdate1 = "Journal"
                    C_TP = "JRL-"
                ElseIf ext_var = 3 Then
                    c_tpdc = rs_vch
                    rs_com = rs_voucher
                    C_AT = "voucherdetail"

                    sdate1 = "Voucher"
                    C_TP = "VHR-"
                ElseIf ext_var = 4 Then
                    c_tpdc = rs_footer
                    rs_com = Nothing
                    C_AT = "footerdetail"

                    sdate1 = " "
                    C_TP = " "
                ElseIf ext_var = 5 Then
                    c_tpdc = rs_mglu
                    rs_com = Nothing
                    C_AT = "mjournaldetail"

                    sdate1 = "Mjournal"
                    C_TP = " "
                End If

                If c_tpdc.RecordCount > 0 Then
                    c_tpdc.MoveFirst()
                End If

                While c_tpdc.EOF = False
                    If c_tpdc.Fields("mdate").Value = dD1 Then
                        ' Only lines that belong to PC are listed. The other lines of the same
                        ' entry (same mno) are queried below only to name the counter-party.
                        If c_tpdc.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, VB.Format(dD1, "dd/MM/yy"))


                            If ext_var <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, C_TP & LTrim(c_tpdc.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, c_tpdc.Fields("type").Value & "-" & LTrim(c_tpdc.Fields("mno").Value))
                            End If


                            Dim T_mn As String
                            T_mn = LTrim(c_tpdc.Fields("mno").Value)
                            ' For a DR line, the counter-party is the first CR line with the same
                            ' mno by autoinc, shown as "To name". The debit amount goes to column
                            ' 6 and is added to the balance. Footer rows instead join on partycode
                            ' and look on the same DR side. Doubling apostrophes keeps an mno that
                            ' contains a quote inside the SQL string literal.
                            If UCase(c_tpdc.Fields("acctype").Value) = "DR" Then

                                If ext_var <> 4 Then
                                    StrExc1 = "select " & C_AT & ".pcode,party.pname as p2str from  " & C_AT & " inner join party on " & C_AT & ".pcode = party.pcode where mno ='" & Replace(LTrim(T_mn), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    StrExc1 = "select " & C_AT & ".partycode,party.pname as p2str from  " & C_AT & " inner join party on " & C_AT & ".partycode = party.pcode where mno ='" & Replace(LTrim(T_mn), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "

                                End If

                                rs_ppass = Nothing
                                rs_ppass = New ADODB.Recordset
                                rs_ppass.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rs_ppass.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                col1amt = col1amt + c_tpdc.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, c_tpdc.Fields("dramount").Value)
                                op_bal = op_bal + c_tpdc.Fields("dramount").Value
                                ' GoTo przn skips the CR test, so a DR line is never also posted
                                ' as a credit. A line whose acctype is neither DR nor CR still
                                ' takes a grid row but gets no amount and leaves the balance
                                ' unchanged.
                                GoTo przn
                            End If
                            ' For a CR line, the counter-party is the first DR line of the same
                            ' mno, shown as "By name". The credit amount goes to column 7 and is
                            ' subtracted from the balance.
                            If UCase(c_tpdc.Fields("acctype").Value) = "CR" Then

                                If ext_var <> 4 Then
                                    StrExc1 = "select " & C_AT & ".pcode,party.pname as p2str from  " & C_AT & " inner join party on " & C_AT & ".pcode = party.pcode where mno ='" & Replace(LTrim(T_mn), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "
                                Else
                                    StrExc1 = "select " & C_AT & ".partycode,party.pname as p2str from  " & C_AT & " inner join party on " & C_AT & ".partycode = party.pcode where mno ='" & Replace(LTrim(T_mn), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                                End If
                                rs_ppass = Nothing
                                rs_ppass = New ADODB.Recordset
                                rs_ppass.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rs_ppass.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, c_tpdc.Fields("cramount").Value)

                                col2amt = col2amt + c_tpdc.Fields("cramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                op_bal = op_bal - c_tpdc.Fields("cramount").Value
przn:
                            End If
                            If op_bal > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")
                            End If
                            ' For every pass except the footer, the header row supplies the
                            ' narration for column 9. When its mop is anything other than "C",
                            ' column 11 gets the number, date, payee, bank and clearing date.
                            ' Footer rows take column 9 from their own remarks.
                            If ext_var <> 4 Then
                                StrExc1 = "select " & sdate1 & ".* from  " & sdate1 & " where mno='" & Replace(LTrim(c_tpdc.Fields("mno").Value), "'", "''") & "'"
                                rs_glumain = Nothing
                                rs_glumain = New ADODB.Recordset
                                rs_glumain.Open(StrExc1, SillyExcCon, adOpenStatic, adLockUnspecified)

                                If rs_glumain.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs_glumain.Fields("narration").Value)
                                    If rs_glumain.Fields("mop").Value.ToString <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rs_glumain.Fields("mopno").Value)) & " Dt." & VB.Format(rs_glumain.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs_glumain.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs_glumain.Fields("mopbank").Value)) & " C. Dt." & VB.Format(rs_glumain.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, c_tpdc.Fields("remarks").Value)
                            End If
                            I = I + 1

                        End If
                    End If
                    c_tpdc.MoveNext()

                End While
                ext_var = ext_var + 1
            Loop
            ' Moving on by whole days keeps the equality test against each row's date working,
            ' provided the stored dates carry no time part.
            dD1 = dD1.AddDays(1)
        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        ' col2amt, the credit sum, goes in column 7 and col1amt, the debit sum, in column 6.
        ' Column 8 shows the closing balance, formatted as Dr. or Cr. like the running balance. An
        ' opening 100 Dr. with debits of 40 and credits of 15 gives 125.00 Dr.
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, col2amt)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True


        myform.MSHFlexGrid1.set_TextMatrix(I, 6, col1amt)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        If op_bal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, VB.Format(Val(op_bal * -1), "########0.00") & " Cr.")

        End If
        ' Closing the connection also closes every recordset opened on it.
        SillyExcCon.Close()
        ' Assigning the function name sets the return value without leaving the function, so the
        ' user-log call that follows still runs.
        V3Ledger_withp = I
        '==========Write Log=========
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
        '=========END=================

    End Function

End Class
