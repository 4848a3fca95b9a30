' Fills a form's grid with a report of money receipt, voucher and journal entries whose mode is
' 'H' or 'D' and that have a detail line for one party code, filtered by entry, clear or mode
' date. K_Report_AllClear first builds one SQL string per selected entry type and then opens each
' one that is non-empty on a shared ADODB connection. It then walks the three recordsets in a
' fixed order: money receipts, then vouchers, then journals. A single row counter carries across
' the three loops, so each type's rows follow the previous type's rows. For each entry, two small
' queries against the matching detail table fill the amount and counter-party columns before the
' next record is read.
Imports ADODB
Partial Public Class EvneVex
#Region "Clear Date Report All"

   ''' <summary>
   ''' K_RepNo picks the filter: 0 is entry date in range with a clear date set, 1 is entry date in
   ''' range with no clear date, 2 is clear date in range, and 3 is mode date in range. Each element
   ''' of k_sllist1 picks a source: 0 for money, 1 for voucher and 2 for journal. K_Pcode limits the
   ''' report to entries with a detail line for that party. Progress reporting and the early-exit
   ''' check happen only inside the voucher loop.
   ''' </summary>
   Public Sub K_Report_AllClear(ByVal myform As Object, ByVal constring As String, _
                               ByVal cdt1 As Date, ByVal cdt2 As Date, _
                               ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                               ByVal K_RepNo As Integer, _
                               ByVal K_reptitle As String, _
                               ByVal K_Party As Object, _
                               ByVal K_SlList As Object, _
                               ByVal k_sllist1 As Object, ByVal K_Pcode As Long, _
                               ByVal LoginOperator As String)

      'Arguments  : K_RepNo >> Report No. Selection : Date Selection D1 to D2

      On Error Resume Next

      ' Under On Error Resume Next, a failing statement is skipped and the next one runs, so a
      ' failed query or field read leaves cells blank or unchanged rather than stopping the
      ' report.
      Dim er As New clsPmsErrorLog, kcount As Long

      Dim errReply As Integer, I As Object
      Dim Cn As New ADODB.Connection

      ' Every recordset below, including the per-row lookups, runs on this one connection, which
      ' is closed only at the end or on early exit.
      Cn.Open(constring)
      Dim fdate, Tdate As Date

      Dim msg0, msg1 As String

      Dim errcode As Integer, recpos As Integer

      ' Index 0 is money, 1 is voucher and 2 is journal; True means that source's query string was
      ' never built and its loop is skipped.
      Dim cancel_flg(2) As Boolean
      Dim pv_cod, pv_cod1 As String
      Dim j_cod As String
      Dim msg, pv_str, v_str, j_str As String

      Dim icount As Integer
      Dim TOFFLAG As Boolean
      ' p_rs, v_rs and j_rs hold the header rows of each source, while bal_rs and crtot_rs are
      ' reused for every per-row lookup and reopened each time.
      Dim p_rs, v_rs, j_rs, bal_rs, crtot_rs As ADODB.Recordset


      p_rs = New ADODB.Recordset
      v_rs = New ADODB.Recordset
      j_rs = New ADODB.Recordset
      bal_rs = New ADODB.Recordset
      crtot_rs = New ADODB.Recordset

      If I = 0 Then
         myform.Show()
      Else
         myform.Hide()
      End If
      ' The label below shows the title with both dates as dd/MM/yy; cdt1 of 5 March 2024 prints
      ' as 05/03/24.
      myform.Text = "|| Clear Date Report Accounts Special ||"

      myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
      myform.Label3.Text = K_reptitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

      'init
      fdate = cdt1
      ' fdate and Tdate are read through Mid, which works on their text form, so the SQL date
      ' literals depend on how these Date values convert to strings.
      Tdate = cdt2

      ' All four branches share one shape and differ only in which date column is tested and in
      ' the cleardate condition, so a change to the query shape must be made in all twelve
      ' strings.
      If K_RepNo = 0 Then

         ' A type listed more than once in k_sllist1 just rebuilds the same string, and a type
         ' that is not listed leaves its string unset, which later turns on its cancel flag.
         For I = 0 To UBound(k_sllist1)
            errcode = k_sllist1(I)
            If errcode = 0 Then
               ' The date slices read the text as dd/MM/yyyy and reorder it to month/day/year
               ' inside Jet # delimiters: '05/03/2024' gives #03/05/2024#. The IN subquery keeps
               ' only headers that have a detail line for K_Pcode, and val(mno) sorts numbers in
               ' numeric order, so 9 comes before 10.
               pv_cod = "select [money].* from [money] where mop in('H','D') and " & _
             " [money].mdate between #" & Mid(fdate, 4, 2) & "/" & _
             Mid(fdate, 1, 2) & "/" & _
              Mid(fdate, 7, 4) & "# " & _
             "and #" & Mid(Tdate, 4, 2) & "/" & _
              Mid(Tdate, 1, 2) & "/" & _
              Mid(Tdate, 7, 4) & "#" & _
                " and cleardate is not null " & _
        " and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            ElseIf errcode = 1 Then
               pv_cod1 = "select voucher.* from voucher where mop in('H','D') and " & _
               " voucher.mdate between #" & Mid(fdate, 4, 2) & "/" & _
                Mid(fdate, 1, 2) & "/" & _
                Mid(fdate, 7, 4) & "# " & _
               "and #" & Mid(Tdate, 4, 2) & "/" & _
                Mid(Tdate, 1, 2) & "/" & _
                Mid(Tdate, 7, 4) & "#" & _
               " and cleardate is not null  " & _
                  " and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"

            ElseIf errcode = 2 Then
               ' The journal query uses the same filter as the money and voucher queries, so
               ' journal rows are limited to K_Pcode in the same way.
               j_cod = "select journal.* from journal where mop in('H','D') and " & _
                    " journal.mdate between #" & Mid(fdate, 4, 2) & "/" & _
                     Mid(fdate, 1, 2) & "/" & _
                     Mid(fdate, 7, 4) & "# " & _
                    "and #" & Mid(Tdate, 4, 2) & "/" & _
                     Mid(Tdate, 1, 2) & "/" & _
                     Mid(Tdate, 7, 4) & "#" & _
                    " and cleardate is not null  " & _
                     " and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            End If
         Next I


      ElseIf K_RepNo = 1 Then
         'All UnClear

         For I = 0 To UBound(k_sllist1)
            ' Same source selection as above, but for unclear entries: the entry date must be in
            ' range and cleardate must be null.
            errcode = k_sllist1(I)
            If errcode = 0 Then
               pv_cod = "select [money].* from [money] where mop in('H','D') and " & _
             " [money].mdate between #" & Mid(fdate, 4, 2) & "/" & _
             Mid(fdate, 1, 2) & "/" & _
              Mid(fdate, 7, 4) & "# " & _
             "and #" & Mid(Tdate, 4, 2) & "/" & _
              Mid(Tdate, 1, 2) & "/" & _
              Mid(Tdate, 7, 4) & "#" & _
                " and cleardate is null  " & _
  " and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"


            ElseIf errcode = 1 Then

               pv_cod1 = "select voucher.* from voucher where mop in('H','D') and " & _
               " voucher.mdate between #" & Mid(fdate, 4, 2) & "/" & _
                Mid(fdate, 1, 2) & "/" & _
                Mid(fdate, 7, 4) & "# " & _
               "and #" & Mid(Tdate, 4, 2) & "/" & _
                Mid(Tdate, 1, 2) & "/" & _
                Mid(Tdate, 7, 4) & "#" & _
               " and cleardate is null  " & _
 " and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"

            ElseIf errcode = 2 Then
               j_cod = "select journal.* from journal where mop in('H','D') and " & _
                    " journal.mdate between #" & Mid(fdate, 4, 2) & "/" & _
                     Mid(fdate, 1, 2) & "/" & _
                     Mid(fdate, 7, 4) & "# " & _
                    "and #" & Mid(Tdate, 4, 2) & "/" & _
                     Mid(Tdate, 1, 2) & "/" & _
                     Mid(Tdate, 7, 4) & "#" & _
                    " and cleardate is null " & _
   " and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            End If
         Next I

      ElseIf K_RepNo = 2 Then

         'All
         For I = 0 To UBound(k_sllist1)
            errcode = k_sllist1(I)
            If errcode = 0 Then
               ' In mode 2 the range applies to cleardate itself, so rows with a null cleardate
               ' drop out through BETWEEN, with no explicit null test.
               pv_cod = "select [money].* from [money] where mop in('H','D') and " & _
             " [money].cleardate between #" & Mid(fdate, 4, 2) & "/" & _
             Mid(fdate, 1, 2) & "/" & _
             Mid(fdate, 7, 4) & "# " & _
             "and #" & Mid(Tdate, 4, 2) & "/" & _
             Mid(Tdate, 1, 2) & "/" & _
             Mid(Tdate, 7, 4) & "#  " & _
                " and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            ElseIf errcode = 1 Then
               pv_cod1 = "select voucher.* from voucher where mop in('H','D') and " & _
               " voucher.cleardate between #" & Mid(fdate, 4, 2) & "/" & _
                Mid(fdate, 1, 2) & "/" & _
                Mid(fdate, 7, 4) & "# " & _
               "and #" & Mid(Tdate, 4, 2) & "/" & _
                Mid(Tdate, 1, 2) & "/" & _
                Mid(Tdate, 7, 4) & "# " & _
               " and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            ElseIf errcode = 2 Then
               j_cod = "select journal.* from journal where mop in('H','D') and " & _
                    " journal.cleardate between #" & Mid(fdate, 4, 2) & "/" & _
                     Mid(fdate, 1, 2) & "/" & _
                     Mid(fdate, 7, 4) & "# " & _
                    "and #" & Mid(Tdate, 4, 2) & "/" & _
                     Mid(Tdate, 1, 2) & "/" & _
                     Mid(Tdate, 7, 4) & "# " & _
                 " and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"

            End If
         Next I

      ElseIf K_RepNo = 3 Then


         'All
         For I = 0 To UBound(k_sllist1)
            errcode = k_sllist1(I)
            If errcode = 0 Then
               ' In mode 3 the range applies to mopdate, and cleardate is not tested, so both
               ' clear and unclear entries appear.
               pv_cod = "select [money].* from [money] where mop in('H','D') and " & _
             " [money].mopdate between #" & Mid(fdate, 4, 2) & "/" & _
             Mid(fdate, 1, 2) & "/" & _
             Mid(fdate, 7, 4) & "# " & _
             "and #" & Mid(Tdate, 4, 2) & "/" & _
             Mid(Tdate, 1, 2) & "/" & _
             Mid(Tdate, 7, 4) & "#  " & _
                " and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            ElseIf errcode = 1 Then
               pv_cod1 = "select voucher.* from voucher where mop in('H','D') and " & _
               " voucher.mopdate between #" & Mid(fdate, 4, 2) & "/" & _
                Mid(fdate, 1, 2) & "/" & _
                Mid(fdate, 7, 4) & "# " & _
               "and #" & Mid(Tdate, 4, 2) & "/" & _
                Mid(Tdate, 1, 2) & "/" & _
                Mid(Tdate, 7, 4) & "# " & _
               " and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            ElseIf errcode = 2 Then
               j_cod = "select journal.* from journal where mop in('H','D') and " & _
                    " journal.mopdate between #" & Mid(fdate, 4, 2) & "/" & _
                     Mid(fdate, 1, 2) & "/" & _
                     Mid(fdate, 7, 4) & "# " & _
                    "and #" & Mid(Tdate, 4, 2) & "/" & _
                     Mid(Tdate, 1, 2) & "/" & _
                     Mid(Tdate, 7, 4) & "# " & _
                  " and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ") order by mdate,val(mno)"
            End If
         Next I
      End If

      'header

      myform.MSHFlexGrid1.Rows = 2
      ' There are ten columns: type, number, date, instrument number, clear date, party, amount,
      ' bank, instrument date and narration, matching the header texts set below.
      myform.MSHFlexGrid1.set_Cols(10)
      myform.MSHFlexGrid1.set_ColWidth(0, 1500)
      myform.MSHFlexGrid1.set_ColWidth(1, 1000)
      myform.MSHFlexGrid1.set_ColWidth(2, 1400)
      myform.MSHFlexGrid1.set_ColWidth(3, 1200)
      myform.MSHFlexGrid1.set_ColWidth(4, 1400)
      myform.MSHFlexGrid1.set_ColWidth(5, 1900)
      myform.MSHFlexGrid1.set_ColWidth(6, 1500)
      myform.MSHFlexGrid1.set_ColWidth(7, 1900)
      myform.MSHFlexGrid1.set_ColWidth(8, 1400)
      myform.MSHFlexGrid1.set_ColWidth(9, 3000)
      ' In the MSFlexGrid alignment constants, 1 is left-centre and 7 is right-centre, so only the
      ' amount column (6) is right-aligned, in both body and fixed rows.
      myform.MSHFlexGrid1.set_ColAlignment(0, 1)
      myform.MSHFlexGrid1.set_ColAlignment(1, 1)
      myform.MSHFlexGrid1.set_ColAlignment(2, 1)
      myform.MSHFlexGrid1.set_ColAlignment(3, 1)
      myform.MSHFlexGrid1.set_ColAlignment(4, 1)
      myform.MSHFlexGrid1.set_ColAlignment(5, 1)
      myform.MSHFlexGrid1.set_ColAlignment(6, 7)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
      myform.MSHFlexGrid1.set_ColAlignment(8, 1) 'LEFT
      myform.MSHFlexGrid1.set_ColAlignment(9, 1)


      myform.MSHFlexGrid1.set_TextMatrix(0, 0, "TYPE OF")
      myform.MSHFlexGrid1.set_TextMatrix(0, 1, "NO")
      myform.MSHFlexGrid1.set_TextMatrix(0, 2, "DATE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 3, "DD/CH NO")
      myform.MSHFlexGrid1.set_TextMatrix(0, 4, "CLEAR DATE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PARTY NAME")
      myform.MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
      myform.MSHFlexGrid1.set_TextMatrix(0, 7, "BANK NAME")
      myform.MSHFlexGrid1.set_TextMatrix(0, 8, "DD/CH DATE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 9, "NARRATION")
      ' Row 1 starts blank, so a report with no entries still shows one empty body row under the
      ' header.
      myform.MSHFlexGrid1.set_TextMatrix(1, 0, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 1, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 2, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 3, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 4, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 5, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 6, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 7, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 8, "")
      myform.MSHFlexGrid1.set_TextMatrix(1, 9, "")


      With myform

         .MSHFlexGrid1.set_TextMatrix(1, 0, "")
         .MSHFlexGrid1.set_TextMatrix(1, 1, "")
         .MSHFlexGrid1.set_TextMatrix(1, 2, "")
         .MSHFlexGrid1.set_TextMatrix(1, 3, "")
         .MSHFlexGrid1.set_TextMatrix(1, 4, "")
         .MSHFlexGrid1.set_TextMatrix(1, 5, "")
         .MSHFlexGrid1.set_TextMatrix(1, 6, "")
         .MSHFlexGrid1.set_TextMatrix(1, 7, "")
         .MSHFlexGrid1.set_TextMatrix(1, 8, "")
         .MSHFlexGrid1.set_TextMatrix(1, 9, "")

      End With


      ' An unset String compares equal to "" in VB, so an unselected source lands here and its
      ' loop is skipped.
      If pv_cod = "" Then
         p_rs = Nothing
         cancel_flg(0) = True
      Else
         p_rs = Nothing
         p_rs = New ADODB.Recordset
         ' A static cursor is used because the loops depend on RecordCount and AbsolutePosition.
         p_rs.Open(pv_cod, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
         cancel_flg(0) = False
         ' pv_str, v_str and j_str become the text of column 0 for every row of that source.
         pv_str = "MONEY RECEIPT"
      End If

      If pv_cod1 = "" Then
         v_rs = Nothing
         cancel_flg(1) = True
      Else
         v_rs = Nothing
         v_rs = New ADODB.Recordset
         v_rs.Open(pv_cod1, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
         cancel_flg(1) = False
         v_str = "VOUCHER"
      End If

      If j_cod = "" Then
         j_rs = Nothing
         cancel_flg(2) = True
      Else
         j_rs = Nothing
         j_rs = New ADODB.Recordset
         j_rs.Open(j_cod, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
         cancel_flg(2) = False
         j_str = "JOURNAL"
      End If


      With myform
         ' Rows starts at 2 and grows by one per entry, while icount starts at 0 and is bumped
         ' first, so entries land in rows 1 to n. After n entries the grid has n + 2 rows.
         .MSHFlexGrid1.Rows = 2
         ' Row 0 stays fixed as the header while the body rows scroll.
         .MSHFlexGrid1.fixedRows = 1
         'for moneyreceipt
         If cancel_flg(0) = False Then

            ' RecordCount > 0 guards MoveFirst, so an empty result adds no rows and leaves TOFFLAG
            ' unchanged.
            If p_rs.RecordCount > 0 Then
               p_rs.MoveFirst()
               TOFFLAG = True
               Do While p_rs.EOF = False

                  .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                  ' icount is bumped before writing, so the first money receipt lands in row 1,
                  ' which overwrites the blank row set up earlier.
                  icount = icount + 1
                  .MSHFlexGrid1.set_TextMatrix(icount, 0, pv_str)

                  .MSHFlexGrid1.set_TextMatrix(icount, 1, p_rs.Fields("mno").Value)

                  .MSHFlexGrid1.set_TextMatrix(icount, 2, Format(p_rs.Fields("mdate").Value, "dd/MM/yy"))
                  .MSHFlexGrid1.set_TextMatrix(icount, 3, p_rs.Fields("mopno").Value)

                  ' A null clear date gives an empty cell instead of a formatted date.
                  If Not IsDBNull(p_rs.Fields("cleardate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, Format(p_rs.Fields("cleardate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, "")
                  End If


                  ' Sums this entry's detail lines for the report party only. mno & "" turns a
                  ' null into text, and doubling quotes keeps the literal intact, so O'1 becomes
                  ' 'O''1'.
                  msg = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from moneydetail where mno='" & Replace(p_rs.Fields("mno").Value & "", "'", "''") & "' and pcode=" & K_Pcode
                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                  If bal_rs.RecordCount >= 0 Then

                     ' The amount shown is the credit total when it is positive and the debit
                     ' total otherwise: crtot 0 and drtot 1500 print 1500.00. The #######0.00
                     ' format keeps at least one integer digit, so 0.5 prints 0.50.
                     If bal_rs.Fields("crtot").Value > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("crtot").Value, "#######0.00"))
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("drtot").Value, "#######0.00"))
                     End If

                  End If

                  ' Looks for detail lines of the same entry that belong to any other party, to
                  ' name the counterpart in column 5.
                  msg = "select pcode from moneydetail where mno='" & Replace(p_rs.Fields("mno").Value & "", "'", "''") & "' and pcode <>" & K_Pcode

                  If Not (IsNothing(bal_rs)) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If

                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                  ' Only the first non-matching detail row is used, so an entry with several other
                  ' parties shows just one of them. The party cell stays unwritten when there are
                  ' none.
                  If bal_rs.RecordCount > 0 Then

                     crtot_rs = Nothing
                     crtot_rs = New ADODB.Recordset
                     ' pcode is concatenated without quotes, so party.pcode is compared as a
                     ' number here, just as it is in the K_Pcode filters.
                     crtot_rs.Open("select * from party where party.pcode=" & bal_rs.Fields("pcode").Value, _
                     Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                     If crtot_rs.RecordCount > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, crtot_rs.Fields("pname").Value)
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, "")
                     End If

                  End If


                  ' crtot_rs is closed but kept as an object. The next row sets it to Nothing and
                  ' opens a fresh one before using it.
                  If Not IsNothing(crtot_rs) Then
                     If crtot_rs.State = 1 Then
                        crtot_rs.Close()
                     End If
                  End If
                  If Not IsNothing(bal_rs) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If

                  ' Bank, instrument date and narration come straight from the header row. Only
                  ' the instrument date gets a null check, and it is shown as dd/MM/yy.
                  .MSHFlexGrid1.set_TextMatrix(icount, 7, p_rs.Fields("mopbank").Value)
                  If Not IsDBNull(p_rs.Fields("mopdate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 8, Format(p_rs.Fields("mopdate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 8, "")
                  End If

                  .MSHFlexGrid1.set_TextMatrix(icount, 9, p_rs.Fields("narration").Value)

                  p_rs.MoveNext()
               Loop
            End If
         End If

         'Vouchers
         If cancel_flg(1) = False Then
            If v_rs.RecordCount > 0 Then
               v_rs.MoveFirst()
               TOFFLAG = True
               Do While v_rs.EOF = False

                  ' AbsolutePosition is 1 on the first voucher, which is the one record that opens
                  ' the progress display. Every later record polls it instead.
                  recpos = v_rs.AbsolutePosition

                  kcount = recpos

                  msg0 = "Clear Date Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                  'process status
                  If Val(kcount) = 1 Then
                     ' errReply keeps the handle returned here, which pmsProcessStatus and
                     ' pmsCloseProcess use later.
                     errReply = pmsSetProcess("Please Wait !!! Preparing Report.....", msg0)
                  Else
                     ' When the status check returns True, the report stops at once. Open
                     ' recordsets and the connection are closed, the grid keeps the rows filled so
                     ' far, and neither the user log nor pmsCloseProcess is called.
                     If pmsProcessStatus(errReply, "") = True Then
                        If Not IsNothing(p_rs) Then
                           If p_rs.State = 1 Then p_rs.Close()
                        End If
                        If Not IsNothing(j_rs) Then
                           If j_rs.State = 1 Then j_rs.Close()
                        End If
                        If v_rs.State = 1 Then v_rs.Close()
                        Cn.Close()
                        Exit Sub
                     End If
                  End If
                  'process status
                  msg1 = "Gathering Information....."

                  ' Voucher rows continue from the icount left by the money loop. After three
                  ' money rows, the first voucher goes to row 4.
                  .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                  icount = icount + 1
                  .MSHFlexGrid1.set_TextMatrix(icount, 0, v_str)

                  .MSHFlexGrid1.set_TextMatrix(icount, 1, v_rs.Fields("mno").Value)

                  If Not IsDBNull(v_rs.Fields("mdate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 2, Format(v_rs.Fields("mdate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 2, "")
                  End If

                  .MSHFlexGrid1.set_TextMatrix(icount, 3, v_rs.Fields("mopno").Value)

                  If Not IsDBNull(v_rs.Fields("cleardate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, Format(v_rs.Fields("cleardate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, "")
                  End If


                  ' This is the same credit-or-debit amount rule as for money receipts, read from
                  ' voucherdetail.
                  msg = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from voucherdetail where mno='" & Replace(v_rs.Fields("mno").Value & "", "'", "''") & "' and pcode=" & K_Pcode
                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                  If bal_rs.RecordCount >= 0 Then
                     If bal_rs.Fields("crtot").Value > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("crtot").Value, "#######0.00"))
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("drtot").Value, "#######0.00"))
                     End If
                  End If
                  msg = "select pcode from voucherdetail where mno='" & Replace(v_rs.Fields("mno").Value & "", "'", "''") & "' and pcode <>" & K_Pcode

                  If Not IsNothing(bal_rs) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If

                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                  ' Unlike the money and journal loops, this test also passes when the other-party
                  ' query returns zero rows.
                  If bal_rs.RecordCount >= 0 Then
                     crtot_rs = Nothing
                     crtot_rs = New ADODB.Recordset
                     crtot_rs.Open("Select * from party where party.pcode=" & bal_rs.Fields("pcode").Value, _
                     Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                     If crtot_rs.RecordCount > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, crtot_rs.Fields("pname").Value)
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, "")
                     End If
                  End If
                  If Not IsNothing(crtot_rs) Then
                     If crtot_rs.State = 1 Then
                        crtot_rs.Close()
                     End If
                  End If
                  If Not IsNothing(bal_rs) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If
                  .MSHFlexGrid1.set_TextMatrix(icount, 7, v_rs.Fields("mopbank").Value)
                  ' IIf evaluates both branches and passes an empty string to Format when mopdate
                  ' is null.
                  .MSHFlexGrid1.set_TextMatrix(icount, 8, Format(IIf(Not IsDBNull(v_rs.Fields("mopdate").Value), v_rs.Fields("mopdate").Value, ""), "dd/MM/yy"))
                  .MSHFlexGrid1.set_TextMatrix(icount, 9, v_rs.Fields("narration").Value)
                  v_rs.MoveNext()

               Loop

            End If

         End If
         'for journal
         If cancel_flg(2) = False Then


            ' Journal rows follow the voucher rows on the shared icount and use journaldetail for
            ' the same amount and party lookups.
            If j_rs.RecordCount > 0 Then
               j_rs.MoveFirst()
               TOFFLAG = True
               Do While j_rs.EOF = False


                  .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                  icount = icount + 1
                  .MSHFlexGrid1.set_TextMatrix(icount, 0, j_str)

                  .MSHFlexGrid1.set_TextMatrix(icount, 1, j_rs.Fields("mno").Value)

                  If Not IsDBNull(j_rs.Fields("mdate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 2, Format(j_rs.Fields("mdate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 2, "")
                  End If

                  .MSHFlexGrid1.set_TextMatrix(icount, 3, j_rs.Fields("mopno").Value)

                  If Not IsDBNull(j_rs.Fields("cleardate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, Format(j_rs.Fields("cleardate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 4, "")
                  End If

                  ' Sums journaldetail lines of this entry for K_Pcode alone and shows credit when
                  ' it is positive, otherwise debit.
                  msg = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from journaldetail where mno='" & Replace(j_rs.Fields("mno").Value & "", "'", "''") & "' and pcode=" & K_Pcode
                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                  If bal_rs.RecordCount >= 0 Then

                     If bal_rs.Fields("crtot").Value > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("crtot").Value, "#######0.00"))
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 6, Format(bal_rs.Fields("drtot").Value, "#######0.00"))
                     End If

                  End If

                  ' The counterpart party for a journal is again the first journaldetail line
                  ' whose pcode differs from K_Pcode.
                  msg = "select pcode from journaldetail where mno='" & Replace(j_rs.Fields("mno").Value & "", "'", "''") & "' and pcode<>" & K_Pcode

                  If Not IsNothing(bal_rs) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If
                  bal_rs = Nothing
                  bal_rs = New ADODB.Recordset
                  bal_rs.Open(msg, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                  If bal_rs.RecordCount > 0 Then
                     crtot_rs = Nothing
                     crtot_rs = New ADODB.Recordset
                     crtot_rs.Open("select * from party where party.pcode=" & bal_rs.Fields("pcode").Value, _
                     Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                     If crtot_rs.RecordCount > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, crtot_rs.Fields("pname").Value)
                     Else
                        .MSHFlexGrid1.set_TextMatrix(icount, 5, "")
                     End If
                  End If
                  If Not IsNothing(crtot_rs) Then
                     If crtot_rs.State = 1 Then
                        crtot_rs.Close()
                     End If
                  End If
                  If Not IsNothing(bal_rs) Then
                     If bal_rs.State = 1 Then
                        bal_rs.Close()
                     End If
                     bal_rs = Nothing
                  End If

                  .MSHFlexGrid1.set_TextMatrix(icount, 7, j_rs.Fields("mopbank").Value)
                  If Not IsDBNull(j_rs.Fields("mopdate").Value) Then
                     .MSHFlexGrid1.set_TextMatrix(icount, 8, Format(j_rs.Fields("mopdate").Value, "dd/MM/yy"))
                  Else
                     .MSHFlexGrid1.set_TextMatrix(icount, 8, "")
                  End If
                  .MSHFlexGrid1.set_TextMatrix(icount, 9, j_rs.Fields("narration").Value)

                  j_rs.MoveNext()
               Loop
            End If
         End If
         ' TOFFLAG is set only when at least one source had rows. With n entries, row n+1 is the
         ' spare blank row, and it is dropped only if its type cell is empty.
         If TOFFLAG = True Then
            If .MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "" Then .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
         End If

         ' The log entry records the form title and at most the first 200 characters of the
         ' heading with its date range.
         WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
         ' This closes the progress display opened in the voucher loop, using the errReply handle.
         pmsCloseProcess(errReply)
      End With

      ' The header recordsets are closed only if they are still open. A source that was skipped
      ' was already set to Nothing, so its block is passed over.
      If Not IsNothing(j_rs) Then
         If j_rs.State = 1 Then
            j_rs.Close()
         End If

         j_rs = Nothing
      End If

      If Not IsNothing(v_rs) Then
         If v_rs.State = 1 Then
            v_rs.Close()
         End If
         v_rs = Nothing
      End If

      If Not IsNothing(p_rs) Then
         If p_rs.State = 1 Then
            p_rs.Close()
         End If
         p_rs = Nothing
      End If
      ' The connection is closed after all recordsets, and the later Nothing assignments drop the
      ' remaining references before a forced collection releases the ADODB objects.
      Cn.Close()
      j_rs = Nothing
      v_rs = Nothing
      p_rs = Nothing
      bal_rs = Nothing
      System.GC.Collect()

   End Sub

#End Region


End Class
