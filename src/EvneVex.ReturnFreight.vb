' Computes a signed freight balance for one party account over a date range. It sums ledger and
' bill amounts from an Access-style database through ADODB, all on one connection. The DC argument
' picks the side. DC=2 sums the credit amounts of the five ledger detail tables plus the
' bill-table freight values of one sign. DC=1 sums the debit amounts plus the opposite signs. Each
' single-row SUM is copied into its own Double, with Null read as 0, before every recordset is
' closed. One formula then adds some totals and subtracts others, and the result is returned as a
' two-decimal string.
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' With no As clause the function returns Object. acc is matched against party.pcode and
    ''' against the pcode of each ledger detail table. cdtt is the start date and cdtt2 the end
    ''' date, both inclusive through BETWEEN. Because of On Error Resume Next, a failing query or
    ''' field read does not stop the function; execution simply continues with the following
    ''' statement.
    ''' </summary>
    Public Function ReturnFreight(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As DateTime, ByVal cdtt2 As Date, ByVal DC As Integer)
        'balance of purchase , transfer in , purchase return ,sale , transfer out , wholesale
        On Error Resume Next
        'DC=2 (for sale,wholesale,purchase,transfer in transfer out) DC=1 (purchase return)
        Dim k As New clsPmsErrorLog()

        ' This one connection serves every recordset below, and it is closed on each of the two
        ' early exits as well as at the end.
        Dim c As New ADODB.Connection
        c.Open(constring)
        ' In VB.NET each As clause types every name before it in its group, so all the totals are
        ' Doubles starting at 0. Any total that the chosen DC branch does not fill therefore
        ' enters the final formula as 0.
        Dim dt, ou As Date, td, dt5, moneyto, mfromtot, mdrtot, mcrtot, vfromtot, vtotot, vdrtot, vcrtot, vtoftot, vbilltot, genftot, genbilltot As Double, tableto As String
        Dim jvfromtot, jvtotot, jvdrtot, jvcrtot, jvtoftot, jvbilltot, jvgenftot, jvgenbilltot, journalfromtot, invdiff, grandtot, adj As Double
        Dim rscompany, rspurparty, rsmoneyfrom, rsmoneyto, rsvoucherfrom, rsvoucherto, rsjournalfrom, rsjournalto As Recordset
        Dim rs2from, rs2to, rs3bill, rs4bill, rs5otf, rs5bill, rsfooterdetailfrom, rsfooterdetailto, rssale, rsmjournalfrom, rsmjournalto, rspuradj, rssaleadj As Recordset
        Dim rswholesale, rstransferin As Recordset
        ' Every recordset gets a fresh, unopened object here. This lets the cleanup's State test
        ' run for each one, including any that the chosen branch never opens.
        rscompany = New ADODB.Recordset
        rspurparty = New ADODB.Recordset
        rsmoneyfrom = New ADODB.Recordset
        rsmoneyto = New ADODB.Recordset
        rsvoucherfrom = New ADODB.Recordset
        rsjournalfrom = New ADODB.Recordset
        rsvoucherto = New ADODB.Recordset
        rsjournalto = New ADODB.Recordset
        rs2from = New ADODB.Recordset
        rs2to = New ADODB.Recordset
        rs3bill = New ADODB.Recordset
        rs4bill = New ADODB.Recordset
        rs5bill = New ADODB.Recordset
        rs5otf = New ADODB.Recordset
        rsfooterdetailfrom = New ADODB.Recordset
        rsfooterdetailto = New ADODB.Recordset
        rssale = New ADODB.Recordset
        rsmjournalfrom = New ADODB.Recordset
        rsmjournalto = New ADODB.Recordset
        rspuradj = New ADODB.Recordset
        rssaleadj = New ADODB.Recordset
        rswholesale = New ADODB.Recordset
        rstransferin = New ADODB.Recordset

        ' adj stays 0 throughout. It is both the early-exit result and one term of the final sum.
        vtoftot = 0
        jvtoftot = 0
        jvgenftot = 0
        invdiff = 0
        grandtot = 0
        vcrtot = 0
        adj = 0
        ' Cursor type 3 is adOpenStatic and lock type -1 is adLockUnspecified. A static cursor
        ' reports a real RecordCount, which the party check below depends on.
        rscompany.Open("select * from company", c, 3, -1)
        rspurparty.Open("select * from party where party.pcode=" & acc, c, 3, -1)
        ' If no party has this code, the function exits before anything is assigned to
        ' ReturnFreight, so the caller receives Nothing rather than a number.
        If rspurparty.RecordCount = 0 Then
            rspurparty.Close() : rscompany.Close() : c.Close()
            Exit Function
        End If
        ou = cdtt2
        ' Only yearfrom from the current (first) company row is read. When it lies after the
        ' requested start date, the function returns 0 as an unformatted Double. Otherwise the
        ' start is cdtt itself, and yearfrom does not clamp it.
        dt = rscompany.Fields("yearfrom").Value

        If dt > cdtt Then
            grandtot = adj
            ReturnFreight = grandtot
            rspurparty.Close() : rscompany.Close() : c.Close()
            Exit Function
        Else
            dt = cdtt

        End If
        ' tableto supplies the freight column name spliced into every bill query in both branches.
        ' It is assigned only when acc is 10.
        If acc = 10 Then tableto = "frieght"
        ' Any DC other than 1 or 2 runs neither branch, so no query is opened.
        If DC = 2 Then
            rsmoneyfrom = Nothing
            rsmoneyfrom = New ADODB.Recordset
            ' Each date literal is built by converting the Date to text and slicing it. Characters
            ' 1-2 are taken as day, 4-5 as month and 7-10 as year, then re-emitted between # as
            ' month-day-year for Jet. This assumes a dd/mm/yyyy short-date format with two-digit
            ' day and month, so dd/mm/yyyy becomes #mm-dd-yyyy#. The subquery selects headers by
            ' date, and the outer filter keeps only this party's detail lines.
            rsmoneyfrom.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsvoucherfrom = Nothing
            rsvoucherfrom = New ADODB.Recordset
            rsvoucherfrom.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsjournalfrom = Nothing
            rsjournalfrom = New ADODB.Recordset
            ' The alias vfromtot is reused by several queries. That is harmless, because each
            ' recordset is read into its own variable.
            rsjournalfrom.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsfooterdetailfrom = Nothing
            rsfooterdetailfrom = New ADODB.Recordset
            ' The footerdetail subquery selects from footerdetail itself, so its date filter reads
            ' footerdetail's own mdate column rather than a header table.
            rsfooterdetailfrom.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsmjournalfrom = Nothing
            rsmjournalfrom = New ADODB.Recordset
            rsmjournalfrom.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rs3bill = Nothing
            rs3bill = New ADODB.Recordset
            ' On this side, freight counts for sale, transferout and wholesale only when
            ' non-negative, and for purchase and transferin only when negative. The DC=1 branch
            ' swaps every sign test.
            rs3bill.Open("select sum(sale." & tableto & ") as billtot from sale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " >=0 ", c, 3, -1)
            rs4bill = Nothing
            rs4bill = New ADODB.Recordset
            rs4bill.Open("select sum(purchase." & tableto & ") as billtot from purchase where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " < 0", c, 3, -1)
            rs5otf = Nothing
            rs5otf = New ADODB.Recordset
            ' Only transfers with postinginaccount set to true are included. The credit and debit
            ' queries below apply the same test.
            rs5otf.Open("select sum(transferout." & tableto & ") as billtot from transferout where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " >=0 and postinginaccount = true", c, 3, -1)
            rstransferin = Nothing
            rstransferin = New ADODB.Recordset
            rstransferin.Open("select sum(transferin." & tableto & ") as billtot from transferin where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " <0 and postinginaccount = true", c, 3, -1)
            rswholesale = Nothing
            rswholesale = New ADODB.Recordset
            rswholesale.Open("select sum(wholesale." & tableto & ") as billtot from wholesale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " >=0", c, 3, -1)
            rspuradj = Nothing
            rspuradj = New ADODB.Recordset
            ' Credit notes contribute only negative freight here. The next query takes debit
            ' notes' otheradj only when positive, and both filter on a column named creditdate.
            rspuradj.Open("select sum(credit.freight) as purtot from credit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and freight < 0 and postinginaccount = true ", c, 3, -1)
            rssaleadj = Nothing
            rssaleadj = New ADODB.Recordset
            rssaleadj.Open("select sum(debit.otheradj) as purtot from debit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and otheradj > 0 and postinginaccount = true", c, 3, -1)
            ' SUM over no matching rows yields Null, which becomes 0. Otherwise Format rounds to
            ' two decimals and returns text, which is converted back to Double on assignment; for
            ' example 12.346 becomes "12.35" and then 12.35.
            If IsDBNull(rsmoneyfrom.Fields("mfromtot").Value) Then
                mfromtot = 0
            Else
                mfromtot = Format(rsmoneyfrom.Fields("mfromtot").Value, "#########0.00")
            End If
            If IsDBNull(rsvoucherfrom.Fields("vfromtot").Value) Then
                vfromtot = 0
            Else
                vfromtot = Format(rsvoucherfrom.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(rsjournalfrom.Fields("vfromtot").Value) Then
                journalfromtot = 0
            Else
                journalfromtot = Format(rsjournalfrom.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(rsfooterdetailfrom.Fields("vfromtot").Value) Then
                genftot = 0
            Else
                genftot = Format(rsfooterdetailfrom.Fields("vfromtot").Value, "#########0.00")
            End If

            If IsDBNull(rsmjournalfrom.Fields("vfromtot").Value) Then
                jvfromtot = 0
            Else
                jvfromtot = Format(rsmjournalfrom.Fields("vfromtot").Value, "#########0.00")
            End If
            'sale purchase transferin transferout whole sale
            'purchasereturn debit

        ElseIf DC = 1 Then

            ' This branch mirrors DC=2 with dramount sums. Its results go into moneyto, vtotot,
            ' jvtotot, vdrtot and jvdrtot, which the final formula adds instead of subtracts.
            rsmoneyto = Nothing
            rsmoneyto = New ADODB.Recordset
            rsmoneyto.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsvoucherto = Nothing
            rsvoucherto = New ADODB.Recordset
            rsvoucherto.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsjournalto = Nothing
            rsjournalto = New ADODB.Recordset
            rsjournalto.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsfooterdetailto = Nothing
            rsfooterdetailto = New ADODB.Recordset
            rsfooterdetailto.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rsmjournalto = Nothing
            rsmjournalto = New ADODB.Recordset
            rsmjournalto.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), c, 3, -1)
            rs3bill = Nothing
            rs3bill = New ADODB.Recordset
            ' Here sale, transferout and wholesale freight count only when negative, and purchase
            ' and transferin only when positive.
            rs3bill.Open("select sum(sale." & tableto & ") as billtot from sale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " < 0 ", c, 3, -1)
            rs4bill = Nothing
            rs4bill = New ADODB.Recordset
            rs4bill.Open("select sum(purchase." & tableto & ") as billtot from purchase where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " > 0 ", c, 3, -1)
            rs5otf = Nothing
            rs5otf = New ADODB.Recordset
            rs5otf.Open("select sum(transferout." & tableto & ") as billtot from transferout where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " < 0 and postinginaccount = true", c, 3, -1)
            rstransferin = Nothing
            rstransferin = New ADODB.Recordset
            rstransferin.Open("select sum(transferin." & tableto & ") as billtot from transferin where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " > 0 and postinginaccount = true", c, 3, -1)
            rswholesale = Nothing
            rswholesale = New ADODB.Recordset
            rswholesale.Open("select sum(wholesale." & tableto & ") as billtot from wholesale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and " & tableto & " < 0", c, 3, -1)
            rspuradj = Nothing
            rspuradj = New ADODB.Recordset
            ' Credit notes now contribute only positive freight. Debit notes contribute otheradj
            ' values at or below zero, where zeros change nothing in the sum.
            rspuradj.Open("select sum(credit.freight) as purtot from credit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and freight > 0 and postinginaccount = true", c, 3, -1)
            rssaleadj = Nothing
            rssaleadj = New ADODB.Recordset
            rssaleadj.Open("select sum(debit.otheradj) as purtot from debit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(ou, 4, 2) & "-" & Mid(ou, 1, 2) & "-" & Mid(ou, 7, 4) & "# and otheradj <= 0 and postinginaccount = true", c, 3, -1)
            ' Null-to-zero and two-decimal rounding work exactly as in the DC=2 branch.
            If IsDBNull(rsmoneyto.Fields("mtotot").Value) Then
                moneyto = 0
            Else
                moneyto = Format(rsmoneyto.Fields("mtotot").Value, "##########0.00")
            End If
            If IsDBNull(rsvoucherto.Fields("vtotot").Value) Then
                vtotot = 0
            Else
                vtotot = Format(rsvoucherto.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(rsjournalto.Fields("vtotot").Value) Then
                jvtotot = 0
            Else
                jvtotot = Format(rsjournalto.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(rsfooterdetailto.Fields("vtotot").Value) Then
                vdrtot = 0
            Else
                vdrtot = Format(rsfooterdetailto.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(rsmjournalto.Fields("vtotot").Value) Then
                jvdrtot = 0
            Else
                jvdrtot = Format(rsmjournalto.Fields("vtotot").Value, "#########0.00")
            End If
            'purchase return sale purchase transferin transferout whole sale
            'debit
        End If

        ' This part is shared by both branches, because each branch opens the same bill recordsets
        ' with opposite sign filters. The totals are filled as follows: sale→vcrtot,
        ' purchase→genbilltot, wholesale→mdrtot, transferout→mcrtot, transferin→jvcrtot,
        ' credit→vbilltot, debit→jvbilltot.
        If IsDBNull(rs3bill.Fields("billtot").Value) Then
            vcrtot = 0
        Else
            vcrtot = Format(rs3bill.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(rs4bill.Fields("billtot").Value) Then
            genbilltot = 0
        Else
            genbilltot = Format(rs4bill.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(rswholesale.Fields("billtot").Value) Then
            mdrtot = 0
        Else
            mdrtot = Format(rswholesale.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(rs5otf.Fields("billtot").Value) Then
            mcrtot = 0
        Else
            mcrtot = Format(rs5otf.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(rstransferin.Fields("billtot").Value) Then
            jvcrtot = 0
        Else
            jvcrtot = Format(rstransferin.Fields("billtot").Value, "#########0.00")
        End If
        ' The credit-note freight total is later added, while the debit-note otheradj total read
        ' next is subtracted.
        If IsDBNull(rspuradj.Fields("purtot").Value) Then
            vbilltot = 0
        Else
            vbilltot = Format(rspuradj.Fields("purtot").Value, "#########0.00")
        End If
        If IsDBNull(rssaleadj.Fields("purtot").Value) Then
            jvbilltot = 0
        Else
            jvbilltot = Format(rssaleadj.Fields("purtot").Value, "##########0.00")
        End If


        ' State 1 is adStateOpen, so only open recordsets are closed before the reference is
        ' dropped. This cleanup must come after every field has been copied into a Double, because
        ' closing a recordset first would make its value unreadable.
        If Not IsNothing(rs3bill) Then
            If rs3bill.State = 1 Then rs3bill.Close()
            rs3bill = Nothing
        End If
        If Not IsNothing(rsmoneyfrom) Then
            If rsmoneyfrom.State = 1 Then rsmoneyfrom.Close()
            rsmoneyfrom = Nothing
        End If
        If Not IsNothing(rsmoneyto) Then
            If rsmoneyto.State = 1 Then rsmoneyto.Close()
            rsmoneyto = Nothing
        End If
        If Not IsNothing(rsvoucherfrom) Then
            If rsvoucherfrom.State = 1 Then rsvoucherfrom.Close()
            rsvoucherfrom = Nothing
        End If
        If Not IsNothing(rsvoucherto) Then
            If rsvoucherto.State = 1 Then rsvoucherto.Close()
            rsvoucherto = Nothing
        End If
        If Not IsNothing(rsjournalfrom) Then
            If rsjournalfrom.State = 1 Then rsjournalfrom.Close()
            rsjournalfrom = Nothing
        End If
        If Not IsNothing(rsjournalto) Then
            If rsjournalto.State = 1 Then rsjournalto.Close()
            rsjournalto = Nothing
        End If
        If Not IsNothing(rsfooterdetailto) Then
            If rsfooterdetailto.State = 1 Then rsfooterdetailto.Close()
            rsfooterdetailto = Nothing
        End If
        If Not IsNothing(rsmjournalto) Then
            If rsmjournalto.State = 1 Then rsmjournalto.Close()
            rsmjournalto = Nothing
        End If
        If Not IsNothing(rspuradj) Then
            If rspuradj.State = 1 Then rspuradj.Close()
            rspuradj = Nothing
        End If
        If Not IsNothing(rssaleadj) Then
            If rssaleadj.State = 1 Then rssaleadj.Close()
            rssaleadj = Nothing
        End If
        ' The same State guard lets this release run for recordsets this method never opens.
        If Not IsNothing(rs5bill) Then
            If rs5bill.State = 1 Then rs5bill.Close()
            rs5bill = Nothing
        End If
        ' The company and party recordsets are closed here on the normal path. On the two early
        ' exits above, they were closed inline instead.
        If Not IsNothing(rscompany) Then
            If rscompany.State = 1 Then rscompany.Close()
            rscompany = Nothing
        End If
        If Not IsNothing(rspurparty) Then
            If rspurparty.State = 1 Then rspurparty.Close()
            rspurparty = Nothing
        End If
        If Not IsNothing(rssale) Then
            If rssale.State = 1 Then rssale.Close()
            rssale = Nothing
        End If
        If Not IsNothing(rsfooterdetailfrom) Then
            If rsfooterdetailfrom.State = 1 Then rsfooterdetailfrom.Close()
            rsfooterdetailfrom = Nothing
        End If
        If Not IsNothing(rsmjournalfrom) Then
            If rsmjournalfrom.State = 1 Then rsmjournalfrom.Close()
            rsmjournalfrom = Nothing
        End If
        If Not IsNothing(rs5otf) Then
            If rs5otf.State = 1 Then rs5otf.Close()
            rs5otf = Nothing
        End If
        If Not IsNothing(rswholesale) Then
            If rswholesale.State = 1 Then rswholesale.Close()
            rswholesale = Nothing
        End If


        dt5 = 0
        td = 0
        ' Debit-side ledger sums, purchase, transferin and credit are added; credit-side ledger
        ' sums, sale, wholesale, transferout and debit are subtracted. Example for DC=2: money
        ' credits 100, sale freight 40 and purchase freight -15 give -15 - (100 + 40) = -155.
        ' Example for DC=1: money debits 100, purchase freight 30 and sale freight -10 give 100 +
        ' 30 - (-10) = 140.
        grandtot = Val(moneyto) + Val(vtotot) + Val(jvtotot) + Val(vdrtot) + Val(jvdrtot) + Val(adj) + Val(jvgenbilltot) + Val(genbilltot) + Val(jvcrtot) + Val(vbilltot) - (Val(mfromtot) + Val(vfromtot) + Val(journalfromtot) + Val(genftot) + Val(jvfromtot) + Val(vcrtot) + Val(mdrtot) + Val(mcrtot) + Val(jvbilltot))

        ' The connection is closed only after all recordsets have been released.
        If c.State = 1 Then c.Close()
        ' On the normal path the result is text with two decimals, such as "-155.00". This differs
        ' from the Double 0 and the Nothing returned by the early exits.
        ReturnFreight = Format(grandtot, "########0.00")

    End Function
End Class
