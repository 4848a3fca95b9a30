Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Partial Public Class EvneVex

    Public Function V2Ledger_withp(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object

        ' With this in force, a failing query, a missing field or a null value does not stop the
        ' report; execution goes on with the next statement, so a row may be written with blank or
        ' leftover values.
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim cnl As New ADODB.Connection
        ' The module-level ADOStrcnn is set here so that the ReturnTaxBalance_p call below gets
        ' the same connection string as cnl.
        ADOStrcnn = Constring
        cnl.Open(Constring)

        Dim RstSM As New ADODB.Recordset
        Dim T_16 As New ADODB.Recordset
        ' Amounts are held as Double: dAmt4 carries one document's total, while dAmt3 and dAmt10
        ' carry one detail line's taxcal_p result.
        Dim dAmt3 As Double, dDisAmt As Double, dAmt6 As Double, dAmt1 As Double, dOrgMrp As Double, dAmt2 As Double
        Dim dAmt8 As Double, dTotBag As Double, dAmt9 As Double, dTotal As Double, dAmt4 As Double
        Dim bt As String, bu As String
        Dim iMoneyCnt As Integer, iJournalCnt As Integer, iRecCnt As Integer, iLoop As Integer, iPurCnt As Integer
        Dim iTinCnt As Integer, iPartyCnt As Integer, iDebitCnt As Integer, iCreditCnt As Integer, iVoucherCnt As Integer
        Dim I8 As Integer
        Dim dVal9 As Double
        Dim pdate1 As Date
        Dim dTotCr As Double = 0
        Dim dTotDr As Double = 0
        Dim dAmt11 As Double
        Dim ltot_dr As String, ltot_cr As String, stKLine As String, s_s1 As String
        Dim dAmt5 As Double, dAmt10 As Double, s_t1 As Double, s_t2 As Double, s_t3 As Double
        Dim s_prm As String, sPlusPos As String
        Dim lSchemeLen As Long
        Dim dtBaldt As Date
        Dim dTmpRate As Double

        Dim dc1 As New ADODB.Recordset, rsMop As New ADODB.Recordset, rsMoneyDet As New ADODB.Recordset
        Dim rsLookup As New ADODB.Recordset, rsHeader As New ADODB.Recordset, rsParty As New ADODB.Recordset
        Dim rsMoney As New ADODB.Recordset, rsVoucher As New ADODB.Recordset, rsJournal As New ADODB.Recordset
        Dim rsPurchase As New ADODB.Recordset, rsTransferIn As New ADODB.Recordset, rsWholesale As New ADODB.Recordset
        Dim rsTransferOut As New ADODB.Recordset, rsCredit As New ADODB.Recordset, rsSale As New ADODB.Recordset
        Dim rsVoucherDet As New ADODB.Recordset, rsJournalDet As New ADODB.Recordset, rsFooterDet As New ADODB.Recordset
        Dim rsMJournalDet As New ADODB.Recordset, rsDebit As New ADODB.Recordset, rsCompany As New ADODB.Recordset
        Dim rsSpare As New ADODB.Recordset
        Dim str_f(7) As String

        ' Party, money, voucher and journal are loaded whole as static cursors; rsParty is read
        ' later by setting its Filter to one party code before reading pname.
        bt = "SELECT * FROM Party" : rsParty = Nothing : rsParty = New ADODB.Recordset : rsParty.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        bt = "SELECT * FROM [money]" : rsMoney = Nothing : rsMoney = New ADODB.Recordset : rsMoney.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        bt = "SELECT * FROM voucher" : rsVoucher = Nothing : rsVoucher = New ADODB.Recordset : rsVoucher.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        bt = "SELECT * FROM journal" : rsJournal = Nothing : rsJournal = New ADODB.Recordset : rsJournal.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        'open recordset
        rsCompany = Nothing : rsCompany = New ADODB.Recordset
        rsCompany.Open("select * from company", cnl, ADODB.CursorTypeEnum.adOpenStatic)
        ' The first company record's yearfrom is the start date from which the opening balance is
        ' accumulated.
        dtBaldt = CDate(rsCompany.Fields("yearfrom").Value)

        ' The value returned for party PC between dtBaldt and p_dt11 seeds Balance; every later
        ' row adds its debit or subtracts its credit, so the last value is the closing balance.
        ' Positive means Dr., negative means Cr.
        Dim Balance As Double = ReturnTaxBalance_p(PC, dtBaldt, p_dt11, Nothing, ADOStrcnn)

        ' The grid is made visible before any rows are written to it.
        If (myform.MSHFlexGrid1.Visible = False) Then myform.MSHFlexGrid1.Visible = True

        ' Any # signs in the incoming date strings are stripped because each query wraps the dates
        ' in its own # signs as Access-style date literals; leaving them in would double the
        ' delimiters.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        iRecCnt = 0
        iPurCnt = 1

        ' Purchases are fetched for every party in the range, joined to PARTY for code and name,
        ' and ordered by date and then numeric sno, so same-day purchases print in number order.
        bt = "select purchase.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (purchase LEFT JOIN PARTY ON PARTY.PCODE=PURCHASE.PCODE) " & " where PURCHASE.sdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
                  "# order by PURCHASE.[sdate],val(PURCHASE.sno)"

        rsPurchase = Nothing : rsPurchase = New ADODB.Recordset : rsPurchase.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
            ' Walking to EOF counts the rows; the MoveFirst after the loop rewinds the cursor, and
            ' the day loop below rewinds it again before each scan.
            While (rsPurchase.EOF = False)
                iPurCnt = iPurCnt + 1

                rsPurchase.MoveNext()
            End While
        End If
        If rsPurchase.RecordCount > 0 Then rsPurchase.MoveFirst()

        iTinCnt = 0

        ' Only transfers flagged postinginaccount reach the ledger; the same flag filters
        ' transfer-outs, credit notes and debit notes.
        bt = "select transferin.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (transferin LEFT JOIN PARTY ON PARTY.PCODE =TRANSFERIN.PCODE) where TRANSFERIN.sdate between # " & p_Dt1 & _
                  " # and # " & p_Dt2 & "# and postinginaccount = true Order by TRANSFERIN.[sdate],val(TRANSFERIN.sno)"

        rsTransferIn = Nothing : rsTransferIn = New ADODB.Recordset : rsTransferIn.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsTransferIn.RecordCount > 0 Then
            rsTransferIn.MoveFirst()
            While (rsTransferIn.EOF = False)
                iRecCnt = iRecCnt + 1
                rsTransferIn.MoveNext()
            End While
        End If
        If rsTransferIn.RecordCount > 0 Then rsTransferIn.MoveFirst()

        ' Sales are ordered by autoinc within a date, not by invoice number as wholesale is below.
        bt = "select sale.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (sale LEFT JOIN PARTY ON PARTY.PCODE = SALE.PCODE) where SALE.invdate between # " & p_Dt1 & _
          " # and # " & p_Dt2 & "# order by SALE.[invdate],SALE.autoinc"
        rsSale = Nothing : rsSale = New ADODB.Recordset : rsSale.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsSale.RecordCount > 0 Then
            rsSale.MoveFirst()
            While (rsSale.EOF = False)
                iRecCnt = iRecCnt + 1
                rsSale.MoveNext()
            End While
        End If
        If rsSale.RecordCount > 0 Then rsSale.MoveFirst()

        iRecCnt = 0

        bt = "select wholesale.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (wholesale LEFT JOIN PARTY ON PARTY.PCODE =WHOLESALE.PCODE) where WHOLESALE.invdate between # " & p_Dt1 & _
   " # and # " & p_Dt2 & "# order by WHOLESALE.[invdate],WHOLESALE.[invno]"
        rsWholesale = Nothing : rsWholesale = New ADODB.Recordset : rsWholesale.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsWholesale.RecordCount > 0 Then
            rsWholesale.MoveFirst()
            While (rsWholesale.EOF = False)
                iRecCnt = iRecCnt + 1
                rsWholesale.MoveNext()
            End While
        End If
        If rsWholesale.RecordCount > 0 Then rsWholesale.MoveFirst()


        '  TRANSFEROUT
        dAmt5 = 0
        bt = "select transferout.*, PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (transferout LEFT JOIN PARTY ON PARTY.PCODE = TRANSFEROUT.PCODE) where TRANSFEROUT.invdate between # " & p_Dt1 & _
 " # and # " & p_Dt2 & "# and TRANSFEROUT.postinginaccount = true" & _
         " Order by TRANSFEROUT.[invdate],val(TRANSFEROUT.invno)"


        rsTransferOut = Nothing : rsTransferOut = New ADODB.Recordset : rsTransferOut.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsTransferOut.RecordCount > 0 Then
            rsTransferOut.MoveFirst()
            While (rsTransferOut.EOF = False)
                iRecCnt = iRecCnt + 1
                rsTransferOut.MoveNext()
            End While
        End If
        If rsTransferOut.RecordCount > 0 Then rsTransferOut.MoveFirst()

        iCreditCnt = 0
        ' Credit notes are matched on creditdate and creditno; the debit query below uses the same
        ' column names on the debit table.
        bt = "select credit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from ( credit LEFT JOIN PARTY ON PARTY.PCODE =CREDIT.PCODE) where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsCredit = Nothing : rsCredit = New ADODB.Recordset : rsCredit.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsCredit.RecordCount > 0 Then
            rsCredit.MoveFirst()
            While (rsCredit.EOF = False)
                iCreditCnt = iCreditCnt + 1
                rsCredit.MoveNext()
            End While
        End If
        If rsCredit.RecordCount > 0 Then rsCredit.MoveFirst()

        ' DEBIT
        iDebitCnt = 0
        bt = "select debit.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from ( debit LEFT JOIN PARTY ON PARTY.PCODE= DEBIT.PCODE) where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
            "# and postinginaccount = true order by [creditdate],val(creditno)"
        rsDebit = Nothing : rsDebit = New ADODB.Recordset : rsDebit.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsDebit.RecordCount > 0 Then
            rsDebit.MoveFirst()
            While (rsDebit.EOF = False)
                iDebitCnt = iDebitCnt + 1
                rsDebit.MoveNext()
            End While
        End If
        If rsDebit.RecordCount > 0 Then rsDebit.MoveFirst()


        iMoneyCnt = 0

        ' Unlike the stock documents, the money, voucher, journal, footer and mjournal detail
        ' queries restrict rows to party PC itself, so each returned line is a posting on this
        ' party's account.
        bt = "select moneydetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (moneydetail LEFT JOIN [MONEY] ON MONEYDETAIL.MNO = MONEY.MNO)" & _
       "LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE" & _
      " where MONEYDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
      "# and MONEYDETAIL.pcode = " & LTrim(Str(PC)) & " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno)"

        rsMoneyDet = Nothing : rsMoneyDet = New ADODB.Recordset : rsMoneyDet.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
        If rsMoneyDet.RecordCount > 0 Then
            rsMoneyDet.MoveFirst()
            While (rsMoneyDet.EOF = False)
                iMoneyCnt = iMoneyCnt + 1
                rsMoneyDet.MoveNext()
            End While
        End If
        If rsMoneyDet.RecordCount > 0 Then rsMoneyDet.MoveFirst()
        iVoucherCnt = 0
        bt = "select voucherdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (voucherdetail LEFT JOIN VOUCHER ON VOUCHER.MNO = VOUCHERDETAIL.MNO)" & _
       "LEFT JOIN PARTY ON PARTY.PCODE=VOUCHERDETAIL.PCODE " & _
        "where VOUCHERDETAIL.pcode IN (" & LTrim(Str(PC)) & _
        ") and  VOUCHERDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
"# order by VOUCHERDETAIL.mdate,VAL(VOUCHERDETAIL.mno)"

        rsVoucherDet = Nothing : rsVoucherDet = New ADODB.Recordset : rsVoucherDet.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

        If rsVoucherDet.RecordCount > 0 Then
            rsVoucherDet.MoveFirst()

            While (rsVoucherDet.EOF = False)
                iVoucherCnt = iVoucherCnt + 1

                rsVoucherDet.MoveNext()
            End While
        End If

        If rsVoucherDet.RecordCount > 0 Then rsVoucherDet.MoveFirst()
        iJournalCnt = 0

        bt = "select journaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (journaldetail LEFT JOIN JOURNAL ON JOURNAL.MNO = JOURNALDETAIL.MNO)" & _
   "LEFT JOIN PARTY ON PARTY.PCODE=JOURNALDETAIL.PCODE " & _
     "WHERE JOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & _
        ") and  JOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
        "# order by JOURNALDETAIL.[mdate],val(JOURNALDETAIL.mno)"
        rsJournalDet = Nothing : rsJournalDet = New ADODB.Recordset : rsJournalDet.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

        If rsJournalDet.RecordCount > 0 Then
            rsJournalDet.MoveFirst()

            While (rsJournalDet.EOF = False)
                iVoucherCnt = iVoucherCnt + 1

                rsJournalDet.MoveNext()
            End While
        End If

        If rsJournalDet.RecordCount > 0 Then rsJournalDet.MoveFirst()

        ' Footer lines carry a type column, used later as their reference prefix, and a partycode
        ' column, used to find the contra party.
        bt = "select footerdetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (footerdetail LEFT JOIN PARTY ON PARTY.PCODE=FOOTERDETAIL.PCODE )where FOOTERDETAIL.pcode IN (" & LTrim(Str(PC)) & _
                        ") and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
                    "# order by [mdate],val(mno)"

        rsFooterDet = Nothing : rsFooterDet = New ADODB.Recordset : rsFooterDet.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

        If rsFooterDet.RecordCount > 0 Then
            rsFooterDet.MoveFirst()

        End If

        bt = "select mjournaldetail.*,PARTY.PCODE AS PCODE, PARTY.PNAME AS PNAME from  (Mjournaldetail LEFT JOIN MJOURNAL ON MJOURNAL.MNO = MJOURNALDETAIL.MNO)" & _
   "LEFT JOIN PARTY ON PARTY.PCODE=MJOURNALDETAIL.PCODE " & _
    "where MJOURNALDETAIL.pcode IN (" & LTrim(Str(PC)) & _
") and  MJOURNALDETAIL.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & _
"# order by MJOURNALDETAIL.[mdate],val(MJOURNALDETAIL.mno)"

        rsMJournalDet = Nothing : rsMJournalDet = New ADODB.Recordset : rsMJournalDet.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

        If rsMJournalDet.RecordCount > 0 Then
            rsMJournalDet.MoveFirst()

        End If

        ' The party's own name is read into bu; LTrim(Str(Val(PC))) gives a bare number with no
        ' leading space for the SQL.
        bt = "select pname from party where pcode = " & LTrim(Str(Val(PC)))
        RstSM = Nothing : RstSM = New ADODB.Recordset : RstSM.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

        iPartyCnt = 0 : iPartyCnt = RstSM.RecordCount
        If iPartyCnt > 0 Then

            bu = RstSM.Fields("pname").Value
        End If
        ' The day cursor starts at cdt1; the While below runs until it passes cdt2, one day per
        ' pass.
        pdate1 = cdt1
        dAmt11 = 0

        ' The grid is set to exactly I + 1 rows so that row I, supplied by the caller, becomes the
        ' opening balance row; every later row is added with Rows + 1 just before it is filled.
        myform.MSHFlexGrid1.Rows = I + 1

        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1

        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.TextMatrix(I, 1) = "OP BALANCE : "
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 8


        myform.MSHFlexGrid1.cellfontbold = True

        ' Zero or positive shows as Dr., negative shows as Cr. with the sign removed; for example,
        ' -250.5 formats as 250.50 Cr. through the ########0.00 pattern.
        If (Balance >= 0) Then
            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."
        ElseIf (Balance < 0) Then
            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."
        End If

        I = I + 1
        ' Each day rescans every recordset from its first record and prints only rows whose date
        ' equals pdate1. Output is therefore grouped by day, and within a day by kind: purchases,
        ' transfer-ins, sales, wholesale, transfer-outs, credit notes, debit notes, then money,
        ' journal, voucher, footer and mjournal lines. A 30-day range scans each recordset 30
        ' times.
        While (pdate1 <= cdt2)

            dc1 = Nothing : stKLine = " " : ltot_cr = " "

            ' Purchases and transfer-ins share one body: dc1 points to the header recordset,
            ' stKLine names its detail table and ltot_cr is the prefix for the reference column.
            For iLoop = 1 To 2

                If iLoop = 1 Then
                    dc1 = rsPurchase : stKLine = "purchasedetail" : ltot_cr = "PUR-"
                ElseIf iLoop = 2 Then
                    dc1 = rsTransferIn : stKLine = "transferindetail" : ltot_cr = "TIN-"
                End If

                dAmt3 = 0
                If dc1.RecordCount > 0 Then dc1.MoveFirst()


                While dc1.EOF = False
                    dAmt4 = 0
                    ' The header date is compared to the day with =, so only headers whose sdate
                    ' equals pdate1 are taken on this pass.
                    If dc1.Fields("sdate").Value = pdate1 Then

                        ' Detail lines are fetched by sno; doubling single quotes keeps an
                        ' apostrophe in the number from ending the SQL string literal.
                        bt = "select " & stKLine & ".* from  " & stKLine & " where sno ='" & Replace(LTrim(dc1.Fields("sno").Value), "'", "''") & "'"
                        T_16 = Nothing : T_16 = New ADODB.Recordset : T_16.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

                        If T_16.RecordCount > 0 Then
                            T_16.MoveFirst()
                            While (T_16.EOF = False)
                                dTotal = CDbl(T_16.Fields("total").Value)
                                dDisAmt = CDbl(T_16.Fields("discountamount").Value)
                                dAmt1 = 0
                                dAmt9 = 0
                                dAmt2 = dTotal
                                dAmt1 = dAmt2
                                dAmt3 = 0
                                dTotBag = 0
                                dAmt8 = 0
                                dAmt6 = 0
                                dOrgMrp = 0
                                dOrgMrp = CDbl(T_16.Fields("orgmrp").Value)

                                ' orgmrp takes priority as the rate passed to taxcal_p, and a zero
                                ' orgmrp falls back to mrp; for example, orgmrp 0 and mrp 45 give
                                ' dTmpRate 45.
                                If (Not (dOrgMrp = 0)) Then
                                    dTmpRate = dOrgMrp
                                Else
                                    dTmpRate = CDbl(T_16.Fields("mrp").Value)
                                End If

                                ' taxcal_p receives the purchase rate, the MRP, billed and free
                                ' quantity, discount percent, tax percent, excise plus CST
                                ' suffered as one value, and the party code; its result for this
                                ' line is added into dAmt4, the document's amount.
                                dAmt3 = taxcal_p(T_16.Fields("purchaserate").Value, dTmpRate, T_16.Fields("qtybilled").Value, _
                                                  Val(T_16.Fields("qtyfree").Value & ""), Val(T_16.Fields("discountper").Value & ""), _
                                                   T_16.Fields("taxper").Value, (Val(T_16.Fields("excise").Value & "") + Val(T_16.Fields("cstsuffered").Value & "")), PC, _
                                                  0, 0, Nothing, Constring)


                                dAmt4 = dAmt4 + dAmt3
                                T_16.MoveNext()
                            End While
                            ' The detail recordset is closed and released after each document, so
                            ' T_16 is opened afresh for the next header.
                            If Not IsNothing(T_16) Then
                                If T_16.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    T_16.Close()
                                End If
                                T_16 = Nothing
                            End If
                        End If


                        ' Only a document whose summed amount is above zero gets a row, so a
                        ' purchase whose lines all compute to zero or less stays out of both the
                        ' grid and the balance.
                        If dAmt4 > 0 Then


                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(pdate1, "dd/MM/yy")

                            ' Filtering the cached party table makes its current record the
                            ' document's party, so pname below is that party's name.
                            rsParty.Filter = "pcode=" & dc1.Fields("pcode").Value

                            ' Purchases and transfer-ins are written as By entries with the
                            ' header's invamt in brackets, and the computed amount goes in debit
                            ' column 6.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rsParty.Fields("pname").Value)) & " ( " & Val(dc1.Fields("invamt").Value) & " )"
                            myform.MSHFlexGrid1.TextMatrix(I, 2) = ltot_cr & LTrim(RTrim(dc1.Fields("sno").Value))

                            myform.MSHFlexGrid1.TextMatrix(I, 6) = dAmt4

                            dTotDr = dTotDr + dAmt4
                            ' Purchase-side amounts raise Balance. A running row shows Dr. only
                            ' when the balance is strictly above zero, so a balance of exactly 0
                            ' shows 0.00 Cr. here, unlike the opening and closing rows.
                            Balance = Balance + dAmt4

                            If Balance > 0 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."
                            End If

                            myform.MSHFlexGrid1.TextMatrix(I, 9) = dc1.Fields("remarks").Value : I = I + 1

                        End If
                    End If
                    dc1.MoveNext()
                End While

                dc1 = Nothing : stKLine = " " : ltot_cr = " "
            Next iLoop

            ' SALE
            ' WHOLESALE
            ' TRANSFEROUT

            dc1 = Nothing : stKLine = " " : ltot_cr = " "

            ' Sales, wholesale and transfer-outs share one body, keyed by invno and invdate
            ' instead of sno and sdate.
            For iLoop = 1 To 3

                If iLoop = 1 Then
                    dc1 = rsSale : stKLine = "saledetail" : ltot_cr = "SALE-"
                ElseIf iLoop = 2 Then
                    dc1 = rsWholesale : stKLine = "wholesaledetail" : ltot_cr = "WHL-"
                ElseIf iLoop = 3 Then
                    dc1 = rsTransferOut : stKLine = "transferoutdetail" : ltot_cr = "TOUT-"
                End If


                If dc1.RecordCount > 0 Then dc1.MoveFirst()

                While dc1.EOF = False
                    dAmt4 = 0
                    If dc1.Fields("invdate").Value = pdate1 Then
                        bt = "select " & stKLine & ".* from  " & stKLine & " where invno ='" & Replace(LTrim(dc1.Fields("invno").Value), "'", "''") & "'"
                        T_16 = Nothing : T_16 = New ADODB.Recordset : T_16.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)


                        If T_16.RecordCount > 0 Then
                            T_16.MoveFirst()
                            While (T_16.EOF = False)
                                dOrgMrp = 0
                                dOrgMrp = CDbl(T_16.Fields("orgmrp").Value)

                                If (Not (dOrgMrp = 0)) Then
                                    dTmpRate = dOrgMrp
                                Else
                                    dTmpRate = CDbl(T_16.Fields("mrp").Value)
                                End If

                                ' For outward documents, taxcal_p gets rate, quantity and free
                                ' quantity, with 0 in the excise position and disfornet plus
                                ' discountrs passed together in the tenth argument.
                                dAmt3 = taxcal_p(T_16.Fields("rate").Value, dTmpRate, T_16.Fields("quantity").Value, Val(T_16.Fields("freequantity").Value & ""), Val(T_16.Fields("discountper").Value & ""), T_16.Fields("taxper").Value, 0, PC, _
                                0, (Val(T_16.Fields("disfornet").Value & "") + Val(T_16.Fields("discountrs").Value & "")), Nothing, Constring)



                                dAmt4 = dAmt4 + dAmt3
                                T_16.MoveNext()
                            End While
                            If Not IsNothing(T_16) Then
                                If T_16.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    T_16.Close()
                                End If
                                T_16 = Nothing
                            End If
                        End If


                        If dAmt4 > 0 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(pdate1, "dd/MM/yy")

                            rsParty.Filter = "pcode=" & dc1.Fields("pcode").Value

                            ' Outward documents print as To entries with gross in brackets; the
                            ' amount goes in credit column 7 and column 6 is cleared.
                            myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(RTrim(rsParty.Fields("pname").Value)) & " ( " & Val(dc1.Fields("gross").Value) & " )"

                            myform.MSHFlexGrid1.TextMatrix(I, 2) = ltot_cr & LTrim(RTrim(dc1.Fields("invno").Value))
                            myform.MSHFlexGrid1.TextMatrix(I, 7) = dAmt4

                            dTotCr = dTotCr + dAmt4
                            myform.MSHFlexGrid1.TextMatrix(I, 6) = ""

                            ' Outward amounts lower Balance; for example, a balance of 1000 and an
                            ' invoice of 1200 leave -200, shown as 200.00 Cr.
                            Balance = Balance - dAmt4

                            If Balance > 0 Then

                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."

                            Else

                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."


                            End If

                            myform.MSHFlexGrid1.TextMatrix(I, 9) = dc1.Fields("remarks").Value : I = I + 1

                        End If

                    End If
                    dc1.MoveNext()
                End While

                dc1 = Nothing : stKLine = " " : ltot_cr = " "
            Next iLoop

            ' CREDIT
            If rsCredit.RecordCount > 0 Then rsCredit.MoveFirst()
            ' Credit notes are handled inline: each detail line's effective rate is worked out
            ' from its status before taxcal_p turns it into an amount.
            While (rsCredit.EOF = False)

                If rsCredit.Fields("creditdate").Value = pdate1 Then
                    dAmt4 = 0 : dAmt10 = 0

                    bt = "select creditdetail.* from  creditdetail where creditno ='" & Replace(LTrim(rsCredit.Fields("creditno").Value), "'", "''") & "'"
                    T_16 = Nothing : T_16 = New ADODB.Recordset : T_16.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
                    If T_16.RecordCount > 0 Then
                        T_16.MoveFirst()
                        While (T_16.EOF = False)

                            ' For status F, B or E, the per-unit rate comes from rate1 spread over
                            ' any free goods in the scheme; status P uses rate2 minus rate1. Any
                            ' other status leaves dVal9 at the value it already held.
                            If (T_16.Fields("status").Value = "F" Or T_16.Fields("status").Value = "B" Or _
                                T_16.Fields("status").Value = "E") Then
                                s_prm = T_16.Fields("scheme").Value & ""
                                If s_prm = "" Or InStr(s_prm, "+") = 0 Then

                                    dAmt9 = T_16.Fields("rate1").Value * T_16.Fields("quantity").Value
                                Else
                                    ' A scheme is read as paid+free. For example, 10+2 with rate1
                                    ' 50 and quantity 12: the plus is at position 3, s_t1 is 10,
                                    ' s_t2 is 2, s_t3 is 12, dAmt9 = 10 * 50 / 12 * 12 = 500, and
                                    ' dVal9 = 500 / 12, about 41.67 per unit.
                                    sPlusPos = InStr(s_prm, "+")
                                    lSchemeLen = Len(LTrim(RTrim(s_prm)))

                                    s_t1 = Val(Mid(s_prm, 1, sPlusPos - 1))
                                    s_t2 = Val(Mid(s_prm, sPlusPos + 1, lSchemeLen))
                                    s_t3 = s_t1 + s_t2
                                    dAmt9 = ((s_t1) * T_16.Fields("rate1").Value / _
                                                s_t3) * T_16.Fields("quantity").Value
                                End If

                                ' Dividing the total by quantity turns it back into a per-unit
                                ' rate; with no scheme this is simply rate1.
                                dVal9 = dAmt9 / T_16.Fields("quantity").Value

                            ElseIf T_16.Fields("status").Value = "P" Then
                                dVal9 = T_16.Fields("rate2").Value - T_16.Fields("rate1").Value
                            End If

                            dOrgMrp = 0
                            dOrgMrp = CDbl(T_16.Fields("orgmrp").Value)

                            If (Not (dOrgMrp = 0)) Then
                                dTmpRate = dOrgMrp
                            Else
                                dTmpRate = CDbl(T_16.Fields("mrp").Value)
                            End If

                            ' Credit-note lines pass taxtype where purchase and sale lines pass
                            ' taxper.
                            dAmt10 = taxcal_p(dVal9, dTmpRate, T_16.Fields("quantity").Value, _
                            Val(T_16.Fields("quantityfree").Value & ""), Val(T_16.Fields("discountper").Value & ""), T_16.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)


                            ' I8 counts detail lines with a non-zero amount and dAmt4 sums them;
                            ' both are tested before a row is written.
                            If dAmt10 <> 0 Then
                                I8 = I8 + 1
                                dAmt4 = dAmt4 + dAmt10
                            End If
                            T_16.MoveNext()

                        End While
                    End If
                    ' The detail recordset is closed after each credit note, before the next one
                    ' is opened.
                    If T_16.State = ADODB.ObjectStateEnum.adStateOpen Then T_16.Close()


                    ' A credit note needs at least one counted line and a non-zero sum; unlike
                    ' purchases, a negative total still produces a row.
                    If I8 > 0 And dAmt4 <> 0 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(pdate1, "dd/MM/yy")
                        rsParty.Filter = "pcode=" & rsCredit.Fields("pcode").Value

                        ' Credit notes print as By entries with gross in brackets, and their
                        ' amount is added to the debit total and to Balance.
                        myform.MSHFlexGrid1.TextMatrix(I, 1) = "By - " & LTrim(RTrim(rsParty.Fields("pname").Value)) & " ( " & Val(rsCredit.Fields("gross").Value) & " )"

                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "CDT - " & LTrim(RTrim(rsCredit.Fields("creditno").Value))

                        myform.MSHFlexGrid1.TextMatrix(I, 6) = dAmt4
                        dTotDr = dTotDr + dAmt4
                        myform.MSHFlexGrid1.TextMatrix(I, 7) = ""

                        Balance = Balance + dAmt4

                        If Balance > 0 Then

                            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."

                        Else

                            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."


                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 9) = rsCredit.Fields("remarks").Value : I = I + 1

                    End If

                End If

                rsCredit.MoveNext()

            End While

            ' DEBIT
            If rsDebit.RecordCount > 0 Then rsDebit.MoveFirst()
            While (rsDebit.EOF = False)

                If rsDebit.Fields("creditdate").Value = pdate1 Then
                    dAmt4 = 0 : dAmt10 = 0

                    ' I8 is reset here so each debit note's line count starts from zero.
                    I8 = 0
                    bt = "select debitdetail.* from  debitdetail where creditno ='" & Replace(LTrim(rsDebit.Fields("creditno").Value), "'", "''") & "'"
                    T_16 = Nothing : T_16 = New ADODB.Recordset : T_16.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)
                    If T_16.RecordCount > 0 Then
                        T_16.MoveFirst()
                        While (T_16.EOF = False)

                            If (T_16.Fields("status").Value = "F" Or T_16.Fields("status").Value = "B" Or _
                                T_16.Fields("status").Value = "E") Then
                                s_prm = T_16.Fields("scheme").Value & ""
                                If s_prm = "" Or InStr(s_prm, "+") = 0 Then

                                    dAmt9 = T_16.Fields("rate1").Value * T_16.Fields("quantity").Value
                                Else
                                    sPlusPos = InStr(s_prm, "+")
                                    lSchemeLen = Len(LTrim(RTrim(s_prm)))

                                    s_t1 = Val(Mid(s_prm, 1, sPlusPos - 1))
                                    s_t2 = Val(Mid(s_prm, sPlusPos + 1, lSchemeLen))
                                    s_t3 = s_t1 + s_t2
                                    dAmt9 = ((s_t1) * T_16.Fields("rate1").Value / _
                                                s_t3) * T_16.Fields("quantity").Value
                                End If

                                dVal9 = dAmt9 / T_16.Fields("quantity").Value

                            ElseIf T_16.Fields("status").Value = "P" Then
                                dVal9 = T_16.Fields("rate2").Value - T_16.Fields("rate1").Value
                            End If

                            dOrgMrp = 0
                            dOrgMrp = CDbl(T_16.Fields("orgmrp").Value)

                            If (Not (dOrgMrp = 0)) Then
                                dTmpRate = dOrgMrp
                            Else
                                dTmpRate = CDbl(T_16.Fields("mrp").Value)
                            End If

                            dAmt10 = taxcal_p(dVal9, dTmpRate, T_16.Fields("quantity").Value, _
                            Val(T_16.Fields("quantityfree").Value & ""), Val(T_16.Fields("discountper").Value & ""), T_16.Fields("taxtype").Value, 0, PC, 0, 0, Nothing, Constring)


                            If dAmt10 <> 0 Then
                                I8 = I8 + 1
                                dAmt4 = dAmt4 + dAmt10
                            End If
                            T_16.MoveNext()

                        End While
                    End If
                    If T_16.State = ADODB.ObjectStateEnum.adStateOpen Then T_16.Close()


                    ' Debit notes mirror credit notes, but they post to credit column 7 and
                    ' subtract from Balance.
                    If I8 > 0 And dAmt4 <> 0 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(pdate1, "dd/MM/yy")
                        rsParty.Filter = "pcode=" & rsDebit.Fields("pcode").Value

                        myform.MSHFlexGrid1.TextMatrix(I, 1) = "To - " & LTrim(RTrim(rsParty.Fields("pname").Value)) & " ( " & Val(rsDebit.Fields("gross").Value) & " )"

                        myform.MSHFlexGrid1.TextMatrix(I, 2) = "DBT - " & LTrim(RTrim(rsDebit.Fields("creditno").Value))

                        myform.MSHFlexGrid1.TextMatrix(I, 7) = dAmt4
                        dTotCr = dTotCr + dAmt4
                        myform.MSHFlexGrid1.TextMatrix(I, 6) = ""

                        Balance = Balance - dAmt4

                        If Balance > 0 Then

                            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."

                        Else

                            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."


                        End If
                        myform.MSHFlexGrid1.TextMatrix(I, 9) = rsDebit.Fields("remarks").Value : I = I + 1

                    End If

                End If

                rsDebit.MoveNext()

            End While

            ' MONEY
            ' JOURNAL
            ' VOUCHER
            ' FOOTER
            ' MJOURNAL
            dc1 = Nothing : stKLine = " " : ltot_cr = " " : ltot_dr = " "
            ' The five accounting detail sets share one body: ltot_dr names the header table read
            ' for narration and payment details, and ltot_cr is the reference prefix. Footer
            ' lines, iLoop 4, have no header table and take their prefix from their own type
            ' column.
            For iLoop = 1 To 5
                If iLoop = 1 Then
                    dc1 = rsMoneyDet : stKLine = "moneydetail" : ltot_dr = "[Money]" : ltot_cr = "MRT-"
                ElseIf iLoop = 2 Then
                    dc1 = rsJournalDet : stKLine = "journaldetail" : ltot_dr = "Journal" : ltot_cr = "JRL-"
                ElseIf iLoop = 3 Then
                    dc1 = rsVoucherDet : stKLine = "voucherdetail" : ltot_dr = "Voucher" : ltot_cr = "VHR-"
                ElseIf iLoop = 4 Then
                    dc1 = rsFooterDet : stKLine = "footerdetail" : ltot_dr = "" : ltot_cr = ""
                ElseIf iLoop = 5 Then
                    dc1 = rsMJournalDet : stKLine = "mjournaldetail" : ltot_dr = "Mjournal" : ltot_cr = ""
                End If

                If dc1.RecordCount > 0 Then dc1.MoveFirst()

                While dc1.EOF = False
                    If dc1.Fields("mdate").Value = pdate1 Then

                        ' Rows are checked again against PC so that only this party's postings are
                        ' printed.
                        If (dc1.Fields("pcode").Value = PC) Then

                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(I, 0) = Format(pdate1, "dd/MM/yy")
                            ' The reference column is the prefix plus mno, for example MRT-12;
                            ' footer lines use their type, a hyphen, then mno.
                            If iLoop <> 4 Then
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = ltot_cr & LTrim(dc1.Fields("mno").Value)
                            Else
                                myform.MSHFlexGrid1.TextMatrix(I, 2) = dc1.Fields("type").Value & "-" & LTrim(dc1.Fields("mno").Value)
                            End If

                            s_s1 = Replace(LTrim(dc1.Fields("mno").Value), "'", "''")
                            ' A DR line on this party adds dramount to the debit column and to
                            ' Balance, and a CR line subtracts cramount through the credit column.
                            ' A line with any other acctype still gets a row and a balance, but no
                            ' amount.
                            If UCase(dc1.Fields("acctype").Value) = "DR" Then
                                ' BY DR PARTY
                                If iLoop <> 4 Then
                                    ' For money, journal, voucher and mjournal, the contra party
                                    ' is the first line of the same mno with the opposite acctype,
                                    ' in autoinc order; footer lines look up partycode on lines
                                    ' with the same acctype instead.
                                    bt = "select " & stKLine & ".pcode,party.pname as p2str from  " & stKLine & " inner join party on " & stKLine & ".pcode = party.pcode where mno ='" & LTrim(s_s1) & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else
                                    bt = "select " & stKLine & ".partycode,party.pname as p2str from  " & stKLine & " inner join party on " & stKLine & ".partycode = party.pcode where mno ='" & LTrim(s_s1) & "' and ucase(acctype) = 'DR' order by autoinc"

                                End If
                                RstSM = Nothing : RstSM = New ADODB.Recordset : RstSM.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)


                                ' Only the first contra row's name is shown, as To name, for a
                                ' debit to this party.
                                myform.MSHFlexGrid1.TextMatrix(I, 1) = "To " & RstSM.Fields("p2str").Value

                                myform.MSHFlexGrid1.TextMatrix(I, 7) = ""

                                dTotDr = dTotDr + dc1.Fields("dramount").Value

                                myform.MSHFlexGrid1.TextMatrix(I, 6) = dc1.Fields("dramount").Value

                                Balance = Balance + dc1.Fields("dramount").Value


                            Else

                                If UCase(dc1.Fields("acctype").Value) = "CR" Then 'BY CR PARTY

                                    If iLoop <> 4 Then

                                        bt = "select " & stKLine & ".pcode,party.pname as p2str from  " & stKLine & " inner join party on " & stKLine & ".pcode = party.pcode where mno ='" & LTrim(s_s1) & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        bt = "select " & stKLine & ".partycode,party.pname as p2str from  " & stKLine & " inner join party on " & stKLine & ".partycode = party.pcode where mno ='" & LTrim(s_s1) & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If
                                    RstSM = Nothing : RstSM = New ADODB.Recordset : RstSM.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

                                    ' By name marks a credit to this party, again using the first
                                    ' contra row found.
                                    myform.MSHFlexGrid1.TextMatrix(I, 1) = "By " & RstSM.Fields("p2str").Value

                                    myform.MSHFlexGrid1.TextMatrix(I, 7) = dc1.Fields("cramount").Value
                                    dTotCr = dTotCr + dc1.Fields("cramount").Value

                                    myform.MSHFlexGrid1.TextMatrix(I, 6) = ""
                                    Balance = Balance - dc1.Fields("cramount").Value


                                End If
                            End If


                            If Balance > 0 Then

                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."


                            Else

                                myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."


                            End If

                            ' The header table named in ltot_dr is read by mno, and its narration
                            ' fills column 9.
                            If iLoop <> 4 Then
                                bt = "select " & ltot_dr & ".* from  " & ltot_dr & " where mno='" & Replace(LTrim(dc1.Fields("mno").Value), "'", "''") & "'"
                                rsHeader = Nothing
                                rsHeader = New ADODB.Recordset
                                rsHeader.Open(bt, cnl, ADODB.CursorTypeEnum.adOpenStatic)

                                If rsHeader.RecordCount > 0 Then

                                    myform.MSHFlexGrid1.TextMatrix(I, 9) = rsHeader.Fields("narration").Value

                                    ' When mop is anything other than C, column 11 lists the
                                    ' instrument number and its date, moppay, the bank and the
                                    ' clearing date, with dates as dd/MM/yy.
                                    If rsHeader.Fields("mop").Value <> "C" Then

                                        myform.MSHFlexGrid1.TextMatrix(I, 11) = "No. " & LTrim(RTrim(rsHeader.Fields("mopno").Value)) & " Dt." & Format(rsHeader.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rsHeader.Fields("moppay").Value)) & ", " & LTrim(RTrim(rsHeader.Fields("mopbank").Value)) & " C. Dt." & Format(rsHeader.Fields("cleardate").Value, "dd/MM/yy")

                                    End If
                                End If

                            Else
                                ' Footer lines have no header, so their own remarks are used.
                                myform.MSHFlexGrid1.TextMatrix(I, 9) = dc1.Fields("remarks").Value

                            End If

                            I = I + 1

                        End If
                    End If
                    dc1.MoveNext()
                End While
            Next iLoop

            ' AddDays moves to the next calendar day; the loop ends once pdate1 passes cdt2.
            pdate1 = pdate1.AddDays(1)

        End While

        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = I - 1
        myform.MSHFlexGrid1.Col = 0
        ' Column 0 of the row above the totals gets a blue background.
        myform.MSHFlexGrid1.CellBackColor = Color.Blue
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 1

        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.TextMatrix(I, 1) = "TOTAL : "

        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 7


        myform.MSHFlexGrid1.CellFontBold = True

        ' The totals row shows the credit sum in column 7 and the debit sum in column 6, both
        ' unformatted, with the closing balance in column 8.
        myform.MSHFlexGrid1.TextMatrix(I, 7) = dTotCr
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 6


        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.TextMatrix(I, 6) = dTotDr
        myform.MSHFlexGrid1.Row = I
        myform.MSHFlexGrid1.Col = 8


        myform.MSHFlexGrid1.CellFontBold = True

        ' The closing balance uses the same rule as the opening row, so exactly zero shows as 0.00
        ' Dr.
        If (Balance >= 0) Then
            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance), "########0.00") & " Dr."
        Else
            myform.MSHFlexGrid1.TextMatrix(I, 8) = Format(Val(Balance * -1), "########0.00") & " Cr."
        End If


        ' Label3 keeps its font face and size but becomes bold; the caption and label then show
        ' the report name and the cdt1 to cdt2 range.
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), Drawing.FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        myform.Label3.Text = "Ledger With Product Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The connection is closed once all grid rows have been written.
        cnl.Close()
        ' The return value is the totals row index, which tells the caller where the report ends
        ' in the grid.
        V2Ledger_withp = I
        ' The user log gets the form caption and at most the first 200 characters of the label
        ' text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), "", "")

    End Function
End Class
