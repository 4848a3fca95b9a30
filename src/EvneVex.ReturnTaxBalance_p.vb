' Computes a signed tax-account balance for account acc over a date range by adding up many
' transaction tables and returning the result as text with two decimals. Purchase, transfer-in,
' sale, transfer-out, purchase credit-note and debit-note lines are each run through taxcal_p, and
' the per-line results are added into separate totals. Money, voucher and journal debit and credit
' sums for the account come from aggregate queries. The final line combines all of these into one
' figure. A single ADODB connection is shared by every query and is closed at the end.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns a String boxed as Object, for example "-170.00". When constring is not empty it is
    ''' also passed on to every taxcal_p call.
    ''' </summary>
    Public Function ReturnTaxBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As Connection = Nothing, Optional ByVal constring As String = "") As Object
        ' A statement that raises an error is skipped and the next one runs, so a failing query or
        ' field read does not stop the function.
        On Error Resume Next
        Dim err1 As New clsPmsErrorLog
        Dim cdt1, cdt2 As Date
        Dim cn As Connection = New Connection
        ' A non-empty constring opens a fresh connection. Otherwise the caller's Con replaces the
        ' new object and is used as is.
        If constring <> "" Then
            cn.Open(constring)
        Else
            cn = Con
        End If
        Dim rss1, rss2, rs1, rs, rss3, rs2, rs3, rs4, rss, rss4 As New Recordset
        Dim noteamount, rate1, Purchasecrnoteamount, mfromtot, vfromtot, jfromtot, jtotot, drotot, droamount, frmtotcr, saleadjustamount, mtotot, vtotot, lena, bb, cc, a1, sumtotal1, totot, saleadjustamount1, saleamount, purchaseamount, purchaseadjustamount, cnamount, mcostprice, itemamount, returnableamount As Double
        Dim scheme, slno As String
        Dim tonetax, taxamount, taxamount1, taxamount2, salecramount As Double
        Dim tax, dt As String
        Dim rs5, rscompany As New Recordset
        tonetax = 0
        taxamount = 0
        taxamount1 = 0
        taxamount2 = 0
        salecramount = 0
        saleamount = 0
        returnableamount = 0

        rscompany = Nothing
        rscompany = New Recordset
        ' Only the first company row is read, and only for its yearfrom field.
        rscompany.Open("select * from company", cn, CursorTypeEnum.adOpenStatic)
        ' Every query ends at the day after cdtt2, where ReturnBalance_p ends a party's opening.
        cdt2 = DateAdd("d", 1, cdtt2)

        cdt1 = rscompany.Fields("yearfrom").Value
        ' If the financial year starts after the range end, cdt1 keeps yearfrom and the return
        ' value is set to zero formatted. Execution still carries on, and the assignment at the
        ' end replaces this value.
        If (cdt1 > cdtt2) Then
            salecramount = returnableamount
            ReturnTaxBalance_p = VB.Format(salecramount, "#########0.00")
        Else
            cdt1 = cdtt
        End If

        purchaseamount = 0
        cnamount = 0
        itemamount = 0
        ' The purchase lines are filtered by joining taxplan on the line's taxper name. No posting
        ' flag is checked here, unlike the transfer queries below.
        dt = "select purchasedetail.* from  (purchasedetail left join purchase on purchase.sno=purchasedetail.sno)left join taxplan on taxplan.taxname=purchasedetail.taxper where purchase.sdate between # " & cdt1 & " # and # " & cdt2 & "# and  taxplan.account = " & LTrim(Str(acc)) & " "
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(dt, cn, CursorTypeEnum.adOpenStatic)
        Dim taxrate, newrate, dlp As Double
        ' A static cursor reports a real RecordCount. An empty result is already at EOF, so the
        ' loop body never runs.
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        Do While rs1.EOF = False
            tax = rs1.Fields("taxper").Value
            mcostprice = 0
            ' The original MRP is used as the price basis when it is non-zero, and the current mrp
            ' is used otherwise. This same choice repeats in every line loop below.
            mcostprice = rs1.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs1.Fields("mrp").Value
            End If
            ' Free quantity, discount and the excise-plus-CST value are read through Val(... &
            ' ""), so a Null field counts as 0.
            itemamount = taxcal_p(rs1.Fields("purchaserate").Value, dlp, rs1.Fields("qtybilled").Value, Val(rs1.Fields("qtyfree").Value & ""), Val(rs1.Fields("discountper").Value & ""), tax, Val(rs1.Fields("excise").Value & "") + Val(rs1.Fields("cstsuffered").Value & ""), acc, 0, 0, Nothing, constring)
            purchaseamount += itemamount
            rs1.MoveNext()
        Loop
        If IsNothing(rs1) = False Then
            ' A State of 1 means the recordset is open. It is closed before rs1 is reused for the
            ' next query.
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        itemamount = 0


        ' Transfer-in lines are added into the same purchase total, but only for headers flagged
        ' postinginaccount.
        dt = "select transferindetail.* from  (transferindetail left join transferin on transferin.sno=transferindetail.sno)left join taxplan on taxplan.taxname=transferindetail.taxper where transferin.sdate between # " & cdt1 & " # and # " & cdt2 & "# and transferin.postinginaccount=true  and  taxplan.account = " & LTrim(Str(acc)) & " "
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(dt, cn, CursorTypeEnum.adOpenStatic)
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
        End If
        Do While rs1.EOF = False
            tax = rs1.Fields("taxper").Value
            mcostprice = 0
            mcostprice = rs1.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs1.Fields("mrp").Value
            End If
            itemamount = taxcal_p(rs1.Fields("purchaserate").Value, dlp, rs1.Fields("qtybilled").Value, Val(rs1.Fields("qtyfree").Value & ""), Val(rs1.Fields("discountper").Value & ""), tax, Val(rs1.Fields("excise").Value & "") + Val(rs1.Fields("cstsuffered").Value & ""), acc, 0, 0, Nothing, constring)
            purchaseamount += itemamount
            rs1.MoveNext()
        Loop
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        cnamount = 0
        itemamount = 0
        ' Sale lines are chosen by invoice date and by a tax name that belongs to acc in taxplan,
        ' using IN subqueries instead of joins.
        dt = "select saledetail.* from  saledetail where invno in (select sale.invno from  sale where invdate between # " & cdt1 & " # and # " & cdt2 & "# ) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        rs = Nothing
        rs = New Recordset
        rs.Open(dt, cn, CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        Do While rs.EOF = False
            mcostprice = 0
            mcostprice = rs.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs.Fields("mrp").Value
            End If
            ' Sale lines pass the combined net discount and rupee discount as the tenth argument
            ' to taxcal_p, which the purchase calls leave at 0.
            itemamount = taxcal_p(rs.Fields("rate").Value, dlp, rs.Fields("quantity").Value, Val(rs.Fields("freequantity").Value & ""), Val(rs.Fields("discountper").Value & ""), rs.Fields("taxper").Value, taxrate, acc, 0, Val(rs.Fields("disfornet").Value & "") + Val(rs.Fields("discountrs").Value & ""), Nothing, constring)
            saleamount += itemamount
            rs.MoveNext()
        Loop
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If


        itemamount = 0
        rs = Nothing
        rs = New Recordset
        ' Transfer-out lines add into saleamount just as sales do, but only for headers flagged
        ' postinginaccount.
        dt = "select transferoutdetail.* from  transferoutdetail where invno in (select transferout.invno from  transferout where invdate between # " & cdt1 & " # and # " & cdt2 & "# and postinginaccount=true) and  taxper in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        rs.Open(dt, cn, CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        Do While rs.EOF = False
            mcostprice = 0
            mcostprice = rs.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs.Fields("mrp").Value
            End If
            itemamount = taxcal_p(rs.Fields("rate").Value, dlp, rs.Fields("quantity").Value, Val(rs.Fields("freequantity").Value & ""), Val(rs.Fields("discountper").Value & ""), rs.Fields("taxper").Value, taxrate, acc, 0, Val(rs.Fields("disfornet").Value & "") + Val(rs.Fields("discountrs").Value & ""), Nothing, constring)
            saleamount += itemamount
            rs.MoveNext()
        Loop
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        Purchasecrnoteamount = 0
        noteamount = 0

        ' Purchase credit-note lines are matched by taxtype, not taxper, and only posted notes are
        ' counted.
        dt = "select creditdetail.*  from  creditdetail where creditno in (select credit.creditno  from  credit where creditdate between # " & cdt1 & " # and # " & cdt2 & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        rs = Nothing : rs = New Recordset
        rs.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        Do While rs.EOF = False
            ' Statuses F, B and E derive a per-unit rate from rate1, and P uses the difference
            ' rate2 minus rate1. A row with any other status keeps newrate from the previous row.
            If rs.Fields("status").Value = "F" Or rs.Fields("status").Value = "B" Or rs.Fields("status").Value = "E" Then
                scheme = rs.Fields("scheme").Value & ""
                ' A scheme without a plus sign means every unit is charged at rate1.
                If scheme = "" Or VB.InStr(scheme, "+") = 0 Then
                    rate1 = rs.Fields("rate1").Value * rs.Fields("quantity").Value
                Else
                    ' The scheme is read as "billed+free". For example, "10+2" gives slno 3, bb 10
                    ' and cc 12 minus 10, so a1 is 12. With rate1 at 12 and quantity 6, rate1
                    ' becomes 10*12/12*6 = 60.
                    slno = VB.InStr(scheme, "+")
                    lena = Len(LTrim(RTrim(scheme)))
                    bb = Val(Mid(scheme, 1, slno - 1))
                    cc = Val(Mid(scheme, slno + 1, lena))
                    a1 = bb + cc
                    rate1 = bb * rs.Fields("rate1").Value / a1 * rs.Fields("quantity").Value
                End If
                ' Dividing back by quantity gives the effective unit rate. In the example above
                ' this is 60/6 = 10, which spreads the free units' value over the billed ones.
                newrate = rate1 / rs.Fields("quantity").Value
            ElseIf rs.Fields("status").Value = "P" Then
                newrate = rs.Fields("rate2").Value - rs.Fields("rate1").Value
            End If

            mcostprice = 0
            mcostprice = rs.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs.Fields("mrp").Value
            End If

            ' Each credit-note line is valued by taxcal_p with zero extra tax, and the result adds
            ' to Purchasecrnoteamount.
            noteamount = taxcal_p(newrate, dlp, rs.Fields("quantity").Value, Val(rs.Fields("quantityfree").Value & ""), Val(rs.Fields("discountper").Value & ""), rs.Fields("taxtype").Value, 0, acc, 0, 0, Nothing, constring)
            Purchasecrnoteamount += noteamount

            rs.MoveNext()
        Loop
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        purchaseadjustamount = 0
        noteamount = 0

        ' Debit notes use the same rate rules as credit notes, but their total goes to
        ' purchaseadjustamount, which is subtracted in the final balance.
        dt = "select debitdetail.*  from  debitdetail where creditno in (select debit.creditno  from  debit where creditdate between # " & cdt1 & " # and # " & cdt2 & "# and postinginaccount = true ) and taxtype in (select distinct taxplan.taxname from taxplan where account = " & LTrim(Str(acc)) & " )"
        rs = Nothing : rs = New Recordset
        rs.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        Do While rs.EOF = False
            If rs.Fields("status").Value = "F" Or rs.Fields("status").Value = "B" Or rs.Fields("status").Value = "E" Then
                scheme = rs.Fields("scheme").Value & ""
                If scheme = "" Or VB.InStr(scheme, "+") = 0 Then
                    rate1 = rs.Fields("rate1").Value * rs.Fields("quantity").Value
                Else
                    slno = VB.InStr(scheme, "+")
                    lena = Len(LTrim(RTrim(scheme)))
                    bb = Val(Mid(scheme, 1, slno - 1))
                    cc = Val(Mid(scheme, slno + 1, lena))
                    a1 = bb + cc
                    rate1 = bb * rs.Fields("rate1").Value / a1 * rs.Fields("quantity").Value
                End If
                newrate = rate1 / rs.Fields("quantity").Value
            ElseIf rs.Fields("status").Value = "P" Then
                newrate = rs.Fields("rate2").Value - rs.Fields("rate1").Value
            End If

            mcostprice = 0
            mcostprice = rs.Fields("orgmrp").Value
            If mcostprice <> 0 Then
                dlp = mcostprice
            Else
                dlp = rs.Fields("mrp").Value
            End If

            ' The arguments match the credit-note call, so a credit note and a debit note with the
            ' same fields cancel out in the final figure.
            noteamount = taxcal_p(newrate, dlp, rs.Fields("quantity").Value, Val(rs.Fields("quantityfree").Value & ""), Val(rs.Fields("discountper").Value & ""), rs.Fields("taxtype").Value, 0, acc, 0, 0, Nothing, constring)
            purchaseadjustamount += noteamount
            rs.MoveNext()
        Loop
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        sumtotal1 = 0
        saleadjustamount1 = 0
        totot = 0
        Dim fromdtt, jtodtt As String
        ' These take characters from the date's default string form and swap the first two parts.
        ' A dd/mm/yyyy string becomes mm-dd-yyyy for the # literal. The ledger queries below build
        ' the same text inline.
        fromdtt = Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4)
        jtodtt = Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4)


        ' The ledger totals filter by pcode equal to acc directly, not through taxplan. Each SUM
        ' returns one row, which is Null when nothing matches.
        dt = "select sum(moneydetail.cramount) as mfromtot from  moneydetail where mno in (select mno from  [money] where mdate between #" & fromdtt & "# and #" & jtodtt & "#) and pcode = " & LTrim(Str(acc))
        rss3 = Nothing : rss3 = New Recordset
        rss3.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        dt = "select sum(moneydetail.dramount) as mtotot from  moneydetail where mno in (select mno from  [money] where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        rs2 = Nothing : rs2 = New Recordset
        rs2.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        ' Voucher credit and debit sums are the same as the money queries, but run against the
        ' voucher tables.
        dt = "select sum(voucherdetail.cramount) as vfromtot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        rs3 = Nothing : rs3 = New Recordset
        rs3.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        dt = "select sum(voucherdetail.dramount) as vtotot from  voucherdetail where mno in (select voucher.mno from  voucher where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        rs4 = Nothing : rs4 = New Recordset
        rs4.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        ' The journal queries reuse the voucher aliases vfromtot and vtotot. They stay apart only
        ' because each one has its own recordset, rss and rss4.
        dt = "select sum(journaldetail.cramount) as vfromtot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        rss = Nothing : rss = New Recordset
        rss.Open(dt, cn, CursorTypeEnum.adOpenStatic)

        dt = "select sum(journaldetail.dramount) as vtotot from  journaldetail where mno in (select journal.mno from  journal where mdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pcode = " & LTrim(Str(acc))
        rss4 = Nothing : rss4 = New Recordset
        rss4.Open(dt, cn, CursorTypeEnum.adOpenStatic)


        ' A Null SUM, meaning no matching rows, is turned into 0 so the arithmetic below stays
        ' numeric.
        If (IsDBNull(rss3.Fields("mfromtot").Value)) Then
            mfromtot = 0
        Else
            mfromtot = rss3.Fields("mfromtot").Value
        End If
        If (IsDBNull(rs3.Fields("vfromtot").Value)) Then
            vfromtot = 0
        Else
            vfromtot = rs3.Fields("vfromtot").Value
        End If
        If (IsDBNull(rs2.Fields("mtotot").Value)) Then
            mtotot = 0
        Else
            mtotot = rs2.Fields("mtotot").Value
        End If
        If (IsDBNull(rs4.Fields("vtotot").Value)) Then
            vtotot = 0
        Else
            vtotot = rs4.Fields("vtotot").Value
        End If
        ' Journal credits are read from rss under the vfromtot alias into jfromtot.
        If (IsDBNull(rss.Fields("vfromtot").Value)) Then
            jfromtot = 0
        Else
            jfromtot = rss.Fields("vfromtot").Value
        End If
        If (IsDBNull(rss4.Fields("vtotot").Value)) Then
            jtotot = 0
        Else
            jtotot = rss4.Fields("vtotot").Value
        End If
        ' Debits, purchases and purchase credit notes are positive, while credits, sales and debit
        ' notes are negative. For example, money debits 100, credit notes 50 and purchases 500,
        ' minus sales 800 and debit notes 20, gives -170.
        salecramount = Val(mtotot) + Val(vtotot) + Val(jtotot) + Val(drotot) + Val(droamount) + Val(returnableamount) + Val(totot) + Val(Purchasecrnoteamount) + Val(purchaseamount) - (Val(mfromtot) + Val(vfromtot) + Val(jfromtot) + Val(saleamount) + Val(frmtotcr) + Val(saleadjustamount) + Val(saleadjustamount1) + Val(sumtotal1) + Val(purchaseadjustamount))

        ' The format always shows two decimals and at least one whole digit, so -170 becomes
        ' "-170.00".
        ReturnTaxBalance_p = VB.Format(salecramount, "##########0.00")

        ' The connection is closed whether it was opened here from constring or supplied by the
        ' caller as Con.
        cn.Close()
        Exit Function
    End Function
    
End Class
