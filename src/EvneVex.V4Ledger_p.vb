' Builds a day-by-day discount ledger for one party on a form's MSHFlexGrid and returns the index
' of the grid's total row. It opens one ADO connection and loads every source table up front:
' party, header and parameter tables, the sale, purchase, transfer and credit documents in the
' date range, and the detail lines for the party. It seeds a running balance from
' ReturnDiscountBalance_p and writes it as the opening row at row I. It then walks each day from
' cdt1 to cdt2 and appends one grid row per matching document or detail line, updating the debit
' total TB, the credit total TA and the balance AD as it goes. It ends with a bold total row and a
' user-log entry.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Function V4Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' Every later runtime error is skipped silently, so a failed query or a missing field
        ' leaves earlier values in place instead of stopping the report; only the connection open
        ' is checked explicitly, through Err.Number.
        On Error Resume Next

        Dim K As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection
        ' Stores the connection string in the shared ADOStrcnn member, which is then passed to
        ' ReturnDiscountBalance_p below.
        ADOStrcnn = Constring
        Call Conn.Open(Constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If
        Dim S As String
        Dim M1 As String
        Dim Pn As String
        Dim MN As Integer
        Dim J As Integer
        Dim LT As Integer
        Dim N As Integer
        Dim KK As Integer
        Dim LT1 As Integer
        Dim LT2 As Integer
        Dim LT4 As Integer
        Dim DT1 As Date
        Dim DT2 As Date
        Dim TA As Double
        Dim TB As Double
        Dim TXT22 As Double
        Dim RD As String
        Dim cr As String
        Dim dr As String
        Dim TR As String
        Dim M3 As Integer
        Dim ST As String
        Dim ss As Double
        Dim AM As Double
        Dim RsParty As New ADODB.Recordset
        Dim RsMoney As New ADODB.Recordset
        Dim RsVoucher As New ADODB.Recordset
        Dim RsJournal As New ADODB.Recordset
        TA = 0
        TB = 0
        Dim Rs1 As New ADODB.Recordset
        Dim RsMoneyDetail As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim RsVoucherDetail As New ADODB.Recordset
        Dim RsFooter As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim RsHead As New ADODB.Recordset
        Dim RsSale As New ADODB.Recordset
        Dim RsPurchase As New ADODB.Recordset
        Dim RsWhole As New ADODB.Recordset
        Dim RsTout As New ADODB.Recordset
        Dim RsTin As New ADODB.Recordset
        Dim RsCredit As New ADODB.Recordset
        Dim RsDebit As New ADODB.Recordset
        Dim RsJournalDetail As New ADODB.Recordset
        Dim RsFooterDetail As New ADODB.Recordset
        Dim RsMJournalDetail As New ADODB.Recordset

        Dim dtret(7) As String
        Dim AD As Double
        Dim RsPara As New ADODB.Recordset
        Dim RsPartyCode As New ADODB.Recordset
        Dim RsCompany As New ADODB.Recordset

        ' Callers may pass dates already wrapped as Access literals; the hashes are stripped so
        ' each query can add its own "#" delimiters without doubling them.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' The whole Party table is cached here and later narrowed with Filter to look up the
        ' counter-party name for each document row.
        S = "SELECT * FROM Party"
        RsParty = Nothing
        RsParty = New ADODB.Recordset
        RsParty.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        S = "SELECT * FROM [money]"
        RsMoney = Nothing
        RsMoney = New ADODB.Recordset
        RsMoney.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        S = "SELECT * FROM voucher"
        RsVoucher = Nothing
        RsVoucher = New ADODB.Recordset
        RsVoucher.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        S = "SELECT * FROM journal"
        RsJournal = Nothing
        RsJournal = New ADODB.Recordset
        RsJournal.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        S = "SELECT * FROM PARAMETER"
        RsPara = Nothing
        RsPara = New ADODB.Recordset
        RsPara.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' A second Party query for just the requested code, used to confirm that the party exists
        ' before any grid output.
        S = "Select * from Party Where party.pcode= " & PC & ""
        RsPartyCode = Nothing
        RsPartyCode = New ADODB.Recordset
        RsPartyCode.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' With a static cursor RecordCount is reliable, so zero means the code is unknown: the
        ' user is told, the connection is closed and Nothing is returned.
        If RsPartyCode.RecordCount > 0 Then
            Pn = RsPartyCode.Fields("pname").Value
            M1 = RsPartyCode.Fields("accounttype").Value
        Else
            MsgBox("party Not Found")
            Conn.Close()
            V4Ledger_p = Nothing
            Exit Function
        End If

        RsCompany = Nothing
        RsCompany = New ADODB.Recordset
        RsCompany.Open("select * from company", Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The company's financial-year start, read from the first company row; it is the lower
        ' bound handed to ReturnDiscountBalance_p.
        DT1 = RsCompany.Fields("yearfrom").Value
        ' AD becomes the running balance for the whole report. A positive value is shown as Dr.
        ' and a negative one as Cr., and every row below adds debits to it and subtracts credits
        ' from it.
        AD = ReturnDiscountBalance_p(PC, DT1, p_dt11, Nothing, ADOStrcnn)
        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If
        N = 0
        ' Each document query covers the inclusive range p_Dt1 to p_Dt2 and is ordered by date and
        ' then number, so rows within one day appear in entry order. The loop that follows only
        ' walks the recordset to count it and then moves back to the first record.
        S = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        RsSale = Nothing
        RsSale = New ADODB.Recordset
        RsSale.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsSale.RecordCount > 0 Then
            RsSale.MoveFirst()
            Do While Not RsSale.EOF
                N = N + 1
                RsSale.MoveNext()
            Loop
        End If
        If RsSale.RecordCount > 0 Then RsSale.MoveFirst()

        ' Purchases are ordered by val(sno) so that numeric serials sort as numbers: "10" comes
        ' after "9" rather than after "1".
        S = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [sdate],val(sno)"
        RsPurchase = Nothing
        RsPurchase = New ADODB.Recordset
        RsPurchase.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsPurchase.RecordCount > 0 Then
            RsPurchase.MoveFirst()
            Do While Not RsPurchase.EOF
                LT = LT + 1
                RsPurchase.MoveNext()
            Loop
        End If
        If RsPurchase.RecordCount > 0 Then RsPurchase.MoveFirst()


        N = 0

        S = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        RsWhole = Nothing
        RsWhole = New ADODB.Recordset
        RsWhole.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsWhole.RecordCount > 0 Then
            RsWhole.MoveFirst()
            Do While Not RsWhole.EOF
                N = N + 1
                RsWhole.MoveNext()
            Loop
        End If
        If RsWhole.RecordCount > 0 Then RsWhole.MoveFirst()

        AM = 0

        ' Transfer documents, credit notes and debit notes are loaded only when postinginaccount
        ' is true, so unposted ones never reach the ledger.
        S = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],autoinc"
        RsTout = Nothing
        RsTout = New ADODB.Recordset
        RsTout.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsTout.RecordCount > 0 Then
            RsTout.MoveFirst()
            Do While Not RsTout.EOF
                N = N + 1
                RsTout.MoveNext()
            Loop
        End If
        If RsTout.RecordCount > 0 Then RsTout.MoveFirst()

        LT1 = 0
        S = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],val(sno)"
        RsTin = Nothing
        RsTin = New ADODB.Recordset
        RsTin.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsTin.RecordCount > 0 Then
            RsTin.MoveFirst()
            Do While Not RsTin.EOF
                LT1 = LT1 + 1
                RsTin.MoveNext()
            Loop
        End If
        If RsTin.RecordCount > 0 Then RsTin.MoveFirst()


        LT2 = 0

        S = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        RsCredit = Nothing
        RsCredit = New ADODB.Recordset
        RsCredit.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsCredit.RecordCount > 0 Then
            RsCredit.MoveFirst()
            Do While Not RsCredit.EOF
                LT2 = LT2 + 1
                RsCredit.MoveNext()
            Loop
        End If
        If RsCredit.RecordCount > 0 Then RsCredit.MoveFirst()

        M3 = 0

        S = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        RsDebit = Nothing
        RsDebit = New ADODB.Recordset
        RsDebit.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsDebit.RecordCount > 0 Then
            RsDebit.MoveFirst()
            Do While Not RsDebit.EOF
                M3 = M3 + 1
                RsDebit.MoveNext()
            Loop
        End If
        If RsDebit.RecordCount > 0 Then RsDebit.MoveFirst()

        MN = 0

        ' Receipt and payment lines are filtered to this party in SQL; LTrim(Val(PC)) turns the
        ' integer code into text for the query.
        S = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        RsMoneyDetail = Nothing
        RsMoneyDetail = New ADODB.Recordset
        RsMoneyDetail.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsMoneyDetail.RecordCount > 0 Then
            RsMoneyDetail.MoveFirst()
            Do While Not RsMoneyDetail.EOF
                MN = MN + 1
                RsMoneyDetail.MoveNext()
            Loop
        End If

        LT4 = 0
        ' Only voucherdetail columns are returned. The LEFT JOIN keeps detail lines even when no
        ' matching voucher header exists.
        S = "select voucherdetail.* from ( voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO=VOUCHER.MNO) " &
            "WHERE VOUCHERDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        RsVoucherDetail = Nothing
        RsVoucherDetail = New ADODB.Recordset
        RsVoucherDetail.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsVoucherDetail.RecordCount > 0 Then
            RsVoucherDetail.MoveFirst()
            Do While Not RsVoucherDetail.EOF
                LT4 = LT4 + 1
                RsVoucherDetail.MoveNext()
            Loop
        End If

        J = 0
        ' The journal detail rows are counted into the same LT4 counter as the voucher rows.
        S = "select journaldetail.* from ( journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO)" &
           "where JOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        RsJournalDetail = Nothing
        RsJournalDetail = New ADODB.Recordset
        RsJournalDetail.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsJournalDetail.RecordCount > 0 Then
            RsJournalDetail.MoveFirst()
            Do While Not RsJournalDetail.EOF
                LT4 = LT4 + 1
                RsJournalDetail.MoveNext()
            Loop
        End If

        ' Footer lines are filtered on pcode here, while the counter-party lookup later in the day
        ' loop uses their partycode column instead.
        S = "select footerdetail.* from  footerdetail where " &
      " pcode IN ( " & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        RsFooterDetail = Nothing
        RsFooterDetail = New ADODB.Recordset
        RsFooterDetail.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsFooterDetail.RecordCount > 0 Then
            RsFooterDetail.MoveFirst()
        End If

        ' Manual journal lines for the party; their narration is read later from the Mjournal
        ' header table.
        S = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO) " &
     "WHERE MJOURNALDETAIL.pcode IN (" & LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        RsMJournalDetail = Nothing
        RsMJournalDetail = New ADODB.Recordset
        RsMJournalDetail.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If RsMJournalDetail.RecordCount > 0 Then
            RsMJournalDetail.MoveFirst()
        End If


        myform.MSHFlexGrid1.Rows = I + 1

        ' The day loop runs over cdt1 to cdt2, not over the SQL range, so a day produces rows only
        ' if it lies in both ranges.
        DT2 = cdt1
        TXT22 = 0

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' A zero opening balance leaves column 5 empty here, whereas the per-row code below prints
        ' zero as "0.00 Cr." because it has no separate zero case.
        If AD > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
        ElseIf AD < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
        End If
        I = I + 1

        ' Inclusive day loop. For each day it goes through purchases and transfers in, then sales,
        ' wholesale and transfers out, then credit notes, then the five detail sources, which
        ' fixes the order of rows within a day.
        Do While DT2 <= cdt2

            Rs2 = Nothing
            dr = " "
            cr = " "

            ' Rs2, dr and cr are reused for each source: Rs2 is the recordset, and cr is the
            ' prefix for the document number in column 2, such as "PUR-" or the transfer-in word
            ' from the parameter table.
            For KK = 1 To 2
                If KK = 1 Then
                    Rs2 = RsPurchase
                    dr = "purchasedetail"
                    cr = "PUR-"
                ElseIf KK = 2 Then
                    Rs2 = RsTin
                    dr = "transferindetail"
                    cr = RsPara.Fields("tinreportword").Value + "-"

                End If
                ' Each source is rewound and fully scanned for every day, so the work grows with
                ' days times rows; rows are matched by exact date equality.
                If Rs2.RecordCount > 0 Then Rs2.MoveFirst()
                Do While Not Rs2.EOF

                    If Rs2.Fields("sdate").Value = DT2 Then

                        ' The discount column name is chosen only for party code 9:
                        ' cashdiscountamount on purchases and transfers in.
                        If PC = 9 Then ST = "cashdiscountamount"
                        ss = Val(Rs2.Fields(ST).Value & "")
                        If ss <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(DT2, "dd/MM/yy"))

                            ' Narrows the cached Party recordset to the document's party, so
                            ' column 1 shows "By - name (gross)". The filter stays set until the
                            ' next document changes it.
                            RsParty.Filter = "pcode=" & Rs2.Fields("pcode").Value

                            If RsParty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RsParty.Fields("pname").Value) & "  (" & Val(Rs2.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, cr & LTrim(Rs2.Fields("sno").Value))
                            ' On inbound documents a positive discount is a credit (column 4, TA,
                            ' AD decreases) and a negative one is a debit. For example, AD = 100
                            ' and ss = 250 give AD = -150, shown as "150.00 Cr.".
                            If PC = 9 Then
                                If ss > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, ss)
                                    TA = TA + ss
                                    AD = AD - ss
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, ss * -1)
                                    TB = TB + (ss * -1)
                                    AD = AD + (ss * -1)
                                End If
                            End If
                            ' The running balance is printed after every row, with the sign turned
                            ' into a Dr. or Cr. suffix on the absolute value.
                            If AD > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs2.Fields("remarks").Value)

                            I = I + 1
                        End If

                    End If

                    Rs2.MoveNext()
                Loop

            Next KK

            Rs2 = Nothing
            dr = " "
            cr = " "
            ' Outbound documents use the opposite sign: their number field is invno, and a
            ' positive discount is a debit.
            For KK = 1 To 3

                If KK = 1 Then
                    Rs2 = RsSale
                    dr = "saledetail"
                    cr = "SALE-"
                ElseIf KK = 2 Then
                    Rs2 = RsWhole
                    dr = "wholesaledetail"
                    cr = ("WHL-")
                ElseIf KK = 3 Then
                    Rs2 = RsTout
                    dr = "transferoutdetail"
                    cr = RsPara.Fields("toutreportword").Value + "-"
                End If
                If Rs2.RecordCount > 0 Then Rs2.MoveFirst()
                Do While Not Rs2.EOF
                    If Rs2.Fields("invdate").Value = DT2 Then

                        ' For party code 9 the sale, wholesale and transfer-out discount field is
                        ' cashdiscount.
                        If PC = 9 Then ST = "cashdiscount"
                        ss = Val(Rs2.Fields(ST).Value & "")
                        If ss <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(DT2, "dd/MM/yy"))
                            RsParty.Filter = "pcode=" & Rs2.Fields("pcode").Value
                            If RsParty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RsParty.Fields("pname").Value) & "  (" & Val(Rs2.Fields("gross").Value) & ")")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, cr & LTrim(Rs2.Fields("invno").Value))
                            ' A positive ss goes to column 3, adds to TB and raises AD; the other
                            ' amount cell is cleared. For example, AD = 150 and ss = 40 give TB +
                            ' 40 and AD = 190, shown as "190.00 Dr.".
                            If PC = 9 Then
                                If ss > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, ss)
                                    TB = TB + ss
                                    AD = AD + ss
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, ss * -1)
                                    TA = TA + (ss * -1)
                                    AD = AD - (ss * -1)
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                End If
                            End If
                            If AD > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
                            End If
                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs2.Fields("remarks").Value)

                            I = I + 1
                        End If

                    End If
                    Rs2.MoveNext()
                Loop

            Next KK
            ' Credit notes are handled like purchases: a positive cashdiscountamt is a credit, and
            ' the number is shown with the prefix "CDT-".
            If RsCredit.RecordCount > 0 Then RsCredit.MoveFirst()
            Do While Not RsCredit.EOF

                If RsCredit.Fields("creditdate").Value = DT2 Then

                    If PC = 9 Then ST = "cashdiscountamt"
                    ' Passing the value through Format with two decimals rounds it to cents before
                    ' it is compared with zero and posted.
                    ss = Format(Val(RsCredit.Fields(ST).Value & ""), "########0.00")
                    If ss <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(DT2, "dd/MM/yy"))
                        RsParty.Filter = "pcode=" & RsCredit.Fields("pcode").Value
                        If RsParty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RsParty.Fields("pname").Value) & "  (" & Val(RsCredit.Fields("gross").Value) & ")")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, ("CDT-" & LTrim(RsCredit.Fields("creditno").Value)))
                        If PC = 9 Then
                            If ss > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, ss)
                                TA = TA + ss
                                AD = AD - ss
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, ss * -1)
                                TB = TB + (ss * -1)
                                AD = AD + (ss * -1)
                            End If
                        End If
                        If AD > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, RsCredit.Fields("remarks").Value)

                        I = I + 1
                    End If

                End If


                RsCredit.MoveNext()
            Loop

            Rs2 = Nothing
            dr = " "
            cr = " "
            RD = " "
            ' Five detail sources are paired with their header recordset, detail table name dr,
            ' header table name RD and number prefix cr. The footer source has neither a header
            ' table nor a prefix, and the manual-journal source has a header table name but no
            ' prefix.
            For KK = 1 To 5
                If KK = 1 Then
                    Rs2 = RsMoneyDetail
                    RsHead = RsMoney
                    dr = "moneydetail"
                    RD = "[Money]"
                    cr = "MRT-"

                ElseIf KK = 2 Then
                    Rs2 = RsJournalDetail
                    RsHead = RsJournal
                    dr = "journaldetail"
                    RD = "Journal"
                    cr = "JRL-"

                ElseIf KK = 3 Then
                    Rs2 = RsVoucherDetail
                    RsHead = RsVoucher
                    dr = "voucherdetail"
                    RD = "Voucher"
                    cr = "VHR-"
                ElseIf KK = 4 Then
                    Rs2 = RsFooterDetail
                    RsHead = Nothing
                    dr = "footerdetail"
                    RD = ""
                    cr = ""
                ElseIf KK = 5 Then
                    Rs2 = RsMJournalDetail
                    RsHead = Nothing
                    dr = "mjournaldetail"
                    RD = "Mjournal"
                    cr = ""
                End If
                ' Detail rows carry their own debit or credit side in acctype and their amounts in
                ' dramount or cramount, rather than a discount field.
                If Rs2.RecordCount > 0 Then Rs2.MoveFirst()
                Do While Not Rs2.EOF

                    If Rs2.Fields("mdate").Value = DT2 Then
                        ' Repeats the party filter already applied in SQL, so only this party's
                        ' lines are posted.
                        If Rs2.Fields("pcode").Value = PC Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(DT2, "dd/MM/yy"))
                            ' Footer lines have no fixed prefix; column 2 shows the line's own
                            ' type followed by "-" and the number instead.
                            If KK <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, cr & LTrim(Rs2.Fields("mno").Value))
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Rs2.Fields("type").Value & "-" & LTrim(Rs2.Fields("mno").Value))
                            End If
                            ' TR holds the entry number and is used to find the other side of the
                            ' same entry in the detail table.
                            TR = LTrim(Rs2.Fields("mno").Value)

                            ' For a debit line, the counter-party is the first credit line (lowest
                            ' autoinc) with the same mno, and it is shown as "To name". Quotes in
                            ' mno are doubled, so the value stays a single string literal.
                            If UCase(Rs2.Fields("acctype").Value) = "DR" Then
                                Rs1 = Nothing

                                Rs1 = New ADODB.Recordset
                                If KK <> 4 Then
                                    S = "select " & dr & ".pcode,party.pname as p2str from  " & dr &
                                    " inner join party on " & dr & ".pcode = party.pcode where mno ='" + Replace(LTrim(TR), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc "

                                    Rs1.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                Else
                                    ' The footer table links parties through partycode, and here
                                    ' it looks up the line with the same DR side instead of the
                                    ' opposite one.
                                    S = "select " & dr & ".partycode,party.pname as p2str from  " & dr &
                                    " inner join party on " & dr & ".partycode = party.pcode where mno ='" + Replace(LTrim(TR), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc "

                                    Rs1.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                End If

                                ' Takes the first row of the lookup only; with several
                                ' counter-lines, just the earliest is named.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, ("To " & Rs1.Fields("p2str").Value))
                                Rs1.Close()

                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                ' The debit amount is added to TB and AD and shown in column 3,
                                ' and the credit cell is cleared.
                                TB = TB + Rs2.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Rs2.Fields("dramount").Value)
                                AD = AD + Rs2.Fields("dramount").Value
                            Else
                                ' A credit line mirrors the debit case: it names the first
                                ' opposite (DR) line as "By name", puts cramount in column 4 and
                                ' subtracts it from AD. A line whose acctype is neither DR nor CR
                                ' changes no total.
                                If UCase(Rs2.Fields("acctype").Value) = "CR" Then
                                    Rs1 = Nothing

                                    Rs1 = New ADODB.Recordset

                                    If KK <> 4 Then
                                        S = "select " & dr & ".pcode,party.pname as p2str from  " & dr &
                                        " inner join party on " & dr & ".pcode = party.pcode where mno ='" + Replace(LTrim(TR), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc "

                                        Rs1.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                                    Else
                                        S = "select " & dr & ".partycode,party.pname as p2str from  " & dr &
                                        " inner join party on " & dr & ".partycode = party.pcode where mno ='" + Replace(LTrim(TR), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc "

                                        Rs1.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                                    End If


                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, ("By " & Rs1.Fields("p2str").Value))
                                    Rs1.Close()
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Rs2.Fields("cramount").Value)
                                    TA = TA + Rs2.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")

                                    AD = AD - Rs2.Fields("cramount").Value

                                End If
                            End If

                            ' Balance after this detail line, formatted the same way as the
                            ' document rows.
                            If AD > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
                            End If

                            ' Every source except the footer fetches its header row by mno to show
                            ' the narration in column 6.
                            If KK <> 4 Then
                                Rs3 = Nothing
                                Rs3 = New ADODB.Recordset
                                S = "select " & RD & ".* from  " & RD & " where mno='" + Replace(LTrim(Rs2.Fields("mno").Value), "'", "''") + "'"
                                Rs3.Open(S, Conn, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                                If Rs3.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs3.Fields("narration").Value)
                                    ' A mode of payment other than "C" adds the instrument number,
                                    ' date, payee, bank and clearing date to column 8.
                                    If Rs3.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, ("No. " & LTrim(RTrim(Rs3.Fields("mopno").Value)) & " Dt." & Format(Rs3.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(Rs3.Fields("moppay").Value)) & ", " & LTrim(RTrim(Rs3.Fields("mopbank").Value)) & " C. Dt." & Format(Rs3.Fields("cleardate").Value, "dd/MM/yy")))
                                    End If
                                End If
                            Else
                                ' Footer lines show their own remarks, skipped when the value is
                                ' DBNull.
                                If Not IsDBNull(Rs2.Fields("remarks").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs2.Fields("remarks").Value)
                                End If


                            End If
                            I = I + 1
                        End If
                    End If

                    Rs2.MoveNext()
                Loop

            Next KK

            ' AddDays moves to the next calendar day, so the loop also handles month and year
            ' ends.
            DT2 = DT2.AddDays(1)
        Loop
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        ' The cell in column 0 of the row just above the totals gets a blue background.
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        ' Column 4 carries the credit total TA and column 3 the debit total TB, matching the
        ' columns used by every posting above. The label and both totals are made bold by
        ' selecting each cell in turn.
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, TA)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, TB)
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True


        ' The closing balance is AD after all postings: the opening balance plus TB minus TA.
        If AD > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(AD * -1), "########0.00") & " Cr.")
        End If
        V4Ledger_p = I
        ' Logs the form caption and up to 200 characters of Label3 before the connection is
        ' closed.
        WriteUserlog(myform.text, Mid(myform.Label3.Text, 1, 200), "", "")
        Conn.Close()
    End Function
End Class
