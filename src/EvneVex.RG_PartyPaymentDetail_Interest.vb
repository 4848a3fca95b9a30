' Builds a party-wise due-date interest report in the form's 11-column grid. One SQL string joins
' several sources with UNION ALL: sales or transfer-out invoices (chosen by qtype),
' opening-balance debits and, when sw_jrl is 1, debit journal entries, all sorted by party name,
' date and number. A single loop walks that recordset. For each row whose party interest rate is
' positive it writes a party heading when the name changes, then one item row. It subtracts
' receipts adjusted before the due date, which it finds with a second recordset, and passes the
' remaining amount to RG_ShowPaymentinterest, whose three "::"-separated results are summed into
' party and grand totals. A progress window from SK_ModGlobal is opened on the first row and
' polled for cancel on later rows; at the end the window is closed and the run is written to the
' user log.
Partial Public Class EvneVex
    Public Sub RG_PartyPaymentDetail_Interest(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Integer, ByVal sw_jrl As Integer, ByVal LoginOperator As String)
        ' From here on, any failing statement is skipped silently. Errors are only reported where
        ' Err.Number is checked, which happens once, right after the main query is opened.
        On Error Resume Next
        Dim ShowFlag As Object
        Dim Errlog As New clsPmsErrorLog


        Dim Conn As New ADODB.Connection
        ' The connection is closed on each of the three ways out: a failed query open, a cancel
        ' from the progress window, and the normal end.
        Conn.Open(constring)
        Dim aa As Integer, i As Integer, K As Integer, L As Integer, M As Integer, tno As Single, K1 As Integer

        Dim sp As Integer, total As Double
        Dim updatedetail As Boolean, insertdetail As Boolean, sno1 As Integer
        Dim T_Err As String, T_line As String
        Dim cntr As Integer
        Dim cntr1 As Integer
        Dim T_Inv_No1 As String, T_Inv_No As String, H_Inv_No As String
        Dim T_Inv_Date As String, Mitem10 As String, H_SCumulativeAMT1 As Double
        Dim H_SAmt As Double, RE_AMT As Double, FromDate As String, ToDate As String, sup_name As String
        Dim CPDE As String, TFDE As String, RS As Double, RJ1 As Integer, ret1 As String, H_SAmt1 As Double
        Dim iDB As Double, DD As Double, Int1 As Double, Int1_amt As Double, DD1 As Double, Int2_amt As Double
        Dim adjustsqry As String

        Dim H_SCumulativeInt As Double, GH_SCumulativeInt As Double, T_HSAmt As Double, H_SAMT2 As Double, HAMT1 As Double
        Dim PDate As String, duedate As String, adqry As String
        Dim ad_amt As Double, GT_HSAmt As Double
        Dim BLINT As String
        Dim PDUE As String, Rint_ded_D As String, videlrate(10) As Object
        Dim ADARR() As String
        Dim DDATE As String, T_Inv_Amt As Double, T_Due_Days As Integer, CH_DUE_DATE As String, CH_DUE_DAYS As Integer
        Dim H_Inv_NoST1 As String, H_Inv_NoST As String, Check_Days As Integer, OPEQRY As String
        Dim rset1 As New ADODB.Recordset
        Dim rset2 As New ADODB.Recordset


        If ShowFlag = 0 Then
            myform.Show
        Else
            myform.Hide
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| OutStanding Interest Calculation (Accounts Special) ||"
        myform.Label3.Text = "Party Wise Due Date Interest Amount Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Row 0 is the fixed header and row 1 stays blank; output starts at row 2 (SNO is set to 2
        ' below). Rows then grows by one for every line written, so SNO stays equal to Rows - 1
        ' and each write lands on the grid's last row.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.fixedRows = 1
        Dim SNO As Integer
        Dim T_SNO As Integer = 0
        L = 0
        K = 0

        ' Columns 0 to 10 are set up in turn through T_SNO. Alignment 1 is the grid's left-centre
        ' setting and 7 is right-centre, so text columns sit left and amount columns sit right.
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "INV NO")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 1)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 1)
        T_SNO = T_SNO + 1
        ' Column 2 is shared. Item rows show the due date there, while heading and total rows show
        ' the party name, address, city or a total label.
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "DUE DATE / PARTY")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 1)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "PAID")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "NO")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 1)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 1)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "DUE DAYS")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "INST RATE")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, T_SNO, "INST AMT")
        myform.MSHFlexGrid1.set_ColWidth(T_SNO, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(T_SNO, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(T_SNO, 7)
        T_SNO = T_SNO + 1
        ' SNO is the next grid row to write; T_SNO has served only to number the header columns.
        SNO = 2
        T_SNO = 0

        '########### Combine in 1 View #########################################
        Dim F_COND As String
        ' Journal debits are filtered by entry date, not due date, and return an empty DUEDATE.
        ' The 'JRL-' prefix marks them so the loop can strip it and choose type 20 and the invoice
        ' date.
        Dim view_sale As String, view_dist_sale As String
        Dim sql As String
        view_sale = "SELECT  'JRL-'+journaldetail.mno as INVNO, journaldetail.mdate AS INVDATE,'' AS  DUEDATE,journaldetail.dramount AS GROSS, " & _
            "journaldetail.paid, party.pname, party.address1, party.city, party.interestrate AS INTRATE FROM journaldetail INNER JOIN party ON " & _
            "journaldetail.pcode = party.pcode Where party.pcode IN (" & P_TPROD1 & ") AND journaldetail.mdate between # " & P_Dt1 & _
            "# and # " & P_Dt2 & "#  and acctype='Dr'"

        ' Opening-balance rows have no date filter. Only positive debits that have a due date are
        ' taken, and they are marked with 'O-DIST-'. P_TPROD1 is pasted straight into IN (...), so
        ' it must already be a comma-separated SQL list.
        view_dist_sale = "SELECT 'O-DIST-'+Openingbalance.[no1] AS Invno,openingbalance.date AS INVDATE,openingbalance.duedate AS DUEDATE,openingbalance.dramount AS GROSS,openingbalance.paid AS PAID,party.pname,party.address1,party.city," & _
                "party.interestrate AS INTRATE FROM (openingbalance LEFT JOIN party ON party.pcode=openingbalance.pcode) WHERE " & _
                " PARTY.PCODE IN(" & P_TPROD1 & ") and Openingbalance.dramount>0 and openingbalance.duedate is not null "
        ' qtype 1 gives sales, 2 gives transfer-outs, and 3 gives both through UNION, which also
        ' drops identical rows. In each case invoicetype 1 is excluded and the due date must fall
        ' in the range. The dates go between # delimiters, so P_Dt1 and P_Dt2 must be text the
        ' provider parses as dates.
        If qtype = 1 Then


            sql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname," & _
                "party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE " & _
                " PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1  "
        ElseIf qtype = 2 Then
            sql = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE," & _
                "TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city," & _
                "party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)" & _
                " WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
        ElseIf qtype = 3 Then
            sql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname," & _
              "party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE " & _
              " PARTY.PCODE IN(" & P_TPROD1 & ") " & _
              "AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1   "
            sql = sql & " UNION SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE," & _
                    "TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city," & _
                    "party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode)" & _
                    " WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
        End If
        ' UNION ALL keeps every opening and journal row. Sorting by PNAME first keeps each party's
        ' rows together, and the heading and subtotal logic in the loop depends on that order.
        If sw_jrl = 1 Then
            sql = sql & " Union all " & view_dist_sale & " Union all " & view_sale & " ORDER BY PNAME,invdate,invno"
        Else
            sql = sql & " Union all " & view_dist_sale & " ORDER BY PNAME,invdate,invno"
        End If

        '####################################################################################################
        rset1 = Nothing
        rset1 = New ADODB.Recordset
        Err.Clear()
        ' A static cursor is opened so that AbsolutePosition is available to spot the first
        ' record.
        rset1.Open(sql, Conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' If the query fails, the column headers are already drawn but no rows are added, and the
        ' connection is closed before leaving.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If Conn.State = 1 Then Conn.Close()
            Exit Sub
        End If

        ' K1 counts the items listed for the current party; K counts the items of all parties for
        ' the grand total.
        K1 = 0
        Do While rset1.EOF = False
            Dim KINV_NO As Integer
            Dim iDOC_REC_NO As Long
            KINV_NO = rset1.AbsolutePosition
            iDOC_REC_NO = KINV_NO
            T_Err = "Outstanding Interest Calculation From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' On the first record the progress window is opened and its handle is kept in sp. On
            ' every later record it is polled, and if it reports True the recordsets and
            ' connection are closed and the method leaves without writing any totals.
            If Val(iDOC_REC_NO) = 1 Then
                sp = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", T_Err)
            Else
                If SK_ModGlobal.pmsProcessStatus(sp, "") Then
                    If rset2.State = 1 Then rset2.Close()
                    If rset1.State = 1 Then rset1.Close()
                    If Conn.State = 1 Then Conn.Close()
                    Exit Sub
                End If
            End If
            T_line = "Gathering Information....."
            sup_name = rset1.Fields("PNAME").Value

            ' Party names are compared case-insensitively with the previous row's name. A heading
            ' is written only if this row's rate is positive. The previous party's subtotal
            ' appears only when it listed more than one item; for example, 3 items give "PARTY
            ' TOTAL : 3" and then one blank row.
            If UCase(sup_name) <> UCase(H_Inv_NoST1) Then
                If Val(rset1.Fields("intrate").Value & "") > 0 Then
                    If K1 > 1 Then

                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.Row = SNO
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, "PARTY TOTAL : " & K1)


                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.Row = SNO
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        ' H_SCumulativeInt holds the party's summed GROSS, so column 3 shows
                        ' amount totals. Columns 4, 5 and 10 show the three summed results from
                        ' RG_ShowPaymentinterest.
                        myform.MSHFlexGrid1.set_TextMatrix(SNO, 3, Format(H_SCumulativeInt, "#########0.00"))

                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.Row = SNO
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(SNO, 4, Format(Int1_amt, "#########0.00"))

                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.Row = SNO
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(Int2_amt, "#########0.00"))

                        myform.MSHFlexGrid1.Col = 10
                        myform.MSHFlexGrid1.Row = SNO
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(SNO, 10, Format(DD1, "#########0.00"))


                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                        SNO = SNO + 2

                    End If
                    ' The heading uses three rows: the name in bold and yellow, the address in
                    ' bold, then the city. The party counters are reset afterwards, so a one-item
                    ' party's values never reach the next party's total.
                    myform.MSHFlexGrid1.Row = SNO
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, rset1.Fields("PNAME").Value)

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.Row = SNO
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, rset1.Fields("ADDRESS1").Value)

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, rset1.Fields("CITY").Value)

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SNO = SNO + 1
                    H_SCumulativeInt = 0
                    Int1_amt = 0
                    Int2_amt = 0
                    DD1 = 0
                    K1 = 0
                End If
            End If
            ' The name is remembered even when the rate is zero, so later rows for the same party
            ' do not start another heading.
            H_Inv_NoST1 = rset1.Fields("PNAME").Value
            Int1 = 0

            ' A null rate becomes 0, and such rows are skipped entirely: they are not shown, not
            ' counted and not totalled.
            Int1 = IIf(IsDBNull(rset1.Fields("intrate").Value) = False, rset1.Fields("intrate").Value, 0)


            If Int1 > 0 Then

                K1 = K1 + 1
                K = K + 1

                myform.MSHFlexGrid1.set_TextMatrix(SNO, 0, rset1.Fields("INVNO").Value)
                myform.MSHFlexGrid1.set_TextMatrix(SNO, 1, Format(CDate(rset1.Fields("INVDATE").Value), "dd/MM/yy"))
                If IsDBNull(rset1.Fields("DUEDATE").Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, Format(CDate(rset1.Fields("DUEDATE").Value), "dd/MM/yy"))
                End If

                myform.MSHFlexGrid1.set_TextMatrix(SNO, 3, Format(rset1.Fields("GROSS").Value, "##########0.00"))

                Dim GROSS As Double = 0, ReceiptAmt As Double = 0
                Dim STR As String = "", ERec_DATE As String = ""

                ' The receipt window runs from cdt1 to the day before the due date, written
                ' month-first for the # literals. For example, a due date of 15 April gives a
                ' window ending 14 April.
                ERec_DATE = Format(cdt1, "MM/dd/yy")
                STR = Format(CDate(rset1.Fields("DUEDATE").Value).AddDays(-1), "MM/dd/yyyy")

                If IsDBNull(STR) = False Then
                    If STR <> "" Then
                        ' Sums credit money entries that were adjusted (type 15) against this
                        ' exact document number, prefix included, for Distribution or transferout
                        ' targets, dated inside the window. Quotes in the number are doubled.
                        TFDE = "SELECT sum(amount) as amt FROM adjustvalue inner join moneydetail on adjustvalue.fromno=moneydetail.mno" & _
                                " WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(rset1.Fields("INVNO").Value & "", "'", "''") & "' and" & _
                                " adjustvalue.type=15 and moneydetail.acctype='Cr' and mdate between #" & ERec_DATE & "# and  #" & STR & "#"
                        ' rset2 is closed and rebuilt for every item so that no earlier result
                        ' carries over; ReceiptAmt stays 0 when the sum is empty or null.
                        If rset2.State = 1 Then rset2.Close()
                        rset2 = Nothing
                        rset2 = New ADODB.Recordset
                        rset2.Open(TFDE, Conn, ADODB.CursorTypeEnum.adOpenStatic)
                        If rset2.State = 1 Then
                            If rset2.RecordCount > 0 Then
                                If Not IsDBNull(rset2.Fields("amt").Value) Then
                                    ReceiptAmt = rset2.Fields("amt").Value

                                End If
                            End If
                        End If
                    End If
                End If
                ' When something was paid before the due date, the item row shows the full gross
                ' as its balance. An extra "Paid Before Due Amt" row then shows the receipt and
                ' the remainder, and only the remainder goes to the interest call. For example,
                ' gross 10000 and a receipt of 4000 give a balance of 6000, and 6000 is passed on.
                If ReceiptAmt > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(rset1.Fields("GROSS").Value, "##########0.00"))

                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, "Paid Before Due Amt")

                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 4, Format(ReceiptAmt, "##########0.00"))

                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(rset1.Fields("GROSS").Value - ReceiptAmt, "##########0.00"))
                    GROSS = rset1.Fields("GROSS").Value - ReceiptAmt

                Else
                    myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(rset1.Fields("GROSS").Value, "##########0.00"))
                    GROSS = rset1.Fields("GROSS").Value
                End If

                Dim clint As String
                ' The prefix decides the arguments. For 'JRL-', the first 4 characters are removed
                ' (so "JRL-125" becomes "125") and the invoice date and type 20 are passed. For
                ' 'O-DIST-', the first 7 characters are removed and the due date and type 15 are
                ' passed. Other rows pass the full number, the due date and type 15.
                If Left(rset1.Fields("INVNO").Value, 4) = "JRL-" Then
                    clint = ""
                    clint = LTrim(RTrim(Mid(rset1.Fields("INVNO").Value, 5)))
                    ret1 = RG_ShowPaymentinterest(myform, clint, cdt2, rset1.Fields("INVDATE").Value, GROSS, Int1, INTEREST_TYPE, constring, 20, ReceiptAmt)
                ElseIf Left(rset1.Fields("INVNO").Value, 7) = "O-DIST-" Then
                    clint = ""
                    clint = LTrim(RTrim(Mid(rset1.Fields("INVNO").Value, 8)))
                    ret1 = RG_ShowPaymentinterest(myform, clint, cdt2, rset1.Fields("DUEDATE").Value, GROSS, Int1, INTEREST_TYPE, constring, 15, ReceiptAmt)
                Else
                    ret1 = RG_ShowPaymentinterest(myform, rset1.Fields("INVNO").Value, cdt2, rset1.Fields("DUEDATE").Value, GROSS, Int1, INTEREST_TYPE, constring, 15, ReceiptAmt)
                End If
                ' The result is read as "::"-separated parts. Parts 0, 1 and 2 are turned into
                ' numbers with Val, so non-numeric text counts as 0.
                videlrate = Split(ret1, "::")

                ' Party and grand amount totals add the full GROSS, not the balance left after
                ' early receipts. Each result part feeds a party total and a grand total in
                ' parallel.
                H_SCumulativeInt = H_SCumulativeInt + (rset1.Fields("GROSS").Value)
                HAMT1 = HAMT1 + rset1.Fields("GROSS").Value
                Int1_amt = Int1_amt + Val(videlrate(0))
                GH_SCumulativeInt = GH_SCumulativeInt + Val(videlrate(0))
                Int2_amt = Int2_amt + Val(videlrate(1))
                GT_HSAmt = GT_HSAmt + Val(videlrate(1))
                DD1 = DD1 + Val(videlrate(2))
                DD = DD + Val(videlrate(2))

                ' A new last row is appended and SNO moves onto it, which keeps SNO equal to Rows
                ' - 1.
                L = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = L + 1
                SNO = L
            End If
            rset1.MoveNext()
        Loop
        If rset2.State = 1 Then rset2.Close()
        If rset1.State = 1 Then rset1.Close()

        ' The last party gets its subtotal after the loop under the same more-than-one-item rule.
        ' Here the grid advances one row rather than two.
        If K1 > 1 Then

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = SNO
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, "PARTY TOTAL : " & K1)


            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Row = SNO
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SNO, 3, Format(H_SCumulativeInt, "#########0.00"))

            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = SNO
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SNO, 4, Format(Int1_amt, "#########0.00"))

            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.Row = SNO
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(Int2_amt, "#########0.00"))

            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.Row = SNO
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SNO, 10, Format(DD1, "#########0.00"))


            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            SNO = SNO + 1

        End If

        ' One blank row is left, then the grand total row shows the item count K, the summed gross
        ' and the three summed result parts.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        SNO = SNO + 1
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = SNO
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(SNO, 2, "GRAND TOTAL : " & K)


        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = SNO
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(SNO, 3, Format(HAMT1, "#########0.00"))

        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = SNO
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(SNO, 4, Format(GH_SCumulativeInt, "#########0.00"))

        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = SNO
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(SNO, 5, Format(GT_HSAmt, "#########0.00"))

        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.Row = SNO
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(SNO, 10, Format(DD, "#########0.00"))


        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        SNO = SNO + 1

        ' The log entry records the form caption and at most the first 200 characters of the
        ' heading label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(sp)

        If Conn.State = 1 Then Conn.Close()


    End Sub

End Class
