' Computes a party's running balance from its opening balance plus the amounts posted to it over a
' date range, and returns it as a two-decimal string. It reads the financial-year start from the
' company table and the party's opening debit and credit. If the year starts after the range end,
' it returns the opening balance alone. Otherwise it sums one column from the sale, purchase,
' transfer, wholesale, credit and debit tables and party-filtered debit and credit amounts from
' five ledger detail tables. It then nets debit-side totals against credit-side totals. Every
' query shares the one connection opened from constring.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    Public Function ReturnFreightBalance(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date)
        ' Any failing statement is skipped and execution carries on with the next one, so a failed
        ' query or field read leaves the affected total at its previous value, which is zero for
        ' every figure set before the queries run.
        On Error Resume Next
        Dim efilepath As New clsPmsErrorLog
        Dim cn As ADODB.Connection = New ADODB.Connection
        ' The one connection serves every query below and is closed on the no-party path and at
        ' the end of the full calculation.
        cn.Open(constring)
        Dim d1, d2 As Date
        Dim sbjts As Double
        Dim sstotsale, scrtsale, stot, smrgn, spurtot, soutot, sintot, scrtpurchase, scshretot, sacrtot As Double
        Dim recsl As New ADODB.Recordset
        Dim recsl1, recsl2, recsl3, recsl4, recsl5, recsl6, recsl7, recsl8, recsl9 As New ADODB.Recordset
        Dim recsl11 As New ADODB.Recordset
        Dim recsl12 As New ADODB.Recordset
        Dim recsl13 As New ADODB.Recordset
        Dim recsl16 As New ADODB.Recordset
        Dim recsl21 As New ADODB.Recordset
        Dim rec4 As New ADODB.Recordset
        Dim recfs1, recfs2, recfs3 As New ADODB.Recordset
        Dim recfs11, recfs12, recfs13, recfs14 As New ADODB.Recordset
        Dim tcramt, tdramt, cyf, cyt, jtf, jtt As Double
        Dim tcramt1, tdramt1, mdebtot, mcrtot, vtotot, vcrtot, fstotot, fscrtot, fsjamt As Double
        ' These totals start at zero so a skipped assignment leaves them neutral in the final sum.
        cyf = 0
        jtt = 0
        jtf = 0
        smrgn = 0
        fsjamt = 0
        sstotsale = 0
        cyt = 0
        rec4 = Nothing
        rec4 = New ADODB.Recordset
        ' Only the current row's yearfrom is read, so with several company rows the first row
        ' returned decides the year start.
        rec4.Open("select * from company", cn)
        recsl = Nothing
        recsl = New ADODB.Recordset
        ' acc is concatenated straight into the filter as a number, so pcode must be numeric in
        ' the party table.
        recsl.Open("select * from party where party.pcode=" & acc, cn)
        ' The function exits only when RecordCount is exactly zero; on this path no value is
        ' assigned, so the caller receives Nothing rather than a formatted string.
        If recsl.RecordCount = 0 Then
            recsl.Close() : rec4.Close() : cn.Close()
            Exit Function
        End If
        d2 = cdtt2
        d1 = rec4.Fields("yearfrom").Value
        ' The opening balance is debit minus credit, so a positive value is a debit balance; for
        ' example, dropening 150 and cropening 50 give cyt = 100.
        cyt = recsl.Fields("dropening").Value - recsl.Fields("cropening").Value
        ' When the financial year begins after the requested end date, no movement is summed; with
        ' cyt = 100 the result is "100.00".
        If d1 > cdtt2 Then
            fsjamt = cyt
            ReturnFreightBalance = VB.Format(fsjamt, "#########0.00")
            Exit Function
        Else
            Dim sstr As String
            ' From here d1 is the caller's start date, not the year start, so only movements
            ' between cdtt and cdtt2 are added to the opening balance.
            d1 = cdtt
            ' The summed column name is set only for account 10, and it feeds the five queries on
            ' sale, purchase, transferout, transferin and wholesale.
            If acc = 10 Then
                sstr = "frieght"
            End If

            'ledger Opreation
            recfs14 = Nothing
            recfs14 = New ADODB.Recordset
            ' Each date is turned into text and cut by position: characters 4-5, 1-2 and 7-10 are
            ' taken as month, day and year, which assumes a dd/mm/yyyy text form. For example,
            ' 05/03/2024 becomes #03-05-2024#. BETWEEN includes both end dates.
            recfs14.Open("select sum(sale." & sstr & ") as billtot from sale where invdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# ", cn)

            recfs11 = Nothing
            recfs11 = New ADODB.Recordset
            recfs11.Open("select sum(purchase." & sstr & ") as billtot from purchase where sdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# ", cn)


            recfs12 = Nothing
            recfs12 = New ADODB.Recordset
            ' Transfers count only when postinginaccount is true; sale, purchase and wholesale
            ' rows carry no such filter.
            recfs12.Open("select sum(transferout." & sstr & ") as billtot from transferout where invdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# and postinginaccount = true", cn)

            recfs13 = Nothing
            recfs13 = New ADODB.Recordset
            recfs13.Open("select sum(transferin." & sstr & ") as billtot from transferin where sdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# and postinginaccount = true", cn)

            recfs2 = Nothing
            recfs2 = New ADODB.Recordset
            recfs2.Open("select sum(wholesale." & sstr & ") as billtot from wholesale where invdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#", cn)
            'cash return
            recfs3 = Nothing
            recfs3 = New ADODB.Recordset
            ' Unlike the queries above, this one always sums the freight column of credit,
            ' whatever the account.
            recfs3.Open("select sum(credit.freight) as billtot from credit where creditdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# and postinginaccount = true", cn)

            recfs1 = Nothing
            recfs1 = New ADODB.Recordset
            ' The debit table's otheradj total lands in stot and is subtracted in the final
            ' balance.
            recfs1.Open("select sum(debit.otheradj) as billtot from debit where creditdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "# and postinginaccount = true", cn)

            ' SUM over no matching rows returns Null, which becomes 0. Other values pass through
            ' Format and back into a Double, which rounds each total to two decimals before it is
            ' added; for example, 12.5 gives "12.50" and then 12.5.
            If IsDBNull(recfs14.Fields("billtot").Value) = True Then
                sstotsale = 0
            Else
                sstotsale = VB.Format(recfs14.Fields("billtot").Value, "#########0.00")
            End If


            If IsDBNull(recfs11.Fields("billtot").Value) = True Then
                spurtot = 0
            Else
                spurtot = VB.Format(recfs11.Fields("billtot").Value, "########0.00")
            End If
            If IsDBNull(recfs13.Fields("billtot").Value) = True Then
                sintot = 0
            Else
                sintot = VB.Format(recfs13.Fields("billtot").Value, "##########0.00")

            End If




            If IsDBNull(recfs3.Fields("billtot").Value) = True Then
                scshretot = 0
            Else
                scshretot = VB.Format(recfs3.Fields("billtot").Value, "##########0.00")

            End If
            If IsDBNull(recfs1.Fields("billtot").Value) = True Then
                stot = 0
            Else
                stot = VB.Format(recfs1.Fields("billtot").Value, "##########0.00")
            End If
            If IsDBNull(recfs2.Fields("billtot").Value) = True Then
                sacrtot = 0
            Else
                sacrtot = VB.Format(recfs2.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(recfs12.Fields("billtot").Value) = True Then
                soutot = 0
            Else
                soutot = VB.Format(recfs12.Fields("billtot").Value, "#########0.00")
            End If


            scrtsale = 0
            sbjts = 0
            recsl16 = Nothing
            recsl16 = New ADODB.Recordset
            ' The subquery picks the header numbers dated in the range, and the outer query sums
            ' only those detail lines belonging to this party. Str puts a leading space before a
            ' positive number, which LTrim removes.
            recsl16.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl1 = Nothing
            recsl1 = New ADODB.Recordset
            recsl1.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl6 = Nothing
            recsl6 = New ADODB.Recordset
            recsl6.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl2 = Nothing
            recsl2 = New ADODB.Recordset
            recsl2.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl7 = Nothing
            recsl7 = New ADODB.Recordset
            recsl7.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl3 = Nothing
            recsl3 = New ADODB.Recordset
            recsl3.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl8 = Nothing
            recsl8 = New ADODB.Recordset
            ' For footer entries the date filter and the party filter both apply to footerdetail,
            ' because the subquery reads mno back from the same table.
            recsl8.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl4 = Nothing
            recsl4 = New ADODB.Recordset
            recsl4.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl9 = Nothing
            recsl9 = New ADODB.Recordset
            recsl9.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)
            recsl5 = Nothing
            recsl5 = New ADODB.Recordset
            recsl5.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), cn)

            ' Each ledger total maps to one side of the balance: the cramount sums (mcrtot,
            ' vcrtot, tcramt1, fscrtot, tcramt) are subtracted, and the dramount sums (mdebtot,
            ' vtotot, tdramt1, fstotot, tdramt) are added.
            If IsDBNull(recsl16.Fields("mfromtot").Value) = True Then
                mcrtot = 0
            Else
                mcrtot = VB.Format(recsl16.Fields("mfromtot").Value, "##########0.00")
            End If
            If IsDBNull(recsl6.Fields("vfromtot").Value) = True Then
                vcrtot = 0
            Else
                vcrtot = VB.Format(recsl6.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(recsl1.Fields("mtotot").Value) = True Then
                mdebtot = 0
            Else
                mdebtot = VB.Format(recsl1.Fields("mtotot").Value, "#########0.00")
            End If

            If IsDBNull(recsl2.Fields("vtotot").Value) = True Then
                vtotot = 0
            Else
                vtotot = VB.Format(recsl2.Fields("vtotot").Value, "##########0.00")
            End If
            If IsDBNull(recsl7.Fields("vfromtot").Value) = True Then
                tcramt1 = 0
            Else
                tcramt1 = VB.Format(recsl7.Fields("vfromtot").Value, "##########0.00")
            End If
            If IsDBNull(recsl3.Fields("vtotot").Value) = True Then
                tdramt1 = 0
            Else
                tdramt1 = VB.Format(recsl3.Fields("vtotot").Value, "##########0.00")
            End If
            If IsDBNull(recsl8.Fields("vfromtot").Value) = True Then
                fscrtot = 0
            Else
                fscrtot = VB.Format(recsl8.Fields("vfromtot").Value, "##########0.00")
            End If
            If IsDBNull(recsl4.Fields("vtotot").Value) = True Then
                fstotot = 0
            Else
                fstotot = VB.Format(recsl4.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(recsl9.Fields("vfromtot").Value) = True Then
                tcramt = 0
            Else
                tcramt = VB.Format(recsl9.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(recsl5.Fields("vtotot").Value) = True Then
                tdramt = 0
            Else
                tdramt = VB.Format(recsl5.Fields("vtotot").Value, "#########0.00")
            End If

            ' State 1 means the recordset is open, so Close runs only on an open one; releasing
            ' the reference then lets the object go.
            If Not IsNothing(recfs14) Then
                If recfs14.State = 1 Then recfs14.Close()
                recfs14 = Nothing
            End If
            If Not IsNothing(recsl16) Then
                If recsl16.State = 1 Then recsl16.Close()
                recsl16 = Nothing
            End If
            If Not IsNothing(recsl1) Then
                If recsl1.State = 1 Then recsl1.Close()
                recsl1 = Nothing
            End If
            If Not IsNothing(recsl6) Then
                If recsl6.State = 1 Then recsl6.Close()
                recsl6 = Nothing
            End If
            If Not IsNothing(recsl2) Then
                If recsl2.State = 1 Then recsl2.Close()
                recsl2 = Nothing
            End If
            If Not IsNothing(recsl7) Then
                If recsl7.State = 1 Then recsl7.Close()
                recsl7 = Nothing
            End If
            If Not IsNothing(recsl3) Then
                If recsl3.State = 1 Then recsl3.Close()
                recsl3 = Nothing
            End If
            If Not IsNothing(recsl4) Then
                If recsl4.State = 1 Then recsl4.Close()
                recsl4 = Nothing
            End If
            If Not IsNothing(recsl5) Then
                If recsl5.State = 1 Then recsl5.Close()
                recsl5 = Nothing
            End If

            ' recsl11, recsl12, recsl13 and recsl21 are never opened here, so their state check
            ' fails and they are only released.
            If Not IsNothing(recsl11) Then
                If recsl11.State = 1 Then recsl11.Close()
                recsl11 = Nothing
            End If
            If Not IsNothing(recsl12) Then
                If recsl12.State = 1 Then recsl12.Close()
                recsl12 = Nothing
            End If
            If Not IsNothing(recsl13) Then
                If recsl13.State = 1 Then recsl13.Close()
                recsl13 = Nothing
            End If
            If Not IsNothing(rec4) Then
                If rec4.State = 1 Then rec4.Close()
                rec4 = Nothing
            End If
            If Not IsNothing(recsl) Then
                If recsl.State = 1 Then recsl.Close()
                recsl = Nothing
            End If
            If Not IsNothing(recsl21) Then
                If recsl21.State = 1 Then recsl21.Close()
                recsl21 = Nothing
            End If
            If Not IsNothing(recsl8) Then
                If recsl8.State = 1 Then recsl8.Close()
                recsl8 = Nothing
            End If
            If Not IsNothing(recsl9) Then
                If recsl9.State = 1 Then recsl9.Close()
                recsl9 = Nothing
            End If
            If Not IsNothing(recfs12) Then
                If recfs12.State = 1 Then recfs12.Close()
                recfs12 = Nothing
            End If
            If Not IsNothing(recfs2) Then
                If recfs2.State = 1 Then recfs2.Close()
                recfs2 = Nothing
            End If
            ' Debit side: ledger debits, opening balance, purchase and transfer-in totals and the
            ' credit-table freight. Credit side: ledger credits, sale, wholesale and transfer-out
            ' totals and the debit-table adjustment. scrtpurchase is never assigned and adds zero.
            ' Example: cyt 100, spurtot 40, sstotsale 70 and nothing else gives 100 + 40 - 70 =
            ' 70.
            fsjamt = (Val(mdebtot) + Val(vtotot) + Val(tdramt1) + Val(fstotot) + Val(tdramt) + Val(cyt) + Val(scrtpurchase) + Val(spurtot) + Val(sintot) + Val(scshretot)) - (Val(mcrtot) + Val(vcrtot) + Val(tcramt1) + Val(fscrtot) + Val(tcramt) + Val(sstotsale) + Val(sacrtot) + Val(soutot) + Val(stot))
            ' The connection is closed only if it is still open, so a failed Open doesn't stop the
            ' result from being returned.
            If cn.State = 1 Then cn.Close()
            ' A positive result is a net debit and a negative one a net credit, so 70 returns
            ' "70.00" and -25 returns "-25.00".
            ReturnFreightBalance = VB.Format(fsjamt, "########0.00")
        End If
    End Function
End Class
