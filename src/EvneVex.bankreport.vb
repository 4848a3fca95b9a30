' Fills the caller's MSHFlexGrid1 with a party-wise bank copy report for a date range, then shows
' or hides the form. For each comma-separated party code in P_TCOM it reads the distinct slip
' numbers (sno) that party appears on. For each slip it then queries the header and detail lines
' in the range and writes one grid row per detail line, filling slip-level columns only where the
' slip or party changes. A per-slip subtotal row is added when a slip has more than one line, and
' grand totals build up across all parties into a final highlighted row. One ADO connection opened
' from constring serves both recordsets, and a progress window handle in lngHCount is opened and
' closed around each slip's lines.
Partial Public Class EvneVex
    Public Sub bankreport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error below makes execution go on with the next statement, so a failed call
        ' or conversion leaves its cell or total unchanged instead of stopping the report.
        On Error Resume Next
        Dim i As Object
        Dim mlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' State 1 is adStateOpen; if the connection did not open, the method returns before
        ' touching the grid.
        If cn.State <> 1 Then Exit Sub
        ' REPNAMEO1, REPNAMEO1_T and REPNAMEO1_G hold the gross, cases and items subtotals of one
        ' slip. CMP1, REPnameiio and REPnameiiio below hold the matching grand totals over every
        ' party.
        Dim REPNAMEO1 As Double, REPNAMEO1_T As Double, REPNAMEO1_G As Double
        Dim p_TYPE As Double
        Dim RS17 As New ADODB.Recordset
        Dim REPNAMEO2 As String, REPNAMEO As String
        Dim CMP1 As Double, REPnameiio As Double, REPnameiiio As Double
        Dim ARRDATA() As String
        ' RS24 lists the slip numbers of one party; RS17 holds the lines of one slip of that
        ' party.
        Dim RS24 As New ADODB.Recordset
        Dim intCnt As Integer
        ' lngHCount is the handle of the open progress window, or 0 when none is open.
        Dim strHmsg As String, lngHCount As Long

        With myform
            ' Column 0 holds SNO and columns 1 to 15 hold the captions set below. Rows = 2 gives
            ' header row 0 plus an empty row 1, so the first data row lands at row 2.
            .MSHFlexGrid1.set_Cols(16)
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_TextMatrix(0, 1, "SDATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            ' Alignment 1 is left-centre for text columns; the numeric GROSS, CASES and ITEMS
            ' columns use 7, which is right-centre.
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "BANK NAME")
            .MSHFlexGrid1.set_ColWidth(3, 1300)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PARTY BANK")
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "BANK ADD1")
            .MSHFlexGrid1.set_ColWidth(5, 1200)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "BANK ADD2")
            .MSHFlexGrid1.set_ColWidth(6, 1200)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "BANK CITY")
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "INV NO")
            .MSHFlexGrid1.set_ColWidth(8, 1000)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(9, 1100)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "GROSS")
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 11, "CASES")
            .MSHFlexGrid1.set_ColWidth(11, 1000)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 12, "ITEMS")
            .MSHFlexGrid1.set_ColWidth(12, 1000)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 13, "LR NO")
            .MSHFlexGrid1.set_ColWidth(13, 1000)
            .MSHFlexGrid1.set_ColAlignment(13, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(13, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 14, "LR DATE")
            .MSHFlexGrid1.set_ColWidth(14, 1100)
            .MSHFlexGrid1.set_ColAlignment(14, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(14, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 15, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(15, 3000)
            .MSHFlexGrid1.set_ColAlignment(15, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(15, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "SNO")
            .MSHFlexGrid1.set_ColWidth(0, 800)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' P_TCOM is a comma-separated list of party codes. Each element goes through Val, so
            ' "12" becomes 12 and a non-numeric element becomes 0.
            ARRDATA = Split(P_TCOM, ",")

            If p_TYPE = 0 Then
                REPNAMEO = "bankcode"
            Else
                REPNAMEO = "pcode"
            End If
            ' Grand totals start at zero once here and are not reset inside the loops.
            REPnameiio = 0
            REPnameiiio = 0
            CMP1 = 0
            ' M_SNO and M_PARTY keep the slip number and party name of the previous grid row,
            ' across slips and parties, to decide whether slip columns are written again.
            Dim M_SNO, M_PARTY As String
            Dim CURRREC As Long
            For i = LBound(ARRDATA) To UBound(ARRDATA)
                REPNAMEO2 = ""
                ' Distinct slip numbers for this party, in ascending order. The date range is not
                ' applied here, so a slip outside it yields an empty RS17 below.
                REPNAMEO2 = "Select distinct sno from bankcopydetail where pcode=" & Val(ARRDATA(i)) & " order by sno"
                ' RS24 is reused for each party, so it is closed if still open and replaced with a
                ' fresh recordset.
                If RS24.State = 1 Then
                    RS24.Close()
                End If
                RS24 = Nothing
                RS24 = New ADODB.Recordset
                ' A static cursor makes RecordCount a real count rather than -1, which the checks
                ' below rely on.
                Call RS24.Open(REPNAMEO2, cn, ADODB.CursorTypeEnum.adOpenStatic)
                ' If the slip query fails, the connection is closed and nothing more is added;
                ' rows already written stay in the grid.
                If RS24.State <> 1 Then
                    cn.Close()
                    Exit Sub
                End If

                If RS24.RecordCount > 0 Then

                    While RS24.EOF = False

                        ' Left joins pull the slip header (bankcopy), its lines (bankcopydetail),
                        ' the bank name from party via bankcode, and the line's party name from a
                        ' second copy of party via the line's pcode. Dates go in as # literals in
                        ' MM/dd/yyyy order, so day 5 of March is written 03/05. Between includes
                        ' both end dates, and the pcode filter keeps only this party's lines of
                        ' the slip.
                        REPNAMEO2 = "SELECT bankcopy.sno, bankcopy.sdate,bankcopy.remarks, party.pname as bankname, bankcopy.partybank,bankcopy.add1,bankcopy.add2,bankcopy.bankcity,  bankcopydetail.invno, bankcopydetail.invdate, bankcopydetail.gross,  bankcopydetail.items, bankcopydetail.cases, bankcopydetail.lrno,  bankcopydetail.lrdate, onlyparty.pname as partyname FROM ((bankcopy LEFT JOIN bankcopydetail ON bankcopy.sno = bankcopydetail.sno)  LEFT JOIN party ON bankcopy.bankcode = party.pcode) LEFT JOIN party AS  onlyparty ON bankcopydetail.pcode = onlyparty.pcode WHERE (((bankcopy.sno)=" & RS24.Fields("sno").Value & ") AND " & " ((bankcopy.sdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#))" & " and bankcopydetail.pcode=" & Val(ARRDATA(i)) & " ORDER BY bankcopy.sno"
                        RS17 = Nothing
                        RS17 = New ADODB.Recordset
                        RS17.Open(REPNAMEO2, cn, ADODB.CursorTypeEnum.adOpenStatic)
                        ' On failure the progress window, the slip list and the connection are all
                        ' released before returning.
                        If RS17.State <> 1 Then
                            pmsCloseProcess(lngHCount)
                            RS24.Close()
                            cn.Close()
                            Exit Sub
                        End If

                        ' Subtotals restart for each slip.
                        REPNAMEO1 = 0
                        REPNAMEO1_T = 0
                        REPNAMEO1_G = 0

                        If RS17.RecordCount > 0 Then

                            Do While RS17.EOF = False
                                ' AbsolutePosition is 1 on the first line of the slip. That line
                                ' closes any progress window left from the previous slip and opens
                                ' a new one. On later lines pmsProcessStatus is polled, and a True
                                ' result ends the report with the recordsets and connection
                                ' closed. The poll is therefore skipped on each slip's first line.
                                CURRREC = RS17.AbsolutePosition
                                REPNAMEO = "Party Wise Report Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                                If Val(CURRREC) = 1 Then
                                    If lngHCount <> 0 Then pmsCloseProcess(lngHCount)
                                    lngHCount = pmsSetProcess("Please Wait !!! Preparing Report.....", REPNAMEO)
                                Else
                                    If pmsProcessStatus(lngHCount, "") Then
                                        RS17.Close()
                                        RS24.Close()
                                        cn.Close()
                                        Exit Sub
                                    End If
                                End If
                                strHmsg = "Gathering Information....."
                                ' Each detail line gets a new last row, and every write below
                                ' targets Rows - 1.
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                ' Slip-level columns (0 to 7 and 15) are written when the slip
                                ' number or the party name differs from the previous row. When
                                ' both match they stay blank, so continued lines of one slip and
                                ' party read as a group. Example: lines (sno 4, A), (sno 4, A),
                                ' (sno 5, A) fill slip columns on the first and third rows only.
                                If RS17.Fields("sno").Value <> M_SNO And RS17.Fields("partyname").Value <> M_PARTY Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, RS17.Fields("sno").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, Format(RS17.Fields("sdate").Value, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, RS17.Fields("partyname").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, IIf(IsDBNull(RS17.Fields("bankname").Value), "", RS17.Fields("bankname").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 4, IIf(IsDBNull(RS17.Fields("partybank").Value), "", RS17.Fields("partybank").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, IIf(IsDBNull(RS17.Fields("add1").Value), "", RS17.Fields("add1").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, IIf(IsDBNull(RS17.Fields("add2").Value), "", RS17.Fields("add2").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, IIf(IsDBNull(RS17.Fields("bankcity").Value), "", RS17.Fields("bankcity").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, RS17.Fields("remarks").Value)
                                ElseIf RS17.Fields("sno").Value <> M_SNO And RS17.Fields("partyname").Value = M_PARTY Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, RS17.Fields("sno").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, Format(RS17.Fields("sdate").Value, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, RS17.Fields("partyname").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, IIf(IsDBNull(RS17.Fields("bankname").Value), "", RS17.Fields("bankname").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 4, IIf(IsDBNull(RS17.Fields("partybank").Value), "", RS17.Fields("partybank").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, IIf(IsDBNull(RS17.Fields("add1").Value), "", RS17.Fields("add1").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, IIf(IsDBNull(RS17.Fields("add2").Value), "", RS17.Fields("add2").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, IIf(IsDBNull(RS17.Fields("bankcity").Value), "", RS17.Fields("bankcity").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, RS17.Fields("remarks").Value)
                                ElseIf RS17.Fields("sno").Value = M_SNO And RS17.Fields("partyname").Value <> M_PARTY Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, RS17.Fields("sno").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, Format(RS17.Fields("sdate").Value, "dd/MM/yy"))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, RS17.Fields("partyname").Value)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, IIf(IsDBNull(RS17.Fields("bankname").Value), "", RS17.Fields("bankname").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 4, IIf(IsDBNull(RS17.Fields("partybank").Value), "", RS17.Fields("partybank").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, IIf(IsDBNull(RS17.Fields("add1").Value), "", RS17.Fields("add1").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, IIf(IsDBNull(RS17.Fields("add2").Value), "", RS17.Fields("add2").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, IIf(IsDBNull(RS17.Fields("bankcity").Value), "", RS17.Fields("bankcity").Value))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, RS17.Fields("remarks").Value)

                                End If
                                ' Updated after the test, so the next line is compared against
                                ' this one.
                                M_SNO = RS17.Fields("sno").Value
                                M_PARTY = RS17.Fields("partyname").Value
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 8, RS17.Fields("invno").Value)
                                ' A null date becomes an empty cell; otherwise the date shows as
                                ' dd/MM/yy.
                                If IsDBNull(RS17.Fields("invdate").Value) Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 9, "")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 9, Format(RS17.Fields("invdate").Value, "dd/MM/yy"))
                                End If
                                ' #0.00 gives two decimals with no digit grouping, so 1234.5 shows
                                ' as 1234.50.
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 10, Format(RS17.Fields("gross").Value, "#0.00"))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, RS17.Fields("cases").Value)
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, RS17.Fields("items").Value)
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 13, RS17.Fields("lrno").Value)
                                If IsDBNull(RS17.Fields("lrdate").Value) Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, "")
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, Format(RS17.Fields("lrdate").Value, "dd/MM/yy"))
                                End If
                                ' Each line adds to its slip subtotal and to the grand totals. A
                                ' null amount makes its addition fail, and the skipped statement
                                ' leaves that total unchanged.
                                REPNAMEO1 = REPNAMEO1 + RS17.Fields("gross").Value
                                REPNAMEO1_T = REPNAMEO1_T + RS17.Fields("cases").Value
                                REPNAMEO1_G = REPNAMEO1_G + RS17.Fields("items").Value
                                CMP1 = CMP1 + RS17.Fields("gross").Value
                                REPnameiio = REPnameiio + RS17.Fields("cases").Value
                                REPnameiiio = REPnameiiio + RS17.Fields("items").Value

                                RS17.MoveNext()
                            Loop

                            ' A subtotal row is added only for slips with two or more lines in
                            ' range, because a single line already shows its own figures. Example:
                            ' gross 100, 250.5 and 50 give a Total row of 400.50. CellFontBold
                            ' applies to the cell selected by Row and Col, so both are set before
                            ' each bold cell.
                            If RS17.RecordCount > 1 Then

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.Col = 2
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, "Total : ")
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.Col = 10
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 10, Format(REPNAMEO1, "#0.00"))
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.Col = 11
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, REPNAMEO1_T)
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.Col = 12
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, REPNAMEO1_G)

                            End If
                        End If
                        ' RS17 is closed for each slip and recreated at the top of the next pass.
                        RS17.Close()
                        RS24.MoveNext()
                    End While
                    ' The last progress window is closed per party, and only when that party had
                    ' entries.
                    pmsCloseProcess(lngHCount)
                    lngHCount = 0
                End If
                ' Closing here lets the next party reopen RS24; parties with no slips also pass
                ' through this line.
                RS24.Close()
            Next

            ' Two rows are added so that a blank row separates the last line from the grand total
            ' row. That row is written even when no data was found, showing zeros.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Col = 2
            ' CellBackcolor colours only the cell selected by Row and Col, so each total cell is
            ' selected first.
            .MSHFlexGrid1.CellBackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, "G Total : ")
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 10, Format(CMP1, "#0.00"))
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, CStr(REPnameiio))
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
            .MSHFlexGrid1.Col = 12
            .MSHFlexGrid1.CellBackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, CStr(REPnameiiio))
            ' An empty row follows the grand totals.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            intCnt = intCnt + 1

        End With
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Party Wise Report from : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Bank Copy Report [Party Wise]"
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2)
        ' Keeps at least one row below the header, which FixedRows = 1 below needs.
        If myform.MSHFlexGrid1.Rows = 1 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' A letterformat of 0 shows the report on screen; any other value keeps the form hidden
        ' while its grid stays filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.MSHFlexGrid1.FixedRows = 1
        ' The log entry takes the form caption and at most the first 200 characters of the range
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Only the connection is closed here, because RS24 and RS17 were already closed inside the
        ' loops.
        cn.Close()
        RS17 = Nothing
        System.GC.Collect()

    End Sub

End Class
