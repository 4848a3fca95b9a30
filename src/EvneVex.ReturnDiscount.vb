' Computes a net cash-discount total over a date range by summing discount columns from the sales,
' purchase, transfer, wholesale and credit tables plus one party's ledger detail rows, all through
' a single ADO connection. DC picks the side: 1 sums positive sale-type discounts, negative
' purchase-type discounts and the party's debit amounts, while 2 reverses every sign filter and
' reads the party's credit amounts. Each chosen sum is null-checked, rounded to two decimals and
' combined in one formula. The result is then formatted as text. Early exits return nothing when
' the party is unknown, or zero when the range starts before the company year.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Partial Public Class EvneVex
	
    ''' <summary>
    ''' acc is used both as the party code in the ledger queries and as the switch that picks the
    ''' discount column. The range is cdtt to cdtt2, both ends included by BETWEEN. DC chooses the
    ''' debit side (1) or the credit side (2). The return is an Object holding either a formatted
    ''' string, a zero Double, or nothing.
    ''' </summary>
    Function ReturnDiscount(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Integer) As Object
        ' Errors never reach the caller. A statement that fails is skipped and execution moves on,
        ' so a bad connection string or query still lets the method run to the end with whatever
        ' values were already set.
        On Error Resume Next
        Dim newSrv As New clsPmsErrorLog
        ' The connection is opened here and closed only at the early exits or at the end, so every
        ' recordset below shares it.
        Dim conn = New ADODB.Connection
        conn.Open(constring)
        ' Every accumulator starts at zero as a Double. Any total that the chosen DC branch does
        ' not fill stays zero and drops out of the final formula.
        Dim llis, lpbk, credit, llsd, debit, tnetp As Double
        Dim cramount, tdc, opnbal, toteight, tnts, tnc As Double
        Dim lc, totnarr, totrcpt, grpcls, lssr, lpus As Double
        Dim lneg, lsdn, lrp, lrtn, cAcc As Double
        Dim frmdate, ldate As Date
        Dim snca As String
        Dim debitTot, creditTot, cramountTot, ld, totclbal As Double
        ' Cursor type 3 (adOpenStatic) is passed to every Open below, which lets RecordCount
        ' report the real row count for the party check.
        Dim RS1 As New ADODB.Recordset
        Dim RS2 As New ADODB.Recordset
        Dim RS27 As New ADODB.Recordset
        Dim RS28 As New ADODB.Recordset
        Dim RS29 As New ADODB.Recordset
        Dim RS16 As New ADODB.Recordset
        Dim RS10 As New ADODB.Recordset
        Dim RS17 As New ADODB.Recordset
        Dim RS24 As New ADODB.Recordset
        Dim RS30 As New ADODB.Recordset
        Dim RS25 As New ADODB.Recordset
        Dim RS26 As New ADODB.Recordset
        Dim RS21 As New ADODB.Recordset
        Dim RS22 As New ADODB.Recordset
        Dim RS34 As New ADODB.Recordset
        Dim RS9 As New ADODB.Recordset
        Dim RS11 As New ADODB.Recordset
        Dim RS3 As New ADODB.Recordset
        Dim RS14 As New ADODB.Recordset
        Dim RS23 As New ADODB.Recordset
        Dim RS32 As New ADODB.Recordset
        Dim RS31 As New ADODB.Recordset
        ' Only cAcc and lrp of these resets reach the formula. cAcc stays zero throughout, so the
        ' year-start exit below returns 0.
        debitTot = 0
        creditTot = 0
        cramountTot = 0
        ld = 0
        totclbal = 0
        lrp = 0
        cAcc = 0
        RS30 = Nothing
        RS30 = New ADODB.Recordset

        ' The company table is expected to supply yearfrom from its first row, which the recordset
        ' is positioned on after opening.
        RS30.Open("select * from company", conn, 3)
        RS1 = Nothing
        RS1 = New ADODB.Recordset

        ' acc is concatenated straight into the SQL as a number. A party row must exist before any
        ' discount is computed.
        RS1.Open("select * from party where party.pcode=" & acc, conn, 3)
        ' When no party matches, the recordsets are closed and the function exits without
        ' assigning a result, so the caller gets Nothing rather than zero.
        If RS1.RecordCount = 0 Then
            If RS1.State = 1 Then RS1.Close()
            If RS30.State = 1 Then RS30.Close()
            If conn.State = 1 Then conn.Close()
            Exit Function

        End If
        ' ldate is the inclusive end of the range.
        ldate = cdtt2
        ' A range starting before the company's yearfrom is not summed at all. The function
        ' returns cAcc, which is 0, as a Double rather than formatted text.
        If CDate(RS30.Fields("yearfrom").Value) > cdtt Then
            totclbal = cAcc
            ReturnDiscount = totclbal
            If RS1.State = 1 Then RS1.Close()
            If RS30.State = 1 Then RS30.Close()
            If conn.State = 1 Then conn.Close()
            Exit Function
        End If
        frmdate = cdtt
        ' The discount column name snca is assigned only for account 9. It is spliced into the
        ' sale, transferout and wholesale queries in both branches.
        If acc = 9 Then
            snca = "cashdiscount"
        End If
        ' DC = 1 collects positive sale, transferout and wholesale discounts together with
        ' negative purchase, transferin and credit discounts. It also collects the party's
        ' dramount sums.
        If DC = 1 Then
            RS34 = Nothing
            RS34 = New ADODB.Recordset
            ' The date literal is rebuilt from the text form of each date: characters 4–5, then
            ' 1–2, then 7–10. This assumes a dd/mm/yyyy string and turns it into the mm-dd-yyyy
            ' order expected between # delimiters.
            RS34.Open("select sum(sale." & snca & ") as billtot from sale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " > 0 ", conn, 3)

            RS27 = Nothing
            RS27 = New ADODB.Recordset
            ' Purchase discounts use the fixed column cashdiscountamount and the date field sdate.
            ' They are kept only when negative in this branch.
            RS27.Open("select sum(purchase.cashdiscountamount) as billtot from purchase where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamount < 0 ", conn, 3)
            RS32 = Nothing
            RS32 = New ADODB.Recordset

            ' Transfers out, transfers in and credit notes count only when postinginaccount is
            ' true. Sale, purchase and wholesale rows have no such filter.
            RS32.Open("select sum(transferout." & snca & ") as billtot from transferout where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " > 0 and postinginaccount = true", conn, 3)

            RS28 = Nothing
            RS28 = New ADODB.Recordset
            RS28.Open("select sum(transferin.cashdiscountamount) as billtot from transferin where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamount < 0 and postinginaccount = true", conn, 3)
            RS31 = Nothing
            RS31 = New ADODB.Recordset

            RS31.Open("select sum(wholesale." & snca & ") as billtot from wholesale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " > 0 ", conn, 3)

            RS29 = Nothing
            RS29 = New ADODB.Recordset
            ' Credit rows use the column cashdiscountamt and the date field creditdate, unlike the
            ' other tables.
            RS29.Open("select sum(credit.cashdiscountamt) as billtot from credit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamt < 0 and postinginaccount = true", conn, 3)


            RS2 = Nothing
            RS2 = New ADODB.Recordset
            ' Ledger sums are restricted to detail rows whose header mno has an mdate in range and
            ' whose pcode is acc. Str puts a leading space before a positive number, and LTrim
            ' removes it.
            RS2.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS16 = Nothing
            RS16 = New ADODB.Recordset
            RS16.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS10 = Nothing
            RS10 = New ADODB.Recordset
            RS10.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS17 = Nothing
            RS17 = New ADODB.Recordset
            ' The footer subquery selects from footerdetail itself, so its own mdate column
            ' decides which mno values qualify.
            RS17.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS24 = Nothing
            RS24 = New ADODB.Recordset
            RS24.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            ' SUM over no matching rows returns NULL, which is mapped to 0 here and in every
            ' similar check below.
            If IsDBNull(RS2.Fields("mtotot").Value) Then
                lssr = 0
            Else
                ' Format rounds to two decimals and returns text, which Option Strict Off converts
                ' back to Double. For example, 12.3456 becomes "12.35" and then 12.35.
                lssr = Format(RS2.Fields("mtotot").Value, "#########0.00")
            End If

            If IsDBNull(RS16.Fields("vtotot").Value) Then
                lpus = 0
            Else
                lpus = Format(RS16.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(RS10.Fields("vtotot").Value) Then
                lneg = 0
            Else
                lneg = Format(RS10.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(RS17.Fields("vtotot").Value) Then
                lsdn = 0
            Else
                lsdn = Format(RS17.Fields("vtotot").Value, "#########0.00")
            End If
            If IsDBNull(RS24.Fields("vtotot").Value) Then
                lrtn = 0
            Else
                lrtn = Format(RS24.Fields("vtotot").Value, "#########0.00")
            End If
        ElseIf DC = 2 Then
            RS34 = Nothing
            RS34 = New ADODB.Recordset
            RS34.Open("select sum(sale." & snca & ") as billtot from sale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " < 0 ", conn, 3)

            RS27 = Nothing
            RS27 = New ADODB.Recordset
            RS27.Open("select sum(purchase.cashdiscountamount) as billtot from purchase where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamount > 0 ", conn, 3)

            RS32 = Nothing
            RS32 = New ADODB.Recordset
            RS32.Open("select sum(transferout." & snca & ") as billtot from transferout where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " < 0 and postinginaccount = true", conn, 3)
            RS28 = Nothing
            RS28 = New ADODB.Recordset

            RS28.Open("select sum(transferin.cashdiscountamount) as billtot from transferin where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamount > 0 and postinginaccount = true", conn, 3)
            RS31 = Nothing
            RS31 = New ADODB.Recordset

            RS31.Open("select sum(wholesale." & snca & ") as billtot from wholesale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and " & snca & " < 0 ", conn, 3)
            RS29 = Nothing
            RS29 = New ADODB.Recordset

            RS29.Open("select sum(credit.cashdiscountamt) as billtot from credit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "# and cashdiscountamt > 0 and postinginaccount = true", conn, 3)
            RS9 = Nothing
            RS9 = New ADODB.Recordset
            ' These five credit-side totals land in debit, grpcls, cramount, totnarr and totrcpt,
            ' all of which are subtracted in the final formula.
            RS9.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS11 = Nothing
            RS11 = New ADODB.Recordset
            RS11.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS3 = Nothing
            RS3 = New ADODB.Recordset
            RS3.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS14 = Nothing
            RS14 = New ADODB.Recordset
            RS14.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            RS23 = Nothing
            RS23 = New ADODB.Recordset
            RS23.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(ldate, 4, 2) & "-" & Mid(ldate, 1, 2) & "-" & Mid(ldate, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), conn, 3)
            If IsDBNull(RS9.Fields("mfromtot").Value) Then
                debit = 0
            Else
                debit = Format(RS9.Fields("mfromtot").Value, "#########0.00")
            End If
            If IsDBNull(RS11.Fields("vfromtot").Value) Then
                grpcls = 0
            Else
                grpcls = Format(RS11.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(RS3.Fields("vfromtot").Value) Then
                cramount = 0
            Else
                cramount = Format(RS3.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(RS14.Fields("vfromtot").Value) Then
                totnarr = 0

            Else
                totnarr = Format(RS14.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(RS23.Fields("vfromtot").Value) Then
                totrcpt = 0
            Else
                ' The number of leading # placeholders does not cap the integer digits, so this
                ' shorter mask rounds the same way as the others.
                totrcpt = Format(RS23.Fields("vfromtot").Value, "########0.00")
            End If

        End If

        ' The six discount sums are read after the branch because both branches open the same
        ' recordset variables. Only the sign filter differs between them.
        If IsDBNull(RS34.Fields("billtot").Value) Then
            lrp = 0

        Else
            ' lrp (sale), tdc (wholesale) and toteight (transferout) are added in the final
            ' formula. lc (credit), tnts (purchase) and tnc (transferin) are subtracted.
            lrp = Format(RS34.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(RS31.Fields("billtot").Value) Then
            tdc = 0
        Else
            tdc = Format(RS31.Fields("billtot").Value, "#########0.00")
        End If

        If IsDBNull(RS32.Fields("billtot").Value) Then
            toteight = 0
        Else

            toteight = Format(RS32.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(RS29.Fields("billtot").Value) Then
            lc = 0
        Else

            lc = Format(RS29.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(RS27.Fields("billtot").Value) Then
            tnts = 0

        Else
            tnts = Format(RS27.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(RS28.Fields("billtot").Value) Then

            tnc = 0
        Else
            tnc = Format(RS28.Fields("billtot").Value, "#########0.00")
        End If
        ' Each recordset is closed only if its State is 1 (adStateOpen), so ones the chosen branch
        ' never opened are skipped without error.
        If Not IsNothing(RS34) Then
            If RS34.State = 1 Then RS34.Close()
            RS34 = Nothing
        End If

        If Not IsNothing(RS9) Then
            If RS9.State = 1 Then RS9.Close()
            RS9 = Nothing
        End If
        If Not IsNothing(RS2) Then
            If RS2.State = 1 Then RS2.Close()
            RS2 = Nothing
        End If
        If Not IsNothing(RS11) Then
            If RS11.State = 1 Then RS11.Close()
            RS11 = Nothing
        End If

        If Not IsNothing(RS16) Then
            If RS16.State = 1 Then RS16.Close()
            RS16 = Nothing
        End If
        If Not IsNothing(RS3) Then
            If RS3.State = 1 Then RS3.Close()
            RS3 = Nothing
        End If

        If Not IsNothing(RS10) Then
            If RS10.State = 1 Then RS10.Close()
            RS10 = Nothing
        End If

        If Not IsNothing(RS17) Then
            If RS17.State = 1 Then RS17.Close()
            RS17 = Nothing
        End If
        If Not IsNothing(RS24) Then
            If RS24.State = 1 Then RS24.Close()
            RS24 = Nothing
        End If
        ' RS25, RS26, RS21 and RS22 are never opened in this method. Their checks find them
        ' closed.
        If Not IsNothing(RS25) Then
            If RS25.State = 1 Then RS25.Close()
            RS25 = Nothing
        End If

        If Not IsNothing(RS26) Then
            If RS26.State = 1 Then RS26.Close()
            RS26 = Nothing
        End If
        If Not IsNothing(RS21) Then
            If RS21.State = 1 Then RS21.Close()
            RS21 = Nothing
        End If

        If Not IsNothing(RS30) Then
            If RS30.State = 1 Then RS30.Close()
            RS30 = Nothing
        End If
        If Not IsNothing(RS1) Then
            If RS1.State = 1 Then RS1.Close()
            RS1 = Nothing
        End If
        If Not IsNothing(RS22) Then
            If RS22.State = 1 Then RS22.Close()
            RS22 = Nothing
        End If
        If Not IsNothing(RS14) Then
            If RS14.State = 1 Then RS14.Close()
            RS14 = Nothing
        End If

        If Not IsNothing(RS23) Then
            If RS23.State = 1 Then RS23.Close()
            RS23 = Nothing
        End If
        If Not IsNothing(RS32) Then
            If RS32.State = 1 Then RS32.Close()
            RS32 = Nothing
        End If

        If Not IsNothing(RS31) Then
            If RS31.State = 1 Then RS31.Close()
            RS31 = Nothing
        End If

        ' These terms are reset to zero right before the formula, so they take part in it only as
        ' zeros.
        opnbal = 0
        tnetp = 0
        llis = 0

        llsd = 0
        credit = 0
        lpbk = 0

        ' Additions minus subtractions, with Val turning each Double into a number again via its
        ' text form. Example for DC = 1: sales 100, wholesale 20, dramount 30, credit -10 and
        ' purchase -5 give 150 - (-15) = 165. For DC = 2: sales -40, purchase 25 and cramount 10
        ' give -40 - 35 = -75.
        totclbal = (Val(lssr) + Val(lpus) + Val(lneg) + Val(lsdn) + Val(lrtn) + Val(cAcc) + Val(opnbal) + Val(lrp) + Val(tdc) + Val(toteight)) - (Val(debit) + Val(grpcls) + Val(cramount) + Val(totnarr) + Val(totrcpt) + Val(llis) + Val(llsd) + Val(tnetp) + Val(lc) + Val(tnts) + Val(tnc))

        ' The connection is closed only after every recordset that uses it has been released
        ' above.
        If conn.State = 1 Then conn.Close()
        ' The normal path returns the total as a two-decimal string, while the early exits return
        ' Nothing or a plain 0.
        ReturnDiscount = Format(totclbal, "########0.00")

    End Function
    
End Class
