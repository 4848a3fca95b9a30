' Builds a ledger for one party code over a date range inside a form's flex grid. One ADO
' connection serves the whole report: it reads the Parameter row for number prefixes, gets an
' opening balance from ReturnBalance_p, and merges twelve transaction sources into one recordset
' sorted by date, type code and number. Each merged row becomes one grid line. That line carries a
' counter-party name from a second lookup, a running balance kept in mbal, an optional invoice
' summary, and a bracketed list of related adjustvalue entries. A totals row and a blank row close
' the block, and the function returns the grid's row count so a caller can keep appending below
' it.
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are date texts spliced straight into the SQL, p_dt11 is only handed to the
    ''' opening-balance helper, and PC is the party code every source is filtered on. myform is late
    ''' bound: it must expose MSHFlexGrid1, Label3 and Text, and a wrong member name shows up only
    ''' at run time.
    ''' </summary>
    Public Function ledger_p(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal Constring As String, Optional ByVal CRow As Long = 0) As Object
        ' From here on, any statement that raises an error is skipped and execution continues with
        ' the next one. For example, an empty name lookup or a DBNull amount leaves that grid cell
        ' unwritten instead of ending the report, so every edit below must assume failures are
        ' silent.
        On Error Resume Next

        Dim Logs As New clsPmsErrorLog
        Dim con1 As New ADODB.Connection
        ' Set before any helper runs, because ReturnBalance_p and most Sk_InvSummaryAsString_p
        ' calls below receive ADOStrcnn as their connection string.
        ADOStrcnn = Constring
        ' con1 is opened once here and is the only connection every query in this function uses.
        con1.Open(Constring)

        Dim s As String
        Dim str71 As String
        Dim Str4 As String
        Dim str8 As String
        Dim str9 As String
        Dim Str96 As String
        Dim Str10 As String
        Dim Str11 As String
        Dim str1 As String
        Dim Str12 As String
        Dim Str13 As String
        Dim Str46 As String
        Dim str41 As String
        Dim Str As String
        Dim FromTable As String
        Dim srt As String
        Dim Dt1 As Date
        Dim y As Integer
        Dim ProcRowNo As Integer
        Dim T As Integer
        Dim c As Integer
        Dim FromTableName As String
        Dim InvName As String
        Dim InvDt As String
        Dim mymatrix2 As String
        Dim Str55 As Object
        Dim bal As Double
        Dim ststr As String
        Dim AdjCount As Integer
        Dim ProcStr As String
        Dim ProcNo As Integer
        Dim InRecNo As Long

        ' DTot and CTot sum only the debit and credit amounts of rows inside the period. mbal
        ' instead starts from the opening balance, so the totals row shows period sums beside a
        ' closing balance that includes the opening figure.
        Dim DTot As Double
        Dim CTot As Double
        Dim rsed2 As New ADODB.Recordset
        Dim StrList(10) As String
        Dim rsed3 As New ADODB.Recordset
        Dim rsed4 As New ADODB.Recordset
        Dim rsed5 As New ADODB.Recordset
        Dim rsa4 As New ADODB.Recordset
        Dim rsed6 As New ADODB.Recordset
        Dim rsed7 As New ADODB.Recordset
        Dim rsed9 As New ADODB.Recordset
        Dim rsed10 As New ADODB.Recordset
        Dim rsed13 As New ADODB.Recordset
        Dim rsed20 As New ADODB.Recordset
        Dim rsed14 As New ADODB.Recordset
        Dim rsed15 As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rsed12 As New ADODB.Recordset
        Dim rsed16 As New ADODB.Recordset
        Dim rsed11 As New ADODB.Recordset
        Dim mbal As Double
        Dim rsed8 As New ADODB.Recordset
        Dim rsed1 As New ADODB.Recordset
        Dim rsed23 As New ADODB.Recordset

        ' The first Parameter row held in rsed1 supplies the toutreportword and tinreportword
        ' prefixes used in the adjustment lists. A second copy opened further down (rs1) supplies
        ' the number prefixes for column 2.
        Str = "SELECT * FROM Parameter"
        rsed1 = Nothing
        rsed1 = New ADODB.Recordset
        ' A static cursor makes RecordCount return the true row count instead of -1, which the
        ' RecordCount > 0 tests below depend on.
        rsed1.Open(Str, con1, adOpenStatic)

        s = " "

        Str = "select party.accounttype as accounttype from party where party.pcode in(" & PC & ")"
        rsa4 = Nothing
        rsa4 = New ADODB.Recordset
        rsa4.Open(Str, con1, adOpenStatic)
        c = rsa4.RecordCount

        ' Positive means a debit balance and negative a credit balance. Every posted row below
        ' adds its debit to or subtracts its credit from this same variable, so after the loop
        ' mbal is the closing balance.
        mbal = ReturnBalance_p(PC, p_dt11, Nothing, ADOStrcnn)


        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        y = 0

        ' A date literal cannot be left without a '#'
        p_Dt1 = Replace(p_Dt1, "#", "")
        ' Stripping any '#' the caller already put in lets the SQL below wrap each value in
        ' exactly one pair of '#', instead of producing '##' when the caller passed delimited
        ' text.
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' Every SELECT in the union returns the same fourteen columns in the same order, because
        ' UNION pairs columns by position, not by alias; a new source must keep this layout. The
        ' text code in the type column ('1' to '12') drives every per-row branch in the loop.
        ' Document sources like this one put a single space in the amount side they don't use.
        ' BETWEEN includes both end dates.
        FromTable = "SELECT 'Dr' as acctype, '1'as type, sale.invno AS sno, sale.invdate AS mdate, sale.gross AS dramt, ' ' AS cramt, " & _
                    "sale.remarks as remarks ,' ' as dddetail , ' ' as details , sale.pcode as pcode, " & _
                    "'' as mopno, '' as mopdate," & _
                    "' ' as moppay,' ' as mopbank " & _
                    "FROM (sale LEFT JOIN party ON party.pcode= sale.pcode) " & _
                    "where sale.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and sale.pcode = " & LTrim(Val(PC)) & ""
        ' Wholesale rows are debits with code '2'. Like sale and purchase, they carry no
        ' postinginaccount condition, while credit, debit and both transfer sources do.
        str71 = "SELECT 'Dr' as acctype,'2'as type, wholesale.invno AS sno, wholesale.invdate AS mdate, wholesale.gross AS dramt, " & _
                "' ' AS cramt, wholesale.remarks as remarks ,' ' as dddetail , ' ' as details , wholesale.pcode as pcode, " & _
                "'' as mopno, '' as mopdate," & _
                "' ' as moppay,' ' as mopbank " & _
                "FROM wholesale LEFT JOIN party ON party.pcode= wholesale.pcode " & _
                "where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and wholesale.pcode = " & LTrim(Val(PC)) & " "
        ' Credit notes are the credit side with code '3'. Only notes flagged postinginaccount =
        ' true reach the ledger.
        Str4 = "select 'Cr' as acctype, '3'as type, credit.creditno as sno, credit.creditdate as mdate,' ' as dramt, credit.gross as cramt, credit.remarks as remarks ,' ' as dddetail , ' ' as details , credit.pcode as pcode, " & _
               "'' as mopno, '' as mopdate," & _
                "' ' as moppay,' ' as mopbank " & _
                "from  credit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " and postinginaccount = true "
        str8 = "SELECT 'Dr' as acctype, '4'as type, debit.creditno AS sno, debit.creditdate AS mdate, debit.gross AS dramt, ' ' AS cramt, debit.remarks AS remarks ,' ' as dddetail , ' ' as details ,debit.pcode as pcode, " & _
               "'' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank " & _
               " from  debit where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "
        ' The remarks column here has no alias; the union takes its column names from the first
        ' SELECT, so this value still arrives as remarks by position.
        str9 = "SELECT 'Dr' as acctype,'5'as type, transferout.invno AS sno, transferout.invdate AS mdate, transferout.gross AS dramt, ' ' AS cramt, transferout.remarks ,' ' as dddetail , ' ' as details , transferout.pcode as pcode, " & _
               "'' as mopno, '' as mopdate," & _
               "' ' as moppay,' ' as mopbank" & _
               " from  transferout where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        ' For receipts (code '6'), acctype comes from each detail line, so one receipt can give
        ' both Dr and Cr lines. The left join keeps detail lines whose header is missing; their
        ' narration and mode-of-payment fields then come back as null.
        Str96 = "select moneydetail.acctype as acctype,'6' as type,moneydetail.mno as sno ,moneydetail.mdate as mdate ,moneydetail.dramount as dramt ,moneydetail.cramount as cramt ,money.narration as remarks, ' ' as dddetail , ' ' as details,moneydetail.pcode as pcode ,money.mopno as mopno,money.mopdate as mopdate, money.moppay as moppay, money.mopbank as mopbank " & _
                " from  (moneydetail left join [money] on money.mno=moneydetail.mno)" & _
                "where moneydetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and moneydetail.pcode = " & LTrim(Val(PC)) & " "
        ' Voucher lines (code '7') use IN with a single value, which acts as plain equality on
        ' pcode. Narration and mode-of-payment fields come from the voucher header.
        Str10 = "select voucherdetail.acctype as acctype,'7' as type, voucherdetail.mno as sno, voucherdetail.mdate as mdate,voucherdetail.dramount as dramt, voucherdetail.cramount as cramt , voucher.narration as remarks, ' ' as dddetail , ' ' as details , voucherdetail.pcode as pcode,voucher.mopno as mopno, voucher.mopdate as mopdate, voucher.moppay as moppay ,voucher.mopbank as mopbank" & _
                " from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode in( " & LTrim(Val(PC)) & ") " & _
                " and voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# " & _
                 " "
        ' Journal lines (code '8') follow the same detail-plus-header pattern. The pcode column
        ' has no alias but keeps its name, and the union reads it by position anyway.
        Str11 = "select journaldetail.acctype as acctype ,'8' as type, journaldetail.mno as sno,journaldetail.mdate as mdate, journaldetail.dramount as dramt , journaldetail.cramount as cramt,journal.narration as remarks,' ' as dddetail , ' ' as details,journaldetail.pcode,journal.mopno as mopno, journal.mopdate as mopdate, journal.moppay as moppay,journal.mopbank as mopbank " & _
                " from  (journaldetail left join journal on journaldetail.mno=journal.mno) " & _
                "where   journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "
        ' Footer lines (code '9') have no header table, so remarks come from the detail row itself
        ' and the mode-of-payment fields are placeholders.
        str1 = "select footerdetail.acctype as acctype,'9'as type,footerdetail.mno as sno,footerdetail.mdate as mdate, footerdetail.dramount as dramt, footerdetail.cramount as cramt, footerdetail.remarks as remarks,' ' as dddetail , ' ' as details, footerdetail.pcode as pcode , '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
                " from  footerdetail  where pcode = " & LTrim(Val(PC)) & " and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "
        Str12 = "select mjournaldetail.acctype as acctype,'10' as type, mjournaldetail.mno as sno, mjournaldetail.mdate as mdate,mjournaldetail.dramount as dramt,mjournaldetail.cramount as cramt, mjournal.narration as remarks ,' ' as dddetail , ' ' as details,mjournaldetail.pcode as pcode,mjournal.mopno as mopno,mjournal.mopdate as mopdate, mjournal.moppay as moppay, mjournal.mopbank as mopbank  " & _
                " from  (mjournaldetail left join mjournal on mjournal.mno=mjournaldetail.mno) where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "
        ' Purchases are selected by sdate but their mdate column is invdate. A purchase is
        ' therefore picked by one date yet shown and sorted in the grid by the other.
        Str13 = "select 'Cr' as acctype, '11'as type ,purchase.sno as sno,purchase.invdate as mdate,' ' as dramt, purchase.gross as cramt, purchase.remarks as remarks,' ' as dddetail , ' ' as details,purchase.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank" & _
                " from  purchase where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " "
        ' Transfer-in rows (code '12') use the same pattern: picked by sdate, shown and sorted by
        ' invdate, and limited to postinginaccount = true.
        Str46 = "select 'Cr' as acctype,'12' as type , transferin.sno as sno, transferin.invdate as mdate,' ' as dramt, transferin.gross as cramt, transferin.remarks as remarks,' ' as dddetail , ' ' as details,transferin.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank " & _
                " from  transferin where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "
        ' UNION, not UNION ALL, drops rows that match in all fourteen columns. Because type is
        ' text, rows on one date sort as '1', '10', '11', '12', '2' and so on, so a mjournal line
        ' ('10') lands between sale and wholesale lines of the same day.
        srt = FromTable & " UNION " & str71 & " UNION " & Str4 & " UNION " & str8 & " UNION " & str9 & " UNION " & Str96 & " UNION " & Str10 & " UNION " & Str11 & " UNION " & str1 & " UNION " & Str12 & " UNION " & Str13 & " UNION " & Str46 & "order by mdate,type, sno"
        rsed8 = Nothing
        rsed8 = New ADODB.Recordset
        rsed8.Open(srt, con1, adOpenStatic)
        T = rsed8.RecordCount


        ' MoveFirst is only called when rows exist, because moving on an empty recordset raises an
        ' error.
        If rsed8.RecordCount > 0 Then rsed8.MoveFirst()

        ' This second read of Parameter is the one whose first row gives the saleReportWord,
        ' toutreportword, purchasereportword and tinReportWord prefixes for column 2.
        str41 = "select * from parameter"
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(str41, con1, adOpenStatic)

        myform.Text = "LEDGER"

        Dt1 = cdt1
        bal = 0

        ' The grid's Rows count is also the index the next added row will get. For example, with
        ' Rows = 5 the new row is index 5 and Rows becomes 6, so the opening-balance line always
        ' goes below whatever the grid already holds.
        ProcRowNo = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Row and col choose the cell that cellfontbold formats, while set_TextMatrix writes by
        ' index without moving that selection. Both must therefore be set before each bold step.
        myform.MSHFlexGrid1.row = ProcRowNo
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 1, "OP BALANCE : ")

        myform.MSHFlexGrid1.row = ProcRowNo  'set row and col as textmatrix
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellfontbold = True
        ' Worked examples: mbal 1500 shows "1500.00 Dr.", and mbal -250.5 is negated to show
        ' "250.50 Cr.". The format always keeps at least one integer digit and two decimals, and a
        ' zero opening balance is labelled Dr. here.
        If mbal >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal), "########0.00") & " Dr.")
        ElseIf mbal < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal * -1), "########0.00") & " Cr.")
        End If

        ProcRowNo = ProcRowNo + 1
        ' This resets ProcRowNo to the Rows count, which is one past the opening row just written.
        ' That keeps the rule the loop relies on: at the top of each pass, ProcRowNo equals Rows.
        ProcRowNo = myform.MSHFlexGrid1.Rows
        FromTableName = " "
        InvDt = " "

        If rsed8.RecordCount > 0 Then rsed8.MoveFirst()

        ' Each pass turns one merged ledger row into one grid line and then moves to the next
        ' record.
        While rsed8.EOF = False
            ' AbsolutePosition is 1-based, so 1 marks the first record. The progress window is
            ' opened then, and every later record instead polls it for a cancel request.
            InRecNo = rsed8.AbsolutePosition
            ProcStr = " Ledger With Product Detail From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            If Val(InRecNo) = 1 Then
                ProcNo = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcStr)
            Else
                ' When pmsProcessStatus returns True the function leaves at once. Rows already
                ' written stay in the grid, no totals row is added, and the return value stays at
                ' its default.
                If pmsProcessStatus(ProcNo, "") Then
                    Exit Function
                End If
            End If

            Str13 = "Gathering Information....."

            ' Both strings are cleared for every record, so an invoice summary or adjustment list
            ' from the previous row is never shown on a row whose branch doesn't set its own.
            str8 = ""
            mymatrix2 = ""

            ' Str55 is reset to 3 on every pass. The document branches then set a fixed code that
            ' the lookup below uses as party.pcode. The receipt, journal, footer and mjournal
            ' branches set it to the row's number, which the lookup uses as mno.
            Str55 = 3
            ' By type code, this chain sets four things: the prefix in InvDt shown before the
            ' number in column 2, the table name FromTableName used for the counter-party lookup,
            ' Str55, and, for sale, wholesale, credit, debit and purchase rows, str8 as the
            ' summary text for column 9.
            If rsed8.Fields("type").Value = "1" Then
                FromTableName = "party"
                InvName = "[Money]"
                ' Prefixes come from the first Parameter row plus a dash. If saleReportWord were
                ' "INV", sale 102 would read "INV-102" in column 2.
                InvDt = rs1.Fields("saleReportWord").Value & "-"
                Str55 = 3
                str8 = Sk_InvSummaryAsString_p(rsed8.Fields("sno").Value, "sale", Nothing, ADOStrcnn)

            ElseIf rsed8.Fields("type").Value = "2" Then
                rsed23 = rsed3
                FromTableName = "party"
                InvName = "Journal"

                Str55 = 3
                str8 = Sk_InvSummaryAsString_p(rsed8.Fields("sno").Value, "sale", Nothing, "")
                InvDt = rs1.Fields("saleReportWord").Value & "-"

            ElseIf rsed8.Fields("type").Value = "3" Then

                FromTableName = "party"
                InvDt = "CDT-"

                Str55 = 7
                str8 = Sk_InvSummaryAsString_p(rsed8.Fields("sno").Value, "credit", Nothing, ADOStrcnn)

            ElseIf rsed8.Fields("type").Value = "4" Then
                FromTableName = "party"
                InvName = ""
                InvDt = "DBT-"
                Str55 = 6
                str8 = Sk_InvSummaryAsString_p(rsed8.Fields("sno").Value, "debit", Nothing, ADOStrcnn)

            ElseIf rsed8.Fields("type").Value = "5" Then
                InvDt = rs1.Fields("toutreportword").Value & "-"
                FromTableName = "Party"
                Str55 = 3
            ElseIf rsed8.Fields("type").Value = "6" Then
                ' The receipt number itself goes into Str55 so the lookup below can find the other
                ' leg of the same receipt in moneydetail by mno.
                FromTableName = "moneydetail"
                InvDt = "MRT-"
                Str55 = rsed8.Fields("sno").Value
            ElseIf rsed8.Fields("type").Value = "7" Then
                FromTableName = "voucherdetail"
                InvDt = "VHR-"
            ElseIf rsed8.Fields("type").Value = "8" Then
                FromTableName = "journaldetail"
                InvDt = "JRL-"
                Str55 = rsed8.Fields("sno").Value

            ElseIf rsed8.Fields("type").Value = "9" Then
                FromTableName = "footerdetail"
                InvDt = ""
                Str55 = rsed8.Fields("sno").Value

            ElseIf rsed8.Fields("type").Value = "10" Then
                FromTableName = "mjournaldetail"
                InvDt = " "
                Str55 = rsed8.Fields("sno").Value
            ElseIf rsed8.Fields("type").Value = "11" Then
                FromTableName = "party"
                ' Purchase rows take their prefix from purchasereportword and also get an invoice
                ' summary from the purchase table for column 9.
                InvDt = rs1.Fields("purchasereportword").Value & "-"
                Str55 = 2

                str8 = Sk_InvSummaryAsString_p(rsed8.Fields("sno").Value, "purchase", Nothing, ADOStrcnn)
            ElseIf rsed8.Fields("type").Value = "12" Then
                FromTableName = "party"
                ' Transfer-in rows take their prefix from tinReportWord; this branch makes no
                ' summary call, so column 9 stays empty for them.
                InvDt = rs1.Fields("tinReportWord").Value & "-"
                Str55 = 2

            End If

            ' One grid row is added per record, and it is written at ProcRowNo, which is now the
            ' last row index.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' Column 0 shows the row's mdate as two-digit day, month and year.
            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 0, VB.Format(rsed8.Fields("mdate").Value, "dd/MM/yy"))
            If rsed8.Fields("type").Value <> "1" Or _
                rsed8.Fields("type").Value <> "2" Or _
                rsed8.Fields("type").Value <> "3" Or _
                rsed8.Fields("type").Value <> "4" Or _
                rsed8.Fields("type").Value <> "11" Or _
                rsed8.Fields("type").Value <> "12" Or _
                rsed8.Fields("type").Value <> "5" Then
                ' Column 2 joins the prefix and the left-trimmed number. For example, a receipt
                ' numbered 17 shows as "MRT-17", and a journal as "JRL-" followed by its number.
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 2, InvDt & LTrim(rsed8.Fields("sno").Value))
            Else

                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 2, rsed8.Fields("type").Value & "-" & LTrim(rsed8.Fields("sno").Value))
            End If
            ' acctype is compared in upper case, so "Dr" and "DR" both take the debit branch. A
            ' debit row names the party on the credit side of the same entry.
            If UCase(rsed8.Fields("acctype").Value) = "DR" Then

                ' For the seven document codes, the name comes straight from party by pcode Str55.
                ' For every other code, it comes from the detail table named in FromTableName
                ' joined to party, keeping only legs of the same mno with the opposite acctype,
                ' ordered by autoinc.
                If rsed8.Fields("type").Value = "1" Or rsed8.Fields("type").Value = "2" Or rsed8.Fields("type").Value = "3" Or rsed8.Fields("type").Value = "4" Or rsed8.Fields("type").Value = "11" Or rsed8.Fields("type").Value = "12" Or rsed8.Fields("type").Value = "5" Then
                    srt = "select party.pname as p2str, party.pcode as pcode from party where party.pcode = " & LTrim(Str55) & " "
                Else
                    ' FromTableName is spliced in as a table name, so it must be one of the detail
                    ' tables set in the branch chain above. mno is compared as quoted text with
                    ' any single quote doubled.
                    srt = "select " & FromTableName & ".pcode,party.pname as p2str from  " & FromTableName & " inner join party on " & FromTableName & ".pcode = party.pcode where mno ='" & Replace(LTrim(Str55), "'", "''") & "' and ucase(acctype) = 'CR' order by autoinc "
                End If
                rsed12 = Nothing
                rsed12 = New ADODB.Recordset
                ' Only the current record after Open is read, so when several opposite legs exist
                ' the first by autoinc supplies the name. If none exists, reading p2str fails and
                ' column 1 is skipped for this row.
                rsed12.Open(srt, con1, adOpenStatic)

                ' Column 1 shows "To" with the counter-party name and the row amount in brackets,
                ' for example "To Cash(500)". Column 4 is cleared because a debit row has no
                ' credit amount.
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 1, "To " + rsed12.Fields("p2str").Value & "(" & (rsed8.Fields("dramt").Value) & ")")
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 4, "") 'THE NARRATION
                ' The debit amount is added to both the period debit total and the running
                ' balance, and is shown unformatted in column 3.
                DTot = DTot + rsed8.Fields("dramt").Value
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 3, rsed8.Fields("dramt").Value)
                mbal = mbal + rsed8.Fields("dramt").Value
                ' State 1 means open. The recordset is closed and released so the next record
                ' opens a fresh one.
                If Not (IsNothing(rsed12)) Then
                    If rsed12.State = 1 Then rsed12.Close()
                    rsed12 = Nothing
                End If
            Else
                ' A credit row mirrors the debit case: the name comes from the debit leg, column 1
                ' reads "By name(amount)", the amount goes to column 4, and it is subtracted from
                ' mbal. A row whose acctype is neither Dr nor Cr leaves columns 1, 3 and 4 empty
                ' and mbal unchanged.
                If UCase(rsed8.Fields("acctype").Value) = "CR" Then
                    If rsed8.Fields("type").Value = "1" Or rsed8.Fields("type").Value = "2" Or rsed8.Fields("type").Value = "3" Or rsed8.Fields("type").Value = "4" Or rsed8.Fields("type").Value = "11" Or rsed8.Fields("type").Value = "12" Or rsed8.Fields("type").Value = "5" Then
                        srt = "select party.pcode as pcode,party.pname as p2str from  party where party.pcode =" & LTrim(Str55) & " "

                    Else
                        srt = "select " & FromTableName & ".pcode,party.pname as p2str from  " & FromTableName & " inner join party on " & FromTableName & ".pcode = party.pcode where mno ='" & Replace(LTrim(Str55), "'", "''") & "' and ucase(acctype) = 'DR' order by autoinc "

                    End If
                    rsed12 = Nothing
                    rsed12 = New ADODB.Recordset
                    rsed12.Open(srt, con1, adOpenStatic)

                    myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 1, "By " + rsed12.Fields("p2str").Value & "(" & rsed8.Fields("cramt").Value & ")")
                    myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 4, rsed8.Fields("cramt").Value)
                    CTot = CTot + (rsed8.Fields("cramt").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 3, "")
                    ' Worked example: opening 1000 Dr., then a debit of 500 gives 1500, then a
                    ' credit of 2000 gives -500, which column 5 shows as "500.00 Cr.".
                    mbal = mbal - rsed8.Fields("cramt").Value
                    If Not (IsNothing(rsed12)) Then
                        If rsed12.State = 1 Then rsed12.Close()
                        rsed12 = Nothing
                    End If
                End If
            End If

            ' Column 5 holds the balance after this row. Unlike the opening row, an exact zero
            ' here takes the Cr. branch and prints "0.00 Cr.".
            If mbal > 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal), "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal * -1), "########0.00") & " Cr.")
            End If


            'remarks
            If Not IsDBNull(rsed8.Fields("remarks").Value) Then
                ' Remarks are copied only when not DBNull; otherwise column 6 keeps whatever it
                ' held before.
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 6, rsed8.Fields("remarks").Value)
            End If
            ' Column 8 is filled only when both mopno and mopdate are non-null. It shows the
            ' trimmed number, the date, the pay field and the bank field separated by commas, for
            ' example "No. 778 Dt.<mopdate>, <moppay>, <mopbank>".
            If Not IsDBNull(rsed8.Fields("mopno").Value) Then
                If Not IsDBNull(rsed8.Fields("mopdate").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 8, "No. " & LTrim(RTrim(rsed8.Fields("mopno").Value)) & " Dt." & rsed8.Fields("mopdate").Value & ", " & LTrim(RTrim(rsed8.Fields("moppay").Value)) & ", " & LTrim(RTrim(rsed8.Fields("mopbank").Value)))
                End If
            End If

            ' Column 9 gets the summary text built in the branch chain, or nothing for types that
            ' make no summary call.
            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 9, str8)

            ' AdjCount counts how many adjustvalue queries returned at least one row, not how many
            ' rows they returned. Column 7 is written only when it is above zero.
            AdjCount = 0
            ' For receipts (code '6'), three lookups match adjustvalue.fromno against the receipt
            ' number for type 15 with totype Distribution, Opening and TransferOut, listing tono.
            ' A fourth lookup matches tono against the receipt for type 11, listing fromno.
            If rsed8.Fields("type").Value = "6" Then

                ' The opening bracket is closed at the end of the row only if some lookup found
                ' rows.
                mymatrix2 = "("

                ' The number is quoted as text with single quotes doubled, so a quote inside sno
                ' cannot end the SQL literal early.
                ststr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Distribution' and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        ' The query already limits rows to type 15, so every row gets the SALE/
                        ' prefix. Worked example: tono 45 with amount "1200.00" and tono 46 with
                        ' amount 300 give "(SALE/45, Amt.1200,SALE/46, Amt.300,", because Val
                        ' turns "1200.00" into 1200 and CStr prints it without decimals.
                        If rsed11.Fields("type").Value = 15 Then
                            mymatrix2 = mymatrix2 + "" + "SALE/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR OPENING
                ststr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Opening' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 15 Then
                            ' Opening adjustments of the receipt are labelled OPS/ and appended to
                            ' the same running string after any distribution entries.
                            mymatrix2 = mymatrix2 + "" + "OPS/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR TRANSFER OUT
                ststr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'TransferOut' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 15 Then
                            ' The transfer-out label comes from toutreportword in the first
                            ' Parameter row rather than from a fixed text.
                            mymatrix2 = mymatrix2 + "" + rsed1.Fields("toutreportword").Value + "/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR SALE
                ststr = "select adjustvalue.* from  adjustvalue where (type = 11) " & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                ' This lookup runs the other way: rows whose tono is this receipt, each listed by
                ' its fromno with a SALE/ label.
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 11 Then
                            mymatrix2 = mymatrix2 + "" + "SALE/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If

                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

            ElseIf rsed8.Fields("type").Value = "7" Then

                'FOR PURCHASE
                ststr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Purchase' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                ' For vouchers (code '7'), four type 4 lookups on fromno cover Purchase,
                ' TransferIn, Journal and Opening, labelled PUR/, the tinreportword prefix, JRL/
                ' and OPUR/. The list here grows from the empty string set at the top of the loop.
                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 4 Then
                            mymatrix2 = mymatrix2 + "" + "PUR/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If

                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR TRANSFER IN
                ststr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'TransferIn' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 4 Then
                            mymatrix2 = mymatrix2 + "" + rsed1.Fields("tinreportword").Value + "/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR JOURNAL VOUCHER
                ststr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Journal' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 4 Then
                            mymatrix2 = mymatrix2 + "" + "JRL/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'opening
                ststr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Opening' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 4 Then
                            mymatrix2 = mymatrix2 + "" + "OPUR/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If

                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

            ElseIf rsed8.Fields("type").Value = "8" Then

                'FOR PURCHASE
                ststr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Purchase' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                ' For journals (code '8'), type 21 lookups on fromno cover Purchase, TransferIn,
                ' OpeningCR, CreditNote and Journal. Type 20 lookups cover Distribution, Opening
                ' and TransferOut. A final type 4 Journal lookup matches on tono.
                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            mymatrix2 = mymatrix2 + "" + "PUR/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'FOR TRANSFER IN
                ststr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'TransferIn' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            mymatrix2 = mymatrix2 + "" + rsed1.Fields("tinreportword").Value + "/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'opening CR
                ststr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'OpeningCR' " & _
                        "and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            ' OpeningCR entries get the OCR/ label, and entries from the
                            ' CreditNote lookup below get CDT/.
                            mymatrix2 = mymatrix2 + "" + "OCR/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'credit note
                ststr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'CreditNote' " & _
                        "and fromno in ('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            mymatrix2 = mymatrix2 + "" + "CDT/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'journal
                ststr = "select adjustvalue.*" & _
                        " from  adjustvalue" & _
                        " where (type = 21 )" & _
                        " and totype = 'Journal'" & _
                        " and fromno in ('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            mymatrix2 = mymatrix2 + "" + "JRL/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'distribution
                ststr = "select adjustvalue.*" & _
                        " from  adjustvalue" & _
                        " where (type = 20 )" & _
                        " and totype = 'Distribution'" & _
                        " and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 20 Then
                            mymatrix2 = mymatrix2 + "" + "SALE/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
                'opening

                ststr = "select adjustvalue.*" & _
                        " from  adjustvalue" & _
                        " where type = 20 " & _
                        " and totype = 'Opening'" & _
                        " and fromno in ('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 20 Then
                            ' Type 20 Opening entries are labelled O-Dist/, which separates them
                            ' from the type 20 Distribution entries labelled SALE/ above.
                            mymatrix2 = mymatrix2 + "" + "O-Dist/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'transfer out
                ststr = "select adjustvalue.*" & _
                        " from  adjustvalue" & _
                        " where (type = 20 )" & _
                        " and totype = 'TransferOut'" & _
                        " and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False

                        If rsed11.Fields("type").Value = 20 Then
                            mymatrix2 = mymatrix2 + "" + rsed1.Fields("toutreportword").Value + "/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

                'JOURNAL OR MJournal
                ststr = "select tono,amount,type,totype from  adjustvalue where (type = 4) " & _
                        " and totype = 'Journal'" & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)

                ' Unlike the other journal lookups, this one finds type 4 rows whose tono equals
                ' the journal number and labels them VHR/.
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 4 Then
                            mymatrix2 = mymatrix2 + "" + "VHR/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If


            ElseIf rsed8.Fields("type").Value = "12" Then

                ststr = "select adjustvalue.* from  adjustvalue where type = 4 and totype = 'Purchase'" & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                ' For transfer-in rows (code '12'), Purchase adjustments whose tono is this number
                ' are listed by fromno. The VHR/ label is added once before the loop instead of
                ' once per row.
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    mymatrix2 = mymatrix2 & "VHR/"
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
                ststr = "select adjustvalue.* from  adjustvalue where type = 21" & _
                        " and totype = 'Purchase' and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    mymatrix2 = "JRL/"
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

            ElseIf rsed8.Fields("type").Value = "1" Then

                ' For sale rows (code '1'), adjustments from this sale of type 1 are labelled OCR/
                ' when totype is Credit and CDT/ otherwise, and those of type 11 are labelled
                ' MRT/. tono passes through Val then CStr, so "0045" prints as 45 and non-numeric
                ' text prints as 0.
                ststr = "select adjustvalue.* from  adjustvalue where " & _
                        "(type = 1 or type = 11) and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"
                mymatrix2 = "("

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 1 Then
                            If rsed11.Fields("totype").Value = "Credit" Then
                                mymatrix2 = mymatrix2 & "OCR/"
                            Else
                                mymatrix2 = mymatrix2 & "CDT/"
                            End If
                        ElseIf rsed11.Fields("type").Value = 11 Then
                            mymatrix2 = mymatrix2 & "MRT/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(CStr(Val(rsed11.Fields("tono").Value)))) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
                ' The second sale lookup finds Distribution adjustments whose tono is this sale.
                ' Each is listed by fromno and labelled CDT/ for type 3, MRT/ for type 15 and JRL/
                ' for type 20.
                ststr = "select adjustvalue.* from  adjustvalue where (type = 3 or type = 20 or type = 15)" & _
                        " and totype = 'Distribution'" & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False

                        If rsed11.Fields("type").Value = 3 Then
                            mymatrix2 = mymatrix2 & "CDT/"
                        Else
                            If rsed11.Fields("type").Value = 15 Then
                                mymatrix2 = mymatrix2 & "MRT/"
                            Else
                                If rsed11.Fields("type").Value = 20 Then
                                    mymatrix2 = mymatrix2 & "JRL/"
                                End If
                            End If
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If

            ElseIf rsed8.Fields("type").Value = "2" Then
                mymatrix2 = "("
                ' For wholesale rows (code '2'), type 1 adjustments whose tono is this number are
                ' listed by fromno with a SALE/ label.
                ststr = "select adjustvalue.* from  adjustvalue where type = 1" & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 1 Then
                            mymatrix2 = mymatrix2 & "SALE/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
            ElseIf rsed8.Fields("type").Value = "3" Then
                ' For credit rows (code '3'), type 21 CreditNote adjustments pointing at this note
                ' by tono are listed by fromno with a JRL/ label.
                ststr = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'CreditNote'" & _
                        " and tono in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 21 Then
                            mymatrix2 = mymatrix2 & "JRL/"
                        End If
                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("fromno").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
            ElseIf rsed8.Fields("type").Value = "4" Then
                ' For debit rows (code '4'), type 3 Distribution adjustments from this note are
                ' listed by tono with a SALE/ label.
                ststr = "select adjustvalue.* from  adjustvalue where (type = 3)" & _
                        " and totype = 'Distribution'" & _
                        " and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 3 Then
                            mymatrix2 = mymatrix2 & "SALE/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
            ElseIf rsed8.Fields("type").Value = "4" Then
                ststr = "select adjustvalue.* from  adjustvalue where (type = 3)" & _
                        " and totype = 'TransferOut'" & _
                        " and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 3 Then
                            mymatrix2 = mymatrix2 + "" + rsed1.Fields("toutreportword").Value + "/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
            ElseIf rsed8.Fields("type").Value = " 3" Then
                'opening
                ststr = "select adjustvalue.* from  adjustvalue where (type = 3)" & _
                        " and totype = 'Opening'" & _
                        " and fromno in('" & Replace(LTrim(rsed8.Fields("sno").Value), "'", "''") & "')"

                rsed11 = Nothing
                rsed11 = New ADODB.Recordset
                rsed11.Open(ststr, con1, adOpenStatic)
                If rsed11.RecordCount > 0 Then
                    rsed11.MoveFirst()
                    AdjCount = AdjCount + 1
                    While rsed11.EOF = False
                        If rsed11.Fields("type").Value = 3 Then
                            mymatrix2 = mymatrix2 + "" + "O-Dist/"
                        End If

                        mymatrix2 = mymatrix2 + "" + LTrim(RTrim(rsed11.Fields("tono").Value)) + ", Amt." + LTrim(RTrim(CStr(Val(rsed11.Fields("amount").Value)))) + ","
                        rsed11.MoveNext()
                    End While
                End If
                If Not (IsNothing(rsed11)) Then
                    If rsed11.State = 1 Then rsed11.Close()
                    rsed11 = Nothing
                End If
            End If

            If AdjCount > 0 Then

                ' The closing bracket finishes the list, for example "(SALE/45, Amt.1200," becomes
                ' "(SALE/45, Amt.1200,)", and the result goes to column 7.
                mymatrix2 = mymatrix2 + ")"
                myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 7, mymatrix2)
            End If
            ' ProcRowNo moves with the row just added, so it again equals Rows when the next pass
            ' starts.
            ProcRowNo = ProcRowNo + 1

            rsed8.MoveNext()
        End While
        ' The merged ledger recordset is closed once every row has been written.
        If Not (IsNothing(rsed8)) Then
            If rsed8.State = 1 Then rsed8.Close()
            rsed8 = Nothing
        End If
        ProcRowNo = ProcRowNo + 2
        ' The totals row is appended at the new last index. The row just above it, which is the
        ' last ledger line or the opening row when there were no records, gets a blue column 0
        ' cell.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ProcRowNo = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = ProcRowNo - 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Cellbackcolor = Color.Blue
        myform.MSHFlexGrid1.Row = ProcRowNo
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.Cellfontbold = True
        ' The totals row sets bold on columns 1, 3, 4 and 5. The credit total goes to column 4 and
        ' the debit total to column 3, matching the per-row columns, and both are written as
        ' unformatted Doubles.
        myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 1, "TOTAL : ")
        myform.MSHFlexGrid1.Row = ProcRowNo
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 4, CTot)
        myform.MSHFlexGrid1.Row = ProcRowNo
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 3, DTot)
        myform.MSHFlexGrid1.Row = ProcRowNo
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Cellfontbold = True
        ' The closing balance uses the same Dr./Cr. rule as the row lines, so zero again prints
        ' "0.00 Cr.".
        If mbal > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal), "########0.00") & " Dr.")
        Else

            myform.MSHFlexGrid1.set_TextMatrix(ProcRowNo, 5, VB.Format(Val(mbal * -1), "########0.00") & " Cr.")
        End If

        ' Label3 keeps its font family and size and only becomes bold. Caption and label dates
        ' come from cdt1 and cdt2 rather than from p_Dt1 and p_Dt2.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Ledger With Product Detail Accounts Special ||"
        myform.Label3.Text = "Ledger With Product Detail From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' The first Parameter recordset is released here, after the last use of its prefixes in
        ' the adjustment lists.
        If Not (IsNothing(rsed1)) Then
            If rsed1.State = 1 Then rsed1.Close()
            rsed1 = Nothing
        End If
        ''Close Process Window
        Call pmsCloseProcess(ProcNo)


        ''Add Blank Line
        ProcRowNo = ProcRowNo + 1
        ' A blank row is added after the totals, and ProcRowNo ends as the new Rows count, which
        ' is the index of the next free row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ProcRowNo = myform.MSHFlexGrid1.Rows

        ' Worked example: a grid starting with Rows = 1 and three ledger records gets the opening
        ' row at 1, ledger rows at 2 to 4, totals at 5 and a blank at 6. The function then returns
        ' 7.
        ledger_p = ProcRowNo
    End Function
End Class
