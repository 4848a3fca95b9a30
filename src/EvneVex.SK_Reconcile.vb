' Builds a party-wise reconcile statement in a flex grid on the form it is given, for one date
' range. A single UNION ALL query gathers each party's opening figures and then each posting
' cleared inside the range. The opening figures are the party master openings plus money, voucher,
' journal and MJournal postings cleared before the start date. The sort puts each party's opening
' rows before its detail rows. One pass over the filtered recordset sums debits and credits and
' writes, for each party, a yellow name row, an opening balance row, detail rows with a running
' CR/DR balance and a total row, then a grand total. A progress window and a user log entry
' bracket the work.
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex


    ''' <summary>
    ''' Runs synchronously on myform, which must expose Label3 and MSHFlexGrid1. constring opens the
    ''' ADO connection, and p_Dt1 and p_Dt2 are spliced into the queries as Jet date literals. cdt1
    ''' and cdt2 only label the report and stamp the opening rows, and P_TName becomes the recordset
    ''' Filter. A nonzero letterformat keeps the form hidden and opens no progress window.
    ''' </summary>
    Sub SK_Reconcile(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TName As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, any failing statement is skipped and execution carries on, so no error
        ' reaches the caller. A failed connection or query shows up as a partial or empty grid
        ' instead.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim pConn As New ADODB.Connection
        pConn.Open(constring)

        Dim ss, ss1, ss2, ss3, ss4, ss5, ss6, ss7 As String
        Dim strQuery, strQuery1, strQuery2, strQuery3, strQuery4, strQuery5, strQuery6 As String
        Dim strQuery7, strQuery8, strQuery9, strQuery10, strQuery11, strQuery12, strQueryAll As String
        Dim p_Desc, p_Operator, p_ChkNo, p_ChkDate, p_ChkBank As String
        ' p_Totcr and P_Totdr hold the current row's credit and debit amounts, with Null read as
        ' zero.
        Dim p_Totcr As Double
        Dim P_Totdr As Double
        ' p_Bal sums the current party's debits, opening first and then the period; Jj, declared
        ' further down, does the same for credits.
        Dim p_Bal As Double
        ' p_TotAcp and p_TotChr are the credit and debit figures for a party's TOTAL row. They are
        ' seeded with that party's opening sums when its header is written.
        Dim p_TotAcp As Double
        Dim p_TotChr As Double
        ' p_minusf holds the absolute difference last written to the balance column.
        Dim p_minusf As Double
        Dim RecCt As Integer
        Dim P_RoW As Integer
        ' p_cleartt counts the detail rows printed for the current party, and p_ctclr counts the
        ' parties that printed any detail. The party and grand totals appear only when these
        ' exceed one.
        Dim p_cleartt, p_ctclr As Integer
        Dim rst As New ADODB.Recordset
        Dim rst1 As New ADODB.Recordset

        ' Zero means an on-screen report; any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds the label font in bold with the same face and size, because a Font's style
        ' cannot be changed on the existing object.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Party Wise Reconcile From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Party Wise Reconcile ||"
        With myform
            ' Clears the grid text and reshapes it to nine columns. Each column then gets its
            ' header text, width and alignment, with text columns using alignment 1 and the amount
            ' columns 3 to 5 using 7, for both cells and fixed header.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(9)

            RecCt = 0

            .MSHFlexGrid1.set_TextMatrix(0, 0, "CLEAR DATE")
            .MSHFlexGrid1.set_ColWidth(0, 1300)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY / PARTICULARS")
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "REF NO")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            ' Column 3 receives amounts from rows whose Acctype is DR and column 4 those whose
            ' Acctype is CR. Column 5 shows the running balance with a CR or DR suffix.
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DEBIT AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "CREDIT AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "BALANCE")
            .MSHFlexGrid1.set_ColWidth(5, 1600)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "NARRATION")
            .MSHFlexGrid1.set_ColWidth(6, 4300)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "ENTRY DATE")
            .MSHFlexGrid1.set_ColWidth(7, 1400)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "DD/CH DETAILS")
            .MSHFlexGrid1.set_ColWidth(8, 2500)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)

            ' Rows is 2 at this point, so P_RoW becomes 1 and the grid is cut back to the header
            ' row alone. The first party header below builds on P_RoW = 1.
            P_RoW = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Rows = P_RoW

            ' Type '0' rows are opening figures. This branch sums the opening debit and credit
            ' kept on the party master for every party, with no date filter, and stamps cdt1 as
            ' both dates so these rows share the columns of the detail branches.
            strQuery = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Party.Dropening) AS dramount, Sum(Party.Cropening) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks " & _
                  "FROM party " & _
                  "GROUP BY Party.Pname"

            ' Correlated subqueries returning the first party name posted on the DR side of the
            ' same document number. They fill Particulars, naming the counter-party on CR detail
            ' rows.
            ss1 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'DR'"
            ss = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'DR'"

            ' Opening movement from money postings. A posting counts by its clear date, or by its
            ' entry date when it has none, and only if that date is before p_Dt1. This keeps it
            ' clear of the inclusive Between range used by the detail branches.
            strQuery1 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks " & _
                  "FROM ([money] " & _
                  "INNER JOIN moneydetail ON [money].mno = moneydetail.mno) " & _
                  "INNER JOIN party ON moneydetail.pcode = party.pcode " & _
                  "Where iif([money].cleardate is not null,[money].cleardate,[money].mdate) < #" & p_Dt1 & "#  " & _
                  "GROUP BY Party.Pname"

            ss1 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'DR'"
            ss = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'DR'"

            ' The same opening movement for vouchers, with the same clear-date-or-entry-date rule.
            strQuery2 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Voucherdetail.dramount) AS dramount, Sum(Voucherdetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks " & _
                  "FROM (Voucher " & _
                  "INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) " & _
                  "INNER JOIN party ON Voucherdetail.pcode = party.pcode " & _
                  "Where iif(Voucher.cleardate is not null,Voucher.cleardate,Voucher.mdate) < #" & p_Dt1 & "#  " & _
                  "GROUP BY Party.Pname"

            ss2 = "Select First(B.Pname) From Journaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Journal.Mno And A.acctype = 'DR'"
            ss3 = "Select First(B.Pname) From MJournaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = MJournal.Mno And A.acctype = 'DR'"

            ' The same opening movement for journals.
            strQuery3 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(Journaldetail.dramount) AS dramount, Sum(Journaldetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks " & _
                  "FROM (Journal " & _
                  "INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) " & _
                  "INNER JOIN party ON Journaldetail.pcode = party.pcode " & _
                  "Where iif(Journal.cleardate is not null,Journal.cleardate,Journal.mdate) < #" & p_Dt1 & "#  " & _
                  "GROUP BY Party.Pname"


            ' CR-side versions of the subqueries above, used as Particulars on DR detail rows.
            ss4 = "Select First(B.Pname) From Moneydetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = [Money].Mno And A.acctype = 'CR'"
            ss5 = "Select First(B.Pname) From Voucherdetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Voucher.Mno And A.acctype = 'CR'"

            ' The same opening movement for MJournal postings, completing the five Type '0'
            ' branches.
            strQuery4 = "SELECT '0' As Type,party.pname AS Party,#" & cdt1 & "# As Trdate, #" & cdt1 & "# As Cleardate,'' AS Acctype,'' AS Particulars,'' As Mno,Sum(MJournaldetail.dramount) AS dramount, Sum(MJournaldetail.cramount) AS Cramount, '' As mopno, '' As mopdate,'' As mopbank,'' As Remarks " & _
             "FROM (Mjournal " & _
             "INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) " & _
             "INNER JOIN party ON MJournaldetail.pcode = party.pcode " & _
             "Where iif(Mjournal.cleardate is not null,Mjournal.cleardate,Mjournal.mdate) < #" & p_Dt1 & "# " & _
             "GROUP BY Party.Pname"


            ss6 = "Select First(B.Pname) From Journaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = Journal.Mno And A.acctype = 'CR'"
            ' The Type '1' branches follow. strQuery5 to strQuery8 give one row per document and
            ' party for CR lines cleared between p_Dt1 and p_Dt2 inclusive, and strQuery9 to
            ' strQuery12 do the same for DR lines. Grouping by the document header columns sums
            ' several lines of one party within one document into one row.
            ss7 = "Select First(B.Pname) From MJournaldetail As A LEFT JOIN Party As B On A.Pcode = B.Pcode Where A.Mno = MJournal.Mno And A.acctype = 'CR'"

            'transaction detail reflects by amount
            strQuery5 = "SELECT '1' As Type,party.pname AS Party,[money].mdate As Trdate, iif([money].cleardate is not null,[money].cleardate,[money].mdate) As Cleardate,'CR' AS Acctype,(" & ss1 & ") AS Particulars,[Money].Type + '-' + [money].mno As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, [money].mopno As mopno,[money].mopdate As mopdate,[money].mopbank As mopbank,[Money].Narration As Remarks " & _
                  "FROM ([money] " & _
                  "INNER JOIN moneydetail ON [money].mno = moneydetail.mno) " & _
                  "INNER JOIN party ON moneydetail.pcode = party.pcode " & _
                  "Where iif([money].cleardate is not null,[money].cleardate,[money].mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Moneydetail.acctype = 'CR' " & _
                  "GROUP BY Party.Pname,[money].mno,[money].mdate,[money].mopno,[money].cleardate,[money].Narration,[Money].Type,[money].mopdate,[money].mopbank"

            ' Mno is shown as the document Type, a hyphen and the number for money, voucher and
            ' journal rows.
            strQuery6 = "SELECT '1' As Type,party.pname AS Party,Voucher.mdate As Trdate, iif(Voucher.cleardate is not null,Voucher.cleardate,Voucher.mdate) As Cleardate,'CR' AS Acctype,(" & ss & ") AS Particulars,Voucher.Type + '-' + Voucher.mno As Mno,Sum(Voucherdetail.dramount) AS dramount, Sum(Voucherdetail.cramount) AS Cramount, Voucher.mopno As mopno,Voucher.mopdate As mopdate,Voucher.mopbank As mopbank,Voucher.Narration As Remarks " & _
                  "FROM (Voucher " & _
                  "INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) " & _
                  "INNER JOIN party ON Voucherdetail.pcode = party.pcode " & _
                  "Where iif(Voucher.cleardate is not null,Voucher.cleardate,Voucher.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Voucherdetail.acctype = 'CR' " & _
                  "GROUP BY Party.Pname,Voucher.mno,Voucher.mdate,Voucher.mopno,Voucher.cleardate,Voucher.Narration,Voucher.Type,Voucher.mopdate,Voucher.mopbank"

            strQuery7 = "SELECT '1' As Type,party.pname AS Party,Journal.mdate As Trdate, iif(Journal.cleardate is not null,Journal.cleardate,Journal.mdate) As Cleardate,'CR' AS Acctype,(" & ss2 & ") AS Particulars,Journal.Type + '-' + Journal.mno As Mno,Sum(Journaldetail.dramount) AS dramount, Sum(Journaldetail.cramount) AS Cramount, Journal.mopno As mopno,Journal.mopdate As mopdate,Journal.mopbank As mopbank,Journal.Narration As Remarks " & _
                     "FROM (Journal " & _
                     "INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) " & _
                     "INNER JOIN party ON Journaldetail.pcode = party.pcode " & _
                     "Where iif(Journal.cleardate is not null,Journal.cleardate,Journal.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Journaldetail.acctype = 'CR' " & _
                     "GROUP BY Party.Pname,Journal.mno,Journal.mdate,Journal.mopno,Journal.cleardate,Journal.Narration,Journal.Type,Journal.mopdate,Journal.mopbank"

            ' The MJournal branches show the bare number in Mno and do not group by a Type column.
            strQuery8 = "SELECT '1' As Type,party.pname AS Party,Mjournal.mdate As Trdate, iif(Mjournal.cleardate is not null,Mjournal.cleardate,Mjournal.mdate) As Cleardate,'CR' AS Acctype,(" & ss3 & ") AS Particulars,Mjournal.mno As Mno,Sum(MJournaldetail.dramount) AS dramount, Sum(MJournaldetail.cramount) AS Cramount, Mjournal.mopno As mopno,MJournal.mopdate As mopdate,MJournal.mopbank As mopbank,Mjournal.Narration As Remarks " & _
                          "FROM (Mjournal " & _
                          "INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) " & _
                          "INNER JOIN party ON MJournaldetail.pcode = party.pcode " & _
                          "Where iif(Mjournal.cleardate is not null,Mjournal.cleardate,Mjournal.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And MJournaldetail.acctype = 'CR' " & _
                          "GROUP BY Party.Pname,Mjournal.mno,Mjournal.mdate,Mjournal.mopno,Mjournal.cleardate,Mjournal.Narration,MJournal.mopdate,MJournal.mopbank"

            'transaction detail reflects by amount
            strQuery9 = "SELECT '1' As Type,party.pname AS Party,[money].mdate As Trdate, iif([money].cleardate is not null,[money].cleardate,[money].mdate) As Cleardate,'DR' AS Acctype,(" & ss4 & ") AS Particulars,[Money].Type + '-' + [money].mno As Mno,Sum(moneydetail.dramount) AS dramount, Sum(moneydetail.cramount) AS Cramount, [money].mopno As mopno,[money].mopdate As mopdate,[money].mopbank As mopbank,[Money].Narration As Remarks " & _
                  "FROM ([money] " & _
                  "INNER JOIN moneydetail ON [money].mno = moneydetail.mno) " & _
                  "INNER JOIN party ON moneydetail.pcode = party.pcode " & _
                  "Where iif([money].cleardate is not null,[money].cleardate,[money].mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Moneydetail.acctype = 'DR' " & _
                  "GROUP BY Party.Pname,[money].mno,[money].mdate,[money].mopno,[money].cleardate,[money].Narration,[Money].Type,[money].mopdate,[money].mopbank"

            strQuery10 = "SELECT '1' As Type,party.pname AS Party,Voucher.mdate As Trdate, iif(Voucher.cleardate is not null,Voucher.cleardate,Voucher.mdate) As Cleardate,'DR' AS Acctype,(" & ss5 & ") AS Particulars,Voucher.Type + '-' + Voucher.mno As Mno,Sum(Voucherdetail.dramount) AS dramount, Sum(Voucherdetail.cramount) AS Cramount, Voucher.mopno As mopno,Voucher.mopdate As mopdate,Voucher.mopbank As mopbank,Voucher.Narration As Remarks " & _
                 "FROM (Voucher " & _
                 "INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) " & _
                 "INNER JOIN party ON Voucherdetail.pcode = party.pcode " & _
                 "Where iif(Voucher.cleardate is not null,Voucher.cleardate,Voucher.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Voucherdetail.acctype = 'DR' " & _
                 "GROUP BY Party.Pname,Voucher.mno,Voucher.mdate,Voucher.mopno,Voucher.cleardate,Voucher.Narration,Voucher.Type,Voucher.mopdate,Voucher.mopbank"

            strQuery11 = "SELECT '1' As Type,party.pname AS Party,Journal.mdate As Trdate, iif(Journal.cleardate is not null,Journal.cleardate,Journal.mdate) As Cleardate,'DR' AS Acctype,(" & ss6 & ") AS Particulars,Journal.Type + '-' + Journal.mno As Mno,Sum(Journaldetail.dramount) AS dramount, Sum(Journaldetail.cramount) AS Cramount, Journal.mopno As mopno,Journal.mopdate As mopdate,Journal.mopbank As mopbank,Journal.Narration As Remarks " & _
                        "FROM (Journal " & _
                        "INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) " & _
                        "INNER JOIN party ON Journaldetail.pcode = party.pcode " & _
                        "Where iif(Journal.cleardate is not null,Journal.cleardate,Journal.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Journaldetail.acctype = 'DR' " & _
                        "GROUP BY Party.Pname,Journal.mno,Journal.mdate,Journal.mopno,Journal.cleardate,Journal.Narration,Journal.Type,Journal.mopdate,Journal.mopbank"

            strQuery12 = "SELECT '1' As Type,party.pname AS Party,Mjournal.mdate As Trdate, iif(Mjournal.cleardate is not null,Mjournal.cleardate,Mjournal.mdate) As Cleardate,'DR' AS Acctype,(" & ss7 & ") AS Particulars,Mjournal.mno As Mno,Sum(MJournaldetail.dramount) AS dramount, Sum(MJournaldetail.cramount) AS Cramount, Mjournal.mopno As mopno,MJournal.mopdate As mopdate,MJournal.mopbank As mopbank,Mjournal.Narration As Remarks " & _
                        "FROM (Mjournal " & _
                        "INNER JOIN MJournaldetail ON Mjournal.mno = MJournaldetail.mno) " & _
                        "INNER JOIN party ON MJournaldetail.pcode = party.pcode " & _
                        "Where iif(Mjournal.cleardate is not null,Mjournal.cleardate,Mjournal.mdate) Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And MJournaldetail.acctype = 'DR' " & _
                        "GROUP BY Party.Pname,Mjournal.mno,Mjournal.mdate,Mjournal.mopno,Mjournal.cleardate,Mjournal.Narration,MJournal.mopdate,MJournal.mopbank"

            ' All branches list the same thirteen columns in the same order, which UNION ALL
            ' needs. Sorting by Party and then by the text Type puts each party's '0' rows ahead
            ' of its '1' rows, and the loop depends on that order. It prints the opening balance
            ' when a party's first '1' row arrives, so all '0' rows must already be summed by
            ' then. Within a party, details run in clear-date order.
            strQueryAll = strQuery & " UNION ALL " & strQuery1 & " UNION ALL " & strQuery2 & " UNION ALL " & strQuery3 & _
                        " UNION ALL " & strQuery4 & " UNION ALL " & strQuery5 & " UNION ALL " & strQuery6 & " UNION ALL " & strQuery7 & _
                        " UNION ALL " & strQuery8 & " UNION ALL " & strQuery9 & " UNION ALL " & strQuery10 & " UNION ALL " & strQuery11 & _
                        " UNION ALL " & strQuery12 & _
                        " Order By Party,Type,Cleardate"

            Dim drcount As Integer
            Dim OldName As String
            ' OldName1 is the previous row's party and triggers the accumulator reset. OldName3 is
            ' the last party that got a header, so each party gets one header, at its first detail
            ' row.
            Dim OldName1 As String
            Dim OldName3 As String
            Dim totdr As Double
            Dim totcr As Double
            Dim TotDrRw As Double
            Dim TotCrRw As Double
            Dim GTotDrRw As Double
            Dim GTotCrRw As Double
            ' TotChkRw and TotAcpRw sum period debits and credits over all parties for the grand
            ' total. OldSdr and OldScr sum the opening debits and credits.
            Dim TotChkRw As Double
            Dim TotAcpRw As Double
            Dim OldScr As Double
            Dim OldSdr As Double
            Dim Jj As Double
            Dim CnBalC As Double
            Dim pmsPrc As Integer
            Dim NewProcNo As Integer
            Dim Procno As Integer
            rst = Nothing

            rst = New ADODB.Recordset
            ' A static cursor gives a real RecordCount, which a forward-only cursor would report
            ' as -1.
            rst.Open(strQueryAll, pConn, ADODB.CursorTypeEnum.adOpenStatic)
            ' P_TName is applied as an ADO Filter criteria string, so the loop sees only matching
            ' rows and RecordCount counts only those.
            rst.Filter = P_TName
            drcount = rst.RecordCount
            NewProcNo = drcount + 2
            pmsPrc = 1

            p_Desc = "Party Wise Reconcile From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

            If letterformat = 0 Then
                ' Procno keeps its default of zero on hidden runs, and that zero is still passed
                ' to pmsCloseProcess at the end.
                Procno = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", p_Desc)
            End If

            ' With no rows, the grid keeps only its header plus the blank row added at the end.
            If CInt(drcount) > 0 Then
                Do While rst.EOF = False
                    p_Operator = rst.Fields("Party").Value
                    ' Each amount is formatted to two decimals as text and converted back to
                    ' Double, so every row is rounded to cents before it is summed.
                    If IsDBNull(rst.Fields("Cramount").Value) Then p_Totcr = 0 Else p_Totcr = VB.Format(rst.Fields("Cramount").Value, "########0.00")
                    If IsDBNull(rst.Fields("Dramount").Value) Then P_Totdr = 0 Else P_Totdr = VB.Format(rst.Fields("Dramount").Value, "########0.00")

                    ' A new party resets its debit (p_Bal) and credit (Jj) accumulators. Because
                    ' opening rows come first, these then hold that party's opening sums when its
                    ' first detail row arrives.
                    If p_Operator <> OldName1 Then
                        Jj = 0
                        p_Bal = 0
                    End If

                    ' Opening rows only feed the accumulators and the all-party opening totals and
                    ' write nothing to the grid. A party with openings but no detail in the range
                    ' therefore gets no grid lines, yet still counts in the grand total balance.
                    If rst.Fields("Type").Value = 0 Then
                        Jj = Val(Jj) + Val(p_Totcr)
                        p_Bal = Val(p_Bal) + Val(P_Totdr)
                        OldScr = Val(OldScr) + Val(p_Totcr)
                        OldSdr = Val(OldSdr) + Val(P_Totdr)
                    Else

                        ' This is the first detail row of a new party: the previous party's block
                        ' is closed off and the new one opened.
                        If p_Operator <> OldName3 Then
                            ' A TOTAL row is written only when the previous party had two or more
                            ' detail rows. With a single row, that row's running balance already
                            ' is the closing balance.
                            If p_cleartt > 1 Then
                                P_RoW = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = P_RoW + 1

                                .MSHFlexGrid1.row = P_RoW
                                .MSHFlexGrid1.col = 1
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, "TOTAL : ")

                                .MSHFlexGrid1.row = P_RoW
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_RoW, 3, VB.Format(Val(totcr), "########0.00"))
                                ' totcr holds the previous party's period debits and totdr its
                                ' period credits; adding them to the seeded opening figures gives
                                ' the closing position. For example, opening debit 100 and credit
                                ' 30 seed 100 and 30. Period debits 50 and credits 200 then give
                                ' 150 and 230, so the row shows 80.00 CR.
                                p_TotChr = Val(p_TotChr) + Val(totcr)

                                .MSHFlexGrid1.row = P_RoW
                                .MSHFlexGrid1.col = 4
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_RoW, 4, VB.Format(Val(totdr), "########0.00"))
                                p_TotAcp = Val(p_TotAcp) + Val(totdr)

                                ' Credits above debits print as CR; otherwise the difference
                                ' prints as DR, so an exact balance shows 0.00 DR.
                                If Val(p_TotAcp) > Val(p_TotChr) Then
                                    p_minusf = Val(p_TotAcp) - Val(p_TotChr)
                                    .MSHFlexGrid1.row = P_RoW
                                    .MSHFlexGrid1.col = 5
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " CR")
                                Else
                                    If Val(p_TotChr) >= Val(p_TotAcp) Then
                                        p_minusf = Val(p_TotChr) - Val(p_TotAcp)
                                        .MSHFlexGrid1.row = P_RoW
                                        .MSHFlexGrid1.col = 5
                                        .MSHFlexGrid1.cellfontbold = True
                                        .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " DR")
                                    End If
                                End If
                            End If

                            ' p_cleartt is zero only for the first party, where P_RoW is still 1
                            ' from the grid setup. For later parties the next free row is taken
                            ' from Rows.
                            If p_cleartt > 0 Then
                                P_RoW = .MSHFlexGrid1.Rows
                            End If
                            ' Adds a blank spacer row, then the party name row, highlighted in
                            ' yellow. For the first party this leaves row 1 blank and puts the
                            ' name on row 2.
                            .MSHFlexGrid1.Rows = P_RoW + 1
                            P_RoW = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_RoW + 1
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, rst.Fields("Party").Value)

                            .MSHFlexGrid1.Row = P_RoW
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            CnBalC = 0
                            TotDrRw = GTotDrRw
                            TotCrRw = GTotCrRw

                            P_RoW = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_RoW + 1
                            .MSHFlexGrid1.row = P_RoW
                            .MSHFlexGrid1.col = 1
                            .MSHFlexGrid1.cellfontbold = True
                            ' The opening balance compares the party's summed opening credits (Jj)
                            ' with its debits (p_Bal). For example, credits 30 against debits 100
                            ' print 70.00 DR.
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, "OPENING BALANCE")

                            If Val(Jj) > Val(p_Bal) Then
                                p_minusf = Val(Jj) - Val(p_Bal)
                                .MSHFlexGrid1.row = P_RoW
                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " CR")
                            Else
                                If Val(p_Bal) >= Val(Jj) Then
                                    p_minusf = Val(p_Bal) - Val(Jj)
                                    .MSHFlexGrid1.row = P_RoW
                                    .MSHFlexGrid1.col = 5
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " DR")
                                End If
                            End If

                            ' Resets the per-party detail counter and period totals and counts
                            ' this party toward the grand total condition. It also seeds the TOTAL
                            ' figures with the opening debit and credit.
                            p_cleartt = 0
                            p_ctclr = p_ctclr + 1
                            CnBalC = 5
                            totcr = 0
                            totdr = 0
                            p_TotChr = p_Bal
                            p_TotAcp = Jj
                        End If
                        ' Set after the header check so that later rows of the same party skip the
                        ' header.
                        OldName3 = CStr(rst.Fields("Party").Value)

                        P_RoW = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = P_RoW + 1
                        ' Cleardate is the clear date, or the entry date when no clear date
                        ' exists, as computed in the query.
                        .MSHFlexGrid1.set_TextMatrix(P_RoW, 0, VB.Format(rst.Fields("Cleardate").Value, "dd/MM/yy"))

                        ' Particulars holds the counter-party from the opposite-side subquery. A
                        ' Null converts to an empty string through ToString and leaves the cell
                        ' blank.
                        If rst.Fields("Particulars").Value.ToString <> "" Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, rst.Fields("Particulars").Value)
                        End If

                        If rst.Fields("mno").Value.ToString <> "" Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 2, rst.Fields("mno").Value)
                        End If

                        ' Acctype is the literal set by each detail branch, so exactly one of
                        ' these branches runs per row. A DR row adds to the party's debit balance,
                        ' its period debit total and the all-party debit total; a CR row does the
                        ' same on the credit side.
                        If rst.Fields("acctype").Value = "DR" Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 3, VB.Format(Val(P_Totdr), "########0.00"))
                            p_Bal = Val(p_Bal) + Val(P_Totdr)
                            totcr = Val(totcr) + Val(P_Totdr)
                            TotChkRw = Val(TotChkRw) + Val(P_Totdr)
                        ElseIf rst.Fields("acctype").Value = "CR" Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 4, VB.Format(Val(p_Totcr), "########0.00"))
                            Jj = Val(Jj) + Val(p_Totcr)
                            totdr = Val(totdr) + Val(p_Totcr)
                            TotAcpRw = Val(TotAcpRw) + Val(p_Totcr)
                        End If

                        ' The running balance covers the opening figures plus every row so far.
                        ' For example, an opening of 70 DR followed by a CR row of 100 gives Jj
                        ' 130 against p_Bal 100, shown as 30.00 CR.
                        If Val(Jj) > Val(p_Bal) Then
                            p_minusf = Val(Jj) - Val(p_Bal)
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " CR")
                        Else
                            If Val(p_Bal) >= Val(Jj) Then
                                p_minusf = Val(p_Bal) - Val(Jj)
                                .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " DR")
                            End If
                        End If

                        If Not IsDBNull(rst.Fields("Remarks").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 6, rst.Fields("Remarks").Value)
                        End If

                        If Not IsDBNull(rst.Fields("Trdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 7, VB.Format(rst.Fields("Trdate").Value, "dd/MM/yy"))
                        End If

                        ' Builds the DD/CH cell from the instrument number, date and bank,
                        ' dropping each part that is Null. For example, number 123 and bank XYZ
                        ' with no date give "123 -XYZ".
                        If Not IsDBNull(rst.Fields("mopno").Value) Then
                            p_ChkNo = CStr(rst.Fields("mopno").Value)
                        Else
                            p_ChkNo = ""
                        End If

                        If Not IsDBNull(rst.Fields("mopdate").Value) Then
                            p_ChkDate = "-DT:" & VB.Format(CDate(rst.Fields("mopdate").Value), "dd/MM/yy")
                        Else
                            p_ChkDate = ""
                        End If

                        If Not IsDBNull(rst.Fields("mopbank").Value) Then
                            p_ChkBank = " -" & rst.Fields("mopbank").Value
                        Else
                            p_ChkBank = ""
                        End If
                        .MSHFlexGrid1.set_TextMatrix(P_RoW, 8, p_ChkNo & p_ChkDate & p_ChkBank)
                        ' Counts this detail row for the current party; this count decides whether
                        ' a TOTAL row follows later.
                        p_cleartt = p_cleartt + 1
                    End If
                    ' Updated after every row, opening or detail, so the reset check at the top of
                    ' the loop fires only on a change of party.
                    OldName1 = CStr(rst.Fields("Party").Value)
                    OldName = CStr(rst.Fields("Party").Value)
                    rst.MoveNext()
                Loop

                ' The loop writes a party's TOTAL only when the next party starts, so the last
                ' party's total is written here. It uses the same two-row rule and arithmetic as
                ' inside the loop.
                If p_cleartt > 1 Then
                    P_RoW = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = P_RoW + 1
                    .MSHFlexGrid1.row = P_RoW
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, "TOTAL : ")

                    .MSHFlexGrid1.row = P_RoW
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 3, VB.Format(Val(totcr), "########0.00"))
                    p_TotChr = Val(p_TotChr) + Val(totcr)

                    .MSHFlexGrid1.row = P_RoW
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 4, VB.Format(Val(totdr), "########0.00"))
                    p_TotAcp = Val(p_TotAcp) + Val(totdr)

                    If Val(p_TotAcp) > Val(p_TotChr) Then
                        p_minusf = Val(p_TotAcp) - Val(p_TotChr)
                        .MSHFlexGrid1.row = P_RoW
                        .MSHFlexGrid1.col = 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " CR")
                    Else
                        If Val(p_TotChr) >= Val(p_TotAcp) Then
                            p_minusf = Val(p_TotChr) - Val(p_TotAcp)
                            .MSHFlexGrid1.row = P_RoW
                            .MSHFlexGrid1.col = 5
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " DR")
                        End If
                    End If
                End If

                ' The grand total appears only when more than one party printed detail rows. Its
                ' debit and credit columns show period movement across all filtered parties, while
                ' its balance also adds the all-party opening sums. For example, openings of 500
                ' DR and 200 CR with period debits 300 and credits 900 give 800 against 1100,
                ' shown as 300.00 CR.
                If p_ctclr > 1 Then
                    P_RoW = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = P_RoW + 1
                    P_RoW = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = P_RoW + 1

                    .MSHFlexGrid1.Row = P_RoW
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 1, "G TOTAL : ")

                    .MSHFlexGrid1.Row = P_RoW
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 3, VB.Format(Val(TotChkRw), "########0.00"))
                    OldSdr = Val(OldSdr) + Val(TotChkRw)

                    .MSHFlexGrid1.Row = P_RoW
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(P_RoW, 4, VB.Format(Val(TotAcpRw), "########0.00"))
                    OldScr = Val(OldScr) + Val(TotAcpRw)

                    If Val(OldScr) > Val(OldSdr) Then
                        p_minusf = Val(OldScr) - Val(OldSdr)
                        .MSHFlexGrid1.Row = P_RoW
                        .MSHFlexGrid1.Col = 5
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " CR")
                    Else
                        If Val(OldSdr) >= Val(OldScr) Then
                            p_minusf = Val(OldSdr) - Val(OldScr)
                            .MSHFlexGrid1.Row = P_RoW
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(P_RoW, 5, VB.Format(Val(p_minusf), "########0.00") & " DR")
                        End If
                    End If
                End If
            End If

            ' Closes the recordset once the grid is filled, before the final grid touches.
            If Not IsNothing(rst) Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rst.Close()
                End If
                rst = Nothing
            End If

            ' Adds one trailing blank row and freezes row 0 as the header. Selecting row 1, column
            ' 1 places the cursor at the top of the report.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1

            ' Closes the progress window; on hidden runs Procno is zero here.
            SK_ModGlobal.pmsCloseProcess(Procno)
            ' Logs the report title and at most the first 200 characters of the heading label.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), "", "")
        End With

        ' The connection opened at the start of this call is closed here, after every grid write.
        pConn.Close()

        rst = Nothing
        rst1 = Nothing
        ' Forces a garbage collection after the ADO object references have been dropped.
        GC.Collect()

    End Sub
End Class
