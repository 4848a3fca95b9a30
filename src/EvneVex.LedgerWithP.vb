' Builds a party ledger statement in a form's grid for one party code and one date range. It first
' works out an opening balance. It then runs a single UNION query that merges twelve kinds of
' transaction for the party and walks its rows in date order. For each row it writes the
' counter-account name, the debit or credit amount, a running balance, document summaries,
' adjustment cross-references and mode-of-payment details. After the rows come a totals row and,
' when a product list is present, product-wise sections. The shared field ADOStrcnn is set from
' the connection string before any helper is called, because those helpers are passed that field
' rather than a local. The method returns the grid's final row count.
Partial Public Class EvneVex

''' <summary>
''' Appends the ledger to myform.MSHFlexGrid1 without clearing it, starting at the grid's current
''' Rows value. myform is late-bound, so it needs an MSHFlexGrid1 member and a Text property. p_Dt1
''' and p_Dt2 are spliced as text into Jet/Access date literals. p_dt11 is passed only to the
''' opening-balance call. PC is the party code that filters every source query. The boxed Integer it
''' returns is the grid's row count after all appended rows.
''' </summary>
Public Function LedgerWithP(ByVal myform As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_dt11 As Date, ByVal p_dt22 As Date, ByVal PC As Integer, ByVal constring As String, Optional ByVal CRow As Long = 0) As Object
        ' Any runtime error skips only the statement that failed. A failed query, a missing row or
        ' a null field read therefore leaves that one cell blank or that one total unchanged, and
        ' the report goes on.
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim obj As New ADODB.Connection
        ' The field has to be set here, before the calls at 34 and 120 onward, because those
        ' helpers are passed ADOStrcnn and not the local connection string.
        ADOStrcnn = constring
        ' This one connection serves every recordset the method opens, so it must stay open until
        ' the last product-wise query has run.
        obj.Open(constring)
        Dim acname As String, str As String, str1 As String, strr1 As String, str4 As String, str5 As String, str6 As String, str7 As String, str8 As String, str9 As String, str10 As String, str11 As String, qrystr As String, strr As String
        ' i is the serial number written to column 0. It starts at the Integer default of 0 and
        ' goes up once per ledger row, so the first row is numbered 1.
        Dim dt1 As Date, cnt1 As Integer, j As Integer, cnt23 As Integer, cnt As Integer, i As Integer
        ' nm is an Integer. At 219 it is loaded with the current row's document number, which then
        ' keys the counter-account lookup.
        Dim mname As String, ap As String, srchstrC As String, cramt As String, dbparty As String, nm As Integer
        ' tempopramt and tempcramt sum the debit and credit amounts of the ledger rows only,
        ' without the opening balance. balamt, ds_cramount and bs_cramount hold per-document
        ' summary values. totdramount and totcramount hold the quantity and amount totals of the
        ' product sections.
        Dim dramt As Double, tempopramt As Double, tempcramt As Double, balamt As Double, ds_cramount As Double, bs_cramount As Double, totdramount As Double, totcramount As Double
        ' pcode is not a party code here. Inside the loop it counts how many adjustment queries
        ' for the current row returned at least one record.
        Dim strinv As String, pcode As Integer
        Dim rs As New ADODB.Recordset, rscr As New ADODB.Recordset, rs2 As New ADODB.Recordset, BT(10) As String, rse As New ADODB.Recordset, rsPrty As New ADODB.Recordset, rspl As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset, rs4 As New ADODB.Recordset, rs5 As New ADODB.Recordset, rs6 As New ADODB.Recordset, rs00 As New ADODB.Recordset, rs01 As New ADODB.Recordset, rsp11 As New ADODB.Recordset, rsn As New ADODB.Recordset
        Dim rspm As New ADODB.Recordset, rs1 As New ADODB.Recordset, rsm As New ADODB.Recordset, rsc2 As New ADODB.Recordset
        ' opb is the running balance, signed so that a positive value means Dr and a negative
        ' value means Cr. It starts as the opening balance and changes with each row.
        Dim opb As Double
        Dim rspara As New ADODB.Recordset, rste1 As New ADODB.Recordset
        Dim rsp As ADODB.Recordset

        ' The first parameter-table row supplies the toutreportword and tinreportword labels used
        ' in the adjustment text. It stays open until just after the totals row.
        strr = "SELECT * FROM Parameter"
        rspara = New ADODB.Recordset
        rspara.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
        strr = "SELECT * FROM Party"
        rsPrty = New ADODB.Recordset
        rsPrty.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
        acname = " "
        strr = "select party.accounttype as accounttype from party where party.pcode in(" & PC & ")"
        rspl = New ADODB.Recordset
        rspl.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
        cnt = rspl.RecordCount

        ' The opening balance comes from ReturnBalance_p for the party as of p_dt11. Every later
        ' running balance builds on this signed value.
        opb = ReturnBalance_p(PC, p_dt11, Nothing, ADOStrcnn)

        ' Makes sure the grid is shown before rows are written into it.
        If myform.MSHFlexGrid1.Visible = False Then myform.MSHFlexGrid1.Visible = True

        cnt1 = 0
        ' Each query wraps the date text in # delimiters itself. Stripping any # already present
        ' stops a delimited value from ending up with doubled delimiters.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' This first SELECT fixes the column names and order for the whole UNION. Every later
        ' SELECT must return the same 14 columns in the same order, and their own aliases are
        ' ignored. The literal type value names the source from '1' to '12' and drives every
        ' per-row branch below. Sale rows are always Dr, with the unused credit column set to ' '.
        ' LTrim(Val(PC)) puts PC into the SQL as a bare number.
        qrystr = "SELECT 'Dr' as acctype, '1'as type, sale.invno AS sno, sale.invdate AS mdate, sale.gross AS dramt, ' ' AS cramt, sale.remarks as remarks ,' ' as dddetail , ' ' as details , sale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank " & _
        "FROM (sale LEFT JOIN party ON party.pcode= sale.pcode) where sale.invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and sale.pcode = " & LTrim(Val(PC))

        ' Wholesale invoices become type '2' Dr rows, taking gross as the debit and matching the
        ' party through wholesale.pcode.
        str = "SELECT 'Dr' as acctype,'2'as type, wholesale.invno AS sno, wholesale.invdate AS mdate, wholesale.gross AS dramt, ' ' AS cramt, wholesale.remarks as remarks ,' ' as dddetail , ' ' as details , wholesale.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank FROM wholesale " & _
                "LEFT JOIN party ON party.pcode= wholesale.pcode where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and wholesale.pcode = " & LTrim(Val(PC)) & " "

        ' Credit notes become type '3' Cr rows. Only notes with postinginaccount true appear, and
        ' their gross goes into the credit column.
        str1 = "select 'Cr' as acctype, '3'as type, credit.creditno as sno, credit.creditdate as mdate,' ' as dramt, credit.gross as cramt, credit.remarks as remarks ,' ' as dddetail , ' ' as details , credit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  credit " & _
             "where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " and postinginaccount = true "

        ' Debit notes become type '4' Dr rows. The debit table uses the same creditno and
        ' creditdate column names as the credit table.
        strr1 = "SELECT 'Dr' as acctype, '4'as type, debit.creditno AS sno, debit.creditdate AS mdate, debit.gross AS dramt, ' ' AS cramt, debit.remarks AS remarks ,' ' as dddetail , ' ' as details ,debit.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank  from  debit " & _
            "where creditdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        ' Transfers out become type '5' Dr rows, again limited to postinginaccount true. The
        ' remarks column has no alias, which is harmless because UNION takes its names from the
        ' first SELECT.
        str4 = "SELECT 'Dr' as acctype,'5'as type, transferout.invno AS sno, transferout.invdate AS mdate, transferout.gross AS dramt, ' ' AS cramt, transferout.remarks ,' ' as dddetail , ' ' as details , transferout.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  transferout " & _
            "where invdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        ' Money entries (type '6') take acctype and both amounts from each detail line, so each of
        ' the party's lines yields its own row with its own Dr or Cr side. The left join to the
        ' header supplies the narration and the four mode-of-payment fields shown in column 12.
        str5 = "select moneydetail.acctype as acctype,'6' as type,moneydetail.mno as sno ,moneydetail.mdate as mdate ,moneydetail.dramount as dramt ,moneydetail.cramount as cramt ,money.narration as remarks, ' ' as dddetail , ' ' as details,moneydetail.pcode as pcode ,money.mopno as mopno,money.mopdate as mopdate, money.moppay as moppay, money.mopbank as mopbank  from  (moneydetail left join [money] on money.mno=moneydetail.mno)" & _
               "where moneydetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and moneydetail.pcode = " & LTrim(Val(PC)) & " "

        ' Voucher lines (type '7') follow the money pattern. The IN list holds a single value, so
        ' it acts as an equality test on pcode.
        str6 = "select voucherdetail.acctype as acctype,'7' as type, voucherdetail.mno as sno, voucherdetail.mdate as mdate,voucherdetail.dramount as dramt, voucherdetail.cramount as cramt , voucher.narration as remarks, ' ' as dddetail , ' ' as details , voucherdetail.pcode as pcode,voucher.mopno as mopno, voucher.mopdate as mopdate, voucher.moppay as moppay ,voucher.mopbank as mopbank from  (voucherdetail left join voucher on voucherdetail.mno=voucher.mno) where voucherdetail.pcode in( " & LTrim(Val(PC)) & ")  and voucherdetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "#  "

        ' Journal lines (type '8') follow the same pattern. The pcode column has no alias, but
        ' position alone places it correctly in the UNION.
        str7 = "select journaldetail.acctype as acctype ,'8' as type, journaldetail.mno as sno,journaldetail.mdate as mdate, journaldetail.dramount as dramt , journaldetail.cramount as cramt,journal.narration as remarks,' ' as dddetail , ' ' as details,journaldetail.pcode,journal.mopno as mopno, journal.mopdate as mopdate, journal.moppay as moppay,journal.mopbank as mopbank  from  (journaldetail left join journal on journaldetail.mno=journal.mno) " & _
               "where   journaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  journaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Footer detail lines (type '9') have no header join. Their mode-of-payment columns are
        ' literal blanks, so column 12 is never filled for them.
        str8 = "select footerdetail.acctype as acctype,'9'as type,footerdetail.mno as sno,footerdetail.mdate as mdate, footerdetail.dramount as dramt, footerdetail.cramount as cramt, footerdetail.remarks as remarks,' ' as dddetail , ' ' as details, footerdetail.pcode as pcode , '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  footerdetail " & _
               " where pcode = " & LTrim(Val(PC)) & " and  mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Lines from the mjournal detail table (type '10') take narration and mode-of-payment data
        ' from their mjournal header.
        str9 = "select mjournaldetail.acctype as acctype,'10' as type, mjournaldetail.mno as sno, mjournaldetail.mdate as mdate,mjournaldetail.dramount as dramt,mjournaldetail.cramount as cramt, mjournal.narration as remarks ,' ' as dddetail , ' ' as details,mjournaldetail.pcode as pcode,mjournal.mopno as mopno,mjournal.mopdate as mopdate, mjournal.moppay as moppay, mjournal.mopbank as mopbank   from  (mjournaldetail left join mjournal on mjournal.mno=mjournaldetail.mno)" & _
          " where mjournaldetail.pcode in ( " & LTrim(Val(PC)) & ") and  mjournaldetail.mdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# "

        ' Purchases become type '11' Cr rows. They are filtered on sdate, but the mdate column
        ' carries invdate, so the date shown and sorted on can differ from the date that selected
        ' the row.
        str10 = "select 'Cr' as acctype, '11'as type ,purchase.sno as sno,purchase.invdate as mdate,' ' as dramt, purchase.gross as cramt, purchase.remarks as remarks,' ' as dddetail , ' ' as details,purchase.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank from  purchase " & _
                "where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and pcode = " & LTrim(Val(PC)) & " "

        ' Transfers in become type '12' Cr rows, filtered on sdate and postinginaccount, with
        ' invdate shown as the row date.
        str11 = "select 'Cr' as acctype,'12' as type , transferin.sno as sno, transferin.invdate as mdate,' ' as dramt, transferin.gross as cramt, transferin.remarks as remarks,' ' as dddetail , ' ' as details,transferin.pcode as pcode, '' as mopno, '' as mopdate,' ' as moppay,' ' as mopbank  from  transferin " & _
                "where sdate between # " & p_Dt1 & " # and # " & p_Dt2 & "# and postinginaccount = true and pcode = " & LTrim(Val(PC)) & " "

        ' UNION, unlike UNION ALL, drops exact duplicate rows. Because each branch has its own
        ' type literal, only rows from the same source can merge, for example two identical detail
        ' lines of one voucher for this party. The type column is text, so on a single date the
        ' order runs '1', '10', '11', '12', '2' through '9'.
        qrystr = qrystr & " UNION " & str & " UNION " & str1 & " UNION " & strr1 & " UNION " & str4 & " UNION " & str5 & " UNION " & str6 & " UNION " & str7 & " UNION " & str8 & " UNION " & str9 & " UNION " & str10 & " UNION " & str11 & "order by mdate,type, sno"

        rscr = New ADODB.Recordset
        rscr.Open(qrystr, obj, ADODB.CursorTypeEnum.adOpenStatic)

        cnt23 = rscr.RecordCount

        If rscr.RecordCount > 0 Then rscr.MoveFirst()
        ' The str11 variable is reused once its UNION part has been built into qrystr. rspm opens
        ' the parameter table a second time and supplies saleReportWord, purchasereportword and
        ' tinReportWord for the column 3 prefixes.
        str11 = "select * from parameter"
        rspm = New ADODB.Recordset
        rspm.Open(str11, obj, ADODB.CursorTypeEnum.adOpenStatic)

        myform.Text = "LEDGER"
        ' Plain assignment of a value declared outside this method. Nothing below reads dt1.
        dt1 = cdt1
        dramt = 0
        ' The header row is added at index j, the old Rows value, which becomes the new row's
        ' index once Rows has grown by one.
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.row = j
        myform.MSHFlexGrid1.col = 2
        ' The grid's Row and Col are set before cellfontbold, because that property applies to the
        ' current cell only.
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "OP BALANCE :")
        myform.MSHFlexGrid1.row = j
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellfontbold = True

        ' The opening balance goes in column 8 with its sign turned into a suffix. For example,
        ' -1500.5 prints as "1500.50 Cr.". The format always gives at least one integer digit, two
        ' decimals and no thousands separator. A zero opening prints as "0.00 Dr." here, while a
        ' zero running balance at 256 prints as Cr.
        If opb >= 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(Val(opb), "########0.00") + " Dr.")
        ElseIf opb < 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(Val(opb * -1), "########0.00") + " Cr.")
        End If
        j = j + 1
        ' j is set to Rows again, the index of the next row to append. At the top of every loop
        ' pass j equals Rows, which keeps the row added at 209 and the row written at 211 the
        ' same.
        j = myform.MSHFlexGrid1.Rows
        mname = " "
        dbparty = " "
        If rscr.RecordCount > 0 Then rscr.MoveFirst()
        ' Each transaction row takes three steps. A branch keyed on type sets the column 3 prefix,
        ' the detail table for the name lookup and, for invoice-like sources, the document
        ' summaries. The common code then writes the cells and moves the running balance. A second
        ' chain keyed on type builds the adjustment cross-reference text.
        Do While rscr.EOF = False
            ' cramt and ap are cleared for every row because only some branches set cramt and only
            ' some adjustment branches reset ap. Values from the previous row would otherwise leak
            ' into this one.
            cramt = "" : ap = ""
            nm = 3
            ' Sale rows get the report word from the parameter table plus "-" as their column 3
            ' prefix. The same summary helper is called four times for the same invoice number and
            ' table, with indexes 1 to 4. The first result goes to column 4 as text; the other
            ' three are stored as Double in balamt, ds_cramount and bs_cramount.
            If rscr.Fields("type").Value = "1" Then
                mname = "party"
                srchstrC = "[Money]"
                dbparty = rspm.Fields("saleReportWord").Value & "-"
                nm = 3
                cramt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 1, "sale", Nothing, ADOStrcnn)
                balamt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 2, "sale", Nothing, ADOStrcnn)
                ds_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 3, "sale", Nothing, ADOStrcnn)
                bs_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 4, "sale", Nothing, ADOStrcnn)

            ElseIf rscr.Fields("type").Value = "2" Then
                mname = "party"
                srchstrC = "Journal"
                nm = 3
                ' Wholesale rows get only one summary, from a different helper that is passed the
                ' "sale" table name and the raw connection string. balamt, ds_cramount and
                ' bs_cramount stay at the 0 left by the end-of-row reset.
                cramt = Sk_InvSummaryAsString_p(rscr.Fields("sno").Value, "sale", Nothing, constring)
                dbparty = rspm.Fields("saleReportWord").Value & "-"

            ElseIf rscr.Fields("type").Value = "3" Then
                rste1 = rs
                mname = "party"
                srchstrC = "Voucher"
                dbparty = "CDT-"
                ' Credit-note rows take the fixed prefix "CDT-" and fill the four summary values
                ' from the credit table.
                nm = 7
                cramt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 1, "credit", Nothing, ADOStrcnn)
                balamt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 2, "credit", Nothing, ADOStrcnn)
                ds_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 3, "credit", Nothing, ADOStrcnn)
                bs_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 4, "credit", Nothing, ADOStrcnn)

            ElseIf rscr.Fields("type").Value = "4" Then
                mname = "party"
                srchstrC = ""
                ' Debit-note rows take the fixed prefix "DBT-" and fill the four summaries from
                ' the debit table.
                dbparty = "DBT-"
                nm = 6
                cramt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 1, "debit", Nothing, ADOStrcnn)
                balamt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 2, "debit", Nothing, ADOStrcnn)
                ds_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 3, "debit", Nothing, ADOStrcnn)
                bs_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 4, "debit", Nothing, ADOStrcnn)

            ElseIf rscr.Fields("type").Value = "5" Then

                dbparty = rspm.Fields("toutreportword").Value & "-"
                mname = "party"
                srchstrC = "Mjournal"
                dbparty = ""
                nm = 3
                ' Transfer-out rows fill the four summaries from the transferout table in the same
                ' way as sales.
                cramt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 1, "transferout", Nothing, ADOStrcnn)
                balamt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 2, "transferout", Nothing, ADOStrcnn)
                ds_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 3, "transferout", Nothing, ADOStrcnn)
                bs_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 4, "transferout", Nothing, ADOStrcnn)

            ElseIf rscr.Fields("type").Value = "6" Then

                ' mname names the detail table that the counter-account query at 225 or 242
                ' splices in as a table name. Any value set here must be a table with mno, pcode,
                ' acctype and autoinc columns.
                mname = "moneydetail"
                dbparty = "MRT-"
                nm = rscr.Fields("sno").Value

            ElseIf rscr.Fields("type").Value = "7" Then
                mname = "voucherdetail"
                srchstrC = "Voucher"
                ' Voucher rows take the "VHR-" prefix and use voucherdetail to find the other side
                ' of the entry.
                dbparty = "VHR-"
                nm = rscr.Fields("sno").Value

            ElseIf rscr.Fields("type").Value = "8" Then
                mname = "journaldetail"
                srchstrC = "Journal"
                ' Journal rows take the "JRL-" prefix and use journaldetail for the
                ' counter-account lookup.
                dbparty = "JRL-"
                nm = rscr.Fields("sno").Value

            ElseIf rscr.Fields("type").Value = "9" Then
                mname = "footerdetail"
                ' Footer rows have an empty prefix, so column 3 shows only the bare number.
                dbparty = ""
                nm = rscr.Fields("sno").Value

            ElseIf rscr.Fields("type").Value = "10" Then
                mname = "mjournaldetail"
                ' Rows from the mjournal detail table use a single-space prefix, so column 3 shows
                ' the number after one space.
                dbparty = " "
                nm = rscr.Fields("sno").Value

            ElseIf rscr.Fields("type").Value = "11" Then
                mname = "party"
                ' Purchase rows take purchasereportword from the parameter table plus "-", and
                ' fill the four summaries from the purchase table.
                dbparty = rspm.Fields("purchasereportword").Value & "-"
                nm = 2
                cramt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 1, "purchase", Nothing, ADOStrcnn)
                balamt = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 2, "purchase", Nothing, ADOStrcnn)
                ds_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 3, "purchase", Nothing, ADOStrcnn)
                bs_cramount = Nk_InvSummaryAsString(rscr.Fields("sno").Value, 4, "purchase", Nothing, ADOStrcnn)

            ElseIf rscr.Fields("type").Value = "12" Then
                mname = "party"
                ' Transfer-in rows set only the prefix. With no summaries, column 4 stays empty
                ' and columns 5 and 6 show the reset value 0.
                dbparty = rspm.Fields("tinReportWord").Value & "-"
                nm = 2

            End If

            ' One grid row is added for each transaction row before its cells are written. The
            ' serial number in column 0 counts transaction rows only, not the header row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 0, i)

            ' The row date is shown as day, abbreviated month name and two-digit year.
            myform.MSHFlexGrid1.set_TextMatrix(j, 1, Format(rscr.Fields("mdate").Value, "dd/MMM/yy"))
            If rscr.Fields("type").Value <> "1" Or rscr.Fields("type").Value <> "2" Or rscr.Fields("type").Value <> "3" Or rscr.Fields("type").Value <> "4" Or rscr.Fields("type").Value <> "11" Or rscr.Fields("type").Value <> "12" Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 3, dbparty & LTrim(rscr.Fields("sno").Value))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(j, 3, rscr.Fields("type").Value & "-" & LTrim(rscr.Fields("sno").Value))
            End If
            ' nm now holds the row's document number, converted to Integer. It keys both forms of
            ' the name lookup below.
            nm = LTrim(rscr.Fields("sno").Value)

            ' A Dr row writes "To" and a name into column 2, puts its amount in column 7, clears
            ' column 8, adds the amount to the debit total and raises opb. Invoice-like types (1
            ' to 5, 11, 12) read a party row keyed on nm. Detail types look in the mname table for
            ' lines with the same mno and a Cr side, ordered by autoinc, and take the first one's
            ' party. That first line is the other side of the entry.
            If UCase(rscr.Fields("acctype").Value) = "DR" Then
                If rscr.Fields("type").Value = "1" Or rscr.Fields("type").Value = "2" Or rscr.Fields("type").Value = "3" Or rscr.Fields("type").Value = "4" Or rscr.Fields("type").Value = "11" Or rscr.Fields("type").Value = "12" Or rscr.Fields("type").Value = "5" Then
                    strr = "select party.pname as p2str, party.pcode as pcode from party where party.pcode = " & LTrim(nm) & " "
                Else
                    ' mno is compared as a quoted string, and acctype is compared after ucase, so
                    ' "cr" and "Cr" both match. Only the first returned record is read.
                    strr = "select " & mname & ".pcode,party.pname as p2str from  " & mname & " inner join party on " & mname & ".pcode = party.pcode where mno ='" & LTrim(nm) & "' and ucase(acctype) = 'CR' order by autoinc "
                End If
                rs1 = New ADODB.Recordset
                rs1.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                ' If the lookup returns no record, reading p2str raises an error. On Error Resume
                ' Next then skips this statement and column 2 stays blank.
                myform.MSHFlexGrid1.set_TextMatrix(j, 2, "To " + rs1.Fields("p2str").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 8, "")
                ' Only the dramt column is read on Dr rows. Invoice sources put ' ' into cramt for
                ' these rows, and that value is never used here.
                tempopramt = tempopramt + rscr.Fields("dramt").Value
                myform.MSHFlexGrid1.set_TextMatrix(j, 7, (rscr.Fields("dramt").Value))
                ' A worked example: an opening of 500 followed by a Dr row of 200 leaves opb at
                ' 700, which shows as "700.00 Dr." in column 9.
                opb = opb + rscr.Fields("dramt").Value
                ' rs1 is closed and released on every row because the next row assigns a new
                ' recordset to the same variable.
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            ElseIf UCase(rscr.Fields("acctype").Value) = "CR" Then
                If rscr.Fields("type").Value = "1" Or rscr.Fields("type").Value = "2" Or rscr.Fields("type").Value = "3" Or rscr.Fields("type").Value = "4" Or rscr.Fields("type").Value = "11" Or rscr.Fields("type").Value = "12" Or rscr.Fields("type").Value = "5" Then
                    strr = "select party.pcode as pcode,party.pname as p2str from  party where party.pcode =" & LTrim(nm) & " "
                Else
                    strr = "select " & mname & ".pcode,party.pname as p2str from  " & mname & " inner join party on " & mname & ".pcode = party.pcode where mno ='" & LTrim(nm) & "' and ucase(acctype) = 'DR' order by autoinc "
                End If
                rs1 = New ADODB.Recordset
                rs1.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                myform.MSHFlexGrid1.set_TextMatrix(j, 2, "By " + rs1.Fields("p2str").Value)
                myform.MSHFlexGrid1.set_TextMatrix(j, 8, (rscr.Fields("cramt").Value))
                tempcramt = tempcramt + rscr.Fields("cramt").Value
                myform.MSHFlexGrid1.set_TextMatrix(j, 7, "")
                ' A worked example: opb at 500 followed by a Cr row of 900 gives -400, which
                ' column 9 shows as "400.00 Cr.".
                opb = opb - rscr.Fields("cramt").Value
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            End If
            ' The running balance uses > 0, so a balance of exactly zero prints as "0.00 Cr.".
            If opb > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(Val(opb), "########0.00") + " Dr.")
            Else
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(Val(opb * -1), "########0.00") + " Cr.")
            End If
            myform.MSHFlexGrid1.set_TextMatrix(j, 10, rscr.Fields("remarks").Value)
            ' DBNull.ToString returns an empty string, so both a null mopno and the '' used by
            ' non-header sources skip column 12. When it is filled, the text reads "No. <mopno>
            ' Dt.<dd/MM/yy>, <moppay>, <mopbank>".
            If rscr.Fields("mopno").Value.ToString <> "" Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 12, "No. " + LTrim(RTrim(rscr.Fields("mopno").Value)) + " Dt." + Format(rscr.Fields("mopdate").Value, "dd/MM/yy") + ", " + LTrim(RTrim(rscr.Fields("moppay").Value)) + ", " + LTrim(RTrim(rscr.Fields("mopbank").Value)))
            End If

            ' Columns 4 to 6 get the summary values. For types that set no summary, column 4 is
            ' empty and columns 5 and 6 show 0.
            myform.MSHFlexGrid1.set_TextMatrix(j, 4, cramt)
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, balamt)
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, ds_cramount)
            ' strinv is cleared for every row, so it holds at most the current row's bs_cramount,
            ' and only when that row produced a column 4 summary.
            strinv = ""
            If cramt <> "" Then
                If strinv = "" Then
                    strinv = bs_cramount
                Else
                    strinv = strinv & "," & bs_cramount
                End If
            End If
            ' The summaries are reset after they are written so that the next row's type, if it
            ' sets none, does not show this row's figures. pcode is zeroed to restart the
            ' adjustment-query count.
            ds_cramount = 0
            balamt = 0
            bs_cramount = 0
            pcode = 0
            ' For each adjustment query that finds records, the matching records are appended to
            ' ap as "<label><number>, Amt.<amount>,", and pcode goes up by one per query, not per
            ' record. Money rows open ap with "(" and run four queries. Three match this receipt
            ' as fromno with type 15 and totype Distribution, Opening or TransferOut, and print
            ' tono. The fourth matches it as tono with type 11 and prints fromno.
            If rscr.Fields("type").Value = "6" Then
                ap = "("
                ' Single quotes inside the document number are doubled so the number stays one
                ' quoted literal inside the IN list.
                strr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Distribution' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                rsc2 = New ADODB.Recordset
                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                If rsc2.RecordCount > 0 Then
                    rsc2.MoveFirst()
                    pcode = pcode + 1
                    Do While rsc2.EOF = False
                        ' The label is appended once per record, so the same label repeats. Two
                        ' distribution records to invoices 101 and 102 for 250 and 80 give
                        ' "(SALE/101, Amt.250,SALE/102, Amt.80,". Val drops trailing zeros, so
                        ' 250.00 prints as "250".
                        If rsc2.Fields("type").Value = 15 Then ap = ap + "SALE/"
                        ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                        rsc2.MoveNext()
                    Loop
                End If
                If IsNothing(rsc2) = False Then
                    If rsc2.State = 1 Then rsc2.Close()
                    rsc2 = Nothing
                End If
                strr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'Opening' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                rsc2 = New ADODB.Recordset
                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                If rsc2.RecordCount > 0 Then
                    rsc2.MoveFirst()
                    pcode = pcode + 1
                    Do While rsc2.EOF = False
                        If rsc2.Fields("type").Value = 15 Then ap = ap + "OPS/"
                        ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                        rsc2.MoveNext()
                    Loop
                End If
                If IsNothing(rsc2) = False Then
                    If rsc2.State = 1 Then rsc2.Close()
                    rsc2 = Nothing
                End If
                strr = "select adjustvalue.* from  adjustvalue where (type = 15 ) and totype = 'TransferOut' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                rsc2 = New ADODB.Recordset
                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                If rsc2.RecordCount > 0 Then
                    rsc2.MoveFirst()
                    pcode = pcode + 1
                    Do While rsc2.EOF = False
                        ' The transfer-out label comes from the toutreportword parameter rather
                        ' than from a fixed string.
                        If rsc2.Fields("type").Value = 15 Then ap = ap + rspara.Fields("toutreportword").Value + "/"
                        ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                        rsc2.MoveNext()
                    Loop
                End If
                If IsNothing(rsc2) = False Then
                    If rsc2.State = 1 Then rsc2.Close()
                    rsc2 = Nothing
                End If
                ' This query matches the receipt as the target (tono), so the record's fromno is
                ' what gets printed.
                strr = "select adjustvalue.* from  adjustvalue where (type = 11)  and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                rsc2 = New ADODB.Recordset
                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                If rsc2.RecordCount > 0 Then
                    rsc2.MoveFirst()
                    pcode = pcode + 1
                    Do While rsc2.EOF = False
                        If rsc2.Fields("type").Value = 11 Then ap = ap + "SALE/"
                        ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                        rsc2.MoveNext()
                    Loop
                End If
                If IsNothing(rsc2) = False Then
                    If rsc2.State = 1 Then rsc2.Close()
                    rsc2 = Nothing
                End If
            Else
                ' Voucher rows search type 4 records where this voucher is fromno, with totype
                ' Purchase, TransferIn, Journal or Opening. Their labels are "PUR/", the
                ' tinreportword parameter, "JRL/" and "OPUR/". ap is not opened with "(" on this
                ' path.
                If rscr.Fields("type").Value = "7" Then
                    strr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Purchase' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                    rsc2 = New ADODB.Recordset
                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsc2.RecordCount > 0 Then
                        rsc2.MoveFirst()
                        pcode = pcode + 1
                        Do While rsc2.EOF = False
                            If rsc2.Fields("type").Value = 4 Then ap = ap + "PUR/"
                            ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                            rsc2.MoveNext()
                        Loop
                    End If
                    If IsNothing(rsc2) = False Then
                        If rsc2.State = 1 Then rsc2.Close()
                        rsc2 = Nothing
                    End If
                    strr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'TransferIn' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                    rsc2 = New ADODB.Recordset
                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsc2.RecordCount > 0 Then
                        rsc2.MoveFirst()
                        pcode = pcode + 1
                        Do While rsc2.EOF = False
                            If rsc2.Fields("type").Value = 4 Then ap = ap + rspara.Fields("tinreportword").Value + "/"
                            ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                            rsc2.MoveNext()
                        Loop
                    End If
                    If IsNothing(rsc2) = False Then
                        If rsc2.State = 1 Then rsc2.Close()
                        rsc2 = Nothing
                    End If
                    strr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Journal' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                    rsc2 = New ADODB.Recordset
                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsc2.RecordCount > 0 Then
                        rsc2.MoveFirst()
                        pcode = pcode + 1
                        Do While rsc2.EOF = False
                            If rsc2.Fields("type").Value = 4 Then ap = ap + "JRL/"
                            ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                            rsc2.MoveNext()
                        Loop
                    End If
                    If IsNothing(rsc2) = False Then
                        If rsc2.State = 1 Then rsc2.Close()
                        rsc2 = Nothing
                    End If
                    strr = "select adjustvalue.* from  adjustvalue where (type = 4 ) and totype = 'Opening' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                    rsc2 = New ADODB.Recordset
                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsc2.RecordCount > 0 Then
                        rsc2.MoveFirst()
                        pcode = pcode + 1
                        Do While rsc2.EOF = False
                            If rsc2.Fields("type").Value = 4 Then ap = ap + "OPUR/"
                            ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                            rsc2.MoveNext()
                        Loop
                    End If
                    If IsNothing(rsc2) = False Then
                        If rsc2.State = 1 Then rsc2.Close()
                        rsc2 = Nothing
                    End If
                Else
                    ' Journal rows run eight queries. Five look for type 21 records with this
                    ' journal as fromno and totype Purchase, TransferIn, OpeningCR, CreditNote or
                    ' Journal. Three look for type 20 records with totype Distribution, Opening or
                    ' TransferOut. A ninth query then matches type 4 Journal records where the
                    ' journal is tono.
                    If rscr.Fields("type").Value = "8" Then
                        strr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Purchase' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 21 Then ap = ap + "PUR/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'TransferIn' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 21 Then ap = ap + rspara.Fields("tinreportword").Value + "/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'OpeningCR' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 21 Then ap = ap + "OCR/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'CreditNote' and fromno in ('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 21 Then ap = ap + "CDT/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 21 ) and totype = 'Journal' and fromno in ('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 21 Then ap = ap + "JRL/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'Distribution' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 20 Then ap = ap + "SALE/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where type = 20  and totype = 'Opening' and fromno in ('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 20 Then ap = ap + "O-Dist/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        strr = "select adjustvalue.* from  adjustvalue where (type = 20 ) and totype = 'TransferOut' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 20 Then ap = ap + rspara.Fields("toutreportword").Value + "/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                        ' This query selects only tono, amount, type and totype, which is enough
                        ' because the loop prints tono rather than fromno.
                        strr = "select tono,amount,type,totype from  adjustvalue where (type = 4)  and totype = 'Journal' and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                        rsc2 = New ADODB.Recordset
                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsc2.RecordCount > 0 Then
                            rsc2.MoveFirst()
                            pcode = pcode + 1
                            Do While rsc2.EOF = False
                                If rsc2.Fields("type").Value = 4 Then ap = ap + "VHR/"
                                ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                rsc2.MoveNext()
                            Loop
                        End If
                        If IsNothing(rsc2) = False Then
                            If rsc2.State = 1 Then rsc2.Close()
                            rsc2 = Nothing
                        End If
                    Else
                        ' Transfer-in rows are matched as tono against Purchase adjustments of
                        ' type 4 and then type 21, and the fromno of each is printed. In this path
                        ' the label is added once per query, before its loop, rather than once per
                        ' record.
                        If rscr.Fields("type").Value = "12" Then
                            strr = "select adjustvalue.* from  adjustvalue where type = 4 and totype = 'Purchase' and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                            rsc2 = New ADODB.Recordset
                            rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsc2.RecordCount > 0 Then
                                rsc2.MoveFirst()
                                ap = ap + "VHR/"
                                pcode = pcode + 1
                                Do While rsc2.EOF = False
                                    ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                    rsc2.MoveNext()
                                Loop
                            End If
                            If IsNothing(rsc2) = False Then
                                If rsc2.State = 1 Then rsc2.Close()
                                rsc2 = Nothing
                            End If
                            strr = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'Purchase' and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                            rsc2 = New ADODB.Recordset
                            rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                            If rsc2.RecordCount > 0 Then
                                rsc2.MoveFirst()
                                ap = "JRL/"
                                pcode = pcode + 1
                                Do While rsc2.EOF = False
                                    ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                    rsc2.MoveNext()
                                Loop
                            End If
                            If IsNothing(rsc2) = False Then
                                If rsc2.State = 1 Then rsc2.Close()
                                rsc2 = Nothing
                            End If
                        Else
                            ' Sale rows open ap with "(" and first match the invoice as fromno for
                            ' types 1 and 11. A type 1 record prints "OCR/" when totype is
                            ' "Credit" and "CDT/" otherwise, and a type 11 record prints "MRT/".
                            If rscr.Fields("type").Value = "1" Then
                                strr = "select adjustvalue.* from  adjustvalue where (type = 1 or type = 11) and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                ap = "("
                                rsc2 = New ADODB.Recordset
                                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                If rsc2.RecordCount > 0 Then
                                    rsc2.MoveFirst()
                                    pcode = pcode + 1
                                    Do While rsc2.EOF = False
                                        If rsc2.Fields("type").Value = 1 Then
                                            If rsc2.Fields("totype").Value = "Credit" Then
                                                ap = ap + "OCR/"
                                            Else
                                                ap = ap + "CDT/"
                                            End If
                                        Else
                                            If rsc2.Fields("type").Value = 11 Then
                                                ap = ap + "MRT/"
                                            End If
                                        End If
                                        ' Only here is tono passed through Val, so only its
                                        ' leading numeric part is printed; for example "12A" shows
                                        ' as "12".
                                        ap = ap + LTrim(RTrim(Val(rsc2.Fields("tono").Value))) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                        rsc2.MoveNext()
                                    Loop
                                End If
                                If IsNothing(rsc2) = False Then
                                    If rsc2.State = 1 Then rsc2.Close()
                                    rsc2 = Nothing
                                End If
                                ' The second sale query matches the invoice as tono for types 3,
                                ' 20 and 15 with totype Distribution. Each record's fromno is
                                ' printed, labelled "CDT/", "JRL/" or "MRT/" according to its
                                ' type.
                                strr = "select adjustvalue.* from  adjustvalue where (type = 3 or type = 20 or type = 15) and totype = 'Distribution' and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                rsc2 = New ADODB.Recordset
                                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                If rsc2.RecordCount > 0 Then
                                    rsc2.MoveFirst()
                                    pcode = pcode + 1
                                    Do While rsc2.EOF = False
                                        If rsc2.Fields("type").Value = 3 Then
                                            ap = ap + "CDT/"
                                        ElseIf rsc2.Fields("type").Value = 15 Then
                                            ap = ap + "MRT/"
                                        ElseIf rsc2.Fields("type").Value = 20 Then
                                            ap = ap + "JRL/"
                                        End If
                                        ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                        rsc2.MoveNext()
                                    Loop
                                End If
                                If IsNothing(rsc2) = False Then
                                    If rsc2.State = 1 Then rsc2.Close()
                                    rsc2 = Nothing
                                End If
                            Else
                                ' Wholesale rows open ap with "(" and list type 1 records that
                                ' name this invoice as tono, printing each record's fromno after
                                ' "SALE/".
                                If rscr.Fields("type").Value = "2" Then
                                    ap = "("
                                    strr = "select adjustvalue.* from  adjustvalue where type = 1 and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                    rsc2 = New ADODB.Recordset
                                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                    If rsc2.RecordCount > 0 Then
                                        rsc2.MoveFirst()
                                        pcode = pcode + 1
                                        Do While rsc2.EOF = False
                                            If rsc2.Fields("type").Value = 1 Then ap = ap + "SALE/"
                                            ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                            rsc2.MoveNext()
                                        Loop
                                    End If
                                    If IsNothing(rsc2) = False Then
                                        If rsc2.State = 1 Then rsc2.Close()
                                        rsc2 = Nothing
                                    End If
                                Else
                                    ' Credit-note rows list type 21 CreditNote records that name
                                    ' this note as tono, printing fromno after "JRL/".
                                    If rscr.Fields("type").Value = "3" Then
                                        strr = "select adjustvalue.* from  adjustvalue where type = 21 and totype = 'CreditNote' and tono in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                        rsc2 = New ADODB.Recordset
                                        rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                        If rsc2.RecordCount > 0 Then
                                            rsc2.MoveFirst()
                                            pcode = pcode + 1
                                            Do While rsc2.EOF = False
                                                If rsc2.Fields("type").Value = 21 Then ap = ap + "JRL/"
                                                ap = ap + LTrim(RTrim(rsc2.Fields("fromno").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                                rsc2.MoveNext()
                                            Loop
                                        End If
                                        If IsNothing(rsc2) = False Then
                                            If rsc2.State = 1 Then rsc2.Close()
                                            rsc2 = Nothing
                                        End If
                                    Else
                                        ' Debit-note rows list type 3 Distribution records where
                                        ' the note is fromno, printing tono after "SALE/".
                                        If rscr.Fields("type").Value = "4" Then
                                            strr = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Distribution' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                            rsc2 = New ADODB.Recordset
                                            rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                            If rsc2.RecordCount > 0 Then
                                                rsc2.MoveFirst()
                                                pcode = pcode + 1
                                                Do While rsc2.EOF = False
                                                    If rsc2.Fields("type").Value = 3 Then ap = ap + "SALE/"
                                                    ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                                    rsc2.MoveNext()
                                                Loop
                                            End If
                                            If IsNothing(rsc2) = False Then
                                                If rsc2.State = 1 Then rsc2.Close()
                                                rsc2 = Nothing
                                            End If
                                        Else
                                            If rscr.Fields("type").Value = "4" Then
                                                strr = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'TransferOut' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                                rsc2 = New ADODB.Recordset
                                                rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                                If rsc2.RecordCount > 0 Then
                                                    rsc2.MoveFirst()
                                                    pcode = pcode + 1
                                                    Do While rsc2.EOF = False
                                                        If rsc2.Fields("type").Value = 3 Then ap = ap + rspara.Fields("toutreportword").Value + "/"
                                                        ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                                        rsc2.MoveNext()
                                                    Loop
                                                End If
                                                If IsNothing(rsc2) = False Then
                                                    If rsc2.State = 1 Then rsc2.Close()
                                                    rsc2 = Nothing
                                                End If
                                            Else
                                                If rscr.Fields("type").Value = " 3" Then
                                                    strr = "select adjustvalue.* from  adjustvalue where (type = 3) and totype = 'Opening' and fromno in('" & Replace(LTrim(rscr.Fields("sno").Value), "'", "''") & "')"
                                                    rsc2 = New ADODB.Recordset
                                                    rsc2.Open(strr, obj, ADODB.CursorTypeEnum.adOpenStatic)
                                                    If rsc2.RecordCount > 0 Then
                                                        rsc2.MoveFirst()
                                                        pcode = pcode + 1
                                                        Do While rsc2.EOF = False
                                                            If rsc2.Fields("type").Value = 3 Then ap = ap + "O-Dist/"
                                                            ap = ap + LTrim(RTrim(rsc2.Fields("tono").Value)) & ", Amt." & LTrim(RTrim(Val(rsc2.Fields("amount").Value))) & ","
                                                            rsc2.MoveNext()
                                                        Loop
                                                    End If
                                                    If IsNothing(rsc2) = False Then
                                                        If rsc2.State = 1 Then rsc2.Close()
                                                        rsc2 = Nothing
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The closing bracket is added and column 11 is written only when at least one query
            ' found records. Rows with no adjustments leave column 11 empty.
            If pcode > 0 Then
                ap = ap + ")"
                myform.MSHFlexGrid1.set_TextMatrix(j, 11, ap)
            End If

            ' Advancing j here keeps it equal to Rows at the top of the next pass.
            j = j + 1

            rscr.MoveNext()

        Loop
        ' The main recordset is closed once every row has been written.
        If IsNothing(rscr) = False Then
            If rscr.State = 1 Then rscr.Close()
            rscr = Nothing
        End If
        j = j + 2

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' A single new row holds the totals, so j is set to its index, Rows - 1.
        j = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Row = j - 1
        myform.MSHFlexGrid1.Col = 0
        ' The column 0 cell of the row just above the totals is coloured blue. That is the last
        ' transaction row, or the opening-balance row when there were no transactions.
        myform.MSHFlexGrid1.CellBackColor = Color.Blue

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "TOTAL : ")

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Cellfontbold = True
        ' Columns 8 and 7 of the totals row show the summed credits and debits, which leave out
        ' the opening balance. Column 9 shows the closing balance. For example, an opening of 500
        ' with debits of 200 and credits of 900 closes at -200, shown as "200.00 Cr.".
        myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(tempcramt, "########0.00"))

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.Cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 7, Format(tempopramt, "########0.00"))

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.Cellfontbold = True

        ' As in the running column, a closing balance of exactly zero is labelled Cr.
        If opb > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(Val(opb), "########0.00") + " Dr.")
        Else
            myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(Val(opb * -1), "########0.00") + " Cr.")
        End If

        ' The parameter recordset is closed here because nothing after the totals row reads it.
        If IsNothing(rspara) = False Then
            If rspara.State = 1 Then rspara.Close()
            rspara = Nothing
        End If

        strinv = ""
        rsp = New ADODB.Recordset
        ' The product-wise sections are built only when strinv is non-empty. strinv is spliced
        ' verbatim into each PRODUCT.PNO1 IN (...) clause, so it must be a comma-separated list of
        ' product numbers.
        If strinv <> "" Then

            ' Each UNION ALL branch does its own grouping, so a product sold both on sale invoices
            ' and on transfers out appears as two rows with the same name. ORDER BY PNAME sorts
            ' the combined result and places those rows next to each other.
            qrystr = "SELECT PRODUCT.PNAME AS PNAME,SUM(saledetail.quantity) AS QTY, " & _
                    "SUM(saledetail.quantity*saledetail.rate) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" & _
                    "LEFT JOIN product ON saledetail.pno1=product.pno1) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                    " AND SALE.PCODE =" & PC & " AND PRODUCT.PNO1 IN (" & strinv & ") GROUP BY PNAME UNION ALL" & _
                    " SELECT PRODUCT.PNAME AS PNAME,SUM(TRANSFEROUTdetail.quantity) AS QTY, " & _
                    "SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)" & _
                    "LEFT JOIN product ON TRANSFEROUTdetail.pno1=product.pno1)WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                    " AND TRANSFEROUT.PCODE =" & PC & " AND PRODUCT.PNO1 IN (" & strinv & ")AND postinginaccount = true GROUP BY PNAME ORDER BY PNAME"

            rsp = New ADODB.Recordset
            rsp.Open(qrystr, obj, ADODB.CursorTypeEnum.adOpenStatic)

            ' Each section adds three kinds of row: a bold header row with "QTY" and "AMT"
            ' captions, one row per product, and a bold total row. Rows and j go up together, so j
            ' always indexes the row just added.
            If rsp.RecordCount > 0 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "PRODUCT WISE SALE  ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, "QTY ")

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, "AMT ")
                rsp.MoveFirst()

                Do While rsp.EOF = False
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, rsp.Fields("PNAME").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsp.Fields("QTY").Value)

                    ' In the product sections totdramount adds up quantities and totcramount adds
                    ' up amounts. The names carry over from the ledger part.
                    totdramount = totdramount + rsp.Fields("QTY").Value

                    myform.MSHFlexGrid1.set_TextMatrix(j, 9, rsp.Fields("AMT").Value)

                    totcramount = totcramount + rsp.Fields("AMT").Value
                    rsp.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "TOTAL : ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, totdramount)

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, totcramount)

            End If
            ' Both totals are zeroed between sections so that one section's figures are not added
            ' into the next.
            totdramount = 0
            totcramount = 0

            If IsNothing(rsp) = False Then
                If rsp.State = 1 Then rsp.Close()
                rsp = Nothing
            End If

            'purchase
            qrystr = "SELECT product.pname AS PNAME,SUM(purchasedetail.qtybilled) AS QTY,SUM(purchasedetail.qtybilled*purchasedetail.purchaserate) AS AMT FROM " & _
                   "((PURCHASEDETAIL LEFT JOIN purchase ON purchase.sno=purchasedetail.sno)" & _
                   "LEFT JOIN product ON product.pno1=purchasedetail.pno1)WHERE " & _
                   "PURCHASE.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                   " AND PURCHASE.PCODE =" & PC & " AND PRODUCT.PNO1 IN (" & strinv & ") GROUP BY product.pname UNION ALL" & _
                   " SELECT product.pname AS PNAME,SUM(TRANSFERINdetail.qtybilled) AS QTY," & _
                   "SUM(TRANSFERINdetail.qtybilled*TRANSFERINdetail.purchaserate) AS AMT FROM " & _
                   "((TRANSFERINDETAIL LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno)" & _
                   "LEFT JOIN product ON product.pno1=TRANSFERINdetail.pno1)  WHERE transferin.sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                   " AND TRANSFERIN.PCODE =" & PC & " AND PRODUCT.PNO1 IN (" & strinv & ") GROUP BY product.pname ORDER BY pname"
            ' The purchase section values each line at qtybilled times purchaserate, for purchases
            ' and transfers in, grouped by product name in each branch.
            rsp = New ADODB.Recordset
            rsp.Open(qrystr, obj, ADODB.CursorTypeEnum.adOpenStatic)

            If rsp.RecordCount > 0 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "PRODUCT WISE PURCHASE  ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, "QTY ")

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, "AMT ")
                rsp.MoveFirst()

                Do While rsp.EOF = False
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, rsp.Fields("PNAME").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsp.Fields("QTY").Value)

                    totdramount = totdramount + rsp.Fields("QTY").Value

                    myform.MSHFlexGrid1.set_TextMatrix(j, 9, rsp.Fields("AMT").Value)

                    totcramount = totcramount + rsp.Fields("AMT").Value
                    rsp.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "TOTAL : ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, totdramount)

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, totcramount)

            End If
            If IsNothing(rsp) = False Then
                If rsp.State = 1 Then rsp.Close()
                rsp = Nothing
            End If
            ' Totals are reset before the credit-note section.
            totdramount = 0
            totcramount = 0
            'CREDIT NOTE
            qrystr = "select product.pname as pname, sum(creditdetail.quantity) as qty ,sum(creditdetail.amount) as amt from ((creditdetail left join credit on credit.creditno=creditdetail.creditno)" & _
                    "left join product on product.pno1=creditdetail.pno1)where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                    " and credit.pcode=" & PC & " and product.pno1 in(" & strinv & ") group by pname order by pname"

            ' The credit-note section sums the stored line amount rather than computing quantity
            ' times rate.
            rsp = New ADODB.Recordset
            rsp.Open(qrystr, obj, ADODB.CursorTypeEnum.adOpenStatic)

            If rsp.RecordCount > 0 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "PRODUCT WISE CREDIT  ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, "QTY ")

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, "AMT ")
                rsp.MoveFirst()

                Do While rsp.EOF = False
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, rsp.Fields("PNAME").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsp.Fields("QTY").Value)

                    totdramount = totdramount + rsp.Fields("QTY").Value

                    myform.MSHFlexGrid1.set_TextMatrix(j, 9, rsp.Fields("AMT").Value)

                    totcramount = totcramount + rsp.Fields("AMT").Value
                    rsp.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "TOTAL : ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, (totdramount))

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, (totcramount))

            End If
            If IsNothing(rsp) = False Then
                If rsp.State = 1 Then rsp.Close()
                rsp = Nothing
            End If
            ' Totals are reset before the debit-note section.
            totdramount = 0
            totcramount = 0
            'debit note
            qrystr = "select product.pname as pname, sum(debitdetail.quantity) as qty ,sum(debitdetail.amount) as amt from ((debitdetail left join debit on debit.creditno=debitdetail.creditno)" & _
                    "left join product on product.pno1=debitdetail.pno1)where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                    " and debit.pcode=" & PC & " and product.pno1 in(" & strinv & ") group by pname order by pname"

            ' The debit-note section mirrors the credit-note section, using debitdetail joined to
            ' debit on creditno.
            rsp = New ADODB.Recordset
            rsp.Open(qrystr, obj, ADODB.CursorTypeEnum.adOpenStatic)

            If rsp.RecordCount > 0 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "PRODUCT WISE DEBIT  ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, "QTY ")

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, "AMT ")
                rsp.MoveFirst()

                Do While rsp.EOF = False
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    j = j + 1
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, rsp.Fields("PNAME").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, (rsp.Fields("QTY").Value))

                    totdramount = totdramount + rsp.Fields("QTY").Value

                    myform.MSHFlexGrid1.set_TextMatrix(j, 9, (rsp.Fields("AMT").Value))

                    totcramount = totcramount + rsp.Fields("AMT").Value
                    rsp.MoveNext()
                Loop
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, "TOTAL : ")

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, (totdramount))

                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(j, 9, (totcramount))

            End If
            If IsNothing(rsp) = False Then
                If rsp.State = 1 Then rsp.Close()
                rsp = Nothing
            End If

        End If

        totdramount = 0
        totcramount = 0

        ' The returned value is the grid's row count once the whole ledger has been appended,
        ' which is also the index of the next free row for a caller that adds more.
        j = myform.MSHFlexGrid1.Rows

        Return j
    End Function

End Class
