' Builds an on-screen cheque issue and receipt report on a late-bound form's MSHFlexGrid from an
' Access/Jet database read through ADO. SK_VoucherReportCheque runs one UNION query over money
' receipts, vouchers, journals and multi vouchers, each grouped per voucher, party and account
' type with summed debit and credit amounts. It then walks the rows in order, opening a new
' section whenever the Type1 label changes, and writes subtotal and grand total rows. For each row
' it runs a second query to find the depositing bank. The two shared helpers wrap caller-supplied
' text as a Jet date literal or a bracketed column name before it is spliced into the SQL.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb

Partial Public Class EvneVex


    ''' <summary>
    ''' myform is late-bound because Option Strict is Off, so it must expose Show, Hide, Text,
    ''' Label3 and MSHFlexGrid1. p_Dt1 and p_Dt2 are date text placed straight into the SQL, while
    ''' cdt1 and cdt2 only feed the captions. qtype picks the filter: 3 for uncleared cheques, 2 for
    ''' cleared cheques, 1 for any clear state on the column named by DTYPE.
    ''' </summary>
    Public Sub SK_VoucherReportCheque(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal DTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' A runtime error anywhere in this routine does not leave it. This includes an
        ' ArgumentException thrown by JetDateLiteral or JetColumnName. Execution resumes at the
        ' next statement instead.
        On Error Resume Next

        Dim errlog2 As New clsPmsErrorLog
        Dim ssql As String

        Dim Pcon As New ADODB.Connection
        ' This single connection serves both the main UNION query and every per-row bank lookup.
        ' It is closed only at the end of the routine.
        Pcon.Open(constring)
        Dim KeyNo As Integer

        Dim rs As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset

        Dim Grow As Integer
        Dim pgb1 As Integer

        ' LetterFormat 0 shows the form. Any other value fills the same grid while the form stays
        ' hidden.
        If LetterFormat = 0 Then

            myform.Show()

        Else

            myform.Hide()

        End If

        ' A new Font is built from Label3's current name and size, because a font's style cannot
        ' be changed in place. This makes the caption bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Cheque Issue / Receipt Detail From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
        myform.Text = "|| Cheque Issue / Receipt Detail (Accounts Special) ||"

        With myform

            ' The grid starts with row 0 as the header row plus two more rows. The first section
            ' header lands in row 2, as traced at the section-break code below.
            .MSHFlexGrid1.Rows = 3

            .MSHFlexGrid1.Cols = 11

            .MSHFlexGrid1.TextMatrix(0, 0) = "VOUCHER NO"
            .MSHFlexGrid1.ColWidth(0) = 2000
            ' MSHFlexGrid alignment 1 is left-centre and 7 is right-centre. Text columns use 1 and
            ' the two amount columns use 7.
            .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1

            .MSHFlexGrid1.TextMatrix(0, 1) = "MDATE"
            .MSHFlexGrid1.ColWidth(1) = 1100
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.ColAlignment(1) = 1

            .MSHFlexGrid1.TextMatrix(0, 2) = "CHQ NO"
            .MSHFlexGrid1.ColWidth(2) = 2000
            .MSHFlexGrid1.ColAlignment(2) = 1
            .MSHFlexGrid1.ColAlignmentFixed(2) = 1

            .MSHFlexGrid1.TextMatrix(0, 3) = "CHQ DATE"
            .MSHFlexGrid1.ColWidth(3) = 1100
            .MSHFlexGrid1.ColAlignment(3) = 1
            .MSHFlexGrid1.ColAlignmentFixed(3) = 1

            .MSHFlexGrid1.TextMatrix(0, 4) = "DR AMT"
            .MSHFlexGrid1.ColWidth(4) = 1500
            .MSHFlexGrid1.ColAlignment(4) = 7
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7

            .MSHFlexGrid1.TextMatrix(0, 5) = "CR AMT"
            .MSHFlexGrid1.ColWidth(5) = 1500
            .MSHFlexGrid1.ColAlignment(5) = 7
            .MSHFlexGrid1.ColAlignmentFixed(5) = 7

            .MSHFlexGrid1.TextMatrix(0, 6) = "PARTY"
            .MSHFlexGrid1.ColWidth(6) = 2500
            .MSHFlexGrid1.ColAlignment(6) = 1
            .MSHFlexGrid1.ColAlignmentFixed(6) = 1

            .MSHFlexGrid1.TextMatrix(0, 7) = "C DATE"
            .MSHFlexGrid1.ColWidth(7) = 1100
            .MSHFlexGrid1.ColAlignmentFixed(7) = 1
            .MSHFlexGrid1.ColAlignment(7) = 1

            .MSHFlexGrid1.TextMatrix(0, 8) = "ISSUED BANK"
            .MSHFlexGrid1.ColWidth(8) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(8) = 1
            .MSHFlexGrid1.ColAlignment(8) = 1


            .MSHFlexGrid1.TextMatrix(0, 9) = "DEPOSITED BANK"
            .MSHFlexGrid1.ColWidth(9) = 1800
            .MSHFlexGrid1.ColAlignmentFixed(9) = 1
            .MSHFlexGrid1.ColAlignment(9) = 1


            .MSHFlexGrid1.TextMatrix(0, 10) = "MOP DATE"
            .MSHFlexGrid1.ColWidth(10) = 1100
            .MSHFlexGrid1.ColAlignmentFixed(10) = 1
            .MSHFlexGrid1.ColAlignment(10) = 1


            ' Grow starts at 1 here. The first section break relies on this value while tot_count
            ' is still 0.
            .MSHFlexGrid1.row = .MSHFlexGrid1.row + 1
            Grow = Grow + 1

            Dim drtotal As Double, i As Integer
            Dim ssql1 As String
            Dim ssql2 As String
            Dim ssql3 As String
            Dim ssql4 As String, mstr As String, npart As String
            Dim totinv As Integer, Frm1 As Object
            Dim NoOfRec As Integer, PX As Integer
            Dim PR As Long
            Dim Recount1 As Long
            Dim Vsubtype As String
            Dim vmtype As String, Ssql6 As String, Sstr1 As String
            Dim tottotal As Double, vtype As String, X1 As Long, Shostname As String, cnp As Integer
            Dim i1 As Integer, tot_cramt As Double, tot_dramt As Double, grtot_dramt As Double, grtot_cramt As Double
            Dim tot_count As Integer, grtot_count As Integer, Vmno As String, sType As String, sFormType As String



            Dim a_dtpicker1 As String, a_dtpicker2 As String, vouch_type As String, sll_btype As Integer
            Dim sstr2 As String, Bssql1 As String, Bssql2 As String, Bssql3 As String, Bssql4 As String, Bssql5 As String
            Dim Chqtyp As String, Repno As String

            tottotal = 0#
            tot_count = 0

            ' Every branch of the query drops rows whose Mop equals "C" through the Mop <> 'C'
            ' clause.
            Vsubtype = "C"
            ' vmtype is a String, so it becomes "0". No Type1 label equals "0", so the first
            ' record always starts a new section.
            vmtype = 0

            ' This is spliced into an IN (...) list. Journal and multi-voucher rows therefore
            ' accept parties of account type 1 or 2.
            Chqtyp = "'1','2'"

            Dim sDt1 As String, sDt2 As String, sDtCol As String
            ' The strings come back wrapped in # so Jet reads them as date literals in BETWEEN.
            ' The text must be in a form Jet parses as a date.
            sDt1 = JetDateLiteral(p_Dt1)
            sDt2 = JetDateLiteral(p_Dt2)

            ' Type2 'A' to 'D' gives each source a fixed sort key, and Type1 gives its section
            ' heading. Money receipts keep only parties of account type 1 and vouchers only type
            ' 2. qtype 3 filters on Mopdate and keeps rows with no cleardate.
            If qtype = 3 Then

                ' Detail lines are summed per voucher, cheque, party, account type, clear date and
                ' mopbank. A voucher posting the same party twice under one acctype therefore
                ' yields one row.
                Bssql1 = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank " & _
                  "From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno " & _
                  "Where [Money].Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '1' And [Money].Mopdate Between " & sDt1 & " And " & sDt2 & " And [Money].cleardate is Null " & _
                  "Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"

                Bssql2 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate as cleardate,mopbank " & _
                  "From Voucher INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno " & _
                  "Where Voucher.Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '2' And Voucher.Mopdate Between " & sDt1 & " And " & sDt2 & " And Voucher.cleardate is Null " & _
                  "Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"

                Bssql3 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,Journaldetail.acctype As Acctype, " & _
                  "Sum(Journaldetail.Dramount) As Dramount,Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank " & _
                  "From Journal INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno " & _
                  "Where Journal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And Journal.Mopdate Between " & sDt1 & " And " & sDt2 & " And Journal.cleardate is Null " & _
                  "Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"

                ' Multi vouchers have no Type column. Their Vchno is the bare Mno, which is why
                ' the bank lookup for 'D' matches on Mno alone.
                Bssql4 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,MJournaldetail.acctype As Acctype, " & _
                                "Sum(MJournaldetail.Dramount) As Dramount,Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank " & _
                                "From MJournal INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail.Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno " & _
                                "Where MJournal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And MJournal.Mopdate Between " & sDt1 & " And " & sDt2 & " And MJournal.cleardate is Null " & _
                                "Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"



            ElseIf qtype = 2 Then

                ' This branch has the same four selects as qtype 3, but it keeps only rows whose
                ' cleardate is set.
                Bssql1 = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank " & _
                "From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno " & _
                "Where [Money].Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '1' And [Money].Mopdate Between " & sDt1 & " And " & sDt2 & " And [Money].cleardate is not Null " & _
                "Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"

                Bssql2 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate,mopbank " & _
                "From Voucher INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno " & _
                "Where Voucher.Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '2' And Voucher.Mopdate Between " & sDt1 & " And " & sDt2 & " And Voucher.cleardate is not Null " & _
                "Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"

                ' Here the cleardate column carries its alias, but a UNION takes column names from
                ' the first SELECT (Bssql1). That is why rs.Fields("cleardate") resolves for every
                ' section.
                Bssql3 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,Journaldetail.acctype As Acctype, " & _
                "Sum(Journaldetail.Dramount) As Dramount,Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank " & _
                "From Journal INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno " & _
                "Where Journal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And Journal.Mopdate Between " & sDt1 & " And " & sDt2 & " And Journal.cleardate is not  Null " & _
                "Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"

                Bssql4 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,MJournaldetail.acctype As Acctype, " & _
                              "Sum(MJournaldetail.Dramount) As Dramount,Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank " & _
                              "From MJournal INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail.Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno " & _
                              "Where MJournal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And MJournal.Mopdate Between " & sDt1 & " And " & sDt2 & " And MJournal.cleardate is not  Null " & _
                              "Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"


            ElseIf qtype = 1 Then

                ' DTYPE names the date column to filter on, for example Mdate or Mopdate. It is
                ' bracketed and checked by JetColumnName, and the same column is used in all four
                ' tables. No cleardate condition is applied here.
                sDtCol = JetColumnName(DTYPE)

                Bssql1 = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank " & _
                          "From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno " & _
                          "Where [Money].Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '1' And [Money]." & sDtCol & " Between " & sDt1 & " And " & sDt2 & "  " & _
                          "Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"

                Bssql2 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate,mopbank " & _
                         "From Voucher INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno " & _
                         "Where Voucher.Mop <> '" & Vsubtype & "' And Val(party.accounttype) = '2' And Voucher." & sDtCol & " Between " & sDt1 & " And " & sDt2 & "  " & _
                         "Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"

                Bssql3 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,Journaldetail.acctype As Acctype, " & _
                         "Sum(Journaldetail.Dramount) As Dramount,Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank " & _
                         "From Journal INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno " & _
                         "Where Journal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And Journal." & sDtCol & " Between " & sDt1 & " And " & sDt2 & "  " & _
                         "Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"


                Bssql4 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,MJournaldetail.acctype As Acctype, " & _
                           "Sum(MJournaldetail.Dramount) As Dramount,Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank " & _
                           "From MJournal INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail.Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno " & _
                           "Where MJournal.Mop <> '" & Vsubtype & "' And Val(party.accounttype) in (" & Chqtyp & ") And MJournal." & sDtCol & " Between " & sDt1 & " And " & sDt2 & "  " & _
                           "Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"

            End If

            ' UNION without ALL also removes rows that are identical across all columns. Sorting
            ' by Type2 first keeps each source contiguous, which the section-break logic depends
            ' on. Within a section, rows are ordered by voucher date and number, then cheque date
            ' and number, then acctype.
            ssql = Bssql1 & " UNION " & Bssql2 & " UNION " & Bssql3 & " UNION " & Bssql4 & "  Order By Type2,Vchdate,Vchno,Chqdate,Chqno,acctype"

            rs = Nothing
            rs = New ADODB.Recordset
            ' A static cursor is opened so RecordCount returns the real row count instead of -1.
            rs.Open(ssql, Pcon, ADODB.CursorTypeEnum.adOpenStatic)
            Recount1 = rs.RecordCount
            ' AbsolutePosition is 1 when the recordset sits on its first row. That value decides
            ' whether the progress display is started.
            PX = rs.AbsolutePosition
            PR = PX

            Dim stitle As String
            stitle = "Cheque Issue Detail From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
            ' With results, the progress display is set up and its handle is kept in pgb1.
            ' Otherwise pmsProcessStatus is asked with pgb1 still 0, and a True answer ends the
            ' routine here.
            If Val(PR) = 1 Then
                pgb1 = pmsSetProcess("Please Wait !!! Preparing Report.....", stitle)

            ElseIf pmsProcessStatus(pgb1, "") = True Then
                Exit Sub
            End If


            Dim stitle2 As String
            stitle2 = "Gathering Information....."



            ' With no rows, the loop and both totals are skipped. The grid keeps only its header
            ' and the trailing empty row.
            If Val(Recount1) > 0 Then

                PR = rs.RecordCount

                Do While rs.EOF = False
                    vtype = rs.Fields("Type1").Value

                    ' A change in Type1 closes the previous section and opens the next one.
                    ' Because the rows are sorted by Type2, each source appears as one block.
                    If vtype <> vmtype Then

                        ' A subtotal is written only when the finished section had more than one
                        ' row. A single-row section gets none.
                        If Val(tot_count) > 1 Then

                            Grow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Grow + 1
                            .MSHFlexGrid1.row = Grow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.TextMatrix(Grow, 0) = "TOTAL : "


                            .MSHFlexGrid1.row = Grow
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.TextMatrix(Grow, 4) = Format$(Val(tot_dramt), "########0.00")

                            .MSHFlexGrid1.row = Grow
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.TextMatrix(Grow, 5) = Format$(Val(tot_cramt), "########0.00")

                        End If

                        ' On the first section tot_count is 0 and Grow is still 1, so Rows goes 3
                        ' to 2 to 3 and the heading lands in row 2, leaving row 1 blank. Later,
                        ' with Rows at 10, the heading goes to row 11 and row 10 stays blank as a
                        ' separator.
                        If Val(tot_count) > 0 Then
                            Grow = .MSHFlexGrid1.Rows
                        End If

                        .MSHFlexGrid1.Rows = Grow + 1
                        Grow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Grow + 1


                        ' The section heading is the Type1 label in column 0, and only that cell
                        ' is painted yellow.
                        .MSHFlexGrid1.TextMatrix(Grow, 0) = rs.Fields("Type1").Value

                        .MSHFlexGrid1.Row = Grow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        tot_count = 0
                        ' grtot_count counts sections, not rows. The grand total is shown only
                        ' when more than one section appears.
                        grtot_count = grtot_count + 1

                        tot_cramt = 0
                        tot_dramt = 0

                    End If
                    vmtype = rs.Fields("Type1").Value

                    ' Each record appends one row at the current end of the grid.
                    Grow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Grow + 1
                    .MSHFlexGrid1.TextMatrix(Grow, 0) = rs.Fields("Vchno").Value

                    .MSHFlexGrid1.TextMatrix(Grow, 1) = Format$(rs.Fields("Vchdate").Value, "dd/MM/yy")
                    ' A Null Chqno makes this comparison false, so the cell is left empty.
                    If rs.Fields("Chqno").Value <> "" Then
                        .MSHFlexGrid1.TextMatrix(Grow, 2) = rs.Fields("Chqno").Value
                    End If

                    If Not IsDBNull(rs.Fields("Chqdate").Value) Then
                        .MSHFlexGrid1.TextMatrix(Grow, 3) = Format$(rs.Fields("Chqdate").Value, "dd/MM/yy")
                    End If

                    .MSHFlexGrid1.TextMatrix(Grow, 4) = Format$(rs.Fields("Dramount").Value, "########0.00")

                    ' The totals add the formatted cell text back through Val, so they sum
                    ' two-decimal rounded values. For example, 1234.567 is shown as 1234.57 and
                    ' 1234.57 is added.
                    tot_dramt = Val(tot_dramt) + Val(.MSHFlexGrid1.TextMatrix(Grow, 4))

                    grtot_dramt = Val(grtot_dramt) + Val(.MSHFlexGrid1.TextMatrix(Grow, 4))

                    .MSHFlexGrid1.TextMatrix(Grow, 5) = Format$(rs.Fields("Cramount").Value, "########0.00")

                    tot_cramt = Val(tot_cramt) + Val(.MSHFlexGrid1.TextMatrix(Grow, 5))

                    grtot_cramt = Val(grtot_cramt) + Val(.MSHFlexGrid1.TextMatrix(Grow, 5))


                    .MSHFlexGrid1.TextMatrix(Grow, 6) = rs.Fields("Party").Value

                    ' Column 7 shows the clear date only when one is set. Under qtype 3 it is
                    ' always empty.
                    If Not IsDBNull(rs.Fields("cleardate").Value) Then
                        .MSHFlexGrid1.TextMatrix(Grow, 7) = Format$(rs.Fields("cleardate").Value, "dd/MM/yy")
                    End If

                    If Not IsDBNull(rs.Fields("MOPBANK").Value) Then
                        .MSHFlexGrid1.TextMatrix(Grow, 8) = rs.Fields("MOPBANK").Value
                    End If


                    ' The depositing bank is the party with accounttype 17 posted on the same
                    ' voucher. The voucher is matched on the text Type + '-' + Mno (Mno alone for
                    ' multi vouchers), with single quotes in the number doubled.
                    If rs.Fields("TYPE2").Value = "A" Then

                        ' Appending "" turns a Null voucher number into an empty string before
                        ' quotes are doubled.
                        ssql1 = "SELECT party.pname, party.pcode FROM (party INNER JOIN moneydetail ON party.pcode = moneydetail.pcode)INNER JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO WHERE party.accounttype=17 and " &
                                "[Money].Type + '-' + [Money].Mno='" & Replace(rs.Fields("VCHNO").Value & "", "'", "''") & "'"

                    ElseIf rs.Fields("TYPE2").Value = "B" Then

                        ssql1 = "SELECT party.pname, party.pcode FROM (party INNER JOIN VOUCHERdetail ON party.pcode = VOUCHERdetail.pcode)INNER JOIN VOUCHER ON VOUCHER.MNO=voucherDETAIL.MNO WHERE party.accounttype=17 and " &
                                "VOUCHER.Type + '-' + VOUCHER.Mno='" & Replace(rs.Fields("VCHNO").Value & "", "'", "''") & "'"

                    ElseIf rs.Fields("TYPE2").Value = "C" Then

                        ssql1 = "SELECT party.pname, party.pcode FROM (party INNER JOIN JOURNALdetail ON party.pcode = JOURNALdetail.pcode)INNER JOIN JOURNAL ON JOURNAL.MNO=journalDETAIL.MNO WHERE party.accounttype=17 and " &
                                "JOURNAL.Type + '-' + JOURNAL.Mno='" & Replace(rs.Fields("VCHNO").Value & "", "'", "''") & "'"

                    ElseIf rs.Fields("TYPE2").Value = "D" Then

                        ssql1 = "SELECT party.pname, party.pcode FROM (party INNER JOIN MJOURNALdetail ON party.pcode = MJOURNALdetail.pcode)INNER JOIN MJOURNAL ON MJOURNAL.MNO=mjournalDETAIL.MNO WHERE party.accounttype=17 and " &
                                "MJOURNAL.Mno='" & Replace(rs.Fields("VCHNO").Value & "", "'", "''") & "'"
                    End If


                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' Rs1 is rebuilt for every record. Only one lookup recordset is open at a
                    ' time, alongside rs on the same connection.
                    Rs1.Open(ssql1, Pcon, ADODB.CursorTypeEnum.adOpenStatic)


                    ' When several account-type-17 parties are posted on the voucher, only the
                    ' first row returned is shown. When none are posted, column 9 stays blank.
                    If Rs1.RecordCount > 0 Then


                        Rs1.MoveFirst()
                        .MSHFlexGrid1.TextMatrix(Grow, 9) = Rs1.Fields("Pname").Value

                    End If

                    ' Rs1 is closed before the next record so its lookup does not stay open across
                    ' iterations.
                    If Not IsNothing(Rs1) Then
                        If Rs1.State = ADODB.ObjectStateEnum.adStateOpen Then Rs1.Close()
                        Rs1 = Nothing
                    End If


                    ' MOP DATE repeats the cheque date already shown in column 3, again only when
                    ' it is not Null.
                    If Not IsDBNull(rs.Fields("Chqdate").Value) Then
                        .MSHFlexGrid1.TextMatrix(Grow, 10) = Format$(rs.Fields("Chqdate").Value, "dd/MM/yy")
                    End If

                    ' tot_count drives both the subtotal check and the blank-row placement at the
                    ' next section break.
                    tot_count = tot_count + 1
                    rs.MoveNext()
                Loop

                ' The last section is closed here, because the loop only writes a subtotal when a
                ' following section begins.
                If Val(tot_count) > 1 Then

                    Grow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Grow + 1
                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.TextMatrix(Grow, 0) = "TOTAL : "

                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.TextMatrix(Grow, 4) = Format$(Val(tot_dramt), "########0.00")

                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.TextMatrix(Grow, 5) = Format$(Val(tot_cramt), "########0.00")

                End If


                ' One blank row is skipped before the grand total. Its label cell and both amount
                ' cells are painted yellow.
                If Val(grtot_count) > 1 Then

                    Grow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Grow + 1
                    Grow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Grow + 1
                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 0

                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    .MSHFlexGrid1.TextMatrix(Grow, 0) = "GRAND TOTAL : "


                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    .MSHFlexGrid1.TextMatrix(Grow, 4) = Format$(Val(grtot_dramt), "########0.00")


                    .MSHFlexGrid1.row = Grow
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    .MSHFlexGrid1.TextMatrix(Grow, 5) = Format$(Val(grtot_cramt), "########0.00")

                End If

            End If

            ' The main recordset is closed once the grid is filled. The connection stays open for
            ' the log call below.
            If Not IsNothing(rs) Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If

            ' One trailing empty row is appended after the data.
            Grow = .MSHFlexGrid1.Rows

            .MSHFlexGrid1.Rows = Grow + 1

            ' FixedRows 1 keeps row 0 as the header. Setting Row 1 and Col 1 places the current
            ' cell at the top of the data.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1

        End With


        ' The log entry gets the form caption and at most the first 200 characters of the
        ' date-range caption.
        Call WriteUserlog(myform.Text, Mid(CType(myform.Label3.Text, String), 1, 200), constring, LoginOperator)
        ' pgb1 is the handle from pmsSetProcess. It is still 0 when no progress display was
        ' created.
        pmsCloseProcess(pgb1)

        Pcon.Close()
        Rs1 = Nothing
        rs = Nothing
        ' A collection is forced after the ADODB references are dropped, so their COM wrappers can
        ' be cleaned up sooner.
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns caller date text into a Jet #...# literal for the BETWEEN clauses.
    ''' </summary>
    Private Shared Function JetDateLiteral(ByVal value As String) As String
        ' A # inside the value would end the literal early, so such text raises ArgumentException
        ' instead of being spliced in.
        If InStr(value, "#") > 0 Then
            Throw New ArgumentException("Invalid date value.", "value")
        End If
        Return "#" & value & "#"
    End Function

    ''' <summary>
    ''' Turns the DTYPE value into a bracketed Jet column name. CStr requires DTYPE to be
    ''' convertible to a string.
    ''' </summary>
    Private Shared Function JetColumnName(ByVal value As Object) As String
        Dim name As String = CStr(value)
        ' Any [ or ] is rejected because it could close the brackets and change the SQL around the
        ' name. For example, Mopdate becomes [Mopdate].
        If InStr(name, "[") > 0 OrElse InStr(name, "]") > 0 Then
            Throw New ArgumentException("Invalid column name.", "value")
        End If
        Return "[" & name & "]"
    End Function


End Class
