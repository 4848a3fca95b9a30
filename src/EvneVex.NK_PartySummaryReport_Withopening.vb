' Builds a party-by-party ledger summary in the form's flex grid for the party codes passed in.
' For each party it gets an opening figure at cdt1 and a closing figure at cdt2 from
' NK_PartySummaryOpening. It then joins the period's sales, transfers, credit notes, money
' receipts and journal lines into one date-ordered query and writes each row into the column that
' matches its type code. Running per-party totals feed a subtotal row and are then added to grand
' totals. Those grand totals are written once, after every party has been processed. The parameter
' prefixes must be read before the per-party queries are built, and the progress dialog is opened
' on the first party and polled on each later one.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
        ''' <summary>
        ''' p_Dt1 and p_Dt2 are placed as text between # delimiters in every period query, while
        ''' cdt1 and cdt2 are Dates used for the titles and the balance lookups. P_TPROD1 must
        ''' already be a comma-separated SQL list of party codes. qtype chooses sales (1), transfers
        ''' (2) or both (3). OP_QTYPE 1 lists the opening-balance table rows as transactions, and
        ''' letterformat 0 shows the form and the progress dialog.
        ''' </summary>
        Public Sub NK_PartySummaryReport_Withopening(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal inop_cl As Object, ByVal qtype As Integer, ByVal OP_QTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
            ' Any failing statement is skipped and execution carries on with the next one, so a
            ' failed query open or field read leaves the affected variables as they were.
            On Error Resume Next
            Dim objErrorLog As New clsPmsErrorLog
            Dim oprdb As New ADODB.Connection
            oprdb.Open(constring)
            Dim strsql As String
            Dim strsql1 As String
            Dim strsql2 As String
            Dim strsql3 As String
            Dim strsql4 As String
            Dim strsql7 As String
            Dim strsql8 As String
            Dim strsql9 As String
            Dim strsql10 As String
            Dim strsql20 As String
            Dim strsql30 As String
            Dim strsql40 As String
            Dim strsql50 As String
            Dim p_musername As String
            Dim latercode As String
            Dim foot As String

            ' OP_DR holds the balance at cdt1, and OP_CR holds the balance at cdt2. They are shown
            ' as the "OP" and "CL" labels on each party's heading row.
            Dim OP_DR As Double
            Dim OP_CR As Double
            ' Per-party totals, one for each amount column: TG_CR_TOT for type 1 (column 2),
            ' TG_CR_TOT_T for type 2 (column 3), TG_CR_TOT_C for type 3 (column 4), qry_tg_mrt for
            ' type 4 (column 5), qry_tg_tout for type 6 (column 6) and TG_CR_TOT_JUR for type 5
            ' (column 7).
            Dim TG_CR_TOT As Double
            Dim TG_CR_TOT_T As Double
            Dim TG_CR_TOT_C As Double
            Dim qry_tg_mrt As Double
            Dim qry_tg_tout As Double
            Dim TG_CR_TOT_JUR As Double

            ' Grand totals matching the per-party totals above; each party's figures are added
            ' here once its block is finished.
            Dim G_TG_CR_TOT As Double
            Dim G_TG_CR_TOT_T As Double
            Dim G_TG_CR_TOT_C As Double
            Dim G_qry_tg_mrt As Double
            Dim G_qry_tg_tout As Double
            Dim G_TG_CR_TOT_JUR As Double

            ' row always holds the index of the last grid row written. intcolcount counts the
            ' current party's transaction rows, and Total_cnt adds those counts across all
            ' parties.
            Dim y11 As Long
            Dim x As Long
            Dim Total_cnt As Integer
            Dim intcolcount As Integer
            Dim y As Integer
            Dim row As Integer
            Dim tran_id As Integer

            Dim RecMain As New ADODB.Recordset
            Dim RecSub As New ADODB.Recordset

            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            myform.Text = "|| Comparative Analysis Party Summary ||"
            myform.Label3.Text = "Party Summary Report With Opening" & " From " & " : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' Any letterformat other than 0 hides the form and also skips the progress dialog
            ' inside the party loop.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            With myform

                OP_DR = 0.0
                OP_CR = 0.0
                TG_CR_TOT = 0.0
                TG_CR_TOT_T = 0.0
                TG_CR_TOT_C = 0.0
                qry_tg_mrt = 0.0
                qry_tg_tout = 0.0
                TG_CR_TOT_JUR = 0.0
                G_TG_CR_TOT = 0.0
                G_TG_CR_TOT_T = 0.0
                G_TG_CR_TOT_C = 0.0
                G_qry_tg_mrt = 0.0
                G_qry_tg_tout = 0.0
                G_TG_CR_TOT_JUR = 0.0
                G_TG_CR_TOT_T = 0.0
                TG_CR_TOT_T = 0.0
                TG_CR_TOT_C = 0.0
                qry_tg_tout = 0.0


                .MSHFlexGrid1.Clear()
                ' Row 0 is the fixed header and row 1 is left empty, because row starts at 1 and
                ' is increased before each write, so the first party name lands in row 2.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(8)
                .MSHFlexGrid1.FixedRows = 1


                .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / NO")
                .MSHFlexGrid1.set_ColWidth(0, 2000)
                ' Alignment 1 is left-centre and is used for the text columns; alignment 7 is
                ' right-centre and is used for the amount columns. Widths are in twips.
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
                .MSHFlexGrid1.set_ColWidth(1, 1100)
                .MSHFlexGrid1.set_ColAlignment(1, 1)
                .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

                .MSHFlexGrid1.set_TextMatrix(0, 2, "GROSS")
                .MSHFlexGrid1.set_ColWidth(2, 1500)
                .MSHFlexGrid1.set_ColAlignment(2, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 3, "TOUT AMT")
                .MSHFlexGrid1.set_ColWidth(3, 1500)
                .MSHFlexGrid1.set_ColAlignment(3, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 4, "CREDIT NOTE")
                .MSHFlexGrid1.set_ColWidth(4, 1500)
                .MSHFlexGrid1.set_ColAlignment(4, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 5, "COLLECTION")
                .MSHFlexGrid1.set_ColWidth(5, 1500)
                .MSHFlexGrid1.set_ColAlignment(5, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 6, "OTHER DR")
                .MSHFlexGrid1.set_ColWidth(6, 1500)
                .MSHFlexGrid1.set_ColAlignment(6, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

                .MSHFlexGrid1.set_TextMatrix(0, 7, "OTHER CR")
                .MSHFlexGrid1.set_ColWidth(7, 1500)
                .MSHFlexGrid1.set_ColAlignment(7, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

                ' A width of 0 hides a column: qtype 1 hides TOUT AMT and qtype 2 hides GROSS,
                ' while qtype 3 keeps both. The opening and closing labels below are placed so
                ' that they avoid the hidden column.
                If qtype = 1 Then
                    .MSHFlexGrid1.set_ColWidth(3, 0)
                ElseIf qtype = 2 Then
                    .MSHFlexGrid1.set_ColWidth(2, 0)
                ElseIf qtype = 3 Then
                End If

                RecMain = Nothing
                RecMain = New ADODB.Recordset
                ' Only the first Parameter record is read, for the two prefixes put in front of
                ' sale and transfer numbers.
                RecMain.Open("Select * From Parameter", oprdb, ADODB.CursorTypeEnum.adOpenStatic)
                Dim strWord, strWord_Tout As String
                ' The prefix becomes a quoted SQL literal with a trailing dash. For example, a
                ' stored value INV gives 'INV-', so invoice 105 is listed as INV-105. An empty
                ' value gives '', which leaves the bare number.
                If RecMain.Fields("SaleReportWord").Value.ToString <> "" Then
                    strWord = "'" & RecMain.Fields("SaleReportWord").Value & "-'"
                Else
                    strWord = "''"
                End If
                If RecMain.Fields("ToutReportWord").Value.ToString <> "" Then
                    strWord_Tout = "'" & RecMain.Fields("ToutReportWord").Value & "-'"
                Else
                    strWord_Tout = "''"
                End If
                If Not IsNothing(RecMain) Then
                    If RecMain.State = 1 Then
                        RecMain.Close()
                    End If
                    RecMain = Nothing
                End If
                ' Only parties with account type 1 whose code is in P_TPROD1 are listed, ordered
                ' by name, and that order is the order of the grid blocks.
                strsql = "select party.pname as party, party.pcode as pcode from party where party.accounttype=1 AND PARTY.PCODE IN(" & P_TPROD1 & ") order by party.pname"

                RecSub = Nothing
                RecSub = New ADODB.Recordset
                ' A static cursor is used so that RecordCount returns the real number of parties.
                ' The count test and the progress position rely on this.
                RecSub.Open(strsql, oprdb, ADODB.CursorTypeEnum.adOpenStatic)
                ' With no matching party the grid keeps only its header, and no grand total or
                ' user log entry is written.
                If RecSub.RecordCount > 0 Then
                    RecSub.MoveFirst()
                    row = 1
                    y11 = RecSub.RecordCount

                    Do Until RecSub.EOF
                        If (letterformat = 0) Then
                            ' AbsolutePosition starts at 1, so the first party opens the progress
                            ' dialog and stores its id. Every later party polls it, and a True
                            ' result closes the recordset and connection and leaves the method
                            ' with the rows written so far.
                            y = CInt(RecSub.AbsolutePosition)
                            x = y
                            foot = "Party Summary With Opening" & " From " & " : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                            If Val(x) = 1 Then
                                tran_id = pmsSetProcess("Please Wait !!! Preparing Report.....", foot)
                            Else
                                If (pmsProcessStatus(tran_id, foot)) Then
                                    RecSub.Close()
                                    oprdb.Close()
                                    Exit Sub
                                End If

                            End If
                            p_musername = "Gathering Information....."
                        End If

                        ' The party code is placed in the IN(...) filter of every transaction
                        ' query below.
                        latercode = CStr(RecSub.Fields("PCODE").Value)
                        OP_DR = 0.0
                        OP_CR = 0.0

                        ' When OP_QTYPE is 1 the opening balance is taken as 0, because the
                        ' opening-balance table rows are listed as transactions instead. The
                        ' closing figure is always looked up at cdt2.
                        If OP_QTYPE = 1 Then
                            OP_DR = 0
                        Else
                            OP_DR = CDbl(NK_PartySummaryOpening(latercode, cdt1, qtype, constring))
                        End If

                        OP_CR = CDbl(NK_PartySummaryOpening(latercode, cdt2, qtype, constring))

                        ' Opening-balance rows use the same type codes 1, 2 and 3 as sales,
                        ' transfers and credit notes, so they fall into the same columns and
                        ' totals. Credit openings take cramount, while the others take dramount.
                        strsql7 = "SELECT 1 AS TYPE1,'OP SALE-'+ NO1 AS SNO,[DATE] as sdate,openingbalance.dramount as gross FROM openingbalance WHERE TYPE='Distribution' and pcode in (" & latercode & ")"
                        strsql8 = "SELECT 2 AS TYPE1,'OP TOUT-'+ NO1 AS SNO,[DATE] as sdate,openingbalance.dramount as gross FROM openingbalance WHERE TYPE='Transferout' and pcode in (" & latercode & ")"
                        strsql9 = "SELECT 3 AS TYPE1,'OP CDT-'+ NO1 AS SNO,[DATE] as sdate,openingbalance.cramount as gross FROM openingbalance WHERE TYPE='Credit' and pcode in (" & latercode & ")"

                        ' Every subquery returns the same four columns (type1, Sno, Sdate, Gross)
                        ' so that they can be joined with UNION ALL. The type code in the first
                        ' column is what decides the grid column later.
                        strsql1 = "Select 1 as type1," & strWord & " + Sale.Invno As Sno,Sale.Invdate As Sdate, Sale.Gross As Gross from sale where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and sale.pcode in (" & latercode & ")"
                        strsql2 = "Select 2 as type1," & strWord_Tout & " + transferout.Invno As Sno,transferout.Invdate As Sdate, transferout.Gross As Gross from transferout where transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and transferout.pcode in (" & latercode & ")"
                        strsql3 = "Select 3 as type1,'CDT-' + Credit.Creditno As Sno,Credit.Creditdate As Sdate,credit.gross as gross from credit where credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and credit.pcode in (" & latercode & ")"
                        ' Only receipt lines with a positive credit amount are taken, as type 4
                        ' for the COLLECTION column.
                        strsql4 = "Select 4 as type1,'MRT-' + Moneydetail.Mno As Sno,Moneydetail.Mdate As Sdate, moneydetail.cramount As Gross from moneydetail where Moneydetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Moneydetail.Cramount > (0) and moneydetail.pcode in(" & latercode & ")"
                        ' Journal credits are type 5 (OTHER CR) and journal debits are type 6
                        ' (OTHER DR). The mjournaldetail queries reuse the same codes, so both
                        ' journals share the same columns and totals.
                        strsql20 = "Select 5 as type1,'JUR-' + journaldetail.Mno As Sno,journaldetail.Mdate As Sdate, journaldetail.cramount As Gross from journaldetail where journaldetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And journaldetail.Cramount > (0) and journaldetail.pcode in(" & latercode & ")"
                        strsql30 = "Select 6 as type1,'JUR-' + journaldetail.Mno As Sno,journaldetail.Mdate As Sdate, journaldetail.dramount As Gross from journaldetail where journaldetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And journaldetail.dramount > (0) and journaldetail.pcode in(" & latercode & ")"
                        strsql40 = "Select 5 as type1,'MJUR-' + mjournaldetail.Mno As Sno,mjournaldetail.Mdate As Sdate, mjournaldetail.cramount As Gross from mjournaldetail where mjournaldetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And mjournaldetail.Cramount > (0) and mjournaldetail.pcode in(" & latercode & ")"
                        strsql50 = "Select 6 as type1,'MJUR-' + mjournaldetail.Mno As Sno,mjournaldetail.Mdate As Sdate, mjournaldetail.dramount As Gross from mjournaldetail where mjournaldetail.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And mjournaldetail.dramount > (0) and mjournaldetail.pcode in(" & latercode & ")"


                        ' Credit notes, receipts and both journals are always included. qtype 3
                        ' adds sales and transfers, qtype 1 adds only sales, and qtype 2 adds only
                        ' transfers. With OP_QTYPE 1 the matching opening rows come first. Only
                        ' qtype values 1 to 3 assign strsql10.
                        If OP_QTYPE = 1 Then
                            If qtype = 3 Then
                                ' Sorting by Sdate, then type1, then Sno puts a sale before a
                                ' transfer or a receipt on the same day, and orders same-type rows
                                ' by their text label.
                                strsql10 = strsql7 & " UNION ALL " & strsql8 & " UNION ALL " & strsql9 & " UNION ALL " & strsql1 & " UNION ALL " & strsql2 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                            Else
                                If qtype = 1 Then
                                    strsql10 = strsql7 & " UNION ALL " & strsql9 & " UNION ALL " & strsql1 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                                Else
                                    If qtype = 2 Then
                                        strsql10 = strsql8 & " UNION ALL " & strsql9 & " UNION ALL " & strsql2 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                                    End If
                                End If
                            End If
                        Else
                            If qtype = 3 Then
                                strsql10 = strsql1 & " UNION ALL " & strsql2 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                            Else
                                If qtype = 1 Then
                                    strsql10 = strsql1 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                                Else
                                    If qtype = 2 Then
                                        strsql10 = strsql2 & " UNION ALL " & strsql3 & " UNION ALL " & strsql4 & " UNION ALL " & strsql20 & " UNION ALL " & strsql30 & " UNION ALL " & strsql40 & " UNION ALL " & strsql50 & " Order By Sdate,type1,Sno"
                                    End If
                                End If
                            End If

                        End If

                        RecMain = Nothing
                        RecMain = New ADODB.Recordset
                        RecMain.Open(strsql10, oprdb, ADODB.CursorTypeEnum.adOpenStatic)
                        ' A party gets a block if it has any transaction or a non-zero opening or
                        ' closing balance. Otherwise no rows are written for it.
                        If RecMain.RecordCount > 0 Or OP_DR <> 0 Or OP_CR <> 0 Then
                            ' The grid grows by one row before row is increased, which keeps row
                            ' equal to the new last index.
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            row = row + 1
                            .MSHFlexGrid1.set_TextMatrix(row, 0, RecSub.Fields("Party").Value)
                            .MSHFlexGrid1.Row = row
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            Dim OP_STR_DR As String = 0
                            Dim OP_STR_CR As String = 0

                            ' A negative balance is shown as its absolute value with "Cr", and
                            ' zero or a positive balance with "Dr". For example, -250.5 becomes
                            ' "250.5 Cr" and 0 becomes "0 Dr". The default number-to-text
                            ' conversion is used, not fixed decimals.
                            If OP_DR < 0 Then
                                OP_STR_DR = OP_DR * -1 & " Cr"
                            Else
                                OP_STR_DR = OP_DR & " Dr"
                            End If
                            If OP_CR < 0 Then
                                OP_STR_CR = OP_CR * -1 & " Cr"
                            Else
                                OP_STR_CR = OP_CR & " Dr"
                            End If

                            ' The OP and CL labels go on the party's heading row in two visible
                            ' columns. qtype 3 uses columns 2 and 3, qtype 1 uses columns 2 and 4,
                            ' and qtype 2 uses columns 3 and 4.
                            If qtype = 3 Then
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 2, "OP : " & OP_STR_DR)
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 3, "CL : " & OP_STR_CR)
                            ElseIf qtype = 1 Then
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 2, "OP : " & OP_STR_DR)
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 4
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 4, "CL : " & OP_STR_CR)
                            ElseIf qtype = 2 Then
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 3, "OP : " & OP_STR_DR)
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 4
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 4, "CL : " & OP_STR_CR)
                            End If


                            ' With no transaction rows EOF is already true, so the loop below is
                            ' skipped and only the heading row is shown.
                            If RecMain.RecordCount > 0 Then
                                RecMain.MoveFirst()
                            End If

                            Do Until RecMain.EOF
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                row = row + 1
                                .MSHFlexGrid1.set_TextMatrix(row, 0, RecMain.Fields("sno").Value)


                                .MSHFlexGrid1.set_TextMatrix(row, 1, Format(RecMain.Fields("sdate").Value, "dd/MM/yy"))

                                ' With Option Strict Off the type1 value is converted for the
                                ' comparison with "1". Each code writes to a single column and
                                ' adds to that column's running total only when gross is not null.
                                If RecMain.Fields("type1").Value = "1" Then
                                    .MSHFlexGrid1.set_TextMatrix(row, 2, Format(RecMain.Fields("gross").Value, "####0.00"))
                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                        TG_CR_TOT = TG_CR_TOT + RecMain.Fields("gross").Value
                                    End If

                                ElseIf RecMain.Fields("type1").Value = "2" Then

                                    ' Transfer rows write their cell only when gross is not null,
                                    ' so a null transfer amount leaves column 3 blank for that
                                    ' row.
                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then

                                        .MSHFlexGrid1.set_TextMatrix(row, 3, Format(RecMain.Fields("gross").Value, "####0.00"))


                                        If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                            TG_CR_TOT_T = TG_CR_TOT_T + RecMain.Fields("gross").Value
                                        End If

                                    End If

                                ElseIf RecMain.Fields("type1").Value = "3" Then
                                    .MSHFlexGrid1.set_TextMatrix(row, 4, Format(RecMain.Fields("gross").Value, "####0.00"))

                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                        TG_CR_TOT_C = TG_CR_TOT_C + RecMain.Fields("gross").Value
                                    End If

                                ElseIf RecMain.Fields("type1").Value = "4" Then
                                    .MSHFlexGrid1.set_TextMatrix(row, 5, Format(RecMain.Fields("gross").Value, "####0.00"))

                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                        qry_tg_mrt = qry_tg_mrt + RecMain.Fields("gross").Value

                                    End If
                                ElseIf RecMain.Fields("type1").Value = "6" Then
                                    .MSHFlexGrid1.set_TextMatrix(row, 6, Format(RecMain.Fields("gross").Value, "####0.00"))

                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                        qry_tg_tout = qry_tg_tout + RecMain.Fields("gross").Value

                                    End If
                                ElseIf RecMain.Fields("type1").Value = "5" Then
                                    .MSHFlexGrid1.set_TextMatrix(row, 7, Format(RecMain.Fields("gross").Value, "####0.00"))

                                    If (IsDBNull(RecMain.Fields("gross").Value) = False) Then
                                        TG_CR_TOT_JUR = TG_CR_TOT_JUR + RecMain.Fields("gross").Value

                                    End If


                                End If

                                ' Every transaction row is counted, whatever its type, and this
                                ' count is the one shown in the P TOTAL label.
                                intcolcount = intcolcount + 1
                                RecMain.MoveNext()
                            Loop

                            ' The subtotal row is written only when a party has more than one
                            ' transaction. For example, a party with a single sale gets no P TOTAL
                            ' row, but that sale is still added to the grand totals below.
                            If intcolcount > 1 Then

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                row = row + 1
                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 0, "P TOTAL : " & Val(intcolcount) & "")

                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 2, Format(Val(TG_CR_TOT), "#####0.00"))

                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 3, Format(Val(TG_CR_TOT_T), "#####0.00"))



                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 4
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 4, Format(Val(TG_CR_TOT_C), "#####0.00"))

                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 5, Format(Val(qry_tg_mrt), "#####0.00"))

                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 6, Format(Val(qry_tg_tout), "#####0.00"))

                                .MSHFlexGrid1.row = row
                                .MSHFlexGrid1.col = 7
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(row, 7, Format(Val(TG_CR_TOT_JUR), "#####0.00"))


                                ' The extra row is left empty, so a blank line separates this
                                ' party's subtotal from the next party's heading.
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                                row = row + 1

                            End If


                            ' The party totals are added to the grand totals and reset here,
                            ' inside the printed-block branch. This way each party's subtotal
                            ' starts from zero, and parties that were skipped add nothing.
                            Total_cnt = Total_cnt + intcolcount
                            intcolcount = 0

                            G_TG_CR_TOT = Val(G_TG_CR_TOT) + Val(TG_CR_TOT)
                            TG_CR_TOT = 0

                            G_TG_CR_TOT_T = Val(G_TG_CR_TOT_T) + Val(TG_CR_TOT_T)
                            TG_CR_TOT_T = 0

                            G_TG_CR_TOT_C = Val(G_TG_CR_TOT_C) + Val(TG_CR_TOT_C)
                            TG_CR_TOT_C = 0

                            G_qry_tg_mrt = Val(G_qry_tg_mrt) + Val(qry_tg_mrt)
                            qry_tg_mrt = 0

                            G_qry_tg_tout = Val(G_qry_tg_tout) + Val(qry_tg_tout)
                            qry_tg_tout = 0

                            G_TG_CR_TOT_JUR = Val(G_TG_CR_TOT_JUR) + Val(TG_CR_TOT_JUR)
                            TG_CR_TOT_JUR = 0

                        End If
                        ' The transaction recordset is closed for every party, whether or not it
                        ' produced a block, before the next party's query is opened.
                        If Not IsNothing(RecMain) Then
                            If RecMain.State = 1 Then
                                RecMain.Close()
                            End If
                            RecMain = Nothing
                        End If

                        RecSub.MoveNext()
                    Loop
                    ' The grand total row uses a yellow background on its label and on each amount
                    ' cell. Its label shows the transaction count summed over all parties.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    row = row + 1

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 0, "GRAND TOTAL : " & Val(Total_cnt) & "")

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 2, Format(Val(G_TG_CR_TOT), "#####0.00"))

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 3, Format(Val(G_TG_CR_TOT_T), "#####0.00"))

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 4, Format(Val(G_TG_CR_TOT_C), "#####0.00"))

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 5, Format(Val(G_qry_tg_mrt), "#####0.00"))

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 6, Format(Val(G_qry_tg_tout), "#####0.00"))

                    .MSHFlexGrid1.row = row
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(row, 7, Format(Val(G_TG_CR_TOT_JUR), "#####0.00"))

                    ' One more empty row is added after the grand total.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    row = row + 1
                    ' This closes the progress dialog opened on the first party. When letterformat
                    ' is not 0 no dialog was opened, and tran_id is still 0.
                    Call pmsCloseProcess(tran_id)

                    ' The user log gets the form title and at most the first 200 characters of the
                    ' report heading.
                    WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

                End If
                ' A State of 1 means the recordset is open, so only an open recordset is closed
                ' before it is released.
                If Not IsNothing(RecSub) Then
                    If RecSub.State = 1 Then
                        RecSub.Close()
                    End If
                    RecSub = Nothing
                End If
            End With

            ' The connection stays open for the whole report, because NK_PartySummaryOpening
            ' receives the connection string rather than this connection. It is closed only here,
            ' or on the cancel path above.
            oprdb.Close()
            RecMain = Nothing
            RecSub = Nothing
            GC.Collect()

        End Sub
    End Class
