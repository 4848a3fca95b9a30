' Builds a day-by-day sales grid for a date range on the passed-in form's MSHFlexGrid1, with one
' row per party grouped by salesman. The column headers are laid out first: four fixed columns,
' then one column per day, with a month TOTAL column after each month's last day. The data pass
' later relies on that layout by looking for "TOTAL" in header row 1. A single ADO connection
' serves the party-list query, then one summing query per party per day (plus credit notes when
' asked), and ReturnBalance fills the opening column.
Partial Public Class EvneVex

''' <summary>
''' p_Dt1/p_Dt2 are pasted into the party SQL as text while cdt1/cdt2 drive the day loops, so both
''' pairs are expected to describe the same range. P_NO1 is inserted into an IN clause, cc picks the
''' party source, P_RTYPE the sales tables, IN_CD credit-note deduction, and a nonzero letterformat
''' hides the form and skips the progress window.
''' </summary>
Public Sub NK_RS_OS_Val_Report_Daywise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_NO1 As Object, ByVal IN_CD As Object, ByVal h_cdt1 As Date, ByVal NET_AMT As Object, ByVal cc As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
    ' Under On Error Resume Next a failing statement is skipped and execution carries on, so a
    ' failed query or field read leaves that cell or row as it was instead of raising.
    On Error Resume Next
    Dim pmsErr As New clsPmsErrorLog
    Dim cn As ADODB.Connection
    cn = New ADODB.Connection
    cn.Open(constring)
    Dim temp As String
    Dim g As Int32
    Dim TempCol As Int32
    Dim Tmprow As Int32
    Dim sqlstr As String
    Dim RecStart As Int32
    Dim i, j As Int32
    Dim vCus_Name As String
    Dim vCus_Name1 As String
    Dim vVat_No1 As String
    Dim TAmt1, TAmt2, tot As Double
    Dim TotalAmount As Double
    Dim vDate As Date
    Dim vDate1 As Date
    Dim h_TMPSRNAME As String
    Dim pcnt As Date
    Dim loc As String
    Dim NET As Double
    Dim CNO As String
    Dim rs As ADODB.Recordset
    Dim rs1 As ADODB.Recordset
    rs = New ADODB.Recordset
    rs1 = New ADODB.Recordset
    If letterformat = 0 Then
        myform.Show()
    Else
        myform.Hide()
    End If

    myform.Label3.Font = New System.Drawing.Font(Trim(myform.Label3.Font.name.ToString), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
    myform.Text = "|| RS OS Val Report Daywise (Special Report) ||"
    If h_cdt1 = cdt1 Then
        myform.Label3.Text = "RS OS Val Report Daywise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
    Else
        myform.Label3.Text = "RS OS Val Report Daywise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
    End If
    With myform
        g = 0
        ' Row 0 holds the upper caption and row 1 the lower one; they are made fixed rows only at
        ' the very end.
        .MSHFlexGrid1.rows = 2
        .MSHFlexGrid1.set_Cols(4)

        .MSHFlexGrid1.set_TextMatrix(0, g, "SL")
        .MSHFlexGrid1.set_ColWidth(g, 800)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        .MSHFlexGrid1.set_TextMatrix(1, g, "NO")
        .MSHFlexGrid1.set_ColWidth(g, 800)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        g = g + 1
        .MSHFlexGrid1.set_TextMatrix(0, g, "NAME OF")
        .MSHFlexGrid1.set_ColWidth(g, 3000)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        .MSHFlexGrid1.set_TextMatrix(1, g, "DISTRIBUTERS")
        .MSHFlexGrid1.set_ColWidth(g, 3000)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        g = g + 1
        .MSHFlexGrid1.set_TextMatrix(0, g, "TOWN")
        .MSHFlexGrid1.set_ColWidth(g, 2000)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        .MSHFlexGrid1.set_TextMatrix(1, g, "AREA")
        .MSHFlexGrid1.set_ColWidth(g, 2000)
        .MSHFlexGrid1.set_ColAlignment(g, 1)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 1)

        g = g + 1
        .MSHFlexGrid1.set_TextMatrix(0, g, "OPENING")
        .MSHFlexGrid1.set_ColWidth(g, 1200)
        .MSHFlexGrid1.set_ColAlignment(g, 7)
        .MSHFlexGrid1.set_ColAlignmentFixed(g, 7)

        ' g now points at column 4, the first day column, and the loop below grows Cols by one for
        ' each column it fills.
        g = g + 1


        pcnt = cdt1
        pcnt = cdt1

        Dim cnt1 As Int32
        Dim cnt2 As Int32

        Dim TC As Integer

        Dim NC As Integer

        cnt1 = 0

        cnt2 = 0
        Dim tpcount As Int32
        Dim tpmth As String
        Dim tmth As Date
        tpcount = 0
        tpmth = "a"
        tmth = pcnt

        ' For 30 Jan to 2 Feb this gives columns 4 Jan/30 and 5 Jan/31, then 6 Jan/TOTAL, inserted
        ' when Feb 1 arrives. Columns 7 Feb/1 and 8 Feb/2 follow, and the block after the loop
        ' adds 9 Feb/TOTAL.
        While pcnt <= cdt2

            ' On the first pass tmth equals pcnt, so no total is added; after that only a move
            ' into the next month changes the abbreviation.
            If Format(tmth, "MMM") <> Format(pcnt, "MMM") Then


                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

                .MSHFlexGrid1.set_TextMatrix(0, g, Format(tmth, "MMM"))
                .MSHFlexGrid1.set_ColWidth(g, 1500)

                .MSHFlexGrid1.set_ColAlignmentFixed(g, 3)


                .MSHFlexGrid1.set_TextMatrix(1, g, "TOTAL")
                .MSHFlexGrid1.set_ColWidth(g, 1500)

                .MSHFlexGrid1.set_ColAlignment(g, 7)

                .MSHFlexGrid1.set_ColAlignmentFixed(g, 7)

                g = g + 1
            End If


            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

            .MSHFlexGrid1.set_TextMatrix(0, g, Format(pcnt, "MMM"))
            .MSHFlexGrid1.set_ColWidth(g, 1500)

            .MSHFlexGrid1.set_ColAlignmentFixed(g, 3)

            .MSHFlexGrid1.set_TextMatrix(1, g, DatePart("d", pcnt))
            .MSHFlexGrid1.set_ColWidth(g, 1500)

            .MSHFlexGrid1.set_ColAlignment(g, 7)

            .MSHFlexGrid1.set_ColAlignmentFixed(g, 7)

            g = g + 1
            tmth = pcnt
            pcnt = DateAdd(DateInterval.Day, 1, pcnt)
        End While

        ' The last month's total is never produced inside the loop, so it is added here, which
        ' makes the final column always a TOTAL column.
        .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 1)

        .MSHFlexGrid1.set_TextMatrix(0, g, Format(tmth, "MMM"))
        .MSHFlexGrid1.set_ColWidth(g, 1500)

        .MSHFlexGrid1.set_ColAlignmentFixed(g, 3)


        .MSHFlexGrid1.set_TextMatrix(1, g, "TOTAL")
        .MSHFlexGrid1.set_ColWidth(g, 1500)

        .MSHFlexGrid1.set_ColAlignment(g, 7)

        .MSHFlexGrid1.set_ColAlignmentFixed(g, 7)

        g = g + 1



        ' With cc > 0, parties come from their assignment to the listed salesmen; otherwise only
        ' parties with a sale or transfer-out by those salesmen in the range appear, with UNION
        ' dropping repeats. Both queries sort by salesman then party, which the footer logic
        ' depends on.
        If cc > 0 Then
            sqlstr = "SELECT msr.msrname, msr.msrno, party.pname, party.pcode,party.city, DISTRICT.DISTRICTNAME FROM (msr inner JOIN party ON party.msrno=msr.msrno) left join district on district.districtno=party.partydistrict WHERE msr.MSRNO IN (" & P_NO1 & ") order by msrname, party.pname"
        Else
            sqlstr = "SELECT SALESMAN.PNAME AS MSRNAME, SALESMAN.PCODE AS MSRNO, party.pname, party.pcode,party.city,district.districtname FROM ((sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=SALE.SALESPERSONNO) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=SALESMAN.PARTYDISTRICT WHERE SALESMAN.PCODE IN (" & P_NO1 & ") And SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " union SELECT SALESMAN.PNAME AS MSRNAME, SALESMAN.PCODE AS MSRNO, party.pname, party.pcode,party.city,district.districtname FROM ((transferout LEFT JOIN PARTY ON PARTY.PCODE=transferout.PCODE) LEFT JOIN PARTY AS SALESMAN ON SALESMAN.PCODE=transferout.saleSPERSONNO) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=SALESMAN.PARTYDISTRICT WHERE SALESMAN.PCODE IN (" & P_NO1 & ") And transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & " order by msrname, party.pname"
        End If
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim cnt As Integer
        cnt = 0
        ' RecStart is the last grid row written; starting at 1 puts the first data row at 2, just
        ' below the headers.
        RecStart = 1
        ' Seeded with the first salesman so the first record does not emit a footer.
        vCus_Name1 = rs1.Fields("msrname").Value

        Dim letterpageid As Integer
        loc = "RS OS Val Report Daywise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        If letterformat = 0 Then
            letterpageid = pmsSetProcess("Please Wait !!! Preparing Report.....", loc)
        End If

        Do While Not rs1.EOF
            pcnt = cdt1

            cnt = cnt + 1

            vCus_Name = rs1.Fields("msrname").Value
            ' A name change closes the previous group with a yellow footer row. It carries the
            ' previous salesman and the district remembered from that group's last row, and the
            ' serial number restarts at 1.
            If vCus_Name <> vCus_Name1 Then
                RecStart = RecStart + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.Row = RecStart
                .MSHFlexGrid1.Col = 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(RecStart, 1, "SR : " & vCus_Name1)
                .MSHFlexGrid1.Row = RecStart
                .MSHFlexGrid1.Col = 2
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(RecStart, 2, "HQtr : " & h_TMPSRNAME)

                cnt = 1

            End If
            vCus_Name1 = rs1.Fields("msrname").Value
            ' A null district keeps the earlier value, so a footer can show a district carried
            ' over from a previous row.
            If IsDBNull(rs1.Fields("DISTRICTNAME").Value) = False Then
                h_TMPSRNAME = rs1.Fields("DISTRICTNAME").Value
            End If
            RecStart = RecStart + 1
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            .MSHFlexGrid1.set_TextMatrix(RecStart, 0, cnt)

            .MSHFlexGrid1.set_TextMatrix(RecStart, 1, rs1.Fields("PNAME").Value)

            .MSHFlexGrid1.set_TextMatrix(RecStart, 2, rs1.Fields("city").Value)

            NET = 0
            CNO = rs1.Fields("PCODE").Value

            ' The opening column holds ReturnBalance for this party as of cdt1.
            NET = ReturnBalance(CNO, cdt1, constring)


            .MSHFlexGrid1.set_TextMatrix(RecStart, 3, NET)
            Dim z As Integer

            ' pcnt was reset to cdt1 for this record and g to the first day column, so each party
            ' walks the full range again.
            g = 4
            While pcnt <= cdt2
                Dim tempStmt As String
                ' The #-delimited date literals in Access SQL read month first, hence MM/dd/yyyy
                ' regardless of the display format.
                temp = Format(pcnt, "MM/dd/yyyy")
                ' P_RTYPE 1 sums sales, 2 sums transfer-outs, and any other value sums both. UNION
                ' ALL keeps both subtotals even when they are equal, where plain UNION would drop
                ' one.
                If P_RTYPE = 1 Then
                    tempStmt = "SELECT SUM(GROSS) as amt FROM SALE WHERE SALE.PCODE IN(" & CNO & ")  AND SALE.INVDATE= # " & temp & "#"
                ElseIf P_RTYPE = 2 Then
                    tempStmt = "SELECT SUM(GROSS) as amt FROM TRANSFEROUT WHERE TRANSFEROUT.PCODE IN(" & CNO & ") AND TRANSFEROUT.INVDATE= # " & temp & "#"
                Else
                    Dim str1 As String
                    Dim str2 As String
                    str1 = "SELECT SUM(GROSS) as amt1 FROM SALE WHERE SALE.PCODE IN(" & CNO & ") AND SALE.INVDATE= # " & temp & "#"
                    str2 = "SELECT SUM(GROSS) as amt1 FROM TRANSFEROUT WHERE TRANSFEROUT.PCODE IN(" & CNO & ") AND TRANSFEROUT.INVDATE= # " & temp & "#"

                    tempStmt = "select sum(amt1) as amt from (" & str1 & " union all " & str2 & ")"
                End If
                rs = Nothing
                rs = New ADODB.Recordset
                rs.Open(tempStmt, cn, ADODB.CursorTypeEnum.adOpenStatic)
                Dim newvalue As Double = 0
                ' A day with no rows sums to Null, so the cell shows 0.00.
                If IsDBNull(rs.Fields("amt").Value) = False Then
                    newvalue = rs.Fields("amt").Value
                End If

                rs.Close()

                'CREDIT NOTE

                If IN_CD = 1 Then
                    ' Credit notes dated that day are subtracted, so a cell can go negative.
                    tempStmt = "select sum(CREDIT.AMOUNT) as amt from credit where credit.pcode in(" & CNO & ") and credit.creditdate= # " & temp & "#"
                    rs.Open(tempStmt, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    If IsDBNull(rs.Fields("amt").Value) = False Then
                        newvalue = newvalue - rs.Fields("amt").Value
                    End If

                    If Not IsNothing(rs) Then
                        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                            rs.Close()
                        End If
                        rs = Nothing
                    End If
                End If

                .MSHFlexGrid1.set_TextMatrix(RecStart, g, Format(newvalue, "########0.00"))
                g = g + 1
                TotalAmount = TotalAmount + newvalue
                ' When the next column's header reads TOTAL, the month's running sum is written
                ' there and reset. Because the last column is always a TOTAL, TotalAmount is back
                ' to 0 before the next party starts.
                If .MSHFlexGrid1.get_TextMatrix(1, g) = "TOTAL" Then
                    .MSHFlexGrid1.set_TextMatrix(RecStart, g, Format(TotalAmount, "########0.00"))
                    g = g + 1
                    TotalAmount = 0
                End If

                pcnt = DateAdd(DateInterval.Day, 1, pcnt)
            End While


            rs1.MoveNext()
        Loop
        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If

        ' The last group never sees a name change, so its footer is written here, followed by one
        ' empty row.
        RecStart = RecStart + 1
        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

        .MSHFlexGrid1.Row = RecStart
        .MSHFlexGrid1.Col = 1

        .MSHFlexGrid1.CellBackColor = Color.Yellow
        .MSHFlexGrid1.set_TextMatrix(RecStart, 1, "SR : " & vCus_Name1)
        .MSHFlexGrid1.Row = RecStart
        .MSHFlexGrid1.Col = 2

        .MSHFlexGrid1.CellBackColor = Color.Yellow
        .MSHFlexGrid1.set_TextMatrix(RecStart, 2, "HQtr : " & h_TMPSRNAME)

        RecStart = RecStart + 1

        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1


        ' Logs the report title and at most 200 characters of the caption against the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(letterpageid)
        ' Fixing two rows keeps both header lines in place while the data scrolls.
        .MSHFlexGrid1.fixedrows = 2
    End With
    cn.Close()
    rs = Nothing
    rs1 = Nothing
    GC.Collect()
End Sub
End Class
