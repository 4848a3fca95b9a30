' Computes one account's closing balance over a date range and returns it as two-decimal text, by
' summing amounts through ADODB in a database whose SQL takes #-delimited date literals. It uses a
' connection opened from constring, or else the one passed in. It reads the financial-year start
' from the company table to choose the range start, then runs one SUM query per source table: the
' document tables and the ledger detail tables filtered by account code. Each sum is rounded to
' two decimals into its own Double. The result adds the debit-side and incoming totals and
' subtracts the credit-side and outgoing ones. Rsfre and Rsout are each opened twice, so their
' first totals must be read before they are reopened.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
    ''' <summary>
    ''' acc is matched against pcode in the ledger detail tables. cdtt and cdtt2 bound the range,
    ''' but cdtt is used only when the company year start is not after cdtt2. When constring is
    ''' empty, Con must already be open, since it is used as it is.
    ''' </summary>
    Public Function ReturnFreightBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        'returns closing amount for a given account, instead of giving a report
        Dim RsCompany As ADODB.Recordset
        ' A connection that fails to open shows its error and returns nothing. Any other failing
        ' Open, field read or conversion is skipped and execution carries on. A total whose read
        ' fails keeps its earlier value, which is 0 unless it was set before.
        On Error Resume Next
        Dim rr As New clsPmsErrorLog
        Dim dttfrom As Date
        Dim dttto As Date
        Dim ModCon As ADODB.Connection
        ModCon = New ADODB.Connection
        ' A non-empty constring takes precedence over Con, and the new connection is opened and
        ' owned here.
        If constring <> "" Then
            Err.Clear()
            ModCon.Open(constring)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                ' Leaves before any query runs, so the caller gets Nothing instead of a formatted
                ' amount.
                Exit Function
            End If
        Else
            ' ModCon now refers to the caller's connection object, not a new one, so the Close at
            ' the end acts on it.
            ModCon = Con
        End If
        Dim ii As Double
        Dim jj As Double
        Dim kk As Double
        Dim ll As Double
        Dim mm As Double
        Dim nn As Double
        Dim oo As Double
        Dim pp As Double
        Dim qq As Double
        Dim rr1 As Double
        Dim ss As Double
        Dim tt As Double
        Dim uu As Double
        Dim vv As Double
        Dim ww As Double
        Dim fld As String
        Dim sSQL As String
        Dim idx1 As Double
        Dim idx2 As Double
        Dim idx3 As Double
        Dim idx4 As Double
        Dim idx5 As Double
        Dim idx6 As Double
        Dim idx7 As Double
        Dim Rspur As New ADODB.Recordset
        Dim Rsfre As New ADODB.Recordset
        Dim Rsout As New ADODB.Recordset
        Dim Rsin As New ADODB.Recordset
        Dim Rswho As New ADODB.Recordset
        Dim Rscr As New ADODB.Recordset
        Dim Rsdr As New ADODB.Recordset
        Dim rsmf As New ADODB.Recordset
        Dim rsmf1 As New ADODB.Recordset
        Dim rsmf2 As New ADODB.Recordset
        Dim rsvf As New ADODB.Recordset
        Dim rsvf1 As New ADODB.Recordset
        Dim rsvf2 As New ADODB.Recordset
        Dim rsjf As New ADODB.Recordset
        Dim rsjf1 As New ADODB.Recordset
        Dim rsjf2 As New ADODB.Recordset
        Dim rsmjf As New ADODB.Recordset
        Dim rsmjf1 As New ADODB.Recordset
        Dim rsmjf2 As New ADODB.Recordset
        fld = ""
        idx1 = 0
        idx2 = 0
        idx3 = 0
        idx4 = 0
        idx5 = 0
        idx6 = 0
        idx7 = 0
        Rspur.Index = "party1"
        RsCompany = Nothing
        RsCompany = New ADODB.Recordset
        ' Only the first row of company is read, for its yearfrom field.
        RsCompany.Open("Select * from company", ModCon, CursorTypeEnum.adOpenStatic)
        dttto = cdtt2
        dttfrom = RsCompany.Fields("yearfrom").Value
        ' When the year starts after the end date, the start stays at yearfrom and the range runs
        ' from yearfrom to cdtt2. The 0.00 set here is not a return: the function goes on, and the
        ' last assignment replaces it. tt is never assigned, so idx7 gets 0.
        If dttfrom > cdtt2 Then
            idx7 = tt
            ReturnFreightBalance_p = Format(idx7, "#########0.00")
        Else
            dttfrom = cdtt
        End If
        ' fld is spliced in as the summed column of the sale, purchase, transfer and wholesale
        ' queries, and only account 10 sets it.
        If acc = 10 Then
            fld = "frieght"
        End If
        Dim dtf As String
        Dim dtt As String
        ' Converting the Date to text and taking positions 1-2, 4-5 and 7-10 assumes a
        ' day/month/year layout with two-digit day and month. The pieces are reordered, so text
        ' DD/MM/YYYY becomes MM-DD-YYYY inside the # literal.
        dtf = Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4)
        dtt = Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4)
        ' BETWEEN includes both end dates. The sale total becomes idx2, which is subtracted in the
        ' final sum.
        sSQL = "Select sum(sale." & fld & ") As billtot from sale where invdate between #" & dtf & "# And #" & dtt & "# "
        Rsfre = Nothing
        Rsfre = New ADODB.Recordset
        Rsfre.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' Builds the same range text as dtf and dtt, but inline. Purchases are dated by sdate, and
        ' their total idx4 is added.
        sSQL = "Select sum(purchase." & fld & ") As billtot from purchase where sdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# "
        Rspur = Nothing
        Rspur = New ADODB.Recordset
        Rspur.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' Only transfers flagged postinginaccount count. The transfer-out total idx3 is
        ' subtracted.
        sSQL = "Select sum(transferout." & fld & ") As billtot from transferout where invdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And postinginaccount = True"
        Rsout = Nothing
        Rsout = New ADODB.Recordset
        Rsout.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' The transfer-in total idx6 is added, and it also counts only posted rows.
        sSQL = "Select sum(transferin." & fld & ") As billtot from transferin where sdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And postinginaccount = True"
        Rsin = Nothing
        Rsin = New ADODB.Recordset
        Rsin.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' Wholesale has no posting filter, and its total idx5 is subtracted.
        sSQL = "Select sum(wholesale." & fld & ") As billtot from wholesale where invdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "#"
        Rswho = Nothing
        Rswho = New ADODB.Recordset
        Rswho.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'CREDIT NOTES 
        sSQL = "Select sum(credit.freight) As billtot from credit where creditdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And postinginaccount = True"
        ' Credit notes always sum the freight column, whatever fld holds, and their total idx1 is
        ' added. The debit notes below sum otheradj, are also dated by creditdate, and are
        ' subtracted.
        Rscr = Nothing
        Rscr = New ADODB.Recordset

        Rscr.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'DEBIT NOTES 
        sSQL = "Select sum(debit.otheradj) As billtot from debit where creditdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And postinginaccount = True"
        Rsdr = Nothing
        Rsdr = New ADODB.Recordset
        Rsdr.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' Rsfre is an object, so IsDBNull on it is false, and only the inner check on billtot
        ' decides.
        If IsDBNull(Rsfre) Then
            idx2 = 0
        Else
            If Not IsDBNull(Rsfre.Fields("billtot").Value) Then
                idx2 = Format(Rsfre.Fields("billtot").Value, "#########0.00")
            End If
        End If
        If IsDBNull(Rspur.Fields("billtot").Value) Then
            idx4 = 0
        Else
            ' Format rounds to two decimals and returns text, which Option Strict Off converts
            ' back to Double. The pattern has no group separator, so 1234.567 becomes "1234.57"
            ' and then 1234.57.
            idx4 = Format(Rspur.Fields("billtot").Value, "########0.00")
        End If
        If IsDBNull(Rsin.Fields("billtot").Value) Then
            idx6 = 0
        Else
            idx6 = Format(Rsin.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(Rscr.Fields("billtot").Value) Then
            idx1 = 0
        Else
            idx1 = Format(Rscr.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(Rsdr.Fields("billtot").Value) Then
            idx7 = 0
        Else
            ' idx7 holds the debit-note total until the final formula reads it on the subtract
            ' side and then overwrites it.
            idx7 = Format(Rsdr.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(Rswho.Fields("billtot").Value) Then
            idx5 = 0
        Else

            idx5 = Format(Rswho.Fields("billtot").Value, "#########0.00")
        End If


        If IsDBNull(Rsout.Fields("billtot").Value) Then
            idx3 = 0
        Else

            idx3 = Format(Rsout.Fields("billtot").Value, "#########0.00")
        End If



        '<- START TRANFERS 
        vv = 0
        ww = 0

        ' Str(10) gives " 10" with a leading sign space, which LTrim removes, so the SQL ends "In(
        ' 10)". An In list with one value matches like the = used elsewhere. The brackets keep
        ' money from being read as a keyword. This credit total kk is subtracted.
        sSQL = "Select sum(moneydetail.cramount) As mfromtot from (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And moneydetail.pcode In( " & LTrim(Str(acc)) & ")"
        rsmf = Nothing
        rsmf = New ADODB.Recordset
        rsmf.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)

        'debit total (left side total)
        sSQL = "Select sum(moneydetail.dramount) As mtotot from (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And moneydetail.pcode = " & LTrim(Str(acc))

        ' The money debit total nn is added.
        rsmf2 = Nothing
        rsmf2 = New ADODB.Recordset
        rsmf2.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        ' Voucher lines are dated through their voucher header. The credit total ll is subtracted,
        ' and the debit total oo read next is added.
        sSQL = "Select sum(voucherdetail.cramount) As vfromtot from voucherdetail left join voucher On voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And voucherdetail.pcode =" & LTrim(Str(acc))

        rsvf = Nothing
        rsvf = New ADODB.Recordset
        rsvf.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'credit total (right side total)
        sSQL = "Select sum(voucherdetail.dramount) As vtotot from voucherdetail left join voucher On voucher.mno=voucherdetail.mno where voucher.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And voucherdetail.pcode =" & LTrim(Str(acc))

        rsvf2 = Nothing
        rsvf2 = New ADODB.Recordset
        rsvf2.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'journal account from (debit left side total)
        sSQL = "Select sum(journaldetail.cramount) As vfromtot from  journaldetail left join journal On journal.mno=journaldetail.mno where journal.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And journaldetail.pcode =" & LTrim(Str(acc))

        ' Journal credits rr1 are subtracted, and journal debits ss are added.
        rsjf = Nothing
        rsjf = New ADODB.Recordset
        rsjf.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'journal credit total (right side total)
        sSQL = "Select sum(journaldetail.dramount) As vtotot from journaldetail left join journal On journal.mno=journaldetail.mno where journal.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And journaldetail.pcode =" & LTrim(Str(acc))

        rsjf2 = Nothing
        rsjf2 = New ADODB.Recordset
        rsjf2.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'header details from   (left side total)
        sSQL = "Select sum(footerdetail.cramount) As vfromtot from footerdetail where mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And pcode =" & LTrim(Str(acc))

        ' Rsfre's sale total was already read into idx2, so reopening it here must stay after that
        ' read. footerdetail carries its own mdate and pcode, so no join is needed. The credit
        ' total mm is subtracted.
        Rsfre = Nothing
        Rsfre = New ADODB.Recordset
        Rsfre.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'headerdetail (right side total)
        sSQL = "Select sum(footerdetail.dramount) As vtotot from footerdetail where mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And pcode =" & LTrim(Str(acc))

        ' Rsout is reused in the same way after idx3 was read. The footer debit total pp is added.
        Rsout = Nothing
        Rsout = New ADODB.Recordset
        Rsout.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)

        sSQL = "Select sum(mjournaldetail.cramount) As vfromtot from (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno) where mjournal.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "# And mjournaldetail.pcode = " & LTrim(Str(acc))

        ' The multiple-journal credit total jj is subtracted.
        rsmjf = Nothing
        rsmjf = New ADODB.Recordset
        rsmjf.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)
        'multiplejournaldetail (other side of debit)
        sSQL = "Select sum(mjournaldetail.dramount) As vtotot from mjournaldetail where mno In (Select mjournal.mno from (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno) where mjournal.mdate between #" & Mid(dttfrom, 4, 2) & "-" & Mid(dttfrom, 1, 2) & "-" & Mid(dttfrom, 7, 4) & "# And #" & Mid(dttto, 4, 2) & "-" & Mid(dttto, 1, 2) & "-" & Mid(dttto, 7, 4) & "#) And mjournaldetail.pcode = " & LTrim(Str(acc))

        ' Selects journal numbers whose header date is in range, then sums this account's debit
        ' lines in those journals. The total ii is added.
        rsmjf1 = Nothing
        rsmjf1 = New ADODB.Recordset
        rsmjf1.Open(sSQL, ModCon, CursorTypeEnum.adOpenStatic)

        If IsDBNull(rsmf.Fields("mfromtot").Value) Then
            kk = 0
        Else
            kk = Format(rsmf.Fields("mfromtot").Value, "##########0.00")
        End If


        If IsDBNull(rsvf.Fields("vfromtot").Value) Then
            ll = 0
        Else

            ll = Format(rsvf.Fields("vfromtot").Value, "#########0.00")

        End If
        If IsDBNull(rsmf2.Fields("mtotot").Value) Then
            nn = 0
        Else
            nn = Format(rsmf2.Fields("mtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsvf2.Fields("vtotot").Value) Then
            oo = 0
        Else
            oo = Format(rsvf2.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(rsjf.Fields("vfromtot").Value) Then
            rr1 = 0
        Else
            rr1 = Format(rsjf.Fields("vfromtot").Value, "##########0.00")
        End If
        If IsDBNull(rsjf2.Fields("vtotot").Value) Then
            ss = 0
        Else
            ss = Format(rsjf2.Fields("vtotot").Value, "##########0.00")
        End If

        ' This reads the footer result that replaced the sale result in Rsfre, hence vfromtot
        ' instead of billtot.
        If IsDBNull(Rsfre.Fields("vfromtot").Value) Then
            mm = 0
        Else
            mm = Format(Rsfre.Fields("vfromtot").Value, "##########0.00")
        End If
        If IsDBNull(Rsout.Fields("vtotot").Value) Then
            pp = 0
        Else
            pp = Format(Rsout.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsmjf.Fields("vfromtot").Value) Then
            jj = 0
        Else
            jj = Format(rsmjf.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsmjf1.Fields("vtotot").Value) Then
            ii = 0
        Else
            ii = Format(rsmjf1.Fields("vtotot").Value, "#########0.00")
        End If

        ' tt and uu are never assigned, so they add 0. Val turns each Double to text and back, so
        ' the sum uses the rounded values. For example, nn 500 and idx4 200 against kk 300 and
        ' idx2 100 give 700 - 400 = 300.
        idx7 = (Val(nn) + Val(oo) + Val(ss) + Val(pp) + Val(ii) + Val(tt) + Val(uu) + Val(idx4) + Val(idx6) + Val(idx1)) - (Val(kk) + Val(ll) + Val(rr1) + Val(mm) + Val(jj) + Val(idx2) + Val(idx5) + Val(idx3) + Val(idx7))
        ' A net debit of 300 returns "300.00" and a net credit returns a minus sign, as in
        ' "-125.50", boxed in the Object result.
        ReturnFreightBalance_p = Format(idx7, "########0.00")
        ' This runs even after earlier failures, since errors are resumed, and it closes a Con the
        ' caller passed in, so that connection cannot be used after the call.
        ModCon.Close()
    End Function

End Class
