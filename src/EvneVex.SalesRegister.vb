' Builds a sales register in a flex grid on a form the caller passes in. The grid has one row per
' sale or stock-transfer invoice in a date range, followed by a yellow totals row. For each
' invoice, SalesRegister loads the detail lines. When the threediscount parameter is on, it splits
' the invoice's product-wise discount into five discount columns. It also spreads each line's
' taxes into one column per party whose accounttype is 20. The header, each invoice row and the
' totals row all place columns with the same offset, held in flate, so the three parts must change
' together.
Partial Public Class EvneVex


    ''' <summary>
    ''' myform is late-bound, so at run time it must expose MSHFlexGrid1, Label3, Text and Show.
    ''' constring opens the ADO connection and cdt1 and cdt2 bound the invoice dates. P_RTYPE picks
    ''' sales only (1), transfers only (2) or both (3), and LoginOperator is passed to the user log.
    ''' </summary>
    Sub SalesRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Int32, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' With Resume Next, any run-time error is skipped and execution goes on at the next
        ' statement. Examples are reading a field of an empty recordset or putting Null into a
        ' Double. A failing step therefore leaves blank or stale grid cells instead of raising.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog

        Dim cn1 As New ADODB.Connection
        ' This one connection serves every recordset below and is closed only when the routine
        ' reaches its normal end.
        cn1.Open(constring)

        Dim invno As String
        Dim transamt, adiscsum, pdiscsum As Double
        Dim distotdisc1, distotdisc2, distotdisc3, distotdisc4, distotdisc5 As Double
        Dim distot1, distot2, distot3, distot4, distot5 As Double
        Dim frdsc, P_CstTax, singletaxqty, cntr, custdisc, telfor1 As Double
        Dim abc, singletax, k1, k2, k3, k4, k5 As Int32
        Dim cashdiscsum, frtot As Double
        Dim orgamt2, ronoff As Double
        Dim rlate, pi As Int32
        Dim vi1, trinv1, cexcise, trinv2, vi2 As String
        Dim zz, shokey As String
        Dim ff, flex_cnt, recpos As Int32
        Dim pf As Long

        Dim myform2 As Object = myform

        Dim saleinvoice As New ADODB.Recordset
        Dim party As New ADODB.Recordset
        Dim parameter As New ADODB.Recordset
        Dim discdetail As New ADODB.Recordset
        Dim company As New ADODB.Recordset
        Dim txplan As New ADODB.Recordset
        Dim txplan2 As New ADODB.Recordset
        Dim transfer As New ADODB.Recordset
        Dim login As String
        Dim taxable As New ADODB.Recordset
        Dim saledetail As New ADODB.Recordset
        Dim ptotal As New ADODB.Recordset
        Dim taxplan As New ADODB.Recordset

        party = Nothing
        party = New ADODB.Recordset
        party.Open("select * from party", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        txplan = Nothing
        txplan = New ADODB.Recordset
        txplan.Open("select * from sale", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        txplan2 = Nothing
        txplan2 = New ADODB.Recordset
        txplan2.Open("select * from taxplan", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        company = Nothing
        company = New ADODB.Recordset
        company.Open("select * from company", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        ptotal = Nothing
        ptotal = New ADODB.Recordset
        ' The number of parties with accounttype 20 sizes the tax-account arrays and the header
        ' array, because each such party later gets its own tax column.
        ptotal.Open("select count(*) as qq from party where accounttype=20", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        taxable = Nothing
        taxable = New ADODB.Recordset
        ' Date literals are built from the string form of cdt1 and cdt2. Characters 4-5, 1-2 and
        ' 7-10 are rearranged into month-day-year inside # delimiters, which assumes the string
        ' reads day/month/four-digit year. Every range query below repeats this pattern.
        taxable.Open("select count(*) as tt from sale where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Dim acccount As Int32 = ptotal.Fields("qq").Value
        Dim gross, disctot, total, discount1, cashdc, prodwisedisctot As Double
        Dim filenum As Int32
        Dim singletaxqty2, adisc, pdisc1, adisc3, adisc4, adisc5 As Double
        Dim totdis1, totdis2, totdis3, totdis4, totdis5 As Double
        Dim alldis1, alldis2, alldis3, alldis4, alldis5 As Double
        Dim flate, j1 As Int32
        ' Header captions fill slots from 1 upward. acccount+20 covers nine fixed captions, five
        ' discount captions, DISC, one caption per account and five trailing captions. With 3
        ' accounts and the discount columns on, DISC lands in slot 15, the accounts in 16-18 and
        ' NARRATION in 23, the array's last index.
        Dim viarray(acccount + 20) As Object

        saleinvoice = Nothing
        saleinvoice = New ADODB.Recordset
        saleinvoice.Open("select sale.* from sale where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by invdate,invno", cn1, ADODB.CursorTypeEnum.adOpenStatic)

        transfer = Nothing
        transfer = New ADODB.Recordset
        transfer.Open("select transferout.* from transferout where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by invdate,invno", cn1, ADODB.CursorTypeEnum.adOpenStatic)

        ' Record counts of the sales and transfers in the range size viarray1 and viarray2.
        Dim xx As Int32 = saleinvoice.RecordCount
        Dim xx2 As Int32 = transfer.RecordCount

        ' These read the first and last invoice numbers of each range. On an empty range the move
        ' fails and, under Resume Next, the read is skipped.
        saleinvoice.MoveFirst()
        vi1 = saleinvoice.Fields("invno").Value
        saleinvoice.MoveLast()
        vi2 = saleinvoice.Fields("invno").Value

        transfer.MoveFirst()
        trinv1 = transfer.Fields("invno").Value
        transfer.MoveLast()
        trinv2 = transfer.Fields("invno").Value

        Dim viarray1(xx) As Object
        Dim viarray2(xx2) As Object

        ptotal = Nothing
        ptotal = New ADODB.Recordset
        ' ptotal is reopened as the full list of accounttype 20 parties, ordered by pcode. This
        ' order fixes the order of the tax columns, the acc_one and acc_two slots and the header
        ' captions, so every loop over it starts from the first record.
        ptotal.Open("select party.* from party where accounttype=20 order by pcode", cn1, ADODB.CursorTypeEnum.adOpenStatic)

        parameter = Nothing
        parameter = New ADODB.Recordset
        parameter.Open("select * from parameter", cn1, ADODB.CursorTypeEnum.adOpenStatic)

        Dim vn1 As Int32 = 1
        ' BillSeriesSize is the start position that mid uses in the sales-only ordering below.
        vn1 = parameter.Fields("BillSeriesSize").Value

        ' P_RTYPE 3 merges sales with the transfers flagged postinginaccount through a UNION. Both
        ' halves list the same columns in the same order, so the loop reads one set of field names
        ' whatever the source.
        If P_RTYPE = 3 Then
            taxable = Nothing
            taxable = New ADODB.Recordset
            taxable.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from sale where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) union (select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from transferout where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and postinginaccount=true)) order by invdate,invno", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            If P_RTYPE = 1 Then
                taxable = Nothing
                taxable = New ADODB.Recordset
                ' Sales-only rows sort by date and then by the numeric value of invno from
                ' position BillSeriesSize onward. With that value 3, AB9 sorts before AB10, where
                ' plain text order would put it after.
                taxable.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from sale where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by invdate, val(mid(invno," & LTrim(Str(vn1)) & "))", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                If P_RTYPE = 2 Then
                    taxable = Nothing
                    taxable = New ADODB.Recordset
                    taxable.Open("select invno,invdate,pcode,amount,gross,total,prodwisediscount,frieght,remarks,roundedoff,type,cashdiscount from transferout where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) order by invdate,invno", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                Else
                    ' Any other P_RTYPE shows a message and leaves taxable as the earlier count
                    ' query, so no invoice rows are loaded for the loop below.
                    MsgBox("No Selection !!!!")
                End If
            End If
        End If
        If taxable.RecordCount > 0 Then taxable.MoveFirst()

        ' flex_cnt first indexes header slots; slot n becomes grid column n-1 when the header row
        ' is written.
        flex_cnt = 1
        viarray(flex_cnt) = "INV NO"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "INV DATE"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "PARTY NAME"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "ADDRESS"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "CITY"
        flex_cnt = flex_cnt + 1
        ' Columns 5 and 6 hold the party's bstno and cstno, captioned with the tax names from the
        ' parameter table.
        viarray(flex_cnt) = parameter.Fields("localtaxname").Value
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = parameter.Fields("centraltaxname").Value
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "STOCK TRS"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "SALES"
        flex_cnt = flex_cnt + 1
        ' With threediscount on, five discount captions take grid columns 9-13, which shifts DISC
        ' and every later column by five.
        If parameter.Fields("threediscount").Value = True Then
            discdetail.MoveFirst()
            If discdetail.RecordCount > 0 Then
                discdetail.MoveFirst()
                ' The scan looks for the record whose recordname is DISTRIBUTION and sets
                ' singletax when it finds it. The captions below come from whichever record the
                ' cursor rests on after the scan.
                Do While Not discdetail.EOF
                    If LTrim(RTrim(UCase(discdetail.Fields("recordname").Value))) = "DISTRIBUTION" Then
                        singletax = 1
                        Exit Do
                    End If
                    discdetail.MoveNext()
                Loop
            End If

            viarray(flex_cnt) = LTrim(RTrim(discdetail.Fields("discount1print").Value))
            flex_cnt = flex_cnt + 1
            viarray(flex_cnt) = LTrim(RTrim(discdetail.Fields("discount2print").Value))
            flex_cnt = flex_cnt + 1
            viarray(flex_cnt) = LTrim(RTrim(discdetail.Fields("discount3print").Value))
            flex_cnt = flex_cnt + 1
            viarray(flex_cnt) = LTrim(RTrim(discdetail.Fields("discount4print").Value))
            flex_cnt = flex_cnt + 1
            viarray(flex_cnt) = LTrim(RTrim(discdetail.Fields("discount5print").Value))
            flex_cnt = flex_cnt + 1
        End If


        ' DISC takes the slot after the last caption without a further increment, so it becomes
        ' grid column 9 without the discount columns and 14 with them. The party captions follow
        ' it in pcode order.
        viarray(flex_cnt) = "DISC"
        If ptotal.RecordCount > 0 Then
            ptotal.MoveFirst()
            Do While Not ptotal.EOF
                flex_cnt = flex_cnt + 1
                viarray(flex_cnt) = ptotal.Fields("pname").Value
                ptotal.MoveNext()
            Loop
        End If
        ' These are the five trailing captions. After NARRATION, flex_cnt equals the number of
        ' grid columns.
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "CASH DISC"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "FREIGHT/OTHER ADJ"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "ROUND OFF"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "GROSS"
        flex_cnt = flex_cnt + 1
        viarray(flex_cnt) = "NARRATION"

        myform2.Show()

        ' acc_one holds one invoice's tax per account and is cleared for every invoice. acc_two
        ' keeps the running tax per account for the totals row. Both are indexed from 1 in ptotal
        ' order.
        Dim viarray3(acccount) As Object, acc_one(acccount) As Object, acc_two(acccount) As Object
        ' Rows starts at 3 and grows by one per invoice, so the row being filled always exists
        ' before it is written.
        myform2.MSHFlexGrid1.Rows = 3
        myform2.MSHFlexGrid1.set_Cols(flex_cnt)
        myform2.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform2.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform2.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform2.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform2.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform2.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform2.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform2.MSHFlexGrid1.set_ColWidth(7, 1800)
        myform2.MSHFlexGrid1.set_ColWidth(8, 1500)

        ' Columns 0-6 share one alignment code for text, while 7, 8 and the amount columns from 9
        ' onward use another.
        myform2.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform2.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        ' Amount columns from 9 up to the last column get width 1500 and the amount alignment; the
        ' narration column is reset just below.
        For flate = 9 To flex_cnt - 1
            myform2.MSHFlexGrid1.set_ColWidth(flate, 1500)
            myform2.MSHFlexGrid1.set_ColAlignment(flate, 7)
            myform2.MSHFlexGrid1.set_ColAlignmentfixed(flate, 7)
        Next

        ' This writes header row 0, putting slot j1+1 into column j1.
        For j1 = 0 To flex_cnt - 1
            myform2.MSHFlexGrid1.set_TextMatrix(0, j1, viarray(j1 + 1))
        Next
        ' The last column is narration. The loop above gave it the amount settings, so here it is
        ' set back to the text alignment and widened.
        myform2.MSHFlexGrid1.set_ColAlignmentfixed(flex_cnt - 1, 1)
        myform2.MSHFlexGrid1.set_ColAlignment(flex_cnt - 1, 1)
        myform2.MSHFlexGrid1.set_ColWidth(flex_cnt - 1, 3000)

        ' flex_cnt is now reused as the grid row of the current invoice, starting at row 1 just
        ' under the header.
        flex_cnt = 1
        j1 = 0
        myform2.Text = "|| Sales Register Multi Disc [Account Special] || "
        myform2.Label3.Font = New System.Drawing.Font(myform2.Label3.Font.name.ToString(), myform2.Label3.Font.size, FontStyle.Bold)
        ' The title shows the date range and today's date, formatted dd/MM/yy.
        myform2.Label3.Text = "Sales Register (Multi Disc) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON " & Format(Today, "dd/MM/yy")
        gross = 0
        disctot = 0
        transamt = 0
        total = 0
        discount1 = 0
        cashdc = 0
        frtot = 0
        cashdiscsum = 0
        prodwisedisctot = 0
        filenum = 0
        login = ""
        ' The company prefix goes between the SALE or transfer word and the invoice number in
        ' column 0, and is blank when the field is Null.
        If company.RecordCount > 0 Then
            company.MoveFirst()
            login = IIf(Not IsDBNull(company.Fields("prefix").Value), company.Fields("prefix").Value, "")
        End If
        Dim rhf As Int32
        rhf = 0
        If taxable.RecordCount > 0 Then taxable.MoveFirst()

        ' This is the main loop: one grid row per report record, in the query's order.
        Do While Not taxable.EOF

            ' AbsolutePosition is 1 on the first record, which opens the progress display and
            ' keeps its handle in ff. On later records pmsProcessStatus is polled, and a true
            ' result leaves the routine at once. The grid then holds only the rows built so far,
            ' and the steps after the loop do not run.
            recpos = taxable.AbsolutePosition
            pf = recpos

            zz = "Sale Register (Multi Disc) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(pf) = 1 Then
                ff = pmsSetProcess("Please Wait !!! Preparing Report.....", zz)
            Else
                If pmsProcessStatus(ff, "") Then Exit Sub
            End If


            shokey = "Gathering Information....."
            abc = 1
            ' This clears acc_one for the current invoice before its lines are taxed.
            If ptotal.RecordCount > 0 Then
                ptotal.MoveFirst()
                Do While Not ptotal.EOF

                    viarray3(abc) = ptotal.Fields("pname").Value
                    acc_one(abc) = 0
                    abc = abc + 1
                    ptotal.MoveNext()

                Loop
            End If


            ' The column 0 label depends on type. SALE rows read SALE-, the prefix, then invno;
            ' TOUT rows use the toutreportword parameter in place of SALE; other types leave it
            ' blank.
            If taxable.Fields("type").Value = "SALE" Then
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 0, "SALE-" & LTrim(RTrim(login)) & LTrim(taxable.Fields("invno").Value))
            Else
                If taxable.Fields("type").Value = "TOUT" Then
                    myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 0, parameter.Fields("toutreportword").Value + "-" + LTrim(RTrim(login)) + LTrim(taxable.Fields("invno").Value))
                End If
            End If
            ' invno keeps the raw number for the detail query, while column 1 shows the invoice
            ' date as dd/MM/yy.
            invno = taxable.Fields("invno").Value
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 1, Format(taxable.Fields("invdate").Value, "dd/MM/yy"))

            flate = taxable.Fields("pcode").Value

            party = Nothing
            party = New ADODB.Recordset
            ' Party details are looked up by pcode, which is spliced into the query as a number.
            ' When no party matches, the five columns get blank placeholders.
            party.Open("select * from party where party.pcode=" & taxable.Fields("pcode").Value, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            If party.RecordCount > 0 Then
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 2, party.Fields("pname").Value)
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 3, party.Fields("address1").Value)
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 4, party.Fields("city").Value)
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 5, IIf(Not IsDBNull(party.Fields("bstno").Value), party.Fields("bstno").Value, ""))
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 6, IIf(Not IsDBNull(party.Fields("cstno").Value), party.Fields("cstno").Value, ""))
            Else
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 2, "  ")
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 3, "  ")
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 4, "  ")
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 5, "  ")
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 6, "  ")
            End If
            ' The invoice total goes to SALES (column 8) for sales and to STOCK TRS (column 7) for
            ' transfers, with 0.00 in the other column. disctot sums the sales side and transamt
            ' the transfer side for the totals row.
            If taxable.Fields("type").Value = "SALE" Then
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 8, Format(taxable.Fields("total").Value, "########0.00"))
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 7, "0.00")
                disctot = disctot + taxable.Fields("total").Value
            Else
                If taxable.Fields("type").Value = "TOUT" Then
                    myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 7, Format(taxable.Fields("total").Value, "########0.00"))
                    transamt = transamt + taxable.Fields("total").Value
                    myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 8, "0.00")
                End If
            End If

            ' Detail lines come from saledetail or transferoutdetail by the trimmed invno, with
            ' any quotes doubled. The query also computes orgamt as orgrate times quantity.
            If taxable.Fields("type").Value = "SALE" Then
                saledetail = Nothing
                saledetail = New ADODB.Recordset
                saledetail.Open("select saledetail.*, (saledetail.orgrate*saledetail.quantity) as orgamt from saledetail where invno ='" & Replace(LTrim(RTrim(invno)), "'", "''") & "'", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                If taxable.Fields("type").Value = "TOUT" Then
                    saledetail = Nothing
                    saledetail = New ADODB.Recordset
                    saledetail.Open("select transferoutdetail.*, (transferoutdetail.orgrate*transferoutdetail.quantity) as orgamt from transferoutdetail where invno ='" & Replace(LTrim(RTrim(invno)), "'", "''") & "'", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                End If
            End If

            ' prodwisediscount is the invoice-level discount and goes to DISC at column 14 or 9.
            ' flate is set to that column so the account columns start right after it.
            If parameter.Fields("threediscount").Value = True Then
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 14, Format(taxable.Fields("prodwisediscount").Value, "########0.00"))
                prodwisedisctot = prodwisedisctot + taxable.Fields("prodwisediscount").Value
                flate = 14
            Else
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 9, Format(taxable.Fields("prodwisediscount").Value, "########0.00"))
                prodwisedisctot = prodwisedisctot + taxable.Fields("prodwisediscount").Value
                flate = 9
            End If

            ' alldis1 to alldis5 collect this invoice's amounts for the five discounts across all
            ' of its lines.
            adiscsum = 0
            pdiscsum = 0
            alldis1 = 0
            alldis2 = 0
            alldis3 = 0
            alldis4 = 0
            alldis5 = 0
            If saledetail.RecordCount > 0 Then
                saledetail.MoveFirst()
            End If

            ' Each detail line adds its five discount amounts and its taxes into the invoice's
            ' buckets. Per-line working values are reset at the top of each pass.
            Do While Not saledetail.EOF
                k1 = 0
                k2 = 0
                k3 = 0
                k4 = 0
                k5 = 0
                distotdisc1 = 0
                distotdisc2 = 0
                distotdisc3 = 0
                distotdisc4 = 0
                distotdisc5 = 0
                If saledetail.Fields("discount1").Value > 0 Then distotdisc1 = saledetail.Fields("discount1").Value
                If saledetail.Fields("discount2").Value > 0 Then distotdisc2 = saledetail.Fields("discount2").Value
                If saledetail.Fields("discount3").Value > 0 Then distotdisc3 = saledetail.Fields("discount3").Value
                If saledetail.Fields("discount4").Value > 0 Then distotdisc4 = saledetail.Fields("discount4").Value
                If saledetail.Fields("discount5").Value > 0 Then distotdisc5 = saledetail.Fields("discount5").Value
                adisc = 0
                pdisc1 = 0
                adisc3 = 0
                adisc4 = 0
                adisc5 = 0
                distot1 = 0
                distot2 = 0
                distot3 = 0
                distot4 = 0
                distot5 = 0


                ' Each discount amount passes through Format and back into a Double, which rounds
                ' it to at most five decimals before it is summed.
                If saledetail.Fields("discount1").Value > 0 Then
                    distot1 = distot1 + saledetail.Fields("amount").Value
                    adisc = Format(saledetail.Fields("amount").Value * saledetail.Fields("discount1").Value / 100, "########0.00###")
                    alldis1 = alldis1 + adisc
                End If

                ' When discount2total is 1, discount 2 is taken on the amount left after discount
                ' 1; otherwise it is taken on the full amount. For an amount of 1000 at 10% and
                ' 5%, discount 1 is 100 and discount 2 is 45 when chained or 50 when not.
                If saledetail.Fields("discount2").Value > 0 Then
                    If parameter.Fields("discount2total").Value = 1 Then
                        distot2 = distot2 + (saledetail.Fields("amount").Value - adisc)
                        pdisc1 = Format(((saledetail.Fields("amount").Value - adisc) * saledetail.Fields("discount2").Value / 100), "########0.00###")
                    Else
                        distot2 = distot2 + saledetail.Fields("amount").Value
                        pdisc1 = Format(saledetail.Fields("amount").Value * saledetail.Fields("discount2").Value / 100, "#########0.00###")
                    End If
                    alldis2 = alldis2 + pdisc1
                End If

                ' Discounts 3 and 4 follow the same rule, chaining on the amount less all earlier
                ' discounts of the line when their total flag is 1.
                If saledetail.Fields("discount3").Value > 0 Then
                    If parameter.Fields("discount3total").Value = 1 Then
                        distot3 = distot3 + (saledetail.Fields("amount").Value - (adisc + pdisc1))
                        adisc3 = Format(((saledetail.Fields("amount").Value - (adisc + pdisc1)) * saledetail.Fields("discount3").Value / 100), "#########0.00###")
                    Else
                        distot3 = distot3 + saledetail.Fields("amount").Value
                        adisc3 = Format(saledetail.Fields("amount").Value * saledetail.Fields("discount3").Value / 100, "#########0.00###")
                    End If
                    alldis3 = alldis3 + adisc3
                End If

                If saledetail.Fields("discount4").Value > 0 Then
                    If parameter.Fields("discount4total").Value = 1 Then
                        distot4 = distot4 + (saledetail.Fields("amount").Value - (adisc + pdisc1 + adisc3))
                        adisc4 = Format((saledetail.Fields("amount").Value - (adisc + pdisc1 + adisc3)) * saledetail.Fields("discount4").Value / 100, "#########0.00###")
                    Else
                        distot4 = distot4 + saledetail.Fields("amount").Value
                        adisc4 = Format(saledetail.Fields("amount").Value * saledetail.Fields("discount4").Value / 100, "#########0.00###")
                    End If
                    alldis4 = alldis4 + adisc4
                End If

                ' When discount5total is 1, discount 5 is taken on the amount less discounts 1 to
                ' 4.
                If saledetail.Fields("discount5").Value > 0 Then
                    If parameter.Fields("discount5total").Value = 1 Then
                        distot5 = distot5 + (saledetail.Fields("amount").Value - (adisc + pdisc1 + adisc3))
                        adisc5 = Format((saledetail.Fields("amount").Value - (adisc + pdisc1 + adisc3 + adisc4)) * saledetail.Fields("discount5").Value / 100, "#########0.00###")
                    Else
                        distot5 = distot5 + saledetail.Fields("amount").Value
                        adisc5 = Format(saledetail.Fields("amount").Value * saledetail.Fields("discount5").Value / 100, "#########0.00###")
                    End If
                    alldis5 = alldis5 + adisc5
                End If
                ' The tax base defaults to the line amount. frdsc is the line's discount, and
                ' cexcise names the tax plan whose rows are applied in orderby order.
                orgamt2 = saledetail.Fields("amount").Value
                frdsc = saledetail.Fields("discount").Value
                P_CstTax = 0
                cexcise = saledetail.Fields("taxper").Value

                taxplan = Nothing
                taxplan = New ADODB.Recordset
                taxplan.Open("select taxplan.* from taxplan where taxname ='" & Replace(LTrim(RTrim(cexcise)), "'", "''") & "' order by orderby", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                ' For a line with a positive orgrate, the base switches to orgrate times quantity
                ' when any row of the plan has schemewisetaxplan above 0. That scan moves the
                ' cursor, so it is rewound before the tax pass.
                If saledetail.Fields("orgrate").Value > 0 Then
                    Dim p_ecount As Boolean = False
                    Do While Not taxplan.EOF
                        If taxplan.Fields("schemewisetaxplan").Value > 0 Then
                            p_ecount = True
                            Exit Do
                        End If
                        taxplan.MoveNext()
                    Loop
                    If p_ecount = True Then
                        orgamt2 = saledetail.Fields("orgamt").Value
                    End If
                End If
                If taxplan.RecordCount > 0 Then taxplan.MoveFirst()
                singletaxqty = 0
                ' Tax rows cascade. P_CstTax gathers the earlier rows' taxes, adding singletaxqty
                ' at the top of every row, including rows whose percent is 0. A row with taxsur 1
                ' taxes the base plus earlier taxes; otherwise it taxes only the earlier taxes.
                ' afterbefore 1 first subtracts the line discount. For a base of 1000 with a 10%
                ' row (taxsur 1) then a 2% row (taxsur 0), the taxes are 100 and then 2.
                While Not taxplan.EOF
                    P_CstTax = P_CstTax + singletaxqty
                    If Val(taxplan.Fields("percent").Value) > 0 Then
                        If taxplan.Fields("taxsur").Value = 1 Then
                            singletaxqty2 = orgamt2 + P_CstTax
                        Else
                            singletaxqty2 = P_CstTax
                        End If

                        If taxplan.Fields("afterbefore").Value = 1 Then
                            singletaxqty = ((singletaxqty2 - frdsc) * taxplan.Fields("percent").Value) / 100
                        Else
                            singletaxqty = (singletaxqty2 * taxplan.Fields("percent").Value) / 100
                        End If
                        party = Nothing
                        party = New ADODB.Recordset
                        ' The tax account's party is fetched by the plan's account code and
                        ' matched against the accounttype 20 list by pname. The tax goes into the
                        ' matching slot of both acc_one and acc_two. Reusing party here replaces
                        ' the recordset whose name and address this row has already written.
                        party.Open("select * from party where party.pcode =" & taxplan.Fields("account").Value, cn1, ADODB.CursorTypeEnum.adOpenStatic)
                        pi = 0
                        abc = 1
                        If ptotal.RecordCount > 0 Then ptotal.MoveFirst()
                        Do While Not ptotal.EOF
                            If party.Fields("pname").Value = ptotal.Fields("pname").Value Then
                                acc_one(abc) = acc_one(abc) + singletaxqty
                                acc_two(abc) = acc_two(abc) + singletaxqty
                            End If
                            abc = abc + 1
                            ptotal.MoveNext()
                        Loop
                    End If
                    taxplan.MoveNext()
                End While
                saledetail.MoveNext()
            Loop

            ' Line-level rounding can leave the five discount sums apart from prodwisediscount.
            ' The difference, rounded to two decimals, is added to the highest-numbered discount
            ' above zero so the five columns add up to DISC. For example, DISC of 145.01 with sums
            ' of 100 and 45 puts 0.01 into discount 2. When all five sums are zero, the difference
            ' appears nowhere.
            If parameter.Fields("threediscount").Value = True Then
                cntr = alldis1 + alldis2 + alldis3 + alldis4 + alldis5
                custdisc = taxable.Fields("prodwisediscount").Value
                telfor1 = custdisc - cntr
                If alldis5 > 0 Then
                    alldis5 = alldis5 + Format(telfor1, "########0.00")
                Else
                    If alldis4 > 0 Then
                        alldis4 = alldis4 + Format(telfor1, "########0.00")
                    Else
                        If alldis3 > 0 Then
                            alldis3 = alldis3 + Format(telfor1, "########0.00")
                        Else
                            If alldis2 > 0 Then
                                alldis2 = alldis2 + Format(telfor1, "########0.00")
                            Else
                                If alldis1 > 0 Then
                                    alldis1 = alldis1 + Format(telfor1, "########0.00")
                                End If
                            End If
                        End If
                    End If
                End If
                flate = flate + 1
                ' Discount amounts are written at the fixed columns 9-13, and flate ends at 14 so
                ' the account columns begin at 15.
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 9, Format(alldis1, "########0.00"))
                flate = flate + 1
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 10, Format(alldis2, "########0.00"))
                flate = flate + 1
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 11, Format(alldis3, "########0.00"))
                flate = flate + 1
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 12, Format(alldis4, "########0.00"))
                flate = flate + 1
                myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 13, Format(alldis5, "########0.00"))
                flate = flate + 1

                ' totdis1 to totdis5 carry the discount sums forward to the totals row.
                totdis1 = totdis1 + alldis1
                totdis2 = totdis2 + alldis2
                totdis3 = totdis3 + alldis3
                totdis4 = totdis4 + alldis4
                totdis5 = totdis5 + alldis5
                flate = 14
            End If

            If ptotal.RecordCount > 0 Then ptotal.MoveFirst()
            ' This writes the current invoice's tax per account into columns flate+1 to
            ' flate+acccount, with 0.00 where no tax was charged. rlate ends at acccount+1, which
            ' places the trailing columns right after the accounts.
            Do While Not ptotal.EOF
                rlate = 1
                Do Until rlate > acccount
                    If acc_one(rlate) > 0 Then
                        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(acc_one(rlate), "########0.00"))
                    Else
                        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, "0.00")
                    End If
                    rlate = rlate + 1
                Loop
                ptotal.MoveNext()
            Loop

            ' The trailing columns follow the accounts in caption order: cash discount, freight,
            ' round off, gross and remarks. Each except remarks adds to its running total.
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(taxable.Fields("cashdiscount").Value, "########0.00"))
            rlate = rlate + 1
            cashdiscsum = cashdiscsum + taxable.Fields("cashdiscount").Value

            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(taxable.Fields("frieght").Value, "########0.00"))
            rlate = rlate + 1
            frtot = frtot + taxable.Fields("frieght").Value

            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(taxable.Fields("roundedoff").Value, "########0.00"))
            rlate = rlate + 1
            ronoff = ronoff + taxable.Fields("roundedoff").Value

            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(taxable.Fields("gross").Value, "########0.00"))
            rlate = rlate + 1
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, IIf(Not IsDBNull(taxable.Fields("remarks").Value), taxable.Fields("remarks").Value, ""))
            gross = gross + taxable.Fields("gross").Value
            ' The record and the grid advance together: one more row is added and flex_cnt moves
            ' to it.
            taxable.MoveNext()
            myform2.MSHFlexGrid1.Rows = myform2.MSHFlexGrid1.Rows + 1
            flex_cnt = flex_cnt + 1
        Loop

        If Not IsNothing(taxable) Then
            If taxable.State = 1 Then taxable.Close()
            taxable = Nothing
        End If
        ' The totals row sits two rows below the last invoice row, leaving one blank row between
        ' them. Each total cell is made current with Row and Col so that CellBackColor applies to
        ' it.
        myform2.MSHFlexGrid1.Rows = myform2.MSHFlexGrid1.Rows + 1
        flex_cnt = flex_cnt + 1
        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = 2
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 2, "TOTAL : " & LTrim(RTrim(Str(flex_cnt - 3))))

        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = 7
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 7, Format(transamt, "########0.00"))

        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = 8
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 8, Format(disctot, "########0.00"))

        ' The totals mirror the row layout. With discount columns, 9-13 get the five discount
        ' totals and 14 gets the DISC total; otherwise the DISC total goes in 9.
        If parameter.Fields("threediscount").Value = True Then

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 9
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 9, Format(totdis1, "########0.00"))

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 10
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 10, Format(totdis2, "########0.00"))

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 11
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 11, Format(totdis3, "########0.00"))

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 12
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 12, Format(totdis4, "########0.00"))

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 13
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 13, Format(totdis5, "########0.00"))

            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 14
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 14, Format(prodwisedisctot, "########0.00"))
        Else
            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = 9
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, 9, Format(prodwisedisctot, "########0.00"))
        End If
        ' The acc_two totals land in the same account columns as the rows, because flate keeps its
        ' last row value and rlate restarts at 1.
        If ptotal.RecordCount > 0 Then ptotal.MoveFirst()
        rlate = 1
        Do While Not ptotal.EOF
            myform2.MSHFlexGrid1.Row = flex_cnt
            myform2.MSHFlexGrid1.Col = flate + rlate
            myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, flate + rlate, Format(acc_two(rlate), "########0.00"))
            ptotal.MoveNext()
            rlate = rlate + 1
        Loop

        ' ptotal is released only after its last use, which drove the account totals above.
        If Not IsNothing(ptotal) Then
            If ptotal.State = 1 Then ptotal.Close()
            ptotal = Nothing
        End If
        ' The remaining totals take the positions after the accounts in the row order: cash
        ' discount, freight, round off and gross. Narration gets no total.
        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = flate + rlate
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, rlate + flate, Format(cashdiscsum, "########0.00"))
        rlate = rlate + 1

        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = flate + rlate
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, rlate + flate, Format(frtot, "########0.00"))
        rlate = rlate + 1

        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = rlate + flate
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, rlate + flate, Format(ronoff, "########0.00"))
        rlate = rlate + 1

        myform2.MSHFlexGrid1.Row = flex_cnt
        myform2.MSHFlexGrid1.Col = rlate + flate
        myform2.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform2.MSHFlexGrid1.set_TextMatrix(flex_cnt, rlate + flate, Format(gross, "########0.00"))

        ' Row 0 is fixed as the header once the grid is filled.
        myform2.MSHFlexGrid1.FixedRows = 1

        ' This logs the form caption and the first 200 characters of the report title for
        ' LoginOperator.
        WriteUserlog(myform2.Text, Mid(myform2.Label3.Text, 1, 200), constring, LoginOperator)
        myform2.Show()
        ' This closes the progress display opened on the first record, using the handle kept in
        ' ff.
        pmsCloseProcess(ff)
        ' Only the connection is closed explicitly. The recordsets are released by dropping their
        ' references, followed by a forced garbage collection.
        cn1.Close()
        company = Nothing
        saleinvoice = Nothing
        party = Nothing
        parameter = Nothing
        discdetail = Nothing
        txplan = Nothing
        txplan2 = Nothing
        transfer = Nothing
        login = Nothing
        taxable = Nothing
        saledetail = Nothing
        ptotal = Nothing
        taxplan = Nothing

        GC.Collect()
        myform2 = Nothing
    End Sub

End Class
