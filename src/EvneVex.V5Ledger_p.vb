' Builds a day-by-day ledger for one party code in the MSHFlexGrid of the passed form, starting
' from an opening balance and ending with a totals row. It opens one ADO connection and loads
' lookup tables. It then loads date-range recordsets for purchases, transfers in and out, sales,
' wholesale, credit and debit notes, and the party's money, journal, voucher, footer and mjournal
' detail rows. One loop walks each day from cdt1 to cdt2 and rescans every recordset for rows
' dated that day, adding one grid row per posted entry and carrying a running balance in PcCredit.
' Trade documents change the balance only when PC is 10, while detail rows post their dramount or
' cramount for the queried party. The caller passes the first grid row to fill and gets back the
' grid's row count after the totals row.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System

Partial Public Class EvneVex
#Region "MG Ledger V"


    Public Function V5Ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' Every failing statement is skipped and the next one runs. A missing column, a failed
        ' query or an empty lookup therefore leaves a cell blank, or a variable at its previous
        ' value, instead of stopping the report.
        On Error Resume Next
        Dim obb As New clsPmsErrorLog
        Dim ADOCONN As New ADODB.Connection
        ' ADOStrcnn is set here because the opening-balance call below receives it instead of
        ' Constring.
        ADOStrcnn = Constring
        ADOCONN.Open(Constring)
        Dim Rs, RsPty, RsMoney, Rsvoucher, Rsjournal As New ADODB.Recordset
        Dim tbl, PartyType, PName As String
        Dim Cnt, J1, GrdDB, C1, GrdCr, SalNo As Integer
        Dim CDate1, D As Date
        Dim PcDebit, PCreditFreight, PAmtTot As Double
        Dim TransType, FileName, TranType, MNo, ParName As String
        Dim PcCredit1 As Double
        Dim Rs4, Rs10, Rs2, Rs9, Rs5, Rs1, RsSale, RsPurchase, RsWholeSale, RsTFRet, RsTFDet, RsCredit, RsDebit, Rs3, Rs6, rs12, Rs8 As New ADODB.Recordset
        Dim myVal(7) As String
        Dim PcCredit As Double
        Dim RsCompny, RsComp As New ADODB.Recordset

        ' Hashes are stripped because the queries wrap each date in their own # delimiters. A
        ' value that arrives already wrapped would otherwise produce doubled delimiters.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' The PARAMETER row supplies tinreportword and toutreportword, which become the reference
        ' prefixes for transfers in and out.
        tbl = "SELECT * FROM PARAMETER"
        RsCompny = Nothing
        RsCompny = New ADODB.Recordset
        RsCompny.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        ' The whole party table is kept open so that each entry can find its party name through
        ' Filter on pcode, with no query per row.
        tbl = "SELECT * FROM Party"
        RsPty = Nothing
        RsPty = New ADODB.Recordset
        RsPty.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        tbl = "SELECT * FROM [money]"
        RsMoney = Nothing
        RsMoney = New ADODB.Recordset
        RsMoney.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        tbl = "SELECT * FROM voucher"
        Rsvoucher = Nothing
        Rsvoucher = New ADODB.Recordset
        Rsvoucher.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        tbl = "SELECT * FROM journal"
        Rsjournal = Nothing
        Rsjournal = New ADODB.Recordset
        Rsjournal.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        ' PC is an Integer, so it is concatenated without quotes. The name and account type are
        ' read only if a row exists. Otherwise the connection is closed before the early exit.
        tbl = "Select * from Party Where party.pcode= " & PC & ""
        rs12 = Nothing
        rs12 = New ADODB.Recordset
        rs12.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If rs12.RecordCount > 0 Then
            PName = rs12("pname").Value
            PartyType = rs12("accounttype").Value
        Else
            MsgBox("party Not Found")
            ADOCONN.Close()
            Exit Function
        End If

        RsComp = Nothing
        RsComp = New ADODB.Recordset
        RsComp.Open("select * from company", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        ' The first company row's yearfrom is the start of the opening-balance window.
        CDate1 = RsComp("yearfrom").Value

        ' The opening balance covers yearfrom up to the day before p_dt11. For example, a start
        ' date on the 10th of a month is summed only through the 9th, so entries on the 10th
        ' appear as grid rows and are not counted twice.
        PcCredit = ReturnFreightBalance_p(PC, CDate1, p_dt11.AddDays(-1), Nothing, ADOStrcnn)

        If myform.MSHFlexGrid1.Visible = False Then
            myform.MSHFlexGrid1.Visible = True
        End If

        GrdDB = 0
        ' Sales are selected for all parties, not only PC, because each row's freight column is
        ' posted to this ledger. Rows are ordered by invdate, then autoinc.
        tbl = "select sale.* from  sale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        RsSale = Nothing
        RsSale = New ADODB.Recordset
        RsSale.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        ' This counting walk leaves the cursor at EOF, which is why the recordset is rewound right
        ' after. The same pattern repeats for each trade recordset below.
        If RsSale.RecordCount > 0 Then
            RsSale.MoveFirst()
            While Not RsSale.EOF

                GrdDB = GrdDB + 1
                RsSale.MoveNext()
            End While
        End If

        If RsSale.RecordCount > 0 Then
            RsSale.MoveFirst()
        End If

        ' Purchases are filtered on sdate, the same field the day loop later compares against D.
        tbl = "select purchase.* from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],autoinc"
        RsPurchase = Nothing
        RsPurchase = New ADODB.Recordset
        RsPurchase.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If RsPurchase.RecordCount > 0 Then
            RsPurchase.MoveFirst()
            While Not RsPurchase.EOF

                RsPurchase.MoveNext()
            End While
        End If

        If RsPurchase.RecordCount > 0 Then
            RsPurchase.MoveFirst()
        End If


        GrdDB = 0
        tbl = "select wholesale.* from  wholesale where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [invdate],[invno]"
        RsWholeSale = Nothing
        RsWholeSale = New ADODB.Recordset
        RsWholeSale.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If RsWholeSale.RecordCount > 0 Then
            RsWholeSale.MoveFirst()
            While Not RsWholeSale.EOF

                GrdDB = GrdDB + 1
                RsWholeSale.MoveNext()
            End While
        End If

        If RsWholeSale.RecordCount > 0 Then
            RsWholeSale.MoveFirst()
        End If

        PcCredit1 = 0

        ' Only transfers out flagged postinginaccount are included. val(invno) sorts numerically,
        ' so invoice 9 comes before 10.
        tbl = "select transferout.* from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [invdate],val(invno)"
        RsTFRet = Nothing
        RsTFRet = New ADODB.Recordset
        RsTFRet.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If RsTFRet.RecordCount > 0 Then
            RsTFRet.MoveFirst()
            While Not RsTFRet.EOF

                GrdDB = GrdDB + 1
                RsTFRet.MoveNext()
            End While
        End If

        If RsTFRet.RecordCount > 0 Then
            RsTFRet.MoveFirst()
        End If

        ' Transfers in also require postinginaccount and are matched later by sdate.
        tbl = "select transferin.* from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true Order by [sdate],autoinc"
        RsTFDet = Nothing
        RsTFDet = New ADODB.Recordset
        RsTFDet.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)

        If RsTFDet.RecordCount > 0 Then
            RsTFDet.MoveFirst()
            While Not RsTFDet.EOF

                RsTFDet.MoveNext()
            End While
        End If

        If RsTFDet.RecordCount > 0 Then
            RsTFDet.MoveFirst()
        End If


        GrdCr = 0
        ' Credit notes are ordered by date and numeric creditno. Only posted ones are selected.
        tbl = "select credit.* from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        RsCredit = Nothing
        RsCredit = New ADODB.Recordset
        RsCredit.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If RsCredit.RecordCount > 0 Then
            RsCredit.MoveFirst()
            While Not RsCredit.EOF

                GrdCr = GrdCr + 1
                RsCredit.MoveNext()
            End While
        End If

        If RsCredit.RecordCount > 0 Then
            RsCredit.MoveFirst()
        End If

        ' Debit notes use the same creditdate and creditno column names as credit notes.
        tbl = "select debit.* from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        RsDebit = Nothing
        RsDebit = New ADODB.Recordset
        RsDebit.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If RsDebit.RecordCount > 0 Then
            RsDebit.MoveFirst()
            While Not RsDebit.EOF

                RsDebit.MoveNext()
            End While
        End If

        If RsDebit.RecordCount > 0 Then
            RsDebit.MoveFirst()
        End If

        Cnt = 0
        ' Money detail is limited to this party code. It is not rewound after counting, but the
        ' day loop rewinds every recordset before scanning it.
        tbl = "select moneydetail.* from  moneydetail where mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " order by [mdate],val(mno)"
        Rs10 = Nothing
        Rs10 = New ADODB.Recordset
        Rs10.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs10.RecordCount > 0 Then
            Rs10.MoveFirst()
            While Not Rs10.EOF

                Cnt = Cnt + 1
                Rs10.MoveNext()
            End While
        End If

        SalNo = 0

        ' Only the detail table's columns are selected, so the LEFT JOIN adds no fields to read.
        ' The IN list holds the single party code.
        tbl = "select voucherdetail.* from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHERDETAIL.MNO = VOUCHER.MNO)where VOUCHERDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno)"
        Rs2 = Nothing
        Rs2 = New ADODB.Recordset
        Rs2.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs2.RecordCount > 0 Then
            Rs2.MoveFirst()
            While Not Rs2.EOF
                SalNo = SalNo + 1
                Rs2.MoveNext()
            End While
        End If

        J1 = 0
        ' Journal detail lines for the party, ordered by date and numeric mno, feed the second
        ' detail source in the day loop.
        tbl = "select journaldetail.* from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO=JOURNALDETAIL.MNO) where JOURNALDETAIL.pcode IN ( " & LTrim(Val(PC)) & ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        Rs3 = Nothing
        Rs3 = New ADODB.Recordset
        Rs3.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs3.RecordCount > 0 Then
            Rs3.MoveFirst()
            While Not Rs3.EOF
                SalNo = SalNo + 1
                Rs3.MoveNext()
            End While
        End If

        ' Footer detail rows for the party use partycode, not pcode, when their counterpart is
        ' looked up later.
        tbl = "select footerdetail.* from  footerdetail WHERE pcode IN ( " & LTrim(Val(PC)) & ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by [mdate],val(mno)"
        Rs6 = Nothing
        Rs6 = New ADODB.Recordset
        Rs6.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs6.RecordCount > 0 Then
            Rs6.MoveFirst()
        End If

        ''BEGIN IN MJOURNAL''''')
        tbl = "select mjournaldetail.* from  (mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO=MJOURNALDETAIL.MNO)where MJOURNALDETAIL.pcode IN  (" & LTrim(Val(PC)) & ") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"
        ' Mjournal detail lines for the party feed the fifth detail source.
        Rs8 = Nothing
        Rs8 = New ADODB.Recordset
        Rs8.Open(tbl, ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs8.RecordCount > 0 Then
            Rs8.MoveFirst()
        End If
        myform.MSHFlexGrid1.Rows = I + 1

        ' D walks from cdt1 to cdt2 inclusive, one day per pass. The opening balance, however, was
        ' computed up to the day before p_dt11.
        D = cdt1
        PAmtTot = 0
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "Op. Bal. :")
        ' A positive balance shows as Dr. and a negative one as Cr. with its sign removed. For
        ' example, 1500 prints "1500.00 Dr." and -250 prints "250.00 Cr.". A zero opening balance
        ' leaves the cell empty.
        If PcCredit > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
        ElseIf PcCredit < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
        End If

        I = I + 1


        ' Each day rewinds and fully scans every recordset, so the work grows with the number of
        ' days times the number of rows. Within a day, rows are grouped by source in a fixed
        ' order, not by time.
        While D <= cdt2

            Rs5 = Nothing
            TranType = " "
            FileName = " "
            C1 = 1

            ' The first pass covers the two inward sources, which store their date in sdate and
            ' their number in sno.
            Do While C1 <= 2
                If C1 = 1 Then

                    Rs5 = RsPurchase
                    TranType = "purchasedetail"
                    FileName = "PUR-"


                ElseIf C1 = 2 Then
                    Rs5 = RsTFDet
                    TranType = "transferindetail"
                    FileName = RsCompny.Fields("tinreportword").Value + "-"


                End If

                ' The rewind is needed because the previous day's scan left this recordset at EOF.
                If Rs5.RecordCount > 0 Then
                    Rs5.MoveFirst()
                End If

                While Not Rs5.EOF
                    ' Only rows whose stored date equals D exactly are posted on this day.
                    If Rs5.Fields("sdate").Value = D Then
                        Dim FrCredit As Double
                        ' The freight column is named only for party code 10. For other codes,
                        ' ParName keeps whatever value it last held.
                        If PC = 10 Then
                            ParName = "frieght"
                        Else
                        End If

                        ' Formatting and then converting back to Double rounds the amount to two
                        ' decimals. For example, 40.256 becomes 40.26.
                        FrCredit = Format(Rs5(ParName).Value, "########0.00")
                        ' Zero amounts add no grid row.
                        If FrCredit <> 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D, "dd/MM/yy"))
                            ' The filter stays on RsPty until the next entry replaces it. If no
                            ' party matches, the description cell stays blank.
                            RsPty.Filter = "pcode=" & Rs5.Fields("pcode").Value
                            If RsPty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RsPty.Fields("pname").Value) & "  (" & Val(Rs5.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, FileName & LTrim(Rs5.Fields("sno").Value))
                            ' For inward documents, a positive amount goes in column 3 and raises
                            ' the balance, while a negative amount goes in column 4 as a positive
                            ' figure and lowers it. With a balance of 100, freight of 30 gives 130
                            ' Dr., and freight of -30 gives 70 Dr.
                            If PC = 10 Then

                                If FrCredit > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, FrCredit)
                                    PCreditFreight = PCreditFreight + FrCredit
                                    PcCredit = PcCredit + FrCredit
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, FrCredit * -1)
                                    PcDebit = PcDebit + FrCredit * -1
                                    PcCredit = PcCredit - FrCredit * -1
                                End If

                            End If

                            ' After any entry, a zero balance prints as "0.00 Cr." because only a
                            ' strictly positive balance takes the Dr. branch.
                            If PcCredit > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs5.Fields("remarks").Value)
                            I = I + 1
                        End If

                    End If
                    Rs5.MoveNext()
                End While


                C1 = C1 + 1
            Loop

            Rs5 = Nothing
            TranType = " "
            FileName = " "

            C1 = 1

            ' The second pass covers sales, wholesale and transfers out, which use invdate and
            ' invno in place of sdate and sno.
            Do While C1 <= 3
                If C1 = 1 Then
                    Rs5 = RsSale
                    TranType = "saledetail"
                    FileName = "SALE-"
                ElseIf C1 = 2 Then

                    Rs5 = RsWholeSale
                    TranType = "wholesaledetail"
                    FileName = "WHL-"
                ElseIf C1 = 3 Then
                    Rs5 = RsTFRet
                    TranType = "transferoutdetail"
                    ' The transfer-out prefix comes from the PARAMETER row, so a changed report
                    ' word changes the references shown.
                    FileName = RsCompny.Fields("toutreportword").Value + "-"


                End If
                If Rs5.RecordCount > 0 Then
                    Rs5.MoveFirst()
                End If
                While Not Rs5.EOF
                    If Rs5.Fields("invdate").Value = D Then
                        Dim DrCredit As Double
                        If PC = 10 Then
                            ParName = "frieght"
                        Else
                        End If
                        DrCredit = Format(Rs5(ParName).Value, "########0.00")
                        If DrCredit <> 0 Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D, "dd/MM/yy"))


                            RsPty.Filter = "pcode=" & Rs5.Fields("pcode").Value
                            If RsPty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RsPty.Fields("pname").Value) & "  (" & Val(Rs5.Fields("gross").Value) & ")")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, FileName & LTrim(Rs5.Fields("invno").Value))
                            If PC = 10 Then

                                ' The signs here run opposite to inward documents: positive
                                ' freight goes in column 4 and lowers the balance, and negative
                                ' freight goes in column 3 and raises it.
                                If DrCredit > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, DrCredit)
                                    PcDebit = PcDebit + DrCredit
                                    PcCredit = PcCredit - DrCredit
                                    ' The unused amount column is cleared explicitly on this path.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, DrCredit * -1)
                                    PCreditFreight = PCreditFreight + DrCredit * -1
                                    PcCredit = PcCredit + DrCredit * -1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                End If
                            End If

                            If PcCredit > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs5.Fields("remarks").Value)
                            I = I + 1
                        End If
                    End If
                    Rs5.MoveNext()
                End While


                C1 = C1 + 1
            Loop


            If RsCredit.RecordCount > 0 Then
                RsCredit.MoveFirst()
            End If

            ' Credit notes are scanned after the trade documents. Their description starts "By -"
            ' and their reference starts "CDT-".
            While Not RsCredit.EOF
                If RsCredit.Fields("creditdate").Value = D Then
                    Dim DrCredit As Double
                    If PC = 10 Then
                        ' Credit notes read a column named freight, spelled differently from the
                        ' trade tables' frieght.
                        ParName = "freight"
                    Else
                    End If
                    DrCredit = Format(RsCredit(ParName).Value, "########0.00")
                    If DrCredit <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D, "dd/MM/yy"))

                        RsPty.Filter = "pcode=" & RsCredit.Fields("pcode").Value
                        If RsPty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RsPty.Fields("pname").Value) & "  (" & Val(RsCredit.Fields("gross").Value) & ")")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT-" & LTrim(RsCredit.Fields("creditno").Value))

                        If PC = 10 Then

                            ' A positive credit-note amount raises the balance in column 3. A
                            ' negative one goes to column 4, formatted to two decimals.
                            If DrCredit > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, DrCredit)
                                PCreditFreight = PCreditFreight + DrCredit
                                PcCredit = PcCredit + DrCredit
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, Format(DrCredit * -1, "########0.00"))
                                PcDebit = PcDebit + DrCredit * -1
                                PcCredit = PcCredit - DrCredit * -1
                            End If
                        End If
                        If PcCredit > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, RsCredit.Fields("remarks").Value)
                        I = I + 1
                    End If
                End If
                RsCredit.MoveNext()
            End While

            If RsDebit.RecordCount > 0 Then
                RsDebit.MoveFirst()
            End If

            While Not RsDebit.EOF
                ' Debit notes post their otheradj column with "To -" descriptions and "DBT-"
                ' references.
                If RsDebit.Fields("creditdate").Value = D Then
                    Dim DrCredit As Double
                    If PC = 10 Then
                        ParName = "otheradj"
                    Else
                    End If
                    DrCredit = Format(RsDebit(ParName).Value, "########0.00")
                    If DrCredit <> 0 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D, "dd/MM/yy"))

                        RsPty.Filter = "pcode=" & RsDebit.Fields("pcode").Value
                        If RsPty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(RsPty.Fields("pname").Value) & "  (" & Val(RsDebit.Fields("gross").Value) & ")")
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT-" & LTrim(RsDebit.Fields("creditno").Value))

                        If PC = 10 Then

                            ' A positive debit-note amount lowers the balance in column 4. A
                            ' negative one raises it in column 3.
                            If DrCredit > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, DrCredit)
                                PcDebit = PcDebit + DrCredit
                                PcCredit = PcCredit - DrCredit
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, DrCredit * -1)
                                PCreditFreight = PCreditFreight + DrCredit * -1
                                PcCredit = PcCredit + DrCredit * -1
                            End If
                        End If
                        If PcCredit > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, RsDebit.Fields("remarks").Value)
                        I = I + 1
                    End If
                End If
                RsDebit.MoveNext()
            End While

            Rs5 = Nothing
            TranType = " "
            FileName = " "
            TransType = " "
            ' C1 now selects five detail sources: money, journal, voucher, footer and mjournal.
            ' Each is paired with its header table name in TransType, except footer, which has no
            ' header, and mjournal, whose header is named "Mjournal".
            C1 = 1

            ''''''''BEGIN MONEY,JOURNAL,VOUCHER,'''''''''


            Do While C1 <= 5
                If C1 = 1 Then
                    Rs5 = Rs10
                    Rs1 = RsMoney
                    TranType = "moneydetail"
                    TransType = "[Money]"
                    FileName = "MRT-"
                ElseIf C1 = 2 Then
                    Rs5 = Rs3
                    Rs1 = Rsjournal
                    TranType = "journaldetail"
                    TransType = "Journal"
                    FileName = "JRL-"
                ElseIf C1 = 3 Then
                    Rs5 = Rs2
                    Rs1 = Rsvoucher
                    TranType = "voucherdetail"
                    TransType = "Voucher"
                    FileName = "VHR-"
                ElseIf C1 = 4 Then
                    ' Footer rows have no header table or prefix. Their counterpart lookup and
                    ' remarks are handled separately below.
                    Rs5 = Rs6
                    Rs1 = Nothing
                    TranType = "footerdetail"
                    TransType = ""
                    FileName = ""
                ElseIf C1 = 5 Then
                    Rs5 = Rs8
                    Rs1 = Nothing
                    TranType = "mjournaldetail"
                    TransType = "Mjournal"
                    FileName = ""
                End If
                If Rs5.RecordCount > 0 Then
                    Rs5.MoveFirst()
                End If
                While Not Rs5.EOF
                    If Rs5.Fields("mdate").Value = D Then
                        ' The queries already limit these rows to PC, so this check only repeats
                        ' that filter while matching each row to the day.
                        If Rs5.Fields("pcode").Value = PC Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(D, "dd/MM/yy"))
                            If C1 <> 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, FileName + LTrim(Rs5.Fields("mno").Value))
                            Else
                            End If

                            ' When the type field reads successfully, this overwrites the prefix
                            ' reference written just above for every source, leaving type, a
                            ' hyphen and the trimmed mno.
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Rs5.Fields("type").Value & "-" & LTrim(Rs5.Fields("mno").Value))
                            MNo = LTrim(Rs5.Fields("mno").Value)


                            ' For a DR line, the description names the party on the opposite side
                            ' of the same mno, taken from the first CR line by autoinc. Footer
                            ' lines instead match partycode on the same DR side. If no such line
                            ' exists, reading p2str fails and the description stays blank.
                            If UCase(Rs5.Fields("acctype").Value) = "DR" Then
                                Rs = Nothing
                                Rs = New ADODB.Recordset

                                If C1 <> 4 Then
                                    ' Single quotes in mno are doubled for the SQL literal, so O'1
                                    ' is sent as 'O''1'.
                                    Rs.Open("select " + TranType + ".pcode,party.pname as p2str from  " + TranType + " inner join party on " + TranType + ".pcode = party.pcode where mno ='" + Replace(LTrim(MNo), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc ", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
                                Else
                                    Rs.Open("select " + TranType + ".partycode,party.pname as p2str from  " + TranType + " inner join party on " + TranType + ".partycode = party.pcode where mno ='" + Replace(LTrim(MNo), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc ", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " & Rs.Fields("p2str").Value)

                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                ' DR amounts go in column 3, add to the column-3 total and raise
                                ' the balance.
                                PCreditFreight = PCreditFreight + Rs5.Fields("dramount").Value
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, Rs5.Fields("dramount").Value)
                                PcCredit = PcCredit + Rs5.Fields("dramount").Value
                            Else
                                ' Lines whose acctype is neither DR nor CR still get a row with
                                ' date and reference but no amounts, and the balance is unchanged.
                                If UCase(Rs5.Fields("acctype").Value) = "CR" Then

                                    Rs = Nothing
                                    Rs = New ADODB.Recordset

                                    If C1 <> 4 Then
                                        Rs.Open("select " + TranType + ".pcode,party.pname as p2str from  " + TranType + " inner join party on " + TranType + ".pcode = party.pcode where mno ='" + Replace(LTrim(MNo), "'", "''") + "' and ucase(acctype) = 'DR' order by autoinc ", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
                                    Else
                                        Rs.Open("select " + TranType + ".partycode,party.pname as p2str from  " + TranType + " inner join party on " + TranType + ".partycode = party.pcode where mno ='" + Replace(LTrim(MNo), "'", "''") + "' and ucase(acctype) = 'CR' order by autoinc ", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
                                    End If

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " & Rs.Fields("p2str").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, Rs5.Fields("cramount").Value)
                                    ' CR amounts go in column 4, add to PcDebit and lower the
                                    ' balance.
                                    PcDebit = PcDebit + Rs5.Fields("cramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")
                                    PcCredit = PcCredit - Rs5.Fields("cramount").Value

                                End If

                            End If


                            If PcCredit > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
                            End If


                            ' TransType names the header table to query by mno. Money stays
                            ' bracketed, as in the opening query.
                            If C1 <> 4 Then
                                Rs4 = Nothing
                                Rs4 = New ADODB.Recordset
                                Rs4.Open("select " + TransType + ".* from  " + TransType + " where mno='" + Replace(LTrim(Rs5.Fields("mno").Value), "'", "''") + "'", ADOCONN, ADODB.CursorTypeEnum.adOpenStatic)
                                If Rs4.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs4.Fields("narration").Value)
                                    ' When mop is not "C", column 8 shows the instrument details
                                    ' as "No. n Dt.dd/MM/yy, payee, bank C. Dt.dd/MM/yy", using
                                    ' mopno, mopdate, moppay, mopbank and cleardate.
                                    If Rs4.Fields("mop").Value <> "C" Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " + LTrim(RTrim(Rs4.Fields("mopno").Value)) + " Dt." + Format(Rs4.Fields("mopdate").Value, "dd/MM/yy") + ", " + LTrim(RTrim(Rs4.Fields("moppay").Value)) + ", " + LTrim(RTrim(Rs4.Fields("mopbank").Value)) + " C. Dt." + Format(Rs4.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If
                                End If
                            Else
                                ' Footer rows take their remarks directly, skipping a null value.
                                If Not IsDBNull(Rs5.Fields("remarks").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Rs5.Fields("remarks").Value)
                                End If
                            End If

                            I = I + 1
                        End If
                    End If
                    Rs5.MoveNext()

                End While
                C1 = C1 + 1
            Loop

            ' Only the date advances here. Every recordset is rewound again at the start of the
            ' next pass.
            D = D.AddDays(1)
        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        ' The first cell of the row just above the totals, which is the last entry or the
        ' opening-balance row, is shaded blue.
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Blue
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True

        ' Column totals exclude the opening balance, so the closing balance equals the opening
        ' balance plus the column-3 total minus the column-4 total. With an opening of 100, a
        ' column-3 total of 50 and a column-4 total of 80, the closing balance is 70 Dr.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, PcDebit)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, PCreditFreight)

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        ' The closing balance follows the same sign convention as the running balance, so zero
        ' prints "0.00 Cr.".
        If PcCredit > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit), "########0.00") + " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(PcCredit * -1), "########0.00") + " Cr.")
        End If
        I = I + 1

        ' The returned value equals the grid's row count, which is the index where a following
        ' section could start writing.
        V5Ledger_p = I
        ADOCONN.Close()

        ' The log entry records the form caption and at most the first 200 characters of Label3's
        ' text.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")
    End Function
#End Region


End Class
