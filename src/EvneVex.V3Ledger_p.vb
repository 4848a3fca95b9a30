Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    Function V3Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' With Resume Next, a failed open, a missing field or a grid write error does not stop the
        ' report. Execution moves to the next statement and the affected cell or value is left as
        ' it was.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim rs_journal, rs_Dep, rs_voucher, rs5, rs2 As New ADODB.Recordset
        Dim gconsmith As New ADODB.Connection
        ' ADOStrcnn is set here because ReturnRoundBalance_p is later given ADOStrcnn, not
        ' Constring, to compute the opening balance.
        ADOStrcnn = Constring
        ' Any "#" delimiters are stripped so every query below can wrap the dates in its own "#
        ' ... #" Access date literal without doubling them.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        gconsmith.Open(Constring)
        Dim sSQL, ptype, pname As String
        Dim s As Double
        Dim t As Double
        s = 0
        t = 0

        ' The whole Party table is kept open so that later loops can look up a party name by
        ' setting rs5.Filter instead of running a query per row.
        sSQL = "SELECT * FROM Party"
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(sSQL, gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        sSQL = "SELECT * FROM [money]"
        rs_Dep = Nothing
        rs_Dep = New ADODB.Recordset
        rs_Dep.Open(sSQL, gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        sSQL = "SELECT * FROM voucher"
        rs_voucher = Nothing
        rs_voucher = New ADODB.Recordset
        rs_voucher.Open(sSQL, gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        sSQL = "SELECT * FROM journal"
        rs_journal = Nothing
        rs_journal = New ADODB.Recordset
        rs_journal.Open(sSQL, gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        sSQL = "SELECT * FROM PARAMETER"
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        ' Only the first PARAMETER row is read later, for the tinreportword and toutreportword
        ' prefixes that label transfer documents.
        rs2.Open(sSQL, gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim rs_parameter As New ADODB.Recordset
        Dim rs_cash11 As New ADODB.Recordset

        Dim StrPcd As String

        Dim RSCN2 As New ADODB.Recordset
        Dim arrParty(0 To 7) As String
        Dim rsparty As New ADODB.Recordset
        Dim rs_tot As New ADODB.Recordset
        Dim rscheck As New ADODB.Recordset
        Dim rs_com As New ADODB.Recordset
        Dim TFINDATE As Date
        Dim gondate As String

        ' The party is looked up by numeric code. Its name and account type are read, and an empty
        ' result ends the report at once after closing the connection.
        gondate = "Select * from Party Where party.pcode= " & PC & ""
        rsparty = Nothing
        rsparty = New ADODB.Recordset
        rsparty.Open((gondate), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rsparty.RecordCount > 0 Then
            pname = rsparty.Fields("pname").Value
            ptype = rsparty.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            gconsmith.Close()
            Exit Function
        End If

        rs_com = Nothing
        rs_com = New ADODB.Recordset
        rs_com.Open(("select * from company"), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The first company row's yearfrom becomes the start date for the opening balance, so Obal
        ' covers yearfrom up to p_dt11.
        TFINDATE = rs_com.Fields("yearfrom").Value
        Dim Obal As Double
        Obal = ReturnRoundBalance_p(PC, TFINDATE, p_dt11, Nothing, ADOStrcnn)

        ' The grid is made visible before any rows are written.
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        '********* Purchase ****************
        Dim Purrecd As Integer
        Dim Trrecd As Integer
        Dim Salerecd As Integer
        Dim Txtroundedoff As Double
        Dim TQry, [cstr], Rec As String
        Dim rs_pur As New ADODB.Recordset
        Purrecd = 0
        ' Purchases are not filtered by party; the per-day loop decides whether each row produces
        ' a line. The count loop below only tallies rows, and the MoveFirst afterwards rewinds the
        ' cursor.
        TQry = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# Order by [sdate],val(sno)"
        rs_pur = Nothing
        rs_pur = New ADODB.Recordset
        rs_pur.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs_pur.RecordCount > 0 Then
            rs_pur.MoveFirst()
            Do While Not rs_pur.EOF
                Purrecd = Purrecd + 1
                rs_pur.MoveNext()
            Loop
        End If

        If rs_pur.RecordCount > 0 Then rs_pur.MoveFirst()

        '*********** Transfer In ********************
        Trrecd = 0
        ' Only transfers with postinginaccount = true are included, and the same condition applies
        ' to transfer out, credit and debit notes.
        TQry = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        Dim rs_TIN As New ADODB.Recordset
        rs_TIN = Nothing
        rs_TIN = New ADODB.Recordset
        rs_TIN.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_TIN.RecordCount > 0 Then
            rs_TIN.MoveFirst()
            Do While Not rs_TIN.EOF
                Trrecd = Trrecd + 1
                rs_TIN.MoveNext()
            Loop
        End If

        If rs_TIN.RecordCount > 0 Then rs_TIN.MoveFirst()

        '**************************  Sale + Saleory **************************
        TQry = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        Dim rs_sale As New ADODB.Recordset
        rs_sale = Nothing
        rs_sale = New ADODB.Recordset
        rs_sale.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs_sale.RecordCount > 0 Then
            rs_sale.MoveFirst()
            Do While Not rs_sale.EOF
                Salerecd = Salerecd + 1
                rs_sale.MoveNext()
            Loop
        End If

        If rs_sale.RecordCount > 0 Then rs_sale.MoveFirst()

        '********* Wholesale **********************************

        Salerecd = 0
        ' Wholesale rows are ordered by invdate and invno. The count below restarts Salerecd from
        ' zero, so it reflects wholesale rows only.
        TQry = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        Dim rs_wsale As New ADODB.Recordset
        rs_wsale = Nothing
        rs_wsale = New ADODB.Recordset
        rs_wsale.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_wsale.RecordCount > 0 Then
            rs_wsale.MoveFirst()
            Do While Not rs_wsale.EOF
                Salerecd = Salerecd + 1
                rs_wsale.MoveNext()
            Loop
        End If

        If rs_wsale.RecordCount > 0 Then rs_wsale.MoveFirst()

        '************************** Transfer Out *********************
        Dim dblStkQty, dblStkrate As Double
        dblStkrate = 0
        Dim Trrecdout As Integer

        TQry = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        Dim rs_tout As New ADODB.Recordset
        rs_tout = Nothing
        rs_tout = New ADODB.Recordset
        rs_tout.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs_tout.RecordCount > 0 Then
            rs_tout.MoveFirst()
            Do While Not rs_tout.EOF
                Trrecdout = Trrecdout + 1
                rs_tout.MoveNext()
            Loop
        End If

        If rs_tout.RecordCount > 0 Then rs_tout.MoveFirst()

        ' ********************** CReditNote **************************
        Trrecd = 0

        TQry = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        Dim rs_tcredit As New ADODB.Recordset
        rs_tcredit = Nothing
        rs_tcredit = New ADODB.Recordset
        rs_tcredit.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_tcredit.RecordCount > 0 Then
            rs_tcredit.MoveFirst()
            Do While Not rs_tcredit.EOF
                Trrecd = Trrecd + 1
                rs_tcredit.MoveNext()
            Loop
        End If

        If rs_tcredit.RecordCount > 0 Then rs_tcredit.MoveFirst()

        '************************ Debitnote ************************
        Trrecdout = 0
        TQry = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        Dim rs_tdebit As New ADODB.Recordset
        rs_tdebit = Nothing
        rs_tdebit = New ADODB.Recordset
        rs_tdebit.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_tdebit.RecordCount > 0 Then
            rs_tdebit.MoveFirst()
            Do While Not rs_tdebit.EOF
                Trrecdout = Trrecdout + 1
                rs_tdebit.MoveNext()
            Loop
        End If
        If rs_tdebit.RecordCount > 0 Then rs_tdebit.MoveFirst()

        Purrecd = 0
        ' From here on the detail queries filter by pcode. LTrim(Val(PC)) turns the code into a
        ' plain number string, for example 8 becomes "8".
        TQry = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        Dim rs_moneydetail As New ADODB.Recordset
        rs_moneydetail = Nothing
        rs_moneydetail = New ADODB.Recordset
        rs_moneydetail.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_moneydetail.RecordCount > 0 Then
            rs_moneydetail.MoveFirst()
            Do While Not rs_moneydetail.EOF
                Purrecd = Purrecd + 1
                rs_moneydetail.MoveNext()
            Loop
        End If

        Dim Trrecd1 As Integer
        Trrecd1 = 0
        ' The left join keeps every matching voucherdetail row even without a voucher header, and
        ' only voucherdetail columns are selected.
        TQry = "select voucherdetail.* from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode " & " in( " & LTrim(Val(PC)) & ") and  voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by voucherdetail.[mdate],val(voucherdetail.mno)"
        Dim rs_voucherdetail As New ADODB.Recordset
        rs_voucherdetail = Nothing
        rs_voucherdetail = New ADODB.Recordset
        rs_voucherdetail.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_voucherdetail.RecordCount > 0 Then
            rs_voucherdetail.MoveFirst()
            Do While Not rs_voucherdetail.EOF
                Trrecd1 = Trrecd1 + 1
                rs_voucherdetail.MoveNext()
            Loop
        End If

        Dim Trrecd2 As Integer
        Trrecd2 = 0
        TQry = "select journaldetail.* from (journaldetail left join journal on journaldetail.mno = journal.mno) where " & " journaldetail.pcode in (" & LTrim(Val(PC)) & ") and " & " journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by journaldetail.[mdate],val(journaldetail.mno)"
        Dim rs_journaldetail As New ADODB.Recordset
        rs_journaldetail = Nothing
        rs_journaldetail = New ADODB.Recordset
        rs_journaldetail.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs_journaldetail.RecordCount > 0 Then
            rs_journaldetail.MoveFirst()
            Do While Not rs_journaldetail.EOF
                Trrecd1 = Trrecd1 + 1
                rs_journaldetail.MoveNext()
            Loop
        End If

        ' footerdetail has no header join. Its own type and remarks fields supply the document
        ' label and narration later.
        TQry = "select footerdetail.* from  footerdetail  where pcode in (" & LTrim(Val(PC)) & ") and " & " mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        Dim rs_footerdetail As New ADODB.Recordset
        rs_footerdetail = Nothing
        rs_footerdetail = New ADODB.Recordset
        rs_footerdetail.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs_footerdetail.RecordCount > 0 Then rs_footerdetail.MoveFirst()
        TQry = "select mjournaldetail.* from ( mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
        Dim rs_mjournaldetail As New ADODB.Recordset
        rs_mjournaldetail = Nothing
        rs_mjournaldetail = New ADODB.Recordset
        rs_mjournaldetail.Open((TQry), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If rs_mjournaldetail.RecordCount > 0 Then rs_mjournaldetail.MoveFirst()

        myform.MSHFlexGrid1.Rows = I + 1
        Dim m_dt1 As Date

        ' The day loop runs from cdt1 to cdt2 inclusive, one day at a time. It is not driven by
        ' p_Dt1/p_Dt2, so rows outside cdt1..cdt2 are fetched but never printed.
        m_dt1 = cdt1

        Dim Tfrwrd As Double
        Tfrwrd = 0
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        ' A zero opening balance leaves column 5 blank. A positive balance shows as Dr and a
        ' negative one as its absolute value with Cr, for example -250 becomes "250.00 Cr.".
        If Obal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
        ElseIf Obal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")
        End If
        I = I + 1


        ' Each pass handles one day and posts its sources in a fixed order: purchases and
        ' transfers in, sales, wholesale, transfers out, credit notes, debit notes, then the five
        ' detail tables. The running balance on each line depends on this order.
        Do Until m_dt1 > cdt2

            Dim tr As String
            Dim StrTableName As String
            Dim i1 As Integer

            rs_cash11 = Nothing
            StrTableName = " "
            [cstr] = " "

            ' Pass 1 uses purchases and pass 2 uses transfers in. Both share sdate and sno fields
            ' and the same "By" posting rules. StrTableName is assigned but not read in these
            ' passes.
            For i1 = 1 To 2

                If i1 = 1 Then
                    rs_cash11 = rs_pur
                    [cstr] = "PUR-"
                    StrTableName = "purchasedetail"

                ElseIf i1 = 2 Then
                    rs_cash11 = rs_TIN
                    [cstr] = rs2.Fields("tinreportword").Value + "-"
                    StrTableName = "transferindetail"
                End If

                ' Every source is rewound on every day because the whole recordset is rescanned
                ' per day. The work therefore grows with the number of days times the number of
                ' rows.
                If rs_cash11.RecordCount > 0 Then rs_cash11.MoveFirst()

                Do While Not rs_cash11.EOF
                    ' A row is used only when its stored date equals the loop day exactly.
                    If rs_cash11.Fields("sdate").Value = m_dt1 Then

                        ' The roundedoff column is named only when PC is 8. Only then do the
                        ' debit/credit columns, s, t and Obal change for these inward documents.
                        If PC = 8 Then
                            StrPcd = "roundedoff"
                        End If
                        Txtroundedoff = rs_cash11.Fields(StrPcd).Value
                        If Txtroundedoff <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(m_dt1, "dd/MM/yy"))
                            ' The filter narrows rs5 to the document's party for the name. The
                            ' gross amount is shown in brackets after it.
                            rs5.Filter = "pcode=" & rs_cash11.Fields("pcode").Value
                            If rs5.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(rs5.Fields("pname").Value) & "  (" & Val(rs_cash11.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, [cstr] & LTrim(rs_cash11.Fields("sno").Value))

                            If PC = 8 Then
                                ' An inward document's positive rounding is a debit and a negative
                                ' one a credit of its absolute value. For example, Obal 100 with
                                ' roundedoff 0.40 gives column 3 = 0.40 and Obal 100.40. With
                                ' roundedoff -0.25 it gives column 4 = 0.25 and Obal 99.75.
                                If Txtroundedoff > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Txtroundedoff)
                                    s = s + Txtroundedoff
                                    Obal = Obal + Txtroundedoff
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Txtroundedoff * -1)
                                    t = t + (Txtroundedoff * -1)
                                    Obal = Obal - (Txtroundedoff * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")

                                End If
                            End If

                            ' Within the day loop a zero balance prints as "0.00 Cr.", because
                            ' only strictly positive values take the Dr branch.
                            If Obal > 0 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_cash11.Fields("remarks").Value)

                            I = I + 1
                        End If
                    End If

                    rs_cash11.MoveNext()
                Loop
            Next

            rs_cash11 = Nothing
            StrTableName = " "
            [cstr] = " "

            ' Passes 1 to 3 use sales, wholesale and transfers out. They share invdate and invno,
            ' label the party with "To", and post rounding with the opposite sign to the inward
            ' documents.
            For i1 = 1 To 3

                If i1 = 1 Then
                    rs_cash11 = rs_sale
                    [cstr] = "SALE-"
                    StrTableName = "saledetail"

                ElseIf i1 = 2 Then
                    rs_cash11 = rs_wsale
                    [cstr] = "WHL-"
                    StrTableName = "wholesaledetail"
                Else
                    If i1 = 3 Then
                        rs_cash11 = rs_tout
                        ' The transfer-out prefix comes from the first PARAMETER row plus "-", the
                        ' same way as the transfer-in prefix.
                        [cstr] = rs2.Fields("toutreportword").Value + "-"
                        StrTableName = "transferoutdetail"

                    End If
                End If

                If rs_cash11.RecordCount > 0 Then rs_cash11.MoveFirst()

                Do While Not rs_cash11.EOF
                    If rs_cash11.Fields("invdate").Value = m_dt1 Then

                        If PC = 8 Then
                            StrPcd = "roundedoff"
                        End If
                        Txtroundedoff = rs_cash11.Fields(StrPcd).Value
                        If Txtroundedoff <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(m_dt1, "dd/MM/yy"))
                            rs5.Filter = "pcode=" & rs_cash11.Fields("pcode").Value
                            If rs5.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(rs5.Fields("pname").Value) & "  (" & Val(rs_cash11.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, [cstr] & LTrim(rs_cash11.Fields("invno").Value))

                            If PC = 8 Then
                                ' For outward documents a positive rounding is a credit. For
                                ' example, Obal 100.40 with roundedoff 0.40 gives column 4 = 0.40,
                                ' t += 0.40 and Obal 100.00. A negative value is posted as a debit
                                ' of its absolute value.
                                If Txtroundedoff > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Txtroundedoff)
                                    t = t + Txtroundedoff
                                    Obal = Obal - Txtroundedoff
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, Txtroundedoff * -1)
                                    s = s + (Txtroundedoff * -1)
                                    Obal = Obal + (Txtroundedoff * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                End If
                            End If

                            If Obal > 0 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_cash11.Fields("remarks").Value)

                            I = I + 1
                        End If
                    End If

                    rs_cash11.MoveNext()
                Loop
            Next


            If rs_tcredit.RecordCount > 0 Then rs_tcredit.MoveFirst()

            Do While Not rs_tcredit.EOF
                ' Credit notes are matched on creditdate and follow the inward sign rule: a
                ' positive rounding is a debit and raises Obal.
                If rs_tcredit.Fields("creditdate").Value = m_dt1 Then

                    If PC = 8 Then
                        StrPcd = "roundedoff"
                    End If
                    Txtroundedoff = rs_tcredit.Fields(StrPcd).Value
                    If Txtroundedoff <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(m_dt1, "dd/MM/yy"))

                        ' The party name is read straight after filtering. Unlike the purchase and
                        ' sale branches, the gross amount is appended without brackets.
                        rs5.Filter = "pcode=" & rs_tcredit.Fields("pcode").Value

                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs5.Fields("pname").Value)) & " " & Val(rs_tcredit.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rs_tcredit.Fields("creditno").Value)))

                        If PC = 8 Then
                            If Txtroundedoff > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Txtroundedoff)
                                s = s + Txtroundedoff
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Obal = Obal + Txtroundedoff

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Txtroundedoff * -1)
                                t = t + (Txtroundedoff * -1)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                Obal = Obal - (Txtroundedoff * -1)

                            End If
                        End If
                        If Obal > 0 Then

                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_tcredit.Fields("remarks").Value)


                        I = I + 1
                    End If
                End If

                rs_tcredit.MoveNext()
            Loop

            If rs_tdebit.RecordCount > 0 Then rs_tdebit.MoveFirst()
            Do While Not rs_tdebit.EOF
                ' The debit table reuses the creditdate and creditno column names. Its rows follow
                ' the outward sign rule, where a positive rounding is a credit.
                If rs_tdebit.Fields("creditdate").Value = m_dt1 Then

                    If PC = 8 Then
                        StrPcd = "roundedoff"
                    End If
                    ' Formatting to two decimals and assigning back to a Double rounds the value
                    ' before posting. For example, 0.456 becomes "0.46" and then 0.46, so the
                    ' totals use the rounded figure.
                    Txtroundedoff = Format(rs_tdebit.Fields(StrPcd).Value, "########0.00")
                    If Txtroundedoff <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(m_dt1, "dd/MM/yy"))

                        rs5.Filter = "pcode=" & rs_tdebit.Fields("pcode").Value

                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RTrim(rs5.Fields("pname").Value)) & " " & Val(rs_tdebit.Fields("gross").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT- " & LTrim(RTrim(rs_tdebit.Fields("creditno").Value)))


                        If PC = 8 Then
                            If Txtroundedoff > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Txtroundedoff)
                                t = t + Txtroundedoff
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                Obal = Obal - Txtroundedoff

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Txtroundedoff * -1)
                                s = s + (Txtroundedoff * -1)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Obal = Obal + (Txtroundedoff * -1)

                            End If
                        End If
                        If Obal > 0 Then

                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_tdebit.Fields("remarks").Value)

                        I = I + 1
                    End If

                End If

                rs_tdebit.MoveNext()
            Loop

            rs_cash11 = Nothing
            StrTableName = " "
            [cstr] = " "
            tr = " "

            ' The five detail sources are processed in the order money, journal, voucher, footer,
            ' mjournal. tr names the header table used for narration, and StrTableName names the
            ' detail table used for the contra-party lookup.
            For i1 = 1 To 5

                If i1 = 1 Then
                    rs_cash11 = rs_moneydetail
                    rs_parameter = rs_Dep
                    StrTableName = "moneydetail"
                    tr = "[Money]"
                    [cstr] = "MRT-"


                ElseIf i1 = 2 Then

                    rs_cash11 = rs_journaldetail
                    rs_parameter = rs_journal
                    StrTableName = "journaldetail"
                    tr = "Journal"
                    [cstr] = "JRL-"

                ElseIf i1 = 3 Then
                    rs_cash11 = rs_voucherdetail
                    rs_parameter = rs_voucher
                    StrTableName = "voucherdetail"
                    tr = "Voucher"
                    [cstr] = "VHR-"

                ElseIf i1 = 4 Then
                    rs_cash11 = rs_footerdetail
                    ' rs_parameter is set per pass but never read afterwards. Footer rows have no
                    ' header table, so tr is blank and the narration comes from the row itself.
                    rs_parameter = Nothing
                    StrTableName = "footerdetail"
                    tr = ""
                    [cstr] = ""

                ElseIf i1 = 5 Then
                    rs_cash11 = rs_mjournaldetail
                    rs_parameter = Nothing
                    StrTableName = "mjournaldetail"
                    tr = "Mjournal"
                    [cstr] = ""
                End If


                If rs_cash11.RecordCount > 0 Then rs_cash11.MoveFirst()

                Do While Not rs_cash11.EOF
                    If rs_cash11.Fields("mdate").Value = m_dt1 Then

                        ' The query already filters on PC; this check keeps only rows whose pcode
                        ' equals PC, so contra lines of other parties in the same document are not
                        ' posted.
                        If rs_cash11.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(m_dt1, "dd/MM/yy"))
                            ' Footer rows show their own type field as the prefix, for example
                            ' type "X" and mno 12 give "X-12". The other tables use their fixed
                            ' prefix.
                            If Not i1 = 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, [cstr] & LTrim(rs_cash11.Fields("mno").Value))

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs_cash11.Fields("type").Value & "-" & LTrim(rs_cash11.Fields("mno").Value))

                            End If
                            Rec = LTrim(rs_cash11.Fields("mno").Value)

                            ' A DR line is a debit to this party. The other side's party name
                            ' comes from the first CR line of the same mno, ordered by autoinc.
                            ' Footer rows instead join on partycode and read the first line with
                            ' the same acctype.
                            If UCase(rs_cash11.Fields("acctype").Value) = "DR" Then

                                If Not i1 = 4 Then
                                    ' Single quotes in mno are doubled so the value stays one SQL
                                    ' string literal.
                                    sSQL = "select " & StrTableName & ".pcode,party.pname as p2str from  " & StrTableName & " inner join party on " & StrTableName & ".pcode = party.pcode where mno ='" & Replace(LTrim(Rec), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "

                                Else
                                    sSQL = "select " & StrTableName & ".partycode,party.pname as p2str from  " & StrTableName & " inner join party on " & StrTableName & ".partycode = party.pcode where mno ='" & Replace(LTrim(Rec), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "

                                End If

                                rscheck = Nothing
                                rscheck = New ADODB.Recordset
                                rscheck.Open((sSQL), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rscheck.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                ' The debit amount goes to column 3, is added to s, and raises
                                ' Obal. For example, Obal 100 with dramount 50 gives "150.00 Dr.".
                                s = s + rs_cash11.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs_cash11.Fields("dramount").Value)
                                Obal = Obal + rs_cash11.Fields("dramount").Value

                            Else
                                ' A CR line mirrors the DR case. The contra party is the first DR
                                ' line of the same mno (for footer rows, the first CR line by
                                ' partycode), and cramount lowers Obal and is added to t.
                                If UCase(rs_cash11.Fields("acctype").Value) = "CR" Then

                                    If Not i1 = 4 Then
                                        sSQL = "select " & StrTableName & ".pcode,party.pname as p2str from  " & StrTableName & " inner join party on " & StrTableName & ".pcode = party.pcode where mno ='" & Replace(LTrim(Rec), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "

                                    Else
                                        sSQL = "select " & StrTableName & ".partycode,party.pname as p2str from  " & StrTableName & " inner join party on " & StrTableName & ".partycode = party.pcode where mno ='" & Replace(LTrim(Rec), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "

                                    End If
                                    rscheck = Nothing
                                    rscheck = New ADODB.Recordset
                                    rscheck.Open((sSQL), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rscheck.Fields("p2str").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs_cash11.Fields("cramount").Value)
                                    t = t + rs_cash11.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    Obal = Obal - rs_cash11.Fields("cramount").Value

                                End If
                            End If

                            If Obal > 0 Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

                            End If


                            '* * * * * * * * * * * * * * * * * * * * * * * * *
                            '               * * * * * * N A R R A T I O N * * * * * *
                            '* * * * * * * * * * * * * * * * * * * * * * * * * *

                            If Not i1 = 4 Then
                                ' The header row with the same mno gives the narration for column
                                ' 6. When its mop field is not "C", column 8 also shows the
                                ' instrument number, instrument date, payee, bank and clearing
                                ' date.
                                sSQL = "select " & tr & ".* from  " & tr & " where mno='" & Replace(LTrim(rs_cash11.Fields("mno").Value), "'", "''") & "'"
                                rs_tot = Nothing
                                rs_tot = New ADODB.Recordset
                                rs_tot.Open((sSQL), gconsmith, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                                If rs_tot.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_tot.Fields("narration").Value)
                                    If rs_tot.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(rs_tot.Fields("mopno").Value)) & " Dt." & Format(rs_tot.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs_tot.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs_tot.Fields("mopbank").Value)) & " C. Dt." & Format(rs_tot.Fields("cleardate").Value, "dd/MM/yy"))

                                    End If
                                End If
                            Else
                                ' Footer rows carry their own remarks in place of a header
                                ' narration.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs_cash11.Fields("remarks").Value)
                            End If
                            I = I + 1

                        End If
                    End If

                    rs_cash11.MoveNext()
                Loop

            Next

            ' Advancing by one day ends the loop once m_dt1 passes cdt2. If cdt1 is later than
            ' cdt2, no day rows are written.
            m_dt1 = m_dt1.AddDays(1)

        Loop

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' The row above the totals gets a blue first cell as a separator.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        myform.MSHFlexGrid1.Row = I


        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True

        ' Columns 3 and 4 of the totals row show the summed debits s and credits t. Column 5 shows
        ' the closing balance with the same Dr/Cr rule, where zero prints as Cr.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")


        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.set_TextMatrix(I, 4, t)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.set_TextMatrix(I, 3, s)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        If Obal > 0 Then

            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Obal * -1), "########0.00") & " Cr.")

        End If


        ' The connection is closed before returning the totals row index. The user-log call
        ' receives the form caption and at most the first 200 characters of Label3's text.
        gconsmith.Close()
        V3Ledger_p = I
        WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")


    End Function


End Class
