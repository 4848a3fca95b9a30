' Builds a day-by-day freight ledger for one party in the flex grid of the passed form, starting
' at grid row I, and returns the next free row. It opens one ADO connection and loads the party,
' lookup tables and every transaction table for the p_Dt1 to p_Dt2 range into static recordsets.
' It then walks Dat from cdt1 to cdt2, rescanning those recordsets from their first row each day
' and writing one grid row per matching entry. A running balance cp, seeded from
' ReturnFreightBalance_p, rises with debit amounts and falls with credit amounts, while pqd and qp
' total each side. Amounts from the invoice, transfer, credit and debit tables enter the balance
' only when PC is 10; detail-table lines enter it for any party.
Partial Public Class EvneVex
    Public Function V5Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer)
        ' Any failing statement is skipped and the next one runs. A missing field, a failed query
        ' or a missing header can therefore leave cells blank with no message.
        On Error Resume Next
        Dim clserror As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        ' ADOStrcnn must hold the connection string before ReturnFreightBalance_p is called below,
        ' because that call receives it as its last argument.
        ADOStrcnn = Constring
        cnn.Open(Constring)
        ' A failed open shows the provider's message and returns no value, so the caller gets
        ' Nothing instead of a row index.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If
        Dim strsql As String
        Dim rsfin As New ADODB.Recordset
        Dim rsSale As New ADODB.Recordset
        Dim rsPurchase As New ADODB.Recordset
        Dim rsWhlSale As New ADODB.Recordset
        Dim rsTransIn As New ADODB.Recordset
        Dim rsTransOut As New ADODB.Recordset
        Dim rsvoucher As New ADODB.Recordset
        Dim rsjournal As New ADODB.Recordset
        Dim rsmjournal As New ADODB.Recordset
        Dim rsDebit As New ADODB.Recordset
        Dim rsCredit As New ADODB.Recordset
        Dim rsMoneyDet As New ADODB.Recordset
        Dim rsVcherDet As New ADODB.Recordset
        Dim rsJrnlDet As New ADODB.Recordset
        Dim rsFrGhtDet As New ADODB.Recordset
        Dim rsMJrnlDet As New ADODB.Recordset
        Dim rsp2str As New ADODB.Recordset
        Dim rscd As New ADODB.Recordset
        Dim pnam, ptyp, mno, dcno, cno As String
        Dim RRF As Integer
        Dim rs As Integer
        Dim ExOpbal, ExCldbal, ARR(7) As String
        Dim cp As Double
        Dim crbal, drbal, gbal As Double
        Dim dat, Dat2 As Date
        Dim rr As Integer
        Dim cpn, mop, extable, prem, hd As String
        Dim cls As Integer
        Dim trate As Double
        Dim qp, pqd, xfd As Double
        Dim myrs As New ADODB.Recordset
        Dim myrs1 As New ADODB.Recordset
        Dim cmp As New ADODB.Recordset
        Dim trd, nt, tsd As Double
        Dim add1, add2, add3, add4, pan As String
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim net, bal As Double
        Dim tagname As String

        ' a date literal in Jet SQL is closed by the next "#", so the range text must not contain one
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ''this function is for calculating balance from datel to datem;
        strsql = "SELECT * FROM Party"
        myrs1 = Nothing
        myrs1 = New ADODB.Recordset
        myrs1.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        strsql = "SELECT * FROM [money]"
        rscd = Nothing
        rscd = New ADODB.Recordset
        rscd.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        strsql = "SELECT * FROM voucher"
        rsvoucher = Nothing
        rsvoucher = New ADODB.Recordset
        rsvoucher.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        strsql = "SELECT * FROM journal"
        rsjournal = Nothing
        rsjournal = New ADODB.Recordset
        rsjournal.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The first PARAMETER row supplies the prefix words used in the document-number column for
        ' transfer-in and transfer-out postings.
        strsql = "SELECT * FROM PARAMETER"
        rs8 = Nothing
        rs8 = New ADODB.Recordset
        rs8.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim rs2 As New ADODB.Recordset
        ''this gives us the accounttype

        strsql = "Select * from Party Where party.pcode= " & PC & "" & ""
        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs2.RecordCount > 0 Then
            pnam = rs2.Fields("pname").Value
            ptyp = rs2.Fields("accounttype").Value
        Else
            ' An unknown party code closes the connection and returns Nothing before anything is
            ' written to the grid.
            MsgBox("party Not Found")
            cnn.Close()
            Exit Function
        End If

        rs7 = Nothing
        rs7 = New ADODB.Recordset
        ' Only the first company row is read. Its yearfrom date starts the span whose balance
        ' becomes the opening figure.
        rs7.Open("select * from company", cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dat2 = rs7.Fields("yearfrom").Value

        ' cp is carried through every posting: positive means debit, negative means credit.
        ' Example: 150 opens as 150.00 Dr., and a later credit of 200 leaves -50, shown as 50.00
        ' Cr.
        cp = ReturnFreightBalance_p(PC, Dat2, p_dt11, Nothing, ADOStrcnn)

        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True
        Dim RRFcount As Integer
        RRFcount = 0
        ' Sales are ordered by date, then autoinc, so postings within one day appear in entry
        ' order.
        strsql = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        rsSale = Nothing
        rsSale = New ADODB.Recordset
        rsSale.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The counting loop leaves the cursor at EOF, so it is rewound right after. The day loop
        ' also rewinds before every scan.
        If rsSale.RecordCount > 0 Then
            rsSale.MoveFirst()
            While rsSale.EOF = False
                RRFcount = RRFcount + 1

                rsSale.MoveNext()
            End While
        End If
        If rsSale.RecordCount > 0 Then
            rsSale.MoveFirst()
        End If
        ' Purchases are selected on sdate but ordered by invdate, and the day loop matches them on
        ' sdate.
        strsql = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        rsPurchase = Nothing
        rsPurchase = New ADODB.Recordset
        rsPurchase.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
            While rsPurchase.EOF = False
                rsPurchase.MoveNext()
            End While
        End If
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
        End If
        RRFcount = 0
        ' Wholesale rows are ordered by invno as stored, without val, unlike the transfer and note
        ' tables.
        strsql = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        rsWhlSale = New ADODB.Recordset
        rsWhlSale.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsWhlSale.RecordCount > 0 Then
            rsWhlSale.MoveFirst()
            While rsWhlSale.EOF = False
                RRFcount = RRFcount + 1

                rsWhlSale.MoveNext()
            End While
        End If
        If rsWhlSale.RecordCount > 0 Then
            rsWhlSale.MoveFirst()
        End If

        trate = 0

        ' Transfers, credits and debits are limited to rows flagged postinginaccount. val(invno)
        ' orders numeric invoice numbers by value rather than as text.
        strsql = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        rsTransOut = Nothing
        rsTransOut = New ADODB.Recordset
        rsTransOut.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsTransOut.RecordCount > 0 Then
            rsTransOut.MoveFirst()
            While rsTransOut.EOF = False
                RRFcount = RRFcount + 1

                rsTransOut.MoveNext()
            End While
        End If
        If rsTransOut.RecordCount > 0 Then
            rsTransOut.MoveFirst()
        End If
        strsql = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],autoinc"
        rsTransIn = Nothing
        rsTransIn = New ADODB.Recordset
        rsTransIn.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsTransIn.RecordCount > 0 Then
            rsTransIn.MoveFirst()
            While rsTransIn.EOF = False
                rsTransIn.MoveNext()
            End While
        End If
        If rsTransIn.RecordCount > 0 Then
            rsTransIn.MoveFirst()
        End If
        rs = 0
        ' Credit and debit notes both use creditdate and creditno columns, so the same filter and
        ' ordering serve both tables.
        strsql = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsCredit = Nothing
        rsCredit = New ADODB.Recordset
        rsCredit.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsCredit.RecordCount > 0 Then
            rsCredit.MoveFirst()
            While rsCredit.EOF = False
                rs = rs + 1

                rsCredit.MoveNext()
            End While
        End If
        If rsCredit.RecordCount > 0 Then
            rsCredit.MoveFirst()
        End If
        strsql = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsDebit = Nothing
        rsDebit = New ADODB.Recordset
        rsDebit.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsDebit.RecordCount > 0 Then
            rsDebit.MoveFirst()
            While rsDebit.EOF = False
                rsDebit.MoveNext()
            End While
        End If
        If rsDebit.RecordCount > 0 Then
            rsDebit.MoveFirst()
        End If
        RRF = 0

        ' The money, voucher, journal, footer and mjournal detail queries are already limited to
        ' pcode PC, so every line they return is this party's side of an entry.
        strsql = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(CStr(Val(PC))) & " order by [mdate],val(mno)"
        rsMoneyDet = Nothing
        rsMoneyDet = New ADODB.Recordset
        rsMoneyDet.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsMoneyDet.RecordCount > 0 Then
            rsMoneyDet.MoveFirst()
            While rsMoneyDet.EOF = False
                RRF = RRF + 1

                rsMoneyDet.MoveNext()
            End While
        End If
        rr = 0
        ' The LEFT JOIN keeps detail lines whose header is missing. Only detail columns are
        ' selected, so the join adds no fields to the result.
        strsql = "select voucherdetail.* from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO = VOUCHER.MNO)where VOUCHERDETAIL.pcode IN ( " & LTrim(CStr(Val(PC))) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        rsVcherDet = Nothing
        rsVcherDet = New ADODB.Recordset
        rsVcherDet.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsVcherDet.RecordCount > 0 Then
            rsVcherDet.MoveFirst()
            While rsVcherDet.EOF = False
                rr = rr + 1

                rsVcherDet.MoveNext()
            End While
        End If
        RRFcount = 0
        strsql = "select journaldetail.* from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO) where JOURNALDETAIL.pcode IN ( " & LTrim(CStr(Val(PC))) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rsJrnlDet = Nothing
        rsJrnlDet = New ADODB.Recordset
        rsJrnlDet.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsJrnlDet.RecordCount > 0 Then
            rsJrnlDet.MoveFirst()
            While rsJrnlDet.EOF = False
                rr = rr + 1

                rsJrnlDet.MoveNext()
            End While
        End If
        ' footerdetail is read without a header join. Its document label comes from its own type
        ' column further down.
        strsql = "select footerdetail.* from  footerdetail WHERE pcode IN ( " & LTrim(CStr(Val(PC))) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        rsFrGhtDet = Nothing
        rsFrGhtDet = New ADODB.Recordset
        rsFrGhtDet.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsFrGhtDet.RecordCount > 0 Then
            rsFrGhtDet.MoveFirst()
        End If
        strsql = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)where MJOURNALDETAIL.pcode IN  (" & LTrim(CStr(Val(PC))) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        rsMJrnlDet = Nothing
        rsMJrnlDet = New ADODB.Recordset
        rsMJrnlDet.Open(strsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsMJrnlDet.RecordCount > 0 Then
            rsMJrnlDet.MoveFirst()
        End If
        myform.MSHFlexGrid1.Rows = I + 1
        '****Form Logic - Start

        Dat = cdt1
        nt = 0
        ' An opening balance of exactly zero leaves column 8 blank here, while posting rows print
        ' 0.00 Cr. for zero.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        If cp > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")
        ElseIf cp < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
        End If
        I = I + 1
        Dim myrs6 As New ADODB.Recordset
        Dim abc As String
        ' Every day rescans every recordset from its first row, so the work grows with days times
        ' rows. One day's postings appear grouped by source in this fixed order: purchase,
        ' transfer-in, sale, wholesale, transfer-out, credit, debit, then the five detail tables.
        While Dat <= cdt2

            myrs6 = Nothing
            abc = " "
            extable = " "
            RRF = 1
            ' RRF picks the source: 1 is purchases and 2 is transfers in. Both are inward
            ' documents, matched on sdate and numbered from sno.
            While RRF <= 2

                If RRF = 1 Then
                    myrs6 = rsPurchase
                    abc = "purchasedetail"
                    extable = "PUR-"
                Else
                    If RRF = 2 Then
                        myrs6 = rsTransIn
                        abc = "transferindetail"
                        ' The prefix is the first PARAMETER row's tinreportword followed by a
                        ' hyphen.
                        extable = rs8.Fields("tinreportword").Value + "-"
                    End If
                End If
                If myrs6.RecordCount > 0 Then
                    myrs6.MoveFirst()
                End If

                ' A row is posted only when its date equals Dat exactly and, when PC is 10, only
                ' if its amount is nonzero.
                While myrs6.EOF = False
                    If myrs6.Fields("sdate").Value = Dat Then
                        ' tagname is set only when PC is 10. The column read differs by table:
                        ' frieght for purchases, transfers and sales, freight for credits,
                        ' otheradj for debits.
                        If PC = 10 Then tagname = "frieght"
                        ' Appending an empty string turns a Null field into text that Val reads as
                        ' 0, so rows with no amount are skipped.
                        xfd = Val(myrs6.Fields(tagname).Value & "")
                        If xfd <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dat, "dd/MM/yy"))
                            ' Filtering Party to the document's pcode gives the other party's
                            ' name, with the gross value in brackets after it. With no match,
                            ' column 1 stays blank.
                            myrs1.Filter = "pcode=" & myrs6.Fields("pcode").Value
                            If myrs1.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(myrs1.Fields("pname").Value) & "  (" & Val(myrs6.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, extable & LTrim(myrs6.Fields("sno").Value))

                            ' For inward documents a positive amount is a debit: it goes to column
                            ' 6, adds to pqd and raises cp. A negative amount shows as a positive
                            ' credit in column 7, adds to qp and lowers cp. Example: cp 100 and
                            ' amount -30 give column 7 = 30 and cp 70.
                            If PC = 10 Then
                                If xfd > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, xfd)
                                    pqd = pqd + xfd
                                    cp = cp + xfd
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, xfd * -1)
                                    qp = qp + xfd * -1
                                    cp = cp - (xfd * -1)
                                End If
                            End If


                            ' Zero is not greater than zero, so a balance of exactly 0 prints as
                            ' 0.00 Cr. The format gives two decimals and at least one integer
                            ' digit.
                            If cp > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, myrs6.Fields("remarks").Value)

                            I = I + 1
                        End If
                    End If
                    myrs6.MoveNext()
                End While
                RRF = RRF + 1
            End While

            myrs6 = Nothing
            abc = " "
            extable = " "
            RRF = 1
            ' RRF here picks outward documents: 1 is sales, 2 is wholesale, 3 is transfers out.
            ' All are matched on invdate and numbered from invno.
            While RRF <= 3
                If RRF = 1 Then
                    myrs6 = rsSale
                    abc = "saledetail"
                    extable = "SALE-"
                Else
                    If RRF = 2 Then
                        myrs6 = rsWhlSale
                        abc = "wholesaledetail"
                        extable = "WHL-"
                    Else
                        If RRF = 3 Then
                            myrs6 = rsTransOut
                            abc = "transferoutdetail"
                            extable = rs8.Fields("toutreportword").Value + "-"
                        End If
                    End If
                End If
                If myrs6.RecordCount > 0 Then
                    myrs6.MoveFirst()
                End If
                While myrs6.EOF = False
                    If myrs6.Fields("invdate").Value = Dat Then
                        If PC = 10 Then tagname = "frieght"
                        ' Formatting to two decimals and assigning back to the Double rounds the
                        ' amount before it is tested and posted, so 12.3456 becomes 12.35.
                        xfd = Format(Val(myrs6.Fields(tagname).Value & ""), "########0.00")
                        If xfd <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dat, "dd/MM/yy"))
                            myrs1.Filter = "pcode=" & myrs6.Fields("pcode").Value
                            If myrs1.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(myrs1.Fields("pname").Value) & "  (" & Val(myrs6.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, extable & LTrim(myrs6.Fields("invno").Value))

                            ' Outward documents use the opposite sign rule to inward ones. A
                            ' positive amount is a credit in column 7 that lowers cp; a negative
                            ' one is a debit in column 6 that raises it. The other amount column
                            ' is cleared. Example: cp 190 and amount 250 give column 7 = 250 and
                            ' cp -60, printed 60.00 Cr.
                            If PC = 10 Then
                                If xfd > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, xfd)
                                    qp = qp + xfd
                                    cp = cp - xfd
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, xfd * -1)
                                    pqd = pqd + xfd * -1
                                    cp = cp + xfd * -1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                End If
                            End If

                            If cp > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, myrs6.Fields("remarks").Value)

                            I = I + 1
                        End If
                    End If
                    myrs6.MoveNext()
                End While
                RRF = RRF + 1
            End While

            ' Credit notes post like inward documents: the label is By, the number is prefixed
            ' CDT-, and a positive freight amount is a debit that raises cp.
            If rsCredit.RecordCount > 0 Then
                rsCredit.MoveFirst()
            End If
            While rsCredit.EOF = False
                If rsCredit.Fields("creditdate").Value = Dat Then
                    If PC = 10 Then tagname = "freight"
                    xfd = Format(Val(rsCredit.Fields(tagname).Value & ""), "########0.00")
                    If xfd <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dat, "dd/MM/yy"))
                        myrs1.Filter = "pcode=" & rsCredit.Fields("pcode").Value
                        If myrs1.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(myrs1.Fields("pname").Value) & "  (" & Val(rsCredit.Fields("gross").Value) & ")")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT-" & LTrim(rsCredit.Fields("creditno").Value))

                        If PC = 10 Then
                            If xfd > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, xfd)
                                pqd = pqd + xfd
                                cp = cp + xfd
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, xfd * -1)
                                qp = qp + xfd * -1
                                cp = cp - (xfd * -1)
                            End If
                        End If


                        If cp > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsCredit.Fields("remarks").Value)

                        I = I + 1
                    End If
                End If
                rsCredit.MoveNext()
            End While

            ' Debit notes follow the outward rule: the label is To, the number is prefixed DBT-,
            ' and a positive otheradj amount is a credit that lowers cp.
            If rsDebit.RecordCount > 0 Then
                rsDebit.MoveFirst()
            End If
            While rsDebit.EOF = False
                If rsDebit.Fields("creditdate").Value = Dat Then
                    If PC = 10 Then tagname = "otheradj"
                    xfd = Format(Val(rsDebit.Fields(tagname).Value & ""), "########0.00")
                    If xfd <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dat, "dd/MM/yy"))
                        myrs1.Filter = "pcode=" & rsDebit.Fields("pcode").Value
                        If myrs1.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(myrs1.Fields("pname").Value) & "  (" & Val(rsDebit.Fields("gross").Value) & ")")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT-" & LTrim(rsDebit.Fields("creditno").Value))

                        If PC = 10 Then
                            If xfd > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, xfd)
                                qp = qp + xfd
                                cp = cp - xfd
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, xfd * -1)
                                pqd = pqd + xfd * -1
                                cp = cp + xfd * -1
                            End If
                        End If

                        If cp > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsDebit.Fields("remarks").Value)

                        I = I + 1
                    End If
                End If
                rsDebit.MoveNext()
            End While
            myrs6 = Nothing
            abc = " "
            extable = " "
            mop = " "
            RRF = 1
            ' The five detail sources are money receipts, journal, voucher, footerdetail and
            ' mjournal. mop names the header table that supplies the narration, and an empty
            ' extable leaves only the mno in column 2.
            While RRF <= 5
                If RRF = 1 Then
                    myrs6 = rsMoneyDet
                    myrs = rscd
                    abc = "moneydetail"
                    mop = "[Money]"
                    extable = "MRT-"
                Else
                    If RRF = 2 Then
                        myrs6 = rsJrnlDet
                        myrs = rsjournal
                        abc = "journaldetail"
                        mop = "Journal"
                        extable = "JRL-"
                    Else
                        If RRF = 3 Then
                            myrs6 = rsVcherDet
                            myrs = rsvoucher
                            abc = "voucherdetail"
                            mop = "Voucher"
                            extable = "VHR-"
                        Else
                            If RRF = 4 Then
                                myrs6 = rsFrGhtDet
                                myrs = Nothing
                                abc = "footerdetail"
                                mop = ""
                                extable = ""
                            Else
                                If RRF = 5 Then
                                    myrs6 = rsMJrnlDet
                                    myrs = Nothing
                                    abc = "mjournaldetail"
                                    mop = "Mjournal"
                                    extable = ""
                                End If

                            End If

                        End If
                    End If
                End If
                If myrs6.RecordCount > 0 Then
                    myrs6.MoveFirst()
                End If
                While myrs6.EOF = False
                    If myrs6.Fields("mdate").Value = Dat Then
                        ' Unlike the document tables, detail lines post for any party code and are
                        ' not skipped when their amount is zero.
                        If myrs6.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(Dat, "dd/MM/yy"))
                            ' footerdetail rows show their own type value before the number
                            ' instead of a fixed prefix.
                            If RRF <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, extable & LTrim(myrs6.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, myrs6.Fields("type").Value & "-" & LTrim(myrs6.Fields("mno").Value))
                            End If
                            dcno = LTrim(myrs6.Fields("mno").Value)
                            ' A DR line is described by the other side of the same entry: the
                            ' first CR line with the same mno, in autoinc order, gives the name
                            ' after To. footerdetail links parties through partycode and looks up
                            ' lines with the same acctype. Quotes in mno are doubled for the SQL
                            ' literal.
                            If UCase(myrs6.Fields("acctype").Value) = "DR" Then

                                rsp2str = Nothing
                                rsp2str = New ADODB.Recordset

                                If RRF <> 4 Then
                                    rsp2str.Open("select " & abc & ".pcode,party.pname as p2str from  " & abc & " inner join party on " & abc & ".pcode = party.pcode where mno ='" & Replace(LTrim(dcno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                Else
                                    rsp2str.Open("select " & abc & ".partycode,party.pname as p2str from  " & abc & " inner join party on " & abc & ".partycode = party.pcode where mno ='" & Replace(LTrim(dcno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                End If

                                ' If no matching line exists, reading p2str fails and Resume Next
                                ' skips this write, leaving column 1 empty.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & rsp2str.Fields("p2str").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "")
                                pqd = pqd + myrs6.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, myrs6.Fields("dramount").Value)
                                cp = cp + myrs6.Fields("dramount").Value
                            Else
                                ' A line whose acctype is neither DR nor CR still gets a row with
                                ' its date, number and unchanged balance.
                                If UCase(myrs6.Fields("acctype").Value) = "CR" Then
                                    rsp2str = Nothing
                                    rsp2str = New ADODB.Recordset
                                    If RRF <> 4 Then
                                        rsp2str.Open("select " & abc & ".pcode,party.pname as p2str from  " & abc & " inner join party on " & abc & ".pcode = party.pcode where mno ='" & Replace(LTrim(dcno), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc ", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        rsp2str.Open("select " & abc & ".partycode,party.pname as p2str from  " & abc & " inner join party on " & abc & ".partycode = party.pcode where mno ='" & Replace(LTrim(dcno), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc ", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                    End If

                                    ' CR lines mirror the DR case. They are named from the first
                                    ' DR line of the entry, and cramount goes to column 7, adds to
                                    ' qp and is subtracted from cp.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & rsp2str.Fields("p2str").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, myrs6.Fields("cramount").Value)
                                    qp = qp + myrs6.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, "")
                                    cp = cp - myrs6.Fields("cramount").Value
                                End If
                            End If
                            If cp > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
                            End If
                            ' Sources with a header take the narration from the header row with
                            ' the same mno. footerdetail has no header and shows its own remarks.
                            If RRF <> 4 Then

                                rsfin = Nothing
                                rsfin = New ADODB.Recordset
                                ' mop is the header table for this source, so receipt lines run
                                ' SELECT [Money].* FROM [Money] WHERE mno='...'.
                                rsfin.Open("select " & mop & ".* from  " & mop & " where mno='" & Replace(LTrim(myrs6.Fields("mno").Value), "'", "''") & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                                If rsfin.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rsfin.Fields("narration").Value)
                                    ' When the header's mop value is anything other than C, column
                                    ' 11 gets the instrument number and date, payee, bank and
                                    ' clearing date, with dates as dd/MM/yy.
                                    If rsfin.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "No. " & LTrim(RTrim(rsfin.Fields("mopno").Value)) & " Dt." & Format(rsfin.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rsfin.Fields("moppay").Value)) & ", " & LTrim(RTrim(rsfin.Fields("mopbank").Value)) & " C. Dt." & Format(rsfin.Fields("cleardate").Value, "dd/MM/yy"))

                                    End If
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 9, myrs6.Fields("remarks").Value)

                            End If
                            I = I + 1
                        End If


                    End If
                    myrs6.MoveNext()
                End While
                RRF = RRF + 1
            End While

            ' Dat moves one day at a time, so cdt2 itself is included. If cdt1 is after cdt2, only
            ' the opening and total rows are written.
            Dat = Dat.AddDays(1)
        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        I = myform.MSHFlexGrid1.Rows - 1
        ' Row I-1 is the last posting, or the opening line when nothing was posted. Its first cell
        ' is shaded blue.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        ' Each cell is selected through Row and Col before CellFontBold is set, so columns 1, 4, 3
        ' and 5 of the total row become bold. qp and pqd go into columns 7 and 6 without
        ' formatting.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 7, qp)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 6, pqd)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance uses the same Dr/Cr rule as posting rows, so a zero total shows 0.00
        ' Cr.
        If cp > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp), "########0.00") & " Dr.")

        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(cp * -1), "########0.00") & " Cr.")
        End If
        ' Returning I+1, which now equals Rows, gives the caller the next free row after the
        ' total.
        I = I + 1
        cnn.Close()
        V5Ledger_withp = I   'note it returns the latest row used
        ' The log entry gets the form's caption and at most the first 200 characters of Label3. It
        ' is written after the connection is closed and the return value is set.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
    End Function

End Class
