' Builds a ledger for one party code into myform.MSHFlexGrid1, starting at grid row I, and returns
' the grid's final row count. After reading the party's accounttype and an opening balance from
' ReturnBalance_p, it preloads date-range recordsets: purchase, transfer-in and debit documents
' for type 12, sale, wholesale, transfer-out and credit documents for type 13, and the party's
' money, journal, voucher, footer and mjournal detail lines for every type. A day loop from cdt1
' to cdt2 then writes the type-specific documents, followed by the detail lines. Total carries the
' running balance, and CBT and CST carry the debit and credit totals. cdt1 and cdt2 are read here
' but not set, so they must already hold the loop bounds.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class EvneVex

    Public Function VLedger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, ByVal I As Integer) As Object
        ' A failing statement falls through to the next one. Only the connection Open below checks
        ' Err explicitly.
        On Error Resume Next
        Dim clsPmsLogError As New clsPmsErrorLog

        Dim objConn As New ADODB.Connection

        ADOStrcnn = Constring

        objConn.Open(Constring)
        ' A failed connection is reported to the user, and the function returns Nothing before
        ' anything is written to the grid.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If

        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs21 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs31 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs41 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs51 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs61 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim Ors1 As New ADODB.Recordset
        Dim Ors As New ADODB.Recordset

        Dim PartyType As String
        Dim PartyName As String
        Dim job As Integer
        Dim JRL As Integer
        Dim RCDT As Integer
        Dim Vch As Integer
        Dim Ftr As Integer
        Dim WJrl As Integer
        Dim TI As Integer

        Dim CUrr As Integer
        Dim dAte1 As Date
        Dim strb As String
        Dim Total As Double
        Dim TSUM As Double
        Dim Sstr As String
        Dim PSTR As String
        Dim SnStr As String
        Dim TblStr As String
        Dim MnoStr As String
        Dim dRSUM As Double
        Dim CBT As Double
        Dim CST As Double
        Dim Srs As Integer
        Dim StrArr(7) As String

        Dim RsPram As New ADODB.Recordset

        ' Any '#' wrappers are removed because every date filter below adds its own # delimiters.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' The first PARAMETER row supplies the tinreportword and toutreportword prefixes used for
        ' transfer references in the day loop.
        strb = "SELECT * FROM PARAMETER"
        RsPram = Nothing
        RsPram = New ADODB.Recordset
        RsPram.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

        ' rs16 first confirms that the party exists and yields its name and accounttype. It is
        ' then reopened over the whole Party table so that later rows can look up any document's
        ' party by setting Filter on pcode.
        strb = "Select * from Party Where party.pcode= " & PC & ""
        rs16 = Nothing
        rs16 = New ADODB.Recordset()
        rs16.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs16.RecordCount > 0 Then
            PartyName = rs16.Fields("pname").Value
            PartyType = rs16.Fields("accounttype").Value
            rs16.Close()
            rs16 = New ADODB.Recordset()
            rs16.Open("Select * from Party", objConn, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            MsgBox("party Not Found")
            objConn.Close()
            Exit Function
        End If

        ' Total starts as the balance that ReturnBalance_p returns for this party at p_dt11, and
        ' every posting row adjusts it. A positive value is shown as Dr.
        Total = ReturnBalance_p(PC, p_dt11, Nothing, ADOStrcnn)

        job = 0
        ' PartyType holds accounttype as text, and under Option Strict Off the comparisons with 13
        ' and 12 are numeric. Any other type loads no document recordsets and gets only the
        ' detail-line sources.
        If (PartyType = 13) Then
            ' These document queries return every party's documents in the date range. The link to
            ' this ledger is made later through taxplan.taxplanaccount, not through pcode.
            strb = "select sale.*,party.pname from " & _
            " (sale left join party on party.pcode=sale.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
            " order by [invdate],autoinc"

            rs14 = Nothing
            rs14 = New ADODB.Recordset
            rs14.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

            If rs14.RecordCount > 0 Then
                rs14.MoveFirst()
                Do While Not rs14.EOF
                    job = job + 1
                    rs14.MoveNext()
                Loop
            End If

            If rs14.RecordCount > 0 Then
                rs14.MoveFirst()
            End If

            job = 0
            strb = "select wholesale.* from " & _
            " wholesale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
            " order by [invdate],[invno]"

            rs15 = Nothing
            rs15 = New ADODB.Recordset
            rs15.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

            If rs15.RecordCount > 0 Then
                rs15.MoveFirst()
                Do While Not rs15.EOF
                    job = job + 1
                    rs15.MoveNext()
                Loop
            End If

            If rs15.RecordCount > 0 Then
                rs15.MoveFirst()
            End If

            TSUM = 0
            ' Transfer-outs and credit notes, like the transfer-ins and debit notes below, are
            ' loaded only when postinginaccount is true. Sales and wholesale invoices have no such
            ' filter.
            strb = "select transferout.*,party.pname from " & _
            " (transferout left join party on party.pcode=transferout.pcode) where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true" & _
            " Order by [invdate],val(invno)"

            rs17 = Nothing
            rs17 = New ADODB.Recordset
            rs17.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

            If rs17.RecordCount > 0 Then
                rs17.MoveFirst()
                Do While Not rs17.EOF
                    job = job + 1
                    rs17.MoveNext()
                Loop
            End If

            If rs17.RecordCount > 0 Then
                rs17.MoveFirst()
            End If

            JRL = 0
            strb = "select credit.*,party.pname from " & _
            " (credit left join party on party.pcode=credit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true" & _
            " order by [creditdate],val(creditno)"

            rs12 = Nothing
            rs12 = New ADODB.Recordset
            rs12.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

            If rs12.RecordCount > 0 Then
                rs12.MoveFirst()
                Do While Not rs12.EOF
                    JRL = JRL + 1
                    rs12.MoveNext()
                Loop
            End If

            If rs12.RecordCount > 0 Then
                rs12.MoveFirst()
            End If
        Else
            If (PartyType = 12) Then
                Ftr = 0
                ' For type 12, purchases and transfer-ins are keyed by sno and sdate, while debit
                ' notes are keyed by creditno and creditdate.
                strb = "select purchase.*, party.pname from " & _
                " (purchase left join party on party.pcode=purchase.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                " order by [sdate]"

                rs21 = Nothing
                rs21 = New ADODB.Recordset
                rs21.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                If rs21.RecordCount > 0 Then
                    rs21.MoveFirst()
                    Do While Not rs21.EOF
                        Ftr = Ftr + 1
                        rs21.MoveNext()
                    Loop
                End If

                If rs21.RecordCount > 0 Then
                    rs21.MoveFirst()
                End If

                TI = 0
                strb = "select transferin.*,party.pname from " & _
                " (transferin left join party on party.pcode=transferin.pcode) where sdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true" & _
                " order by [sdate],val(sno)"

                rs31 = Nothing
                rs31 = New ADODB.Recordset
                rs31.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                If rs31.RecordCount > 0 Then
                    rs31.MoveFirst()
                    Do While Not rs31.EOF
                        Ftr = Ftr + 1
                        rs31.MoveNext()
                    Loop
                End If

                If rs31.RecordCount > 0 Then
                    rs31.MoveFirst()
                End If

                WJrl = 0
                strb = "select debit.*,party.pname from " & _
                " (debit left join party on party.pcode=debit.pcode) where creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and postinginaccount = true" & _
                " order by [creditdate],val(creditno)"

                rs61 = Nothing
                rs61 = New ADODB.Recordset
                rs61.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                If rs61.RecordCount > 0 Then
                    rs61.MoveFirst()
                    Do While Not rs61.EOF
                        WJrl = WJrl + 1
                        rs61.MoveNext()
                    Loop
                End If

                If rs61.RecordCount > 0 Then
                    rs61.MoveFirst()
                End If
            End If
        End If

        CUrr = 0
        ' Money lines are filtered directly on this party and on the line date.
        strb = "select moneydetail.* from " & _
                " moneydetail where mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & _
                " order by [mdate],val(mno)"
        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs5.RecordCount > 0 Then
            rs5.MoveFirst()
            Do While Not rs5.EOF
                CUrr = CUrr + 1
                rs5.MoveNext()
            Loop
        End If

        Vch = 0

        ' Voucher and journal lines are selected by whole document: every line of any document
        ' that has a line for PC and whose header mdate falls in range. Lines of other parties are
        ' therefore loaded too, and the pcode check in the day loop drops them.
        strb = "select voucherdetail.* from " & _
        " voucherdetail where mno in (select voucher.mno from " & _
        " voucher where mno in (select voucherdetail.mno from " & _
        " voucherdetail where pcode = " & LTrim(Val(PC)) & ") and " & _
        " mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)" & _
        " order by [mdate],val(mno)"

        rs4 = Nothing
        rs4 = New ADODB.Recordset
        rs4.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs4.RecordCount > 0 Then
            rs4.MoveFirst()
            Do While Not rs4.EOF
                Vch = Vch + 1
                rs4.MoveNext()
            Loop
        End If


        RCDT = 0
        strb = "select journaldetail.* from " & _
        " journaldetail where mno in (select journal.mno from " & _
        " journal where mno in (select journaldetail.mno from " & _
        " journaldetail where pcode = " & LTrim(Val(PC)) & ") and " & _
        " mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)" & _
        " order by [mdate],val(mno)"

        rs13 = Nothing
        rs13 = New ADODB.Recordset
        rs13.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)


        If rs13.RecordCount > 0 Then
            rs13.MoveFirst()
            Do While Not rs13.EOF
                Vch = Vch + 1
                rs13.MoveNext()
            Loop
        End If


        ' Footer and mjournal lines use the same whole-document selection, but the date test is on
        ' the detail lines themselves because there is no header join.
        strb = "select footerdetail.* from " & _
        " footerdetail where mno in (select footerdetail.mno from " & _
        " footerdetail where pcode = " & LTrim(Val(PC)) & " and " & _
        " mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)" & _
        " order by [mdate],val(mno)"

        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)


        If rs2.RecordCount > 0 Then
            rs2.MoveFirst()
        End If

        strb = "select mjournaldetail.* from " & _
        " mjournaldetail where mno in (select mjournaldetail.mno from " & _
        " mjournaldetail where pcode = " & LTrim(Val(PC)) & " and " & _
        " mdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)" & _
        " order by [mdate],val(mno)"

        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs3.RecordCount > 0 Then
            rs3.MoveFirst()
        End If


        ' dAte1 is the day cursor, starting at cdt1 rather than at p_Dt1.
        dAte1 = cdt1
        dRSUM = 0
        myform.MSHFlexGrid1.Rows = I + 1
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "OP BALANCE : ")
        ' The opening row is bold. A zero or positive Total is shown as Dr in column 5, and a
        ' negative one as its magnitude with Cr; for example, -250 gives '250.00 Cr.'.
        If (Total >= 0) Then
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
        Else
            If (Total < 0) Then
                myform.MSHFlexGrid1.row = I
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
            End If
        End If
        I = I + 1
        myform.MSHFlexGrid1.Rows = I + 1

        ' One pass runs per day, from cdt1 to cdt2 inclusive. Type-specific documents come first
        ' and the five detail sources follow, so same-day rows appear in that order. Every source
        ' is rescanned in full each day, so run time grows with the number of days times the
        ' number of rows.
        Do While (dAte1 <= cdt2)
            If (PartyType = 12) Then

                rs41 = Nothing

                TblStr = " "
                Sstr = " "
                ' Srs 1 takes purchases, with prefix PUR- and table purchasedetail. Srs 2 takes
                ' transfer-ins, whose prefix comes from PARAMETER.tinreportword.
                For Srs = 1 To 2
                    If (Srs = 1) Then
                        rs41 = rs21
                        Sstr = "PUR-"
                        TblStr = "purchasedetail"
                    Else
                        If (Srs = 2) Then
                            rs41 = rs31
                            Sstr = RsPram.Fields("tinreportword").Value + "-"
                            TblStr = "transferindetail"
                        End If
                    End If

                    If rs41.RecordCount > 0 Then
                        rs41.MoveFirst()
                    End If

                    Do While Not rs41.EOF
                        ' Only headers dated on the current day are used, and their detail lines
                        ' are totalled by sno.
                        If (rs41.Fields("sdate").Value = dAte1) Then

                            SnStr = rs41.Fields("sno").Value
                            ' The share is total+excisecstamt+kotamount-discountamount, summed
                            ' over the document's lines whose taxper names a tax plan with
                            ' taxplanaccount equal to this party. For example, lines
                            ' (1000,50,0,20) and (500,0,0,0) give 1530. When no line qualifies,
                            ' SUM is NULL and the document is skipped.
                            strb = "select sum(total+excisecstamt+kotamount-discountamount) as TSale from " & _
                                    " " & TblStr & _
                                    "  where sno ='" & LTrim(Replace(SnStr, "'", "''")) & "'" & _
                                    " and taxper in (select taxplan.taxname from " & _
                                    " taxplan where taxplanaccount = " & LTrim(Str(PC)) & ") "

                            rs51 = Nothing
                            rs51 = New ADODB.Recordset
                            rs51.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                            If (IsDBNull((rs51.Fields("TSALE").Value)) = False) Then
                                ' Purchase and transfer-in shares are debits. They go to column 3,
                                ' add to CBT, and increase Total.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs51.Fields("TSALE").Value)

                                CBT = CBT + rs51.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dAte1, "dd/MM/yy"))
                                ' Filter narrows the full Party table to the document's party. If
                                ' no party matches, column 1 stays blank; otherwise the header's
                                ' gross is shown in brackets after the name.
                                rs16.Filter = "pcode=" & rs41.Fields("pcode").Value
                                If (rs16.RecordCount > 0) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs16.Fields("pname").Value)) & " (" & Val(rs41.Fields("gross").Value) & " )")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Sstr & LTrim(RTrim(rs41.Fields("sno").Value)))
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")
                                Total = Total + rs51.Fields("TSALE").Value

                                ' On posting rows only a positive Total is Dr, so a zero balance
                                ' prints as '0.00 Cr.'.
                                If (Total > 0) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
                                End If

                                ' Document remarks go to column 6, the same column the detail
                                ' sources use for narration.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs41.Fields("remarks").Value)

                                I = I + 1

                            End If
                            ' rs51 is closed and released for each document, so each header gets a
                            ' fresh aggregate query.
                            If Not IsNothing(rs51) Then
                                If rs51.State = 1 Then rs51.Close()
                                rs51 = Nothing
                            End If
                        End If
                        rs41.MoveNext()
                    Loop

                Next

                'DBT
                If rs61.RecordCount > 0 Then
                    rs61.MoveFirst()
                End If

                ' Type 12 debit notes are summed as amount-discount from debitdetail by creditno,
                ' limited to taxtype in this account's tax plans. They are credits: column 4,
                ' added to CST, and subtracted from Total, with reference DBT-creditno.
                Do While Not rs61.EOF
                    If (rs61.Fields("creditdate").Value = dAte1) Then

                        SnStr = rs61.Fields("creditno").Value
                        strb = "select sum(amount-discount) as TSale from " & _
                                " debitdetail " & " where creditno ='" & LTrim(RTrim(Replace(SnStr, "'", "''"))) & "'" & _
                                " and taxtype in (select taxplan.taxname from " & _
                                " taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "

                        rs51 = Nothing
                        rs51 = New ADODB.Recordset
                        rs51.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                        If (IsDBNull((rs51.Fields("TSALE").Value)) = False) Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs51.Fields("TSALE").Value)

                            CST = CST + rs51.Fields("TSALE").Value
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dAte1, "dd/MM/yy"))

                            rs16.Filter = "pcode=" & rs61.Fields("pcode").Value
                            If (rs16.RecordCount > 0) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs16.Fields("pname").Value)) & " " & Val(rs61.Fields("gross").Value))
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, "DBT - " & LTrim(RTrim(rs61.Fields("creditno").Value)))
                            Total = Total - rs51.Fields("TSALE").Value

                            If (Total > 0) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs61.Fields("remarks").Value)

                            I = I + 1

                        End If


                        If Not IsNothing(rs51) Then
                            If rs51.State = 1 Then rs51.Close()
                            rs51 = Nothing
                        End If
                    End If
                    rs61.MoveNext()
                Loop

            Else
                If (PartyType = 13) Then
                    rs41 = Nothing
                    TblStr = " "
                    Sstr = " "
                    ' Srs 1 to 3 take sales (SALE-, saledetail), wholesale (WHL-, wholesaledetail)
                    ' and transfer-outs, whose prefix comes from PARAMETER.toutreportword. All
                    ' three are keyed by invno and invdate.
                    For Srs = 1 To 3
                        If (Srs = 1) Then
                            rs41 = rs14
                            Sstr = "SALE-"
                            TblStr = "saledetail"
                            rs1 = rs11
                        Else
                            If (Srs = 2) Then
                                rs41 = rs15
                                Sstr = "WHL-"
                                TblStr = "wholesaledetail"
                                rs1 = rs11
                            Else
                                If (Srs = 3) Then
                                    rs41 = rs17
                                    Sstr = RsPram.Fields("toutreportword").Value + "-"
                                    TblStr = "transferoutdetail"
                                    rs1 = Ors1
                                End If
                            End If
                        End If

                        If rs41.RecordCount > 0 Then
                            rs41.MoveFirst()
                        End If

                        Do While Not (rs41.EOF)

                            If (rs41.Fields("invdate").Value = dAte1) Then


                                SnStr = rs41.Fields("invno").Value
                                strb = "select sum(" & TblStr & ".amount - " & TblStr & "." & _
                                "discount) as TSale from " & _
                                " " & TblStr & "  where invno ='" & LTrim(RTrim(Replace(SnStr, "'", "''"))) & "'" & _
                                " and taxper in (select taxplan.taxname from " & _
                                " taxplan where  taxplanaccount =" & LTrim(Str(PC)) & ")"

                                rs51 = Nothing
                                rs51 = New ADODB.Recordset
                                rs51.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                                If (IsDBNull(rs51.Fields("TSALE").Value)) = False Then

                                    ' Sales, wholesale and transfer-out shares are credits. They
                                    ' go to column 4, add to CST, lower Total, and use the
                                    ' particulars 'To - name (gross)'.
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs51.Fields("TSALE").Value)

                                    CST = CST + rs51.Fields("TSALE").Value

                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dAte1, "dd/MM/yy"))

                                    rs16.Filter = "pcode=" & rs41.Fields("pcode").Value
                                    If (rs16.RecordCount > 0) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To - " & LTrim(rs16.Fields("pname").Value) & " (" & Val(rs41.Fields("gross").Value) & ")")
                                    End If

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, Sstr & LTrim(rs41.Fields("invno").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")


                                    Total = Total - rs51.Fields("TSALE").Value

                                    If (Total > 0) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
                                    End If

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs41.Fields("remarks").Value)

                                    I = I + 1


                                End If

                                If Not IsNothing(rs51) Then
                                    If rs51.State = 1 Then rs51.Close()
                                    rs51 = Nothing
                                End If
                            End If

                            rs41.MoveNext()
                        Loop
                    Next

                    'CDT
                    If rs12.RecordCount > 0 Then
                        rs12.MoveFirst()
                    End If

                    ' Type 13 credit notes work the other way from sales. Their amount-discount
                    ' sum from creditdetail goes to column 3, adds to CBT, and raises Total.
                    Do While Not rs12.EOF
                        If (rs12.Fields("creditdate").Value = dAte1) Then

                            SnStr = rs12.Fields("creditno").Value
                            strb = "select sum(amount-discount) as TSale from " & _
                                    " creditdetail " & " where creditno ='" & LTrim(RTrim(Replace(SnStr, "'", "''"))) & "'" & _
                                    " and taxtype in (select taxplan.taxname from " & _
                                    " taxplan where taxplanaccount = " & LTrim(Val(PC)) & ") "

                            rs51 = Nothing
                            rs51 = New ADODB.Recordset
                            rs51.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                            If (IsDBNull((rs51.Fields("TSALE").Value)) = False) Then

                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs51.Fields("TSALE").Value)

                                CBT = CBT + rs51.Fields("TSALE").Value
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dAte1, "dd/MM/yy"))

                                rs16.Filter = "pcode=" & rs12.Fields("pcode").Value
                                If (rs16.RecordCount > 0) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By - " & LTrim(RTrim(rs16.Fields("pname").Value)) & " " & Val(rs12.Fields("gross").Value))
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, "CDT - " & LTrim(RTrim(rs12.Fields("creditno").Value)))

                                Total = Total + rs51.Fields("TSALE").Value
                                If (Total > 0) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
                                End If

                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs12.Fields("remarks").Value)
                                I = I + 1

                            End If
                            If Not IsNothing(rs51) Then
                                If rs51.State = 1 Then rs51.Close()
                                rs51 = Nothing
                            End If
                        End If

                        rs12.MoveNext()
                    Loop
                End If
            End If

            rs41 = Nothing
            TblStr = " "
            Sstr = " "
            PSTR = " "


            ' The detail sources are taken in a fixed order: money, journal, voucher, footer and
            ' mjournal. TblStr is the detail table for the counterpart lookup, PSTR is the header
            ' table for narration, and Sstr is the reference prefix.
            For Srs = 1 To 5
                If (Srs = 1) Then
                    rs41 = rs5

                    TblStr = "moneydetail"
                    PSTR = "[Money]"
                    Sstr = "MRT-"
                Else
                    If (Srs = 2) Then
                        rs41 = rs13
                        TblStr = "journaldetail"
                        PSTR = "Journal"
                        Sstr = "JRL-"
                    Else
                        If (Srs = 3) Then
                            rs41 = rs4
                            TblStr = "voucherdetail"
                            PSTR = "Voucher"
                            Sstr = "VHR-"
                        Else
                            If Srs = 4 Then
                                rs41 = rs2
                                rs1 = Nothing
                                TblStr = "footerdetail"
                                PSTR = ""
                                Sstr = ""

                            Else
                                If Srs = 5 Then
                                    rs41 = rs3
                                    rs1 = Nothing
                                    TblStr = "mjournaldetail"
                                    PSTR = "Mjournal"
                                    Sstr = ""
                                End If
                            End If
                        End If
                    End If
                End If

                If rs41.RecordCount > 0 Then
                    rs41.MoveFirst()
                End If


                Do While Not rs41.EOF
                    ' Only lines dated on the current day that belong to PC reach the grid. This
                    ' check also discards the other parties' lines pulled in by the whole-document
                    ' queries.
                    If (rs41.Fields("mdate").Value = dAte1) Then
                        If (rs41.Fields("pcode").Value = PC) Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(I, 0, Format(dAte1, "dd/MM/yy"))

                            If (Srs <> 4) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, Sstr & LTrim(rs41.Fields("mno").Value))
                            Else
                                ' Footer lines carry their own type, so their reference is built
                                ' as type-mno.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs41.Fields("type").Value & "-" & LTrim(rs41.Fields("mno").Value))


                            End If


                            MnoStr = LTrim(rs41.Fields("mno").Value)

                            ' A debit line names the party of the first CR line with the same mno
                            ' as 'To name', and its dramount goes to column 3, CBT and Total.
                            ' Footer lines instead match on partycode and look for DR lines.
                            If (UCase(rs41.Fields("acctype").Value) = "DR") Then
                                If (Srs <> 4) Then
                                    strb = "select " & TblStr & ".pcode,party.pname as p2str" & _
                                            " from  " & TblStr & " inner join party on " & _
                                            TblStr & ".pcode = party.pcode where mno ='" & _
                                                LTrim(Replace(MnoStr, "'", "''")) & "' and ucase(acctype) = 'CR' order by autoinc "
                                Else

                                    strb = "select " & TblStr & ".partycode,party.pname as p2str" & _
                                        " from  " & TblStr & " inner join party on " & _
                                        TblStr & ".partycode = party.pcode where mno ='" & _
                                            LTrim(Replace(MnoStr, "'", "''")) & "' and ucase(acctype) = 'DR' order by autoinc "

                                End If

                                rs6 = Nothing
                                rs6 = New ADODB.Recordset
                                rs6.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                                ' If no counterpart row exists, reading P2STR fails, and under On
                                ' Error Resume Next column 1 stays blank while the amount is still
                                ' posted.
                                myform.MSHFlexGrid1.set_TextMatrix(I, 1, "To " + rs6.Fields("P2STR").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(I, 4, "")

                                CBT = CBT + rs41.Fields("dramount").Value

                                myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs41.Fields("dramount").Value)

                                Total = Total + rs41.Fields("dramount").Value
                                If Not IsNothing(rs6) Then
                                    If rs6.State = 1 Then rs6.Close()
                                    rs6 = Nothing
                                End If

                            Else

                                ' A credit line names the first DR line's party as 'By name', puts
                                ' cramount in column 4 and CST, and lowers Total. For example,
                                ' Total 400 with cramount 650 gives -250, shown as '250.00 Cr.'.
                                ' Lines with any other acctype still get a row with date,
                                ' reference and balance, but no amount.
                                If (UCase(rs41.Fields("acctype").Value) = "CR") Then
                                    If (Srs <> 4) Then
                                        strb = "select " & TblStr & ".pcode,party.pname as p2str" & _
                                                " from  " & TblStr & " inner join party on " & _
                                                TblStr & ".pcode = party.pcode where mno ='" & _
                                                LTrim(Replace(MnoStr, "'", "''")) & "' and ucase(acctype) = 'DR' order by autoinc "
                                    Else
                                        strb = "select " & TblStr & ".partycode,party.pname as p2str" & _
                                            " from  " & TblStr & " inner join party on " & _
                                            TblStr & ".partycode = party.pcode where mno ='" & _
                                                LTrim(Replace(MnoStr, "'", "''")) & "' and ucase(acctype) = 'CR' order by autoinc "
                                    End If

                                    rs6 = Nothing
                                    rs6 = New ADODB.Recordset
                                    rs6.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, "By " + rs6.Fields("P2STR").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs41.Fields("cramount").Value)

                                    CST = CST + rs41.Fields("cramount").Value

                                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, "")

                                    Total = Total - rs41.Fields("cramount").Value


                                    If Not IsNothing(rs6) Then
                                        If rs6.State = 1 Then rs6.Close()
                                        rs6 = Nothing
                                    End If
                                End If

                            End If

                            If (Total > 0) Then
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")
                            End If
                            ' For non-footer sources, the header row with this mno supplies the
                            ' narration in column 6. Unless mop is 'C', it also puts the
                            ' instrument number, dates, payee and bank in column 8. Footer lines
                            ' use their own remarks instead.
                            If Not (Srs = 4) Then
                                strb = "select " & PSTR & ".* from  " & PSTR & " where mno='" & Replace(LTrim(rs41.Fields("mno").Value), "'", "''") & "'"
                                rs7 = Nothing
                                rs7 = New ADODB.Recordset
                                rs7.Open(strb, objConn, ADODB.CursorTypeEnum.adOpenStatic)

                                If rs7.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs7.Fields("narration").Value)
                                    If (rs7.Fields("mop").Value.ToString() <> "C") Then
                                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "No. " & LTrim(RTrim(rs7.Fields("mopno").Value)) & " Dt." & Format(rs7.Fields("mopdate").Value, "dd/MM/yy") & ", " & LTrim(RTrim(rs7.Fields("moppay").Value)) & ", " & LTrim(RTrim(rs7.Fields("mopbank").Value)) & " C. Dt." & Format(rs7.Fields("cleardate").Value, "dd/MM/yy"))
                                    End If

                                End If

                            Else

                                myform.MSHFlexGrid1.set_TextMatrix(I, 6, rs41.Fields("remarks").Value)

                            End If

                            I = I + 1

                        End If
                    End If
                    rs41.MoveNext()

                Loop

            Next

            ' The loop condition is inclusive, so cdt2 itself is processed before the loop ends.
            dAte1 = dAte1.AddDays(1)

        Loop

        ' This I+2 is overwritten at once. The totals go on the newly added last row, Rows - 1.
        I = I + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        I = myform.MSHFlexGrid1.Rows - 1

        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "TOTAL : ")
        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellfontbold = True
        ' CST and CBT are locals that start at zero by default. They collect credits and debits
        ' from every source, including the document shares, and are written unformatted.
        myform.MSHFlexGrid1.set_TextMatrix(I, 4, CST)

        myform.MSHFlexGrid1.row = I
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(I, 3, CBT)

        ' The closing balance uses the same rule as the posting rows, so a zero balance prints as
        ' '0.00 Cr.'.
        If (Total > 0) Then

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total), "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(Val(Total * (-1)), "########0.00") & " Cr.")

        End If
        ' The return value is the grid row count after the totals row, so a caller can continue
        ' writing below it.
        I = myform.MSHFlexGrid1.Rows
        objConn.Close()
        Return I

    End Function

End Class
