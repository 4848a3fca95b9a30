' Builds a headquarters-wise outstanding report on the form for the district numbers in P_THQR.
' P_Rt1 = 1 gives a summary with one row per HQ; any other value gives a detail layout with each
' party and its contact data under a yellow HQ row. One UNION ALL query tags each amount Type '0'
' (before p_Dt1, or the party's stored opening) or Type '1' (within the period). The rows, sorted
' by HQ, party and type, are walked once, updating running sums at party, HQ and report level and
' rewriting the current grid row after every record. Total lines, a progress display and a
' user-log entry finish the run.
Partial Public Class EvneVex
    Public Sub SK_HeadQtrOutstandings_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_THQR As String, ByVal P_Rt1 As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Under On Error Resume Next, a failing statement is skipped rather than ending the sub,
        ' so a failed query leaves the grid with only its header.
        On Error Resume Next
        Dim l As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim n As Integer, c As Integer, txNIncr As Integer, txc As Integer, txq As Integer, txQIncr As Integer, txNIncrT As Integer, txQIncrT As Integer
        Dim txStr As String, txStr1 As String, txStr2 As String, txStr3 As String, Txtsrc As String, txStr4 As String, txStr5 As String, txStr6 As String, txStr7 As String, txStr8 As String, txStr9 As String
        Dim txt01 As String, txt02 As String, txt03 As String, txt04 As String, txt05 As String, txt06 As String, txt07 As String, txt08 As String, txt09 As String, txStr10 As String, txStr11 As String, txStr12 As String, txStr13 As String, txStr14 As String, txStr15 As String, txStr16 As String
        Dim txval1 As Double, txval2 As Double, txval3 As Double, txval4 As Double, txval5 As Double, txval6 As Double, txval7 As Double, txval8 As Double, txval9 As Double, txval10 As Double, txval11 As Double, txval12 As Double, txval13 As Double, txval14 As Double, txval15 As Double, txval16 As Double, txval17 As Double
        Dim txval18 As Double, txval19 As Double, txval20 As Double, txval21 As Double, txval22 As Double, txval23 As Double, txval24 As Double, txval25 As Double
        Dim p_val1 As String, p_val2 As String, p_val3 As String, P_Str1 As String, P_Str2 As String, P_str3 As String
        Dim P_Lng1 As Long
        Dim RS1 As New ADODB.Recordset, RS2 As New ADODB.Recordset
        ' A non-zero LetterFormat keeps the form hidden while the grid is filled.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        ' The label keeps its font name and size and only switches to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Only 1 and 2 set the caption and label; any other value leaves them as they were, while
        ' the grid still takes the detail layout below.
        If Val(P_Rt1) = 1 Then
            myform.Text = "|| HQtr Outstandings [Detail/Summary] (Special Report) ||"
            myform.Label3.Text = "HQtr Outstandings Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        If Val(P_Rt1) = 2 Then
            myform.Text = "|| HQtr Outstandings [Detail/Summary] (Special Report) ||"
            myform.Label3.Text = "HQtr Outstandings Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        With myform
            txc = 1
            If Val(P_Rt1) = 1 Then txStr14 = "HQtr Outstandings Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(P_Rt1) = 2 Then txStr14 = "HQtr Outstandings Detail From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            n = 0
            ' The party's stored opening debit and credit carry no date condition, so they always
            ' count toward the opening. Every select in the union returns the same fourteen
            ' columns in the same order, which UNION ALL needs to stack them.
            txStr = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Party.dropening As Dramount,Party.cropening As Cramount FROM Party Left Join district On Party.Partydistrict = district.districtno Where District.districtno In (" & P_THQR & ") "
            ' The Type '0' selects sum each source for dates before p_Dt1. Purchases put their
            ' gross into Cramount with '0' as Dramount. p_Dt1 sits inside Jet's #...# date
            ' delimiters, which read ambiguous dates month-first, so it has to be supplied in that
            ' order.
            txStr1 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, '0' As Dramount,Sum(purchase.gross) As Cramount FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Purchase.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Transfers in are counted like purchases, on the credit side.
            txStr2 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, '0' As Dramount,Sum(Transferin.gross) As Cramount FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Transferin.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Sales go to the debit side, using the invoice date.
            txStr3 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(sale.gross) As Dramount,'0' As Cramount FROM (sale INNER JOIN party ON sale.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Sale.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Transfers out are counted like sales, as debits.
            Txtsrc = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(TransferOut.gross) As Dramount,'0' As Cramount FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where TransferOut.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Rows of the credit table add their gross to credits, dated by Creditdate.
            txStr4 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate,'0' As Dramount, Sum(credit.gross) As Cramount FROM (credit INNER JOIN party ON credit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Credit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Rows of the Debit table add their gross to debits; they are also dated by a column
            ' named Creditdate.
            txStr5 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Debit.gross) As Dramount,'0' As Cramount FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Debit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Money, voucher, journal and MJournal details carry their own debit and credit
            ' amounts. These four selects reach district through an inner join rather than a left
            ' join.
            txStr6 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON moneydetail.pcode = party.pcode Where [Money].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate"
            txStr7 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Voucherdetail.pcode = party.pcode Where [Voucher].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txStr8 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Journaldetail.pcode = party.pcode Where [Journal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txStr9 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON MJournaldetail.pcode = party.pcode Where [MJournal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' The Type '1' selects repeat the ten transaction sources for dates Between p_Dt1 and
            ' p_Dt2, both ends included. Their sums become the period debit and credit columns.
            ' The stored party opening has no Type '1' counterpart.
            txt01 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, '0' As Dramount,Sum(purchase.gross) As Cramount FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt02 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, '0' As Dramount,Sum(Transferin.gross) As Cramount FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt03 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(sale.gross) As Dramount,'0' As Cramount FROM (sale INNER JOIN party ON sale.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt04 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(TransferOut.gross) As Dramount,'0' As Cramount FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt05 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate,'0' As Dramount, Sum(credit.gross) As Cramount FROM (credit INNER JOIN party ON credit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt06 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Debit.gross) As Dramount,'0' As Cramount FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt07 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON moneydetail.pcode = party.pcode Where [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt08 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Voucherdetail.pcode = party.pcode Where [Voucher].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txt09 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Journaldetail.pcode = party.pcode Where [Journal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            txStr10 = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON MJournaldetail.pcode = party.pcode Where [MJournal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ")  GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
            ' Eleven Type '0' selects and ten Type '1' selects are joined. UNION ALL keeps rows
            ' that happen to be identical, for example one party with equal sale and transfer-out
            ' sums, which a plain UNION would merge into one, losing an amount.
            txStr11 = txStr & " UNION ALL " & txStr1 & " UNION ALL " & txStr2 & " UNION ALL " & txStr3 & " UNION ALL " & Txtsrc & " UNION ALL " & txStr4 & " UNION ALL " & txStr5 & " UNION ALL " & txStr6 & " UNION ALL " & txStr7 & " UNION ALL " & txStr8 & " UNION ALL " & txStr9 & " UNION ALL " & txt01 & " UNION ALL " & txt02 & " UNION ALL " & txt03 & " UNION ALL " & txt04 & " UNION ALL " & txt05 & " UNION ALL " & txt06 & " UNION ALL " & txt07 & " UNION ALL " & txt08 & " UNION ALL " & txt09 & " UNION ALL " & txStr10 & ""
            ' The summary layout starts with only the header row, so the first HQ row lands in row
            ' 1.
            If Val(P_Rt1) = 1 Then
                .MSHFlexGrid1.Clear()
                .MSHFlexGrid1.Rows = 1
                .MSHFlexGrid1.set_Cols(6)
                .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr NAME") : .MSHFlexGrid1.set_ColWidth(0, 2500) : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 1, "OPENING AMT") : .MSHFlexGrid1.set_ColWidth(1, 2000) : .MSHFlexGrid1.set_ColAlignment(1, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
                .MSHFlexGrid1.set_TextMatrix(0, 2, "DEBIT AMT") : .MSHFlexGrid1.set_ColWidth(2, 2000) : .MSHFlexGrid1.set_ColAlignment(2, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
                .MSHFlexGrid1.set_TextMatrix(0, 3, "CREDIT AMT") : .MSHFlexGrid1.set_ColWidth(3, 2000) : .MSHFlexGrid1.set_ColAlignment(3, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
                .MSHFlexGrid1.set_TextMatrix(0, 4, "CLOSING AMT") : .MSHFlexGrid1.set_ColWidth(4, 2000) : .MSHFlexGrid1.set_ColAlignment(4, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
                ' CL% is written only in the summary layout, at column c + 4.
                .MSHFlexGrid1.set_TextMatrix(0, 5, "CL%(INC/DEC)") : .MSHFlexGrid1.set_ColWidth(5, 2000) : .MSHFlexGrid1.set_ColAlignment(5, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            Else
                ' The detail layout keeps row 1 blank, so the first HQ row lands in row 2. Amounts
                ' go to columns 7 to 10, with contact details on either side.
                .MSHFlexGrid1.Clear()
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(14)
                .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME") : .MSHFlexGrid1.set_ColWidth(0, 3500) : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS1") : .MSHFlexGrid1.set_ColWidth(1, 3000) : .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 2, "ADDRESS2") : .MSHFlexGrid1.set_ColWidth(2, 3000) : .MSHFlexGrid1.set_ColAlignment(2, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 3, "CITY") : .MSHFlexGrid1.set_ColWidth(3, 2000) : .MSHFlexGrid1.set_ColAlignment(3, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 4, "PHONE1") : .MSHFlexGrid1.set_ColWidth(4, 1500) : .MSHFlexGrid1.set_ColAlignment(4, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 5, "PHONE2") : .MSHFlexGrid1.set_ColWidth(5, 1500) : .MSHFlexGrid1.set_ColAlignment(5, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 6, "PHONE3") : .MSHFlexGrid1.set_ColWidth(6, 1500) : .MSHFlexGrid1.set_ColAlignment(6, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 7, "OPENING AMT") : .MSHFlexGrid1.set_ColWidth(7, 2200) : .MSHFlexGrid1.set_ColAlignment(7, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 8, "DEBIT AMT") : .MSHFlexGrid1.set_ColWidth(8, 2000) : .MSHFlexGrid1.set_ColAlignment(8, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 9, "CREDIT AMT") : .MSHFlexGrid1.set_ColWidth(9, 2000) : .MSHFlexGrid1.set_ColAlignment(9, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 10, "CLOSING AMT") : .MSHFlexGrid1.set_ColWidth(10, 2200) : .MSHFlexGrid1.set_ColAlignment(10, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 11, "CONTACT PERSON") : .MSHFlexGrid1.set_ColWidth(11, 3000) : .MSHFlexGrid1.set_ColAlignment(11, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 12, "TRANSPORT") : .MSHFlexGrid1.set_ColWidth(12, 3000) : .MSHFlexGrid1.set_ColAlignment(12, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 13, "CREATION DATE") : .MSHFlexGrid1.set_ColWidth(13, 2000) : .MSHFlexGrid1.set_ColAlignment(13, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(13, 1)
            End If
            ' c is the first amount column: opening at c, period debit at c + 1, period credit at
            ' c + 2, closing at c + 3 and the percentage at c + 4. The summary gives columns 1 to
            ' 5; the detail gives 7 to 10.
            If Val(P_Rt1) = 2 Then c = 7 Else c = 1
            ' The sort keeps each HQ's and each party's rows contiguous. The change checks below
            ' compare only with the previous name, so unsorted rows would split one HQ or party
            ' over several grid rows.
            RS1.Open(txStr11 & " Order By Hqr,Party,Type", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim P_Lng2 As Integer
            ' A static cursor gives a real RecordCount. With zero records the loop and all total
            ' lines are skipped and only the closing steps run.
            n = RS1.RecordCount : P_Lng2 = n + 5 : P_Lng1 = 1
            If n > 0 Then
                While RS1.EOF = False
                    ' AbsolutePosition is 1-based, so 1 marks the first record.
                    Dim P_Lng4 As Integer : P_Lng4 = RS1.AbsolutePosition
                    P_Lng1 = P_Lng4
                    Dim str As String = "HQtr Outstandings Detail/Summary From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The first record opens the progress display. On each later record, a True
                    ' from pmsProcessStatus closes the recordset and connection and leaves at
                    ' once. Total lines, the progress close and the log entry are then skipped.
                    If Val(P_Lng1) = 1 Then txNIncrT = pmsSetProcess("Please Wait !!! Preparing Report.....", str) Else If pmsProcessStatus(txNIncrT, "") = True Then RS1.Close() : Cn.Close() : Exit Sub
                    Dim str1 As String = "Gathering Information....."
                    txStr16 = RS1!Hqr.Value
                    ' txStr15 holds the previous HQ name and starts empty, so the first record
                    ' always opens an HQ.
                    If txStr16 <> txStr15 Then
                        ' txQIncr counts the party rows of the closing HQ and grows only in the
                        ' detail layout. An HQ TOTAL line therefore appears only in detail, for an
                        ' HQ with two or more parties.
                        If txQIncr > 1 Then
                            txNIncr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = txNIncr + 1
                            .MSHFlexGrid1.set_TextMatrix(txNIncr, 0, "TOTAL : ")
                            ' The HQ opening net uses txval1 (opening debits) against txval2
                            ' (opening credits), marked DR when debits are at least equal to
                            ' credits.
                            If Val(txval1) >= Val(txval2) Then
                                txval3 = Val(txval1) - Val(txval2)
                                P_Str1 = Format(Val(txval3), "########0.00") & " DR"
                            Else
                                txval3 = Val(txval2) - Val(txval1)
                                P_Str1 = Format(Val(txval3), "########0.00") & " CR"
                            End If
                            ' The HQ's period debits (txval4) and credits (txval5) fill the next
                            ' two columns.
                            .MSHFlexGrid1.set_TextMatrix(txNIncr, c, P_Str1)
                            .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 1, Format(Val(txval4), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 2, Format(Val(txval5), "########0.00"))
                            ' Closing adds each side's period sum to its opening sum before
                            ' netting the two sides.
                            txval6 = Val(txval1) + Val(txval4) : txval6 = Format(Val(txval6), "########0.00")
                            txval7 = Val(txval2) + Val(txval5) : txval7 = Format(Val(txval7), "########0.00")
                            If Val(txval6) >= Val(txval7) Then
                                txval14 = Val(txval6) - Val(txval7)
                                P_Str2 = Format(Val(txval14), "########0.00") & " DR"
                            Else
                                txval14 = Val(txval7) - Val(txval6)
                                P_Str2 = Format(Val(txval14), "########0.00") & " CR"
                            End If
                            .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 3, P_Str2)
                            If Val(P_Rt1) = 1 Then
                                txval8 = Val(txval1) - Val(txval2)
                                txval15 = Val(txval6) - Val(txval7)
                                txval9 = Val(txval15) - Val(txval8)
                                txval10 = Val(txval8) - Val(txval15)
                                If Val(txval9) > 0 Then
                                    If (Val(txval8) <> 0) And Val(txval9) > 0 Then
                                        txval11 = Val(txval9) / Val(txval8) * 100
                                        If Val(txval11) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval11), "########0.00")) Else txval11 = 0 - Val(txval11) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval11), "########0.00") & "}")
                                    Else
                                        .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                                    End If
                                Else
                                    If Val(txval10) > 0 Then
                                        If (Val(txval8) <> 0) And Val(txval10) > 0 Then
                                            txval16 = Val(txval10) / Val(txval8) * 100
                                            If Val(txval16) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval16), "########0.00") & "}") Else txval16 = 0 - Val(txval16) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval16), "########0.00"))
                                        Else
                                            .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' A new row takes the HQ name. In the summary no party rows follow, so
                        ' this same row (txNIncr) receives the HQ's figures.
                        txNIncr = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = txNIncr + 1
                        .MSHFlexGrid1.set_TextMatrix(txNIncr, 0, RS1!HQR.Value)
                        ' Only the detail layout marks the HQ row yellow, setting Row and Col
                        ' first because CellBackColor acts on the current cell.
                        If Val(P_Rt1) = 2 Then .MSHFlexGrid1.Row = txNIncr : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' The party and HQ sums and the previous-party name restart. The
                        ' report-wide sums txval21 to txval24 keep running. txQIncrT counts HQs
                        ' for the grand total.
                        txval12 = 0 : txval13 = 0 : txval2 = 0 : txval1 = 0 : txStr12 = "" : txStr13 = "" : txQIncr = 0 : txQIncrT = txQIncrT + 1 : txval19 = 0 : txval20 = 0 : txval5 = 0 : txval4 = 0
                    End If
                    txStr15 = RS1!Hqr.Value
                    If Val(P_Rt1) = 2 Then
                        txStr12 = RS1!Party.Value
                        ' In detail, each new party name adds a row and restarts the party sums.
                        ' txStr13 is cleared on an HQ change, so a party name repeated under the
                        ' next HQ still gets its own row.
                        If txStr12 <> txStr13 Then
                            txNIncr = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = txNIncr + 1 : .MSHFlexGrid1.set_TextMatrix(txNIncr, 0, RS1!Party.Value)
                            txval12 = 0 : txval13 = 0 : txQIncr = txQIncr + 1 : txval19 = 0 : txval20 = 0
                        End If
                        txStr13 = RS1!Party.Value
                    End If
                    ' A null amount counts as 0. Each value passes through "########0.00",
                    ' rounding it to two decimals, before being stored as a Double.
                    If IsDBNull(RS1!Cramount.Value) = False Then txval17 = Format(Val(RS1!Cramount.Value), "########0.00") Else txval17 = 0
                    If IsDBNull(RS1!Dramount.Value) = False Then txval18 = Format(Val(RS1!Dramount.Value), "########0.00") Else txval18 = 0
                    ' Type '0' rows add to the opening sums at three levels: party (txval13 debit,
                    ' txval12 credit), HQ (txval1, txval2) and report (txval22, txval21). Type '1'
                    ' rows add to the period sums: party (txval20, txval19), HQ (txval4, txval5)
                    ' and report (txval24, txval23). In the summary the party-level sums are reset
                    ' only per HQ, so they cover the whole HQ.
                    If RS1!Type.Value = 0 Then
                        txval12 = Val(txval12) + Val(txval17) : txval12 = Format(Val(txval12), "########0.00")
                        txval13 = Val(txval13) + Val(txval18) : txval13 = Format(Val(txval13), "########0.00")
                        txval2 = Val(txval2) + Val(txval17) : txval2 = Format(Val(txval2), "########0.00")
                        txval1 = Val(txval1) + Val(txval18) : txval1 = Format(Val(txval1), "########0.00")
                        txval21 = Val(txval21) + Val(txval17) : txval21 = Format(Val(txval21), "########0.00")
                        txval22 = Val(txval22) + Val(txval18) : txval22 = Format(Val(txval22), "########0.00")
                    ElseIf RS1!Type.Value = 1 Then
                        txval19 = Val(txval19) + Val(txval17) : txval19 = Format(Val(txval19), "########0.00")
                        txval20 = Val(txval20) + Val(txval18) : txval20 = Format(Val(txval20), "########0.00")
                        txval5 = Val(txval5) + Val(txval17) : txval5 = Format(Val(txval5), "########0.00")
                        txval4 = Val(txval4) + Val(txval18) : txval4 = Format(Val(txval4), "########0.00")
                        txval23 = Val(txval23) + Val(txval17) : txval23 = Format(Val(txval23), "########0.00")
                        txval24 = Val(txval24) + Val(txval18) : txval24 = Format(Val(txval24), "########0.00")
                    End If
                    If Val(P_Rt1) = 2 Then
                        ' Contact fields are written onto the party row only when non-empty. Each
                        ' party appears once per source row, so the value from the last non-empty
                        ' row stays.
                        If RS1!Add1.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 1, RS1!Add1.Value)
                        If RS1!Add2.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 2, RS1!Add2.Value)
                        If RS1!City.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 3, RS1!City.Value)
                        If RS1!Phone1.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 4, RS1!Phone1.Value)
                        If RS1!Phone2.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 5, RS1!Phone2.Value)
                        If RS1!Phone3.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 6, RS1!Phone3.Value)
                        If RS1!Cperson.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 11, RS1!Cperson.Value)
                        If RS1!Transport.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 12, RS1!Transport.Value)
                        If RS1!Cdate.Value <> "" Then .MSHFlexGrid1.set_TextMatrix(txNIncr, 13, RS1!Cdate.Value)
                    End If
                    ' Calculation for the Opening Balance.....
                    If Val(txval13) >= Val(txval12) Then
                        txval3 = Val(txval13) - Val(txval12)
                        P_Str1 = Format(Val(txval3), "########0.00") & " DR"
                    Else
                        txval3 = Val(txval12) - Val(txval13)
                        P_Str1 = Format(Val(txval3), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c, P_Str1)
                    ' The period debit goes to c + 1; the period credit follows at c + 2.
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 1, Format(Val(txval20), "########0.00"))
                    ' Calculation for the Closing Calulation....
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 2, Format(Val(txval19), "########0.00"))
                    ' Continuing the example, period Dr 300 and Cr 900 make 1800 against 1300, and
                    ' the closing shows "500.00 DR".
                    txval6 = Val(txval13) + Val(txval20) : txval6 = Format(Val(txval6), "########0.00")
                    txval7 = Val(txval12) + Val(txval19) : txval7 = Format(Val(txval7), "########0.00")
                    If Val(txval6) >= Val(txval7) Then
                        txval14 = Val(txval6) - Val(txval7)
                        P_Str2 = Format(Val(txval14), "########0.00") & " DR"
                    Else
                        txval14 = Val(txval7) - Val(txval6)
                        P_Str2 = Format(Val(txval14), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 3, P_Str2)
                    ' In the summary, txval8 is the signed opening net (debit minus credit) and
                    ' txval15 the signed closing net; txval9 and txval10 are the rise and fall.
                    ' The change is divided by the opening net and multiplied by 100. Example:
                    ' 1100 Dr falling to 500 Dr gives 600 / 1100 × 100 = "{54.55}". A zero opening
                    ' net leaves the cell blank. Equal nets write nothing, so the cell keeps its
                    ' earlier text.
                    If Val(P_Rt1) = 1 Then
                        txval8 = Val(txval13) - Val(txval12)
                        txval15 = Val(txval6) - Val(txval7)
                        txval9 = Val(txval15) - Val(txval8)
                        txval10 = Val(txval8) - Val(txval15)
                        If Val(txval9) > 0 Then
                            If (Val(txval8) <> 0) And Val(txval9) > 0 Then
                                txval11 = Val(txval9) / Val(txval8) * 100
                                If Val(txval11) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval11), "########0.00")) Else txval11 = 0 - Val(txval11) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval11), "########0.00") & "}")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                            End If
                        Else
                            If Val(txval10) > 0 Then
                                If (Val(txval8) <> 0) And Val(txval10) > 0 Then
                                    txval16 = Val(txval10) / Val(txval8) * 100
                                    ' Braces mean the closing net moved toward or past zero; plain
                                    ' means it moved further from zero. Example: 1000 Cr (-1000)
                                    ' to 1600 Cr gives a fall of 600. The ratio 600 / -1000 × 100
                                    ' = -60 is negated and shown as plain "60.00".
                                    If Val(txval16) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval16), "########0.00") & "}") Else txval16 = 0 - Val(txval16) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval16), "########0.00"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                                End If
                            End If
                        End If
                    End If
                    str1 = txStr16
                    RS1.MoveNext()
                End While
                If Val(txval25) > 0 Then RS1.Close()
                ' The last HQ never meets an HQ change, so its TOTAL line is written here under
                ' the same two-party rule, from txval1, txval2, txval4 and txval5.
                If txQIncr > 1 Then
                    txNIncr = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = txNIncr + 1
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, 0, "TOTAL : ")
                    If Val(txval1) >= Val(txval2) Then
                        txval3 = Val(txval1) - Val(txval2)
                        P_Str1 = Format(Val(txval3), "########0.00") & " DR"
                    Else
                        txval3 = Val(txval2) - Val(txval1)
                        P_Str1 = Format(Val(txval3), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c, P_Str1)
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 1, Format(Val(txval4), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 2, Format(Val(txval5), "########0.00"))
                    txval6 = Val(txval1) + Val(txval4) : txval6 = Format(Val(txval6), "########0.00")
                    txval7 = Val(txval2) + Val(txval5) : txval7 = Format(Val(txval7), "########0.00")
                    If Val(txval6) >= Val(txval7) Then
                        txval14 = Val(txval6) - Val(txval7)
                        P_Str2 = Format(Val(txval14), "########0.00") & " DR"
                    Else
                        txval14 = Val(txval7) - Val(txval6)
                        P_Str2 = Format(Val(txval14), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 3, P_Str2)
                    If Val(P_Rt1) = 1 Then
                        txval8 = Val(txval1) - Val(txval2)
                        txval15 = Val(txval6) - Val(txval7)
                        txval9 = Val(txval15) - Val(txval8)
                        txval10 = Val(txval8) - Val(txval15)
                        If Val(txval9) > 0 Then
                            If (Val(txval8) <> 0) And Val(txval9) > 0 Then
                                txval11 = Val(txval9) / Val(txval8) * 100
                                If Val(txval11) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval11), "########0.00")) Else txval11 = 0 - Val(txval11) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval11), "########0.00") & "}")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                            End If
                        Else
                            If Val(txval10) > 0 Then
                                If (Val(txval8) <> 0) And Val(txval10) > 0 Then
                                    txval16 = Val(txval10) / Val(txval8) * 100
                                    If Val(txval16) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval16), "########0.00") & "}") Else txval16 = 0 - Val(txval16) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval16), "########0.00"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                                End If
                            End If
                        End If
                    End If
                End If
                If Val(txval25) > 0 Then RS1.Close()
                ' The grand total needs two or more HQs. The first row added stays blank as a
                ' spacer, and the line uses the report-wide sums with the same DR/CR and, in the
                ' summary, percentage rules.
                If txQIncrT > 1 Then
                    txNIncr = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = txNIncr + 1
                    txNIncr = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = txNIncr + 1
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, 0, "GRAND TOTAL")
                    If Val(txval22) >= Val(txval21) Then
                        txval3 = Val(txval22) - Val(txval21)
                        P_Str1 = Format(Val(txval3), "########0.00") & " DR"
                    Else
                        txval3 = Val(txval21) - Val(txval22)
                        P_Str1 = Format(Val(txval3), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c, P_Str1)
                    ' Report-wide period debits (txval24) and credits (txval23) fill the debit and
                    ' credit columns.
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 1, Format(Val(txval24), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 2, Format(Val(txval23), "########0.00"))
                    txval6 = Val(txval22) + Val(txval24) : txval6 = Format(Val(txval6), "########0.00")
                    txval7 = Val(txval21) + Val(txval23) : txval7 = Format(Val(txval7), "########0.00")
                    If Val(txval6) >= Val(txval7) Then
                        txval14 = Val(txval6) - Val(txval7)
                        P_Str2 = Format(Val(txval14), "########0.00") & " DR"
                    Else
                        txval14 = Val(txval7) - Val(txval6)
                        P_Str2 = Format(Val(txval14), "########0.00") & " CR"
                    End If
                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 3, P_Str2)
                    If Val(P_Rt1) = 1 Then
                        txval8 = Val(txval22) - Val(txval21)
                        txval15 = Val(txval6) - Val(txval7)
                        txval9 = Val(txval15) - Val(txval8)
                        txval10 = Val(txval8) - Val(txval15)
                        If Val(txval9) > 0 Then
                            If (Val(txval8) <> 0) And Val(txval9) > 0 Then
                                txval11 = Val(txval9) / Val(txval8) * 100
                                If Val(txval11) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval11), "########0.00")) Else txval11 = 0 - Val(txval11) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval11), "########0.00") & "}")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                            End If
                        Else
                            If Val(txval10) > 0 Then
                                If (Val(txval8) <> 0) And Val(txval10) > 0 Then
                                    txval16 = Val(txval10) / Val(txval8) * 100
                                    If Val(txval16) > 0 Then .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "{" & Format(Val(txval16), "########0.00") & "}") Else txval16 = 0 - Val(txval16) : .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, Format(Val(txval16), "########0.00"))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(txNIncr, c + 4, "")
                                End If
                            End If
                        End If
                    End If
                End If
                If Val(txval25) > 0 Then RS1.Close()
            End If
            RS1.Close()
            ' A spare bottom row is added, row 0 stays fixed as the header, and the current cell
            ' moves to the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' This closes the progress display opened on the first record; with no records
            ' txNIncrT is still 0.
            pmsCloseProcess(txNIncrT)
            ' The log entry takes the form caption and at most the first 200 characters of the
            ' heading label.
            WriteUserlog(.Text, Mid(CStr(.Label3.Text), 1, 200), constring, LoginOperator)
            If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
        End With
    End Sub

End Class
