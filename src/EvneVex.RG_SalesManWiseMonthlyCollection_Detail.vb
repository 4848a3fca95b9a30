' Fills a form's flex grid with moneydetail rows of acctype 'Cr' for a date range and a set of
' salesman codes, grouped by salesman under a yellow heading, with a bold TOTAL row per group and
' a GRAND TOTAL at the end. One outer recordset drives the loop. For each receipt, several small
' lookups fetch its amount, the documents it was adjusted against with their dates and amounts, an
' accounttype 17 party name and the receipt number. SrNo is the next grid row, and Rows grows each
' time SrNo moves, so every TextMatrix write lands inside the grid. Running sums per salesman and
' for the whole report split each amount into a cash column and a non-cash column, and a progress
' window opened on the first record is polled on the rest.
Partial Public Class EvneVex
    Public Sub RG_SalesManWiseMonthlyCollection_Detail(ByVal myform, ByVal constring, ByVal P_Dt1, ByVal P_Dt2, ByVal cdt1, ByVal cdt2, ByVal P_TCOM, ByVal LoginOperator)
        ' Any failing statement is skipped and the run carries on. A null field, or a lookup that
        ' finds no row, leaves its cell blank or its total unchanged instead of stopping the
        ' report. Only the progress status check ends the run early.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim i As Integer, cols As Integer
        Dim sql As String, tPname As String
        Dim MRTNo As String, tCaption As String, tProgYN As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim tTMTO As Double, tTCFSAmt As Double
        Dim LK As Integer
        Dim field(20) As String
        ' These are single-letter pay modes read from money.mop: C shows as Cash, D as Draft and H
        ' as Chq. Only C counts as cash in the last two columns. Every other value, including one
        ' not listed here, goes to the cheque column.
        Const ModeC As String = "C", ModeD As String = "D", ModeH As String = "H"
        Dim tCntr As Integer
        Dim SrNo As Integer
        Dim tN As Double

        Dim tProcess As Integer
        With myform
            myform.Show()
            LK = tCntr + 4
            ' cols must match the number of headings filled in field. The loop below reads
            ' field(1) to field(cols), so field(0) is never used.
            cols = 15
            .Text = "Collection Details SalesMan Wise Special Report"
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Collection Details SalesMan Wise From : " & Format$(cdt1, "dd/MM/yyyy") & " To  " & Format$(cdt2, "dd/MM/yyyy")
            ' Row 0 holds the fixed headings. Row 1 stays blank because the first row written is
            ' row 2.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(cols)
            myform.MSHFlexGrid1.fixedRows = 1

            field(1) = "DATE"
            field(2) = "PARTY"
            field(3) = "MNO / SALESMAN"
            field(4) = "AMT"
            field(5) = "PAY MODE"
            field(6) = "DD/CH NO"
            field(7) = "DD/CH DATE"
            field(8) = "AGT INV"
            field(9) = "INV DATE"
            field(10) = "INV AMT"
            field(11) = "NARRATION"
            field(12) = "BANK NAME"
            field(13) = "REC NO"
            field(14) = "CASH AMT"
            field(15) = "CHEQUE AMT"

            ' Every column first gets width 1500. The lines after this loop override columns 0 to
            ' 12, so CASH AMT and CHEQUE AMT keep 1500.
            For i = 0 To cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(0, i, field(i + 1))
                myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            Next
            myform.MSHFlexGrid1.set_ColWidth(0, 1100)
            myform.MSHFlexGrid1.set_ColWidth(1, 2500)
            myform.MSHFlexGrid1.set_ColWidth(2, 2000)
            myform.MSHFlexGrid1.set_ColWidth(3, 1700)
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)
            myform.MSHFlexGrid1.set_ColWidth(5, 1200)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_ColWidth(7, 1500)
            myform.MSHFlexGrid1.set_ColWidth(8, 1100)
            myform.MSHFlexGrid1.set_ColWidth(9, 1500)
            myform.MSHFlexGrid1.set_ColWidth(10, 2500)
            myform.MSHFlexGrid1.set_ColWidth(11, 1500)
            myform.MSHFlexGrid1.set_ColWidth(12, 1200)
            ' In the flex grid, alignment 1 is left-centre and 7 is right-centre. Only AMT, INV
            ' AMT, CASH AMT and CHEQUE AMT (columns 3, 9, 13 and 14) are right-aligned, in both
            ' the data cells and the fixed header.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColAlignment(4, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            myform.MSHFlexGrid1.set_ColAlignment(5, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
            myform.MSHFlexGrid1.set_ColAlignment(6, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)

            myform.MSHFlexGrid1.set_ColAlignment(8, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)

            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            myform.MSHFlexGrid1.set_ColAlignment(10, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
            myform.MSHFlexGrid1.set_ColAlignment(11, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)

            myform.MSHFlexGrid1.set_ColAlignment(12, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 1)
            myform.MSHFlexGrid1.set_ColAlignment(13, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
            myform.MSHFlexGrid1.set_ColAlignment(14, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(14, 7)
            Dim cntr As Long, tCntr1 As Integer

            Dim BR_Date As String, BR_Party As String, BR_Amt As String

            Dim tSMan As String
            ' SrNo is the next grid row to write. It starts at 1 and is raised to 2 before the
            ' first record. Every later increase is paired with a matching increase of Rows, so
            ' Rows stays at SrNo + 1.
            SrNo = 1
            ' totMop counts the current salesman's receipts. totSalesAmt, totInvpaiedAmt and
            ' totInvPayableAmt are that salesman's amount, cash and non-cash sums, and all four
            ' are reset at each new salesman. tN, tTMTO and tTCFSAmt hold the matching report-wide
            ' sums.
            Dim totMop As Integer, totSalesAmt As Double, totInvpaiedAmt As Double, totInvPayableAmt As Double
            totMop = 0

            Dim mvno As String

            tN = totInvpaiedAmt = totInvPayableAmt = tTMTO = tTCFSAmt = 0
            ' P_TCOM is pasted into the IN list as it stands, so it must already be a
            ' comma-separated list of codes in SQL form. P_Dt1 and P_Dt2 must be dates Jet can
            ' read inside #...#. Sorting by salesman name first is what lets the loop find a new
            ' group by comparing each row with the previous one.
            sql = "SELECT moneydetail.*, money.mop AS MOP, money.mopno AS MOPNO, money.narration AS narration, money.mopdate AS MOPDATE, money.MRecno" &
       ", party.pname as salesperson, party.address1, party_1.pname FROM ((moneydetail LEFT JOIN [money] ON moneydetail.mno = money.mno)" &
       " LEFT JOIN party ON money.SalesPersonNo = party.pcode) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode" &
       " WHERE (((moneydetail.mdate) Between #" & P_Dt1 & "# And #" & P_Dt2 & "#) AND ((money.SalesPersonNo) In (" & P_TCOM & "))" &
       " AND ((moneydetail.acctype)='Cr')) ORDER BY party.pname, moneydetail.mdate, Val(moneydetail.mno)"
            rs6 = Nothing
            rs6 = New ADODB.Recordset
            ' A static cursor gives a real RecordCount for the test below and a usable
            ' AbsolutePosition for the progress window.
            rs6.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' With no rows the loop is skipped, and only the GRAND TOTAL line is written, at row
            ' 1.
            If rs6.RecordCount > 0 Then
                rs6.MoveFirst()
                SrNo = SrNo + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While rs6.EOF = False
                    tCntr1 = rs6.AbsolutePosition
                    cntr = tCntr1
                    tCaption = "Collection Details SalesMan Wise From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
                    ' The progress window opens on the first record only. On every later record, a
                    ' true status closes the connection and ends the run, leaving the grid with no
                    ' closing subtotal, no grand total and no log entry.
                    If Val(cntr) = 1 Then
                        tProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", tCaption)
                    Else
                        If pmsProcessStatus(tProcess, "") Then
                            cn.Close()
                            Exit Sub
                        End If
                    End If
                    tProgYN = "Gathering Information....."
                    tSMan = rs6.Fields("salesperson").Value
                    ' tPname starts empty, so the first record opens a group. On a change of
                    ' salesman, the previous group's subtotal is written first, then a yellow
                    ' heading with the new name, and then the group sums restart at zero.
                    If tSMan <> tPname Then
                        ' A subtotal row appears only when the group had more than one receipt.
                        ' For example, a salesman with a single receipt gets his heading and one
                        ' detail row but no TOTAL line, yet his amount still reaches the grand
                        ' total.
                        If totMop > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 2, "TOTAL : " & LTrim$(RTrim$(Str(totMop))))
                            myform.mshflexgrid1.row = SrNo
                            myform.mshflexgrid1.col = 2
                            myform.mshflexgrid1.cellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 3, Format$(totSalesAmt, "#########0.00"))
                            myform.mshflexgrid1.row = SrNo
                            myform.mshflexgrid1.col = 3
                            myform.mshflexgrid1.cellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 13, Format$(totInvpaiedAmt, "#########0.00"))
                            myform.mshflexgrid1.row = SrNo
                            myform.mshflexgrid1.col = 13
                            myform.mshflexgrid1.cellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 14, Format$(totInvPayableAmt, "#########0.00"))
                            myform.mshflexgrid1.row = SrNo
                            myform.mshflexgrid1.col = 14
                            myform.mshflexgrid1.cellFontBold = True
                            SrNo = SrNo + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        End If
                        myform.MSHFlexGrid1.Row = SrNo
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 2, rs6.Fields("salesperson").Value)
                        SrNo = SrNo + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        totMop = 0
                        totSalesAmt = 0
                        totInvpaiedAmt = 0
                        totInvPayableAmt = 0

                    End If

                    tPname = rs6.Fields("salesperson").Value
                    totMop = totMop + 1
                    ' Each receipt row gets its entry date and party name here. Column 2 is filled
                    ' below with the receipt number, the same column that carries the group
                    ' headings and TOTAL labels.
                    myform.MSHFlexGrid1.set_TextMatrix(SrNo, 0, Format$(rs6.Fields("mdate").Value, "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(SrNo, 1, rs6.Fields("pname").Value)

                    MRTNo = rs6.Fields("mno").Value
                    ' Column 3's amount is the sum of dramount for this money number, limited to
                    ' parties with accounttype 16 or 17 and to the report's date range. When no
                    ' line matches, the sum is null and the additions to the totals fail and are
                    ' skipped.
                    sql = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim$(RTrim$(MRTNo)), "'", "''") & "'))"
                    rs5 = Nothing
                    rs5 = New ADODB.Recordset
                    rs5.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    myform.MSHFlexGrid1.set_TextMatrix(SrNo, 3, Format$(rs5.Fields("qa").Value, "########0.00"))

                    totSalesAmt = totSalesAmt + rs5.Fields("qa").Value
                    tN = tN + rs5.Fields("qa").Value
                    If IsNothing(rs5) = False Then
                        If rs5.State = 1 Then rs5.Close()
                        rs5 = Nothing
                    End If
                    ' The money number is trimmed and prefixed with "MRT -", so a receipt 45 shows
                    ' as "MRT -45".
                    myform.MSHFlexGrid1.set_TextMatrix(SrNo, 2, "MRT -" & LTrim$(RTrim$(rs6.Fields("mno").Value)))

                    If rs6.Fields("mop").Value = ModeC Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 4, "Cash")
                    ElseIf rs6.Fields("mop").Value = ModeD Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 4, "Draft")
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 5, rs6.Fields("mopno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 6, Format$(rs6.Fields("mopdate").Value, "dd/MM/yy"))
                    ElseIf rs6.Fields("mop").Value = ModeH Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 4, "Chq.")
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 5, rs6.Fields("mopno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 6, Format$(rs6.Fields("mopdate").Value, "dd/MM/yy"))
                    End If

                    ' Adjustments are looked up only when the detail line's paid value is above
                    ' zero. Type 11 rows point at this receipt through tono and show their fromno.
                    ' Type 15 rows point at it through fromno and show their tono. Either way,
                    ' column 7 lists the other side of each adjustment, in orderby order.
                    If rs6.Fields("paid").Value > 0 Then
                        BR_Date = ""
                        BR_Amt = ""
                        BR_Party = ""
                        sql = "select adjustvalue.* from adjustvalue where ((tono ='" & Replace(LTrim$(RTrim$(MRTNo)), "'", "''") & "' and type=11) or (fromno ='" & Replace(LTrim$(RTrim$(MRTNo)), "'", "''") & "' and type=15)) order by orderby"

                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)


                        If rs3.RecordCount > 0 Then rs3.MoveFirst()

                        ' BR_Party, BR_Date and BR_Amt each collect one comma-separated entry per
                        ' adjustment. totype picks the prefix and the table the date comes from:
                        ' Opening uses OP- and openingbalance, Distribution uses SALE- and SALE,
                        ' TransferOut uses TOUT- and TransferOut, and any other type shows the
                        ' bare number with no date. For example, adjustments against sales 12 and
                        ' 15 give "SALE-12,SALE-15", with their two dates and amounts in the same
                        ' order.
                        Do While rs3.EOF = False
                            If rs3.Fields("type").Value = 11 Then
                                If Len(LTrim$(RTrim$(BR_Party))) > 0 Then BR_Party = BR_Party + ","
                                If Len(LTrim$(RTrim$(BR_Date))) > 0 Then BR_Date = BR_Date + ","
                                If rs3.Fields("totype").Value = "Opening" Then
                                    BR_Party = BR_Party + "OP-" + LTrim$(RTrim$(rs3.Fields("fromno").Value))
                                    mvno = rs3.Fields("fromno").Value
                                    sql = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim$(RTrim$(mvno)), "'", "''") & "' and type='Distribution'"
                                    rs2 = Nothing
                                    rs2 = New ADODB.Recordset
                                    rs2.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
                                    ' If no Distribution opening-balance row matches, reading its
                                    ' date fails and is skipped, so this entry adds no date.
                                    If rs2.RecordCount > 0 Then rs2.MoveFirst()
                                    BR_Date = BR_Date & Format$(rs2.Fields("date").Value, "dd/MM/yy")
                                    If IsNothing(rs2) = False Then
                                        If rs2.State = 1 Then rs2.Close()
                                        rs2 = Nothing
                                    End If
                                ElseIf rs3.Fields("totype").Value = "Distribution" Then
                                    BR_Party = BR_Party + "SALE-" + LTrim$(RTrim$(rs3.Fields("fromno").Value))
                                    sql = "SELECT SALE.invdate FROM SALE WHERE INVNO ='" & Replace(rs3.Fields("fromno").Value & "", "'", "''") & "'"
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If rs1.RecordCount > 0 Then
                                        rs1.MoveFirst()
                                        BR_Date = BR_Date & Format$(rs1.Fields("invdate").Value, "dd/MM/yy")
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If
                                ElseIf rs3.Fields("totype").Value = "TransferOut" Then
                                    BR_Party = BR_Party + "TOUT-" + LTrim$(RTrim$(rs3.Fields("fromno").Value))
                                    sql = "SELECT TransferOut.invdate FROM TransferOut WHERE INVNO ='" & Replace(rs3.Fields("fromno").Value & "", "'", "''") & "'"
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If rs1.RecordCount > 0 Then
                                        rs1.MoveFirst()
                                        BR_Date = BR_Date & Format$(rs1.Fields("invdate").Value, "dd/MM/yy")
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If
                                Else
                                    BR_Party = BR_Party & LTrim$(RTrim$(rs3.Fields("fromno").Value))
                                End If

                                ' Amounts are formatted with two decimals and joined in the same
                                ' order as the references, so the nth amount belongs to the nth
                                ' reference.
                                If Len(LTrim$(RTrim$(BR_Amt))) > 0 Then BR_Amt = BR_Amt + ","
                                BR_Amt = BR_Amt & Format$(rs3.Fields("amount").Value, "########0.00")
                            ElseIf rs3.Fields("type").Value = 15 Then
                                If Len(LTrim$(RTrim$(BR_Party))) > 0 Then BR_Party = BR_Party + ","
                                If Len(LTrim$(RTrim$(BR_Date))) > 0 Then BR_Date = BR_Date + ","

                                If rs3.Fields("totype").Value = "Opening" Then
                                    BR_Party = BR_Party & "OP-" & LTrim$(RTrim$(rs3.Fields("tono").Value))
                                    mvno = rs3.Fields("tono").Value
                                    sql = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim$(RTrim$(mvno)), "'", "''") & "' and type='Distribution'"
                                    rs2 = Nothing
                                    rs2 = New ADODB.Recordset
                                    rs2.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
                                    If rs2.RecordCount > 0 Then rs2.MoveFirst()
                                    BR_Date = BR_Date & Format$(rs2.Fields("date").Value, "dd/MM/yy")
                                    If IsNothing(rs2) = False Then
                                        If rs2.State = 1 Then rs2.Close()
                                        rs2 = Nothing
                                    End If
                                ElseIf rs3.Fields("totype").Value = "Distribution" Then
                                    BR_Party = BR_Party & "SALE-" & LTrim$(RTrim$(rs3.Fields("tono").Value))
                                    ' No MoveFirst is needed here, because a newly opened
                                    ' recordset already stands on its first row.
                                    sql = "SELECT SALE.* FROM SALE WHERE INVNO ='" & Replace(rs3.Fields("tono").Value & "", "'", "''") & "'"
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If rs1.RecordCount > 0 Then
                                        BR_Date = BR_Date & Format$(rs1.Fields("invdate").Value, "dd/MM/yy")
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If
                                ElseIf rs3.Fields("totype").Value = "TransferOut" Then
                                    BR_Party = BR_Party & "TOUT-" & LTrim$(RTrim$(rs3.Fields("tono").Value))
                                    sql = "SELECT TransferOut.invdate FROM TransferOut WHERE INVNO ='" & Replace(rs3.Fields("tono").Value & "", "'", "''") & "'"
                                    rs1 = Nothing
                                    rs1 = New ADODB.Recordset
                                    rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                                    If rs1.RecordCount > 0 Then
                                        rs1.MoveFirst()
                                        BR_Date = BR_Date & Format$(rs1.Fields("invdate").Value, "dd/MM/yy")
                                    End If

                                    If IsNothing(rs1) = False Then
                                        If rs1.State = 1 Then rs1.Close()
                                        rs1 = Nothing
                                    End If

                                Else

                                    BR_Party = BR_Party & LTrim$(RTrim$(rs3.Fields("tono").Value))

                                End If

                                If Len(LTrim$(RTrim$(BR_Amt))) > 0 Then BR_Amt = BR_Amt + ","
                                BR_Amt = BR_Amt & Format$(rs3.Fields("amount").Value, "########0.00")
                            End If
                            rs3.MoveNext()
                        Loop

                        If IsNothing(rs3) = False Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3 = Nothing
                        End If
                        ' The three lists fill AGT INV, INV DATE and INV AMT. Receipts with no
                        ' paid amount leave these columns blank.
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 7, BR_Party)
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 8, BR_Date)
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 9, BR_Amt)

                    End If

                    If IsDBNull(rs6.Fields("narration").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 10, rs6.Fields("narration").Value)
                    End If

                    ' The BANK NAME column takes the party name from this receipt's moneydetail
                    ' line whose party has accounttype 17. If several lines match, the first row
                    ' returned is shown, and with none the cell stays blank.
                    sql = "select moneydetail.*,PARTY.PNAME from moneydetail LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE where (mno ='" & Replace(LTrim$(RTrim$(MRTNo)), "'", "''") & "' and moneydetail.pcode in (select party.pcode from party where accounttype=17))"
                    rs4 = Nothing
                    rs4 = New ADODB.Recordset
                    rs4.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    If rs4.RecordCount > 0 Then
                        If IsDBNull(rs4.Fields("pname").Value) = False Then
                            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 11, rs4.Fields("pname").Value)
                        End If
                    End If

                    If IsNothing(rs4) = False Then
                        If rs4.State = 1 Then rs4.Close()
                        rs4 = Nothing
                    End If
                    ' A null receipt number shows as an empty cell.
                    myform.MSHFlexGrid1.set_TextMatrix(SrNo, 12, IIf(IsDBNull(rs6.Fields("mrecno").Value) = True, "", rs6.Fields("mrecno").Value))
                    ' The cash and cheque columns reread column 3's text with Val, not the query
                    ' result, so they carry the two-decimal figure shown. For example, a cash
                    ' receipt showing 1500.00 copies 1500.00 into CASH AMT and adds 1500 to both
                    ' cash sums. A blank column 3 reads as 0 and shows 0.00.
                    If rs6.Fields("mop").Value = ModeC Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 13, Format$(Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3)), "########0.00"))
                        totInvpaiedAmt = totInvpaiedAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3))
                        tTMTO = tTMTO + Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3))
                    Else
                        ' Draft, cheque and any other pay mode land here, in CHEQUE AMT, and feed
                        ' the non-cash sums.
                        myform.MSHFlexGrid1.set_TextMatrix(SrNo, 14, Format$(Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3)), "########0.00"))
                        totInvPayableAmt = totInvPayableAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3))

                        tTCFSAmt = tTCFSAmt + Val(myform.MSHFlexGrid1.get_TextMatrix(SrNo, 3))


                    End If

                    ' Each receipt takes exactly one row. Advancing SrNo together with Rows keeps
                    ' the next write in range.
                    SrNo = SrNo + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    rs6.MoveNext()
                Loop
            End If

            If IsNothing(rs6) = False Then
                If rs6.State = 1 Then rs6.Close()
                rs6 = Nothing
            End If
            ' The loop writes a group's subtotal only when the next salesman starts, so the last
            ' group's subtotal is written here, under the same more-than-one-receipt rule.
            If totMop > 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(SrNo, 2, "TOTAL : " & LTrim$(RTrim$(Str(totMop))))
                myform.mshflexgrid1.row = SrNo
                myform.mshflexgrid1.col = 2
                myform.mshflexgrid1.cellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(SrNo, 3, Format$(totSalesAmt, "#########0.00"))
                myform.mshflexgrid1.row = SrNo
                myform.mshflexgrid1.col = 3
                myform.mshflexgrid1.cellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(SrNo, 13, Format$(totInvpaiedAmt, "#########0.00"))
                myform.mshflexgrid1.row = SrNo
                myform.mshflexgrid1.col = 13
                myform.mshflexgrid1.cellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(SrNo, 14, Format$(totInvPayableAmt, "#########0.00"))
                myform.mshflexgrid1.row = SrNo
                myform.mshflexgrid1.col = 14
                myform.mshflexgrid1.cellFontBold = True
                SrNo = SrNo + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            ' The GRAND TOTAL row is yellow but not bold, and it is written even when no records
            ' were found. tN accumulates every column 3 amount, while tTMTO and tTCFSAmt hold the
            ' cash and non-cash parts.
            myform.MSHFlexGrid1.Row = SrNo
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 2, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = SrNo
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 3, Format$(tN, "#########0.00"))

            myform.MSHFlexGrid1.Row = SrNo
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 13, Format$(tTMTO, "#########0.00"))
            myform.MSHFlexGrid1.Row = SrNo
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(SrNo, 14, Format$(tTCFSAmt, "#########0.00"))
            ' This extra row leaves a blank last line below the grand total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            If IsNothing(rs6) = False Then
                If rs6.State = 1 Then rs6.Close()
                rs6 = Nothing
            End If
            ' The run is logged only when it completes, with the caption cut to 200 characters,
            ' and the progress window is closed after that.
            Call WriteUserlog(myform.Text, Mid$(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
            Call pmsCloseProcess(tProcess)
            cn.Close()
        End With
    End Sub
End Class
