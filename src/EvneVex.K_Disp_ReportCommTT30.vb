Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EvneVex
   ''' <summary>
   ''' Fills myform.MSHFlexGrid1 with commitment detail rows whose done date falls between cdt1 and
   ''' cdt2, grouped by headquarter when kHQT is True and otherwise by MSR when kMSR is True. Each
   ''' group is followed by a subtotal row, and a grand total row comes at the end. sql1 carries one
   ''' id or a comma-separated list of ids. Each detail row's invoice is looked up in sale to show
   ''' its gross, paid and outstanding amounts.
   ''' </summary>
   Public Sub K_Disp_ReportCommTT30(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal sq As Object, ByVal sql1 As Object, ByVal kHQT As Boolean, _
   ByVal kMSR As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
   Optional ByVal RptLegend As String = "")
      ' Any failing statement is skipped and execution carries on, so a missing lookup row leaves
      ' its grid cell empty or keeps the earlier value rather than stopping the report.
      On Error Resume Next
      ' g and k are late-bound loop counters. g is also read once before it is first assigned.
      Dim g As Object, k As Object
      Dim s As New clsPmsErrorLog
      Dim conn1 As ADODB.Connection
      conn1 = New ADODB.Connection
      ' This one connection serves every recordset in the routine. It is closed at the end, or
      ' early when the user cancels the progress dialog.
      conn1.Open(constring, "", "", -1)
      Dim sql As String, msrname As String, spc As String
      Dim lrow As Integer, mm As String, lr As Integer, rst3 As String
      Dim mtbl As String, Lo As Integer
      Dim rowno As Integer, sql0 As String, commttArr() As Object
      ' commttamt is not an amount here. It holds the commitment number of the previous detail
      ' row, so header lookups run only when that number changes. commttamt1 sums the commitment
      ' amounts of the current group.
      Dim commttamt As Double, commttamt1 As Double, commttamt2 As Double, commttamt3 As Double, _
      lcon2 As Integer, invamt As Double, paidamt As Double, outamt As Double
      Dim rstp_dist As ADODB.Recordset
      Dim rstp_msr As ADODB.Recordset
      Dim rstp_commtt As ADODB.Recordset
      Dim rstp_commttdet As ADODB.Recordset
      Dim rstp_commtt1 As ADODB.Recordset
      Dim rstp_sale As ADODB.Recordset
      Dim invno As String, total As Double, otamt As Double, totamt As Double, ttpaidamt As Double, _
      totouts As Double, ttinvamt As Double, lcondone As Double, totrows As Double, ttcommttamt2 As Double, ttcommttamt3 As Double

      rstp_dist = New ADODB.Recordset
      rstp_msr = New ADODB.Recordset
      rstp_commtt = New ADODB.Recordset
      rstp_commttdet = New ADODB.Recordset
      rstp_commtt1 = New ADODB.Recordset
      rstp_sale = New ADODB.Recordset

      ' g has not been assigned yet, so this compares its initial value.
      If g = 0 Then
         myform.Show()
      Else
         myform.Hide()
      End If

      myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
      myform.Text = "|| Bill Wise Outstanding Committment (Other Report) ||"
      ' Dates appear in the caption as dd/MM/yy. For example, 5 March 2024 shows as 05/03/24.
      myform.Label3.Text = "Bill Wise Outstanding Committment [HQtr / MSR] Report From : " & Format(cdt1, "dd/MM/yy") & " To " & _
      Format(cdt2, "dd/MM/yy")
      spc = ""
      ' lcols gets one comma-separated list of commitment numbers for each selected id that
      ' matched anything. sql3 holds the ids parsed from sql1.
      Dim lcols() As Object, sql3() As Object

      ' Headquarter mode. Each piece of sql1 goes through Val, so " 7" becomes 7 and a non-numeric
      ' piece becomes 0. For example, "12, 7" yields sql3 = {12, 7}.
      If kHQT Then 'hqtr
         If InStr(1, sql1, ",") > 0 Then
            commttArr = Split(sql1, ",")
            ReDim sql3(UBound(commttArr))
            For g = 0 To UBound(commttArr)
               sql3(g) = Val(commttArr(g))
            Next
         Else
            ReDim sql3(0)
            sql3(0) = Val(sql1)
         End If

         ' lrow starts at -1 so the first id with matches fills lcols(0). lcon2 becomes 1 once any
         ' commitment is found.
         lrow = -1
         lcon2 = 0
         For g = 0 To UBound(sql3)
            sql = ""
            ' Selects the commitments of this headquarter that have at least one detail row done
            ' inside the date range.
            sql = "select commtt.commttno from  commtt where commtt.headqtr in(" & sql3(g) & ")"
            ' Mid picks pieces from the date's string form on the assumption that it reads
            ' dd/MM/yyyy. The pieces are reordered into an Access #MM/dd/yyyy# literal, so
            ' 05/03/2024 becomes #03/05/2024#.
            sql = sql & "  and commtt.commttno in(select commttdetail.commttno from commttdetail where commttdetail.commttdonedate between #" & _
            Mid(cdt1, 4, 2) & "/" & Mid(cdt1, 1, 2) & "/" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "/" & Mid(cdt2, 1, 2) & "/" & Mid(cdt2, 7, 4) & "#)"
            rstp_commtt = Nothing
            rstp_commtt = New ADODB.Recordset
            ' A static cursor is used so that RecordCount gives the real row count for the check
            ' below.
            rstp_commtt.Open(sql, conn1, ADODB.CursorTypeEnum.adOpenStatic)
            If rstp_commtt.RecordCount > 0 Then
               ' A slot is added only for ids that returned rows. As a result, lcols indices need
               ' not match sql3 indices.
               lrow = lrow + 1
               Do While rstp_commtt.EOF = False
                  ReDim Preserve lcols(lrow)
                  ' Builds the list with a trailing comma each time, for example "101,102,". The
                  ' comma is trimmed after the loop to give "101,102" for the IN clause.
                  lcols(lrow) = lcols(lrow) & Val(rstp_commtt.Fields("commttno").Value) & ","
                  rstp_commtt.MoveNext()
                  lcon2 = 1
               Loop
               mm = lcols(lrow)
               lcols(lrow) = Mid(mm, 1, Len(mm) - 1)
            End If
         Next g
         kMSR = True
      Else
         ' MSR mode works the same way as headquarter mode but filters commtt on msrno.
         If kMSR Then 'msr
            If InStr(1, sql1, ",") > 0 Then
               commttArr = Split(sql1, ",")
               ReDim sql3(UBound(commttArr))
               For g = 0 To UBound(commttArr)
                  sql3(g) = Val(commttArr(g))
               Next

            Else
               ReDim sql3(0)
               sql3(0) = Val(sql1)
            End If

            lrow = -1
            lcon2 = 0
            For g = 0 To UBound(sql3)
               sql = "select commtt.commttno from  commtt where commtt.msrno in (" & sql3(g) & ")"
               sql = sql & "  and commtt.commttno in (select commttdetail.commttno from commttdetail where commttdetail.commttdonedate between #" & _
               Mid(cdt1, 4, 2) & "/" & Mid(cdt1, 1, 2) & "/" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "/" & Mid(cdt2, 1, 2) & "/" & Mid(cdt2, 7, 4) & "#)"
               rstp_commtt = Nothing
               rstp_commtt = New ADODB.Recordset
               rstp_commtt.Open(sql, conn1, ADODB.CursorTypeEnum.adOpenStatic)
               If rstp_commtt.RecordCount > 0 Then
                  lrow = lrow + 1
                  Do While rstp_commtt.EOF = False
                     ReDim Preserve lcols(lrow)
                     lcols(lrow) = lcols(lrow) & Val(rstp_commtt.Fields("commttno").Value) & ","
                     rstp_commtt.MoveNext()
                     lcon2 = 1
                  Loop
                  mm = lcols(lrow)
                  lcols(lrow) = Mid(mm, 1, Len(mm) - 1)
               End If
            Next g
            ' Releases the lookup recordset once all MSR ids have been processed.
            If Not IsNothing(rstp_commtt) Then
               If rstp_commtt.State = 1 Then
                  rstp_commtt.Close()
               End If
               rstp_commtt = Nothing

            End If
         End If
      End If

      ' Setting Rows to 1 drops every earlier row, so a rerun starts again from just the header.
      myform.MSHFlexGrid1.Rows = 1
      ' Column 9 is given a header later, depending on the mode: MSR NAME in headquarter mode and
      ' HQtr Name in MSR mode.
      myform.MSHFlexGrid1.set_Cols(10)
      myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / MSR / COMMTT NO")
      myform.MSHFlexGrid1.set_TextMatrix(0, 1, "COMMTT DATE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 2, "COMMTT DONE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 3, "COMMTT AMT")
      myform.MSHFlexGrid1.set_TextMatrix(0, 4, "INV NO")
      myform.MSHFlexGrid1.set_TextMatrix(0, 5, "INV DATE")
      myform.MSHFlexGrid1.set_TextMatrix(0, 6, "INV AMT")
      myform.MSHFlexGrid1.set_TextMatrix(0, 7, "PAID AMT")
      myform.MSHFlexGrid1.set_TextMatrix(0, 8, "OUT AMT")
      myform.MSHFlexGrid1.set_TextMatrix(0, 9, "")
      ' Sets a default width for all columns. Most of these widths are overridden individually
      ' below.
      For g = 0 To myform.MSHFlexGrid1.get_Cols - 1
         myform.MSHFlexGrid1.set_ColWidth(g, 1500)
      Next

      ' Alignment 1 is left-centre and 7 is right-centre. Text and date columns go left, and the
      ' amount columns 3 and 6 to 8 go right.
      myform.MSHFlexGrid1.set_ColAlignment(0, 1)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
      myform.MSHFlexGrid1.set_ColAlignment(1, 1)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
      myform.MSHFlexGrid1.set_ColAlignment(2, 1)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
      myform.MSHFlexGrid1.set_ColAlignment(3, 7)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
      myform.MSHFlexGrid1.set_ColAlignment(4, 1)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
      myform.MSHFlexGrid1.set_ColAlignment(5, 1)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
      myform.MSHFlexGrid1.set_ColAlignment(6, 7)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
      myform.MSHFlexGrid1.set_ColAlignment(7, 7)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
      myform.MSHFlexGrid1.set_ColAlignment(8, 7)
      myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
      myform.MSHFlexGrid1.set_ColWidth(0, 3000)
      myform.MSHFlexGrid1.set_ColWidth(1, 1500)
      myform.MSHFlexGrid1.set_ColWidth(2, 1500)
      myform.MSHFlexGrid1.set_ColWidth(3, 1500)
      myform.MSHFlexGrid1.set_ColWidth(4, 1500)
      myform.MSHFlexGrid1.set_ColWidth(5, 1100)
      myform.MSHFlexGrid1.set_ColWidth(6, 1500)
      myform.MSHFlexGrid1.set_ColWidth(7, 1500)
      myform.MSHFlexGrid1.set_ColWidth(8, 1500)
      myform.MSHFlexGrid1.set_ColWidth(9, 2000)

      ' When nothing matched, one row is added so the grid has a row below the fixed header and
      ' FixedRows = 1 can apply.
      If lcon2 = 0 Then
         myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
         myform.MSHFlexGrid1.FixedRows = 1
         myform.MSHFlexGrid1.Row = 1
         myform.MSHFlexGrid1.Col = 1
      End If

      rstp_dist = Nothing
      rstp_dist = New ADODB.Recordset
      ' These full-table recordsets are replaced by single-row lookups inside the group loop.
      rstp_dist.Open("select * from district", conn1, ADODB.CursorTypeEnum.adOpenStatic)
      rstp_msr = Nothing
      rstp_msr = New ADODB.Recordset
      rstp_msr.Open("select * from msr", conn1, ADODB.CursorTypeEnum.adOpenStatic)
      With myform
         ' lr tracks the grid row last written. Starting at 1 leaves row 1 blank under the header
         ' before the first group.
         lr = 0
         lr = lr + 1
         myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
         ' lcols is Nothing when no commitment matched in either mode. In that case only the grand
         ' total row, with zeros, is produced.
         If Not IsNothing(lcols) Then
            For k = LBound(lcols) To UBound(lcols)
               If Not IsNothing(lcols(k)) Then
                  ' sq, a parameter reused as a buffer, selects the detail rows of this group's
                  ' commitments inside the date range.
                  sq = "SELECT commttdetail.* From commttdetail WHERE commttno in(" & lcols(k) & ") and commttdetail.commttdonedate between #" & _
                    Mid(cdt1, 4, 2) & "/" & Mid(cdt1, 1, 2) & "/" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "/" & _
                    Mid(cdt2, 1, 2) & "/" & Mid(cdt2, 7, 4) & "#;"
               End If
               rstp_commttdet = Nothing
               rstp_commttdet = New ADODB.Recordset
               rstp_commttdet.Open(sq, conn1, ADODB.CursorTypeEnum.adOpenStatic)
               If Not IsNothing(lcols(k)) Then
                  ' Selects the commitment headers of this group. Only the first one is read, to
                  ' name the group. Every number in lcols(k) came from a single id, so all of them
                  ' share the same headqtr or msrno.
                  sql0 = "select commtt.* from commtt where commtt.commttno in(SELECT distinct(commttdetail.commttno) From commttdetail WHERE commttdetail.commttno in("
                  sql0 = sql0 & lcols(k) & ") and commttdetail.commttdonedate between #" & Mid(cdt1, 4, 2) & "/" & Mid(cdt1, 1, 2) & "/" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "/" & Mid(cdt2, 1, 2) & "/" & Mid(cdt2, 7, 4) & "#);"
               End If

               rstp_commtt1 = Nothing
               rstp_commtt1 = New ADODB.Recordset
               rstp_commtt1.Open(sql0, conn1, ADODB.CursorTypeEnum.adOpenStatic)
               ' An empty detail set skips the group entirely, with no header, rows or subtotal.
               If rstp_commttdet.RecordCount > 0 Then
                  ' The group header row shows the district or MSR name in column 0 and is
                  ' highlighted yellow below.
                  lr = lr + 1
                  .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                  If kHQT Then
                     rstp_dist = Nothing
                     rstp_dist = New ADODB.Recordset
                     rstp_dist.Open("select * from district where districtno=" & rstp_commtt1.Fields("headqtr").Value, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                     .MSHFlexGrid1.set_TextMatrix(lr, 0, rstp_dist.Fields("districtname").Value)

                  ElseIf kMSR Then
                     rstp_msr = Nothing
                     rstp_msr = New ADODB.Recordset
                     rstp_msr.Open("select * from msr where msrno =" & rstp_commtt1.Fields("msrno").Value, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                     .MSHFlexGrid1.set_TextMatrix(lr, 0, rstp_msr.Fields("msrname").Value)

                  End If
                  .MSHFlexGrid1.Row = lr
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                  commttamt = 0
                  Do Until rstp_commttdet.EOF
                     ' AbsolutePosition restarts at 1 for each group's recordset. So a progress
                     ' dialog is opened on the first row of each group and polled on later rows.
                     rowno = rstp_commttdet.AbsolutePosition
                     Dim rt As Long
                     rt = rowno
                     rst3 = "Bill Wise Outstanding Committment From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                     If Val(rt) = 1 Then
                        Lo = pmsSetProcess("Please Wait !!! Preparing Report.....", rst3)
                     Else
                        ' If pmsProcessStatus returns True, the dialog and connection are closed
                        ' and the routine exits. The grid is left filled only up to this point.
                        If pmsProcessStatus(Lo, "") Then
                           pmsCloseProcess(Lo)
                           conn1.Close()
                           Exit Sub
                        End If
                     End If

                     mtbl = "Gathering Information....."
                     ' Every detail row gets its own grid row, right after the group header or the
                     ' previous detail row.
                     lr = lr + 1
                     .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                     ' The header and column 9 name are looked up only when the commitment number
                     ' differs from the previous row. For example, detail rows 101, 101, 102
                     ' trigger two lookups.
                     If commttamt <> rstp_commttdet.Fields("commttno").Value Then
                        commttamt = rstp_commttdet.Fields("commttno").Value
                        sql0 = "select commtt.* from commtt where commttno =" & commttamt
                        rstp_commtt1 = Nothing
                        rstp_commtt1 = New ADODB.Recordset
                        rstp_commtt1.Open(sql0, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                        rstp_commtt1.MoveFirst()

                        If kHQT Then
                           rstp_msr = Nothing
                           rstp_msr = New ADODB.Recordset
                           rstp_msr.Open("SELECT * from msr where msrno=" & rstp_commtt1.Fields("msrno").Value, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                           msrname = rstp_msr.Fields("msrname").Value
                           ' In headquarter mode the name shown is the MSR of the commitment.
                           ' msrname holds whichever name the current mode needs.
                           .MSHFlexGrid1.set_TextMatrix(0, 9, "MSR NAME")
                           .MSHFlexGrid1.set_TextMatrix(lr, 9, msrname)

                        ElseIf kMSR Then
                           rstp_dist = Nothing
                           rstp_dist = New ADODB.Recordset
                           rstp_dist.Open("select * from district where districtno=" & rstp_commtt1.Fields("headqtr").Value, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                           msrname = rstp_dist.Fields("districtname").Value
                           .MSHFlexGrid1.set_TextMatrix(0, 9, "HQtr Name")
                           .MSHFlexGrid1.set_TextMatrix(lr, 9, msrname)
                        End If
                     End If
                     ' Rows that skipped the lookup above still carry the name found for the most
                     ' recent commitment.
                     .MSHFlexGrid1.set_TextMatrix(lr, 9, msrname)
                     .MSHFlexGrid1.set_TextMatrix(lr, 0, rstp_commttdet.Fields("commttno").Value)
                     .MSHFlexGrid1.set_TextMatrix(lr, 1, Format(rstp_commttdet.Fields("commttdate").Value, "dd/MM/yy"))
                     .MSHFlexGrid1.set_TextMatrix(lr, 2, Format(rstp_commttdet.Fields("commttdonedate").Value, "dd/MM/yy"))
                     .MSHFlexGrid1.set_TextMatrix(lr, 3, Format(rstp_commttdet.Fields("commttamt").Value, "#######0.00"))
                     ' Adds to the group's commitment total. This runs whether or not an invoice
                     ' is found.
                     commttamt1 = commttamt1 + rstp_commttdet.Fields("commttamt").Value
                     .MSHFlexGrid1.set_TextMatrix(lr, 4, rstp_commttdet.Fields("invno").Value)
                     invno = rstp_commttdet.Fields("invno").Value
                     ' Single quotes in the invoice number are doubled so the quoted SQL literal
                     ' stays intact.
                     sql0 = "select * from sale where invno='" & Replace(invno, "'", "''") & "'"
                     If rstp_sale.State = 1 Then rstp_sale.Close()
                     rstp_sale = Nothing
                     rstp_sale = New ADODB.Recordset
                     rstp_sale.Open(sql0, conn1, ADODB.CursorTypeEnum.adOpenStatic)
                     ' When no sale row matches, columns 5 to 8 stay empty and the invoice adds
                     ' nothing to the group's gross or paid totals.
                     If rstp_sale.RecordCount > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(lr, 5, Format(rstp_sale.Fields("invdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(lr, 6, Format(rstp_sale.Fields("gross").Value, "#######0.00"))
                        invamt = invamt + rstp_sale.Fields("gross").Value
                        .MSHFlexGrid1.set_TextMatrix(lr, 7, Format(rstp_sale.Fields("paid").Value, "#######0.00"))
                        paidamt = paidamt + rstp_sale.Fields("paid").Value
                        ' Outstanding is gross minus paid. For example, gross 1000 and paid 400
                        ' give 600.00.
                        .MSHFlexGrid1.set_TextMatrix(lr, 8, Format(rstp_sale.Fields("gross").Value - rstp_sale.Fields("paid").Value, "#######0.00"))

                        ' totouts reads the value back from the formatted cell text rather than
                        ' from the fields.
                        totouts += Val(.MSHFlexGrid1.get_TextMatrix(lr, 8))
                     End If
                     ' lcondone counts the detail rows in the current group, and the subtotal
                     ' label uses this count.
                     lcondone = lcondone + 1
                     .MSHFlexGrid1.FixedRows = 1
                     rstp_commttdet.MoveNext()
                  Loop

                  ' A row is always reserved after the group. It is filled with a bold subtotal
                  ' only when the group has more than one detail row, so a single-row group is
                  ' followed by a blank row.
                  lr = lr + 1
                  .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                  If lcondone > 1 Then
                     .MSHFlexGrid1.row = lr
                     .MSHFlexGrid1.col = 0
                     .MSHFlexGrid1.cellfontbold = True
                     .MSHFlexGrid1.set_TextMatrix(lr, 0, "TOTAL : " & lcondone)

                     .MSHFlexGrid1.row = lr
                     .MSHFlexGrid1.col = 3
                     .MSHFlexGrid1.cellfontbold = True
                     .MSHFlexGrid1.set_TextMatrix(lr, 3, Format(commttamt1, "#######0.00"))

                     .MSHFlexGrid1.row = lr
                     .MSHFlexGrid1.col = 6
                     .MSHFlexGrid1.cellfontbold = True
                     .MSHFlexGrid1.set_TextMatrix(lr, 6, Format(invamt, "#######0.00"))

                     .MSHFlexGrid1.row = lr
                     .MSHFlexGrid1.col = 7
                     .MSHFlexGrid1.cellfontbold = True
                     .MSHFlexGrid1.set_TextMatrix(lr, 7, Format(paidamt, "#######0.00"))

                     .MSHFlexGrid1.row = lr
                     .MSHFlexGrid1.col = 8
                     .MSHFlexGrid1.cellfontbold = True
                     ' The subtotal's outstanding is the group's gross minus paid. For example,
                     ' 3000 − 1800 gives 1200.00.
                     .MSHFlexGrid1.set_TextMatrix(lr, 8, Format(invamt - paidamt, "#######0.00"))
                  End If
                  ' Folds the group figures into the grand totals. ttinvamt collects commitment
                  ' amounts for column 3, totamt collects invoice gross, and ttpaidamt collects
                  ' paid amounts.
                  totrows += lcondone : ttinvamt += commttamt1 : totamt += invamt
                  ttpaidamt += paidamt : outamt += totouts : ttcommttamt2 += commttamt2
                  ttcommttamt3 += commttamt3 : total += otamt
                  ' The per-group accumulators are reset so the next group starts from zero.
                  lcondone = 0 : commttamt1 = 0 : invamt = 0 : paidamt = 0
                  totouts = 0 : commttamt2 = 0 : commttamt3 = 0 : otamt = 0
               End If
               ' Writes one user-log entry per group with the form caption and at most the first
               ' 200 characters of the report heading.
               WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
               ' Closes the progress dialog opened for this group, so each group gets its own
               ' dialog.
               pmsCloseProcess(Lo)
            Next k
         End If

         ' Skipping one row leaves a blank line before the grand total. The three added rows make
         ' sure row lr exists.
         lr = lr + 2
         .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3

         .MSHFlexGrid1.set_TextMatrix(lr, 3, Format(ttinvamt, "#######0.00"))
         .MSHFlexGrid1.Row = lr
         .MSHFlexGrid1.Col = 3
         .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
         .MSHFlexGrid1.Row = lr
         .MSHFlexGrid1.Col = 0
         .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

         .MSHFlexGrid1.set_TextMatrix(lr, 6, Format(totamt, "#######0.00"))
         .MSHFlexGrid1.Row = lr
         .MSHFlexGrid1.Col = 6
         .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


         .MSHFlexGrid1.set_TextMatrix(lr, 7, Format(ttpaidamt, "#######0.00"))
         .MSHFlexGrid1.Row = lr
         .MSHFlexGrid1.Col = 7
         .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
         ' The grand outstanding is total gross minus total paid. For example, 5000 − 3200 gives
         ' 1800.00.
         .MSHFlexGrid1.set_TextMatrix(lr, 8, Format(totamt - ttpaidamt, "#######0.00"))
         .MSHFlexGrid1.Row = lr
         .MSHFlexGrid1.Col = 8
         .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


         .MSHFlexGrid1.set_TextMatrix(lr, 0, "GRAND TOTAL : ")
         ' The current cell is moved back to the top-left data cell after the yellow formatting.
         myform.MSHFlexGrid1.Row = 1
         myform.MSHFlexGrid1.Col = 1
      End With


      ' The lookup recordsets are closed only if they are still open (State 1) before the
      ' connection is closed.
      If Not IsNothing(rstp_dist) Then
         If rstp_dist.State = 1 Then
            rstp_dist.Close()
         End If
         rstp_dist = Nothing
      End If
      If Not IsNothing(rstp_msr) Then
         If rstp_msr.State = 1 Then
            rstp_msr.Close()
         End If
         rstp_msr = Nothing
      End If
      conn1.Close()
      rstp_dist = Nothing
      rstp_msr = Nothing
      rstp_commtt = Nothing
      rstp_commttdet = Nothing
      rstp_commtt1 = Nothing
      rstp_sale = Nothing
      ' Forces a collection so the COM recordset and connection objects released above are
      ' reclaimed now.
      GC.Collect()
   End Sub
End Class
