' Builds a state-wise, age-wise outstanding report in a twelve-column flex grid on a
' caller-supplied form, reading everything through one ADO connection. For each state produced by
' the helper's numeric IN list, every party with at least one unsettled item gets a yellow header
' block: name, headquarters, phone, and opening and closing balance. Beside that block go one row
' per unpaid opening balance, sale, transfer-out, credit note, money receipt and journal line,
' each with its unpaid amount in one age column and in the Total column. Party, state and grand
' totals are kept in three parallel sets of counters. Two row cursors, one for header lines and
' one for transaction lines, decide where each cell is written.
Partial Public Class EvneVex
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1, then shows the form and writes a user log entry. cdt1 and cdt2
    ''' bound the day-by-day scan that picks sale, transfer, credit, money and journal rows, and
    ''' they also date the opening and closing balance lookups. Every age bucket is measured from
    ''' today's date, not from cdt2. P_TCOM is read only as a comma-separated list of state numbers.
    ''' LoginOperator is passed on to the user log.
    ''' </summary>
    Public Sub AgeOutState(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' From here on a failing statement is skipped and execution continues with the next one. A
        ' missing parameter row, a DBNull field or an empty recordset therefore leaves cells blank
        ' or counters unchanged instead of stopping the report. Only the progress check below can
        ' end the sub early.
        On Error Resume Next
        Dim I As Object
        Dim k As New clsPmsErrorLog
        ' The single connection behind every query in this sub. It is closed on the early exit
        ' inside the state loop and again at the end.
        Dim conpks As New ADODB.Connection
        conpks.Open(constring)
        Dim s As String
        Dim AGE1 As String
        Dim AGE2 As String
        Dim AGE3 As String
        ' State-level sums. DA1S..DA4S hold the four age columns and ASINTOTALDUE holds the
        ' state's Total column. All five are zeroed when each state starts, and they are added
        ' into the grand totals after the state's last party.
        Dim DA1S As Double, DA3S As Double, ASINTOTALDUE As Double, DA4S As Double, DA2S As Double
        Dim I1 As Integer
        ' depth1 is the grid row of the latest transaction line and depth2 the row of the latest
        ' party header line. Both move down independently from the party's first row, so header
        ' text in column 0 and transaction cells in columns 1 to 11 share rows.
        Dim depth1 As Integer
        Dim depth2 As Integer
        Dim depth As Integer
        Dim I2 As String
        ' Party-level sums. DA1..DA4 hold the four age columns and DAT holds the row totals. They
        ' are reset for each printed party and written on that party's TOTAL row.
        Dim DR1 As Double, DA1 As Double, DA4 As Double, DAT As Double, DA3 As Double, DA2 As Double
        Dim JNO As String, T As String
        ' Grand totals over all states. DA1T..DA4T are fed from the state age sums and GTOTAL from
        ' ASINTOTALDUE. As Doubles they start at 0 without explicit initialisation.
        Dim c1 As Double, A4 As Double, JRTOT As Double, DA1T As Double, GTOTAL As Double, DA4T As Double, DA3T As Double, DA2T As Double
        Dim ST_PC As String
        Dim S1 As String, S2 As String, S3 As String, S4 As String
        Dim T1 As String, T2 As String, T3 As String, T4 As String
        Dim CONDT As Object, CONDUPDT As Object
        Dim curdate As Date
        Dim S5 As Double, S6 As Double
        Dim JDATE As Date
        Dim A1 As String, DUEDATE As String
        Dim PROCNO As Integer, RecPos As Integer
        Dim SCM As Long
        Dim YY As Integer
        Dim BAL As Double
        Dim rsdet2 As New ADODB.Recordset
        Dim rsdetj1 As New ADODB.Recordset
        Dim rsdet1 As New ADODB.Recordset
        Dim rsdet3 As New ADODB.Recordset
        Dim rsdet4 As New ADODB.Recordset
        Dim rsdet5 As New ADODB.Recordset
        Dim rsdetp As New ADODB.Recordset
        Dim rsST As New ADODB.Recordset
        Dim rsdetm As New ADODB.Recordset
        Dim rsdetj2 As New ADODB.Recordset
        Dim rsPAR As New ADODB.Recordset
        ' Headings are stored at indexes 1 to 12 and copied into grid columns 0 to 11 by the loop
        ' below.
        Dim MS(13) As String
        S5 = 0 : S6 = 0
        ' Only the current (first) record of parameter is read. It supplies the three age limits
        ' and the sale and transfer-out prefixes. rsPAR stays open to the end because those
        ' prefixes are read again on every sale and transfer row.
        s = "select * from parameter"
        rsPAR = Nothing
        rsPAR = New ADODB.Recordset
        rsPAR.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
        depth = 0
        ' Starts with five rows and row 0 fixed for headings. Every block below adds rows as it
        ' writes, so Rows has to stay ahead of depth1 and depth2. Otherwise set_TextMatrix is
        ' given a row past the end, and that error is swallowed by On Error Resume Next.
        myform.MSHFlexGrid1.Rows = 5
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.Fixedrows = 1
        ' Rebuilds the caption font with the same name and size but bold style.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| State Wise Age Wise Outstanding [Additional Other Report] ||"
        ' Shows the requested range and today's date, for example "From : 01/04/24 To 31/03/25 As
        ' On : 15/04/25".
        myform.Label3.Text = "State Wise Age Wise OutStanding From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")
        ' The limits are kept as strings. They are pasted as text into the SQL below and converted
        ' to numbers wherever arithmetic or comparisons use them.
        AGE1 = rsPAR.Fields("outstandingage1").Value
        AGE2 = rsPAR.Fields("outstandingage2").Value
        AGE3 = rsPAR.Fields("outstandingage3").Value
        MS(1) = "PARTY INFO"
        MS(2) = "INV NO"
        MS(3) = "GROSS"
        MS(4) = "DATE"
        MS(5) = "LRDATE"
        MS(6) = "DUE DATE"
        ' Str puts a leading space before positive numbers, which LTrim/RTrim remove. For example,
        ' with limits 30, 60 and 90 the headings read "30 Days", "31-60 Days", "61-90 Days" and ">
        ' 90 Days". AGE1 + 1 converts the string to a number before adding.
        MS(7) = LTrim(RTrim(Str(AGE1))) & " Days"
        MS(8) = LTrim(RTrim(Str(AGE1 + 1))) & "-" & LTrim(RTrim(Str(AGE2))) & " Days"
        MS(9) = LTrim(RTrim(Str(AGE2 + 1))) & "-" & LTrim(RTrim(Str(AGE3))) & " Days"
        MS(10) = "> " & LTrim(RTrim(Str(AGE3))) & " Days"
        MS(11) = "Total"
        MS(12) = "Remarks"
        For I = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, I, MS(I + 1))
        Next I
        ' 1 is the MSHFlexGrid left-centre alignment and 7 is right-centre. Amount columns 2 and 6
        ' to 10 are right-aligned, while text and date columns stay left-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        ' The fixed heading row gets the same alignment as its column so headings sit over their
        ' values.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
        ' Widths are in twips. The party column 0 and the remarks column 11 are the widest because
        ' they carry names, addresses and narrations.
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1100)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 3000)
        depth2 = 2 : depth1 = 1
        ' StateNoList turns P_TCOM into plain digits separated by commas. When nothing usable is
        ' found, the query becomes IN (NULL) and returns no states. MoveFirst then raises, the
        ' error is swallowed, the loop body never runs, and all totals stay zero.
        s = "SELECT STATE.* FROM STATE WHERE STATENO IN (" & StateNoList(P_TCOM) & ") ORDER BY STATENAME"
        rsST = Nothing
        rsST = New ADODB.Recordset
        ' Static cursor, so AbsolutePosition and RecordCount are available below.
        rsST.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
        rsST.MoveFirst()
        ' The first state's name lands on row 1 because depth1 is increased before it is written.
        depth1 = 0
        Do While rsST.EOF = False
            ' AbsolutePosition is 1 for the first state. That case opens the progress display and
            ' keeps its handle in PROCNO.
            RecPos = rsST.AbsolutePosition
            SCM = RecPos
            A1 = "State Wise Outstanding From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(SCM) = 1 Then
                PROCNO = pmsSetProcess("Please Wait !!! Preparing Report.....", A1)
            ElseIf pmsProcessStatus(PROCNO, "") Then
                conpks.Close()
                Exit Sub
            End If
            DUEDATE = "Gathering Information....."
            ' One new row for the state name. depth2 starts just below it, so the first party's
            ' name row follows the state row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            depth1 = depth1 + 1
            depth2 = depth1 + 1
            myform.MSHFlexGrid1.Row = depth1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(depth1, 0, rsST.Fields("STATENAME").Value)
            ' STATENO is kept as text and pasted into the party query's IN list below.
            ST_PC = rsST.Fields("STATENO").Value
            ' S1 to S4 group unpaid sale rows per party into four day bands counted from today's
            ' date with Access DATEDIFF('D', invdate, DATE()): under AGE1, AGE1 to AGE2, AGE2 to
            ' AGE3 (BETWEEN includes both ends) and over AGE3. Every band uses the same joins
            ' through party, district, area and STATE.
            S1 = "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & AGE1 & " AS DA FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE())< " & AGE1 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            S2 = "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & AGE2 & " AS DA FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE()) BETWEEN " & AGE1 & " AND " & AGE2 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            S3 = "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & AGE2 & " AS DA FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE()) BETWEEN " & AGE2 & " AND " & AGE3 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            S4 = "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & AGE3 + 1 & " AS DA FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE())> " & AGE3 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            ' T1 to T4 repeat the four bands for transfer-out rows, tagged 'TOUT' instead of
            ' 'SALE'. DA holds the band's limit, with AGE3 + 1 for the last band.
            T1 = "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & AGE1 & " AS DA FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE())< " & AGE1 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            T2 = "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & AGE2 & " AS DA FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE()) BETWEEN " & AGE1 & " AND " & AGE2 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            T3 = "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & AGE2 & " AS DA FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE()) BETWEEN " & AGE2 & " AND " & AGE3 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            T4 = "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & AGE3 + 1 & " AS DA FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE())> " & AGE3 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            ' UNION joins the eight grouped queries and drops rows that are identical in every
            ' column.
            s = S1 & " UNION " & S2 & " UNION " & S3 & " UNION " & S4 & " UNION " & T1 & " UNION " & T2 & " UNION " & T3 & " UNION " & T4
            rsdet1 = Nothing
            rsdet1 = New ADODB.Recordset
            rsdet1.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
            ' Every party whose district belongs to an area of this state, ordered by district
            ' number and then city. Parties with nothing open are filtered out later by the I1
            ' count, not by this query.
            s = "select party.*,district.districtname from (((party INNER JOIN district ON district.districtno=party.partydistrict)INNER JOIN area ON area.areano=district.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO) WHERE AREA.STATENO IN(" & ST_PC & " ) ORDER BY partydistrict,CITY"
            rsdet2 = Nothing
            rsdet2 = New ADODB.Recordset
            rsdet2.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
            If rsdet2.RecordCount > 0 Then rsdet2.MoveFirst()
            ' State sums restart here, so the subtotal written after the party loop covers only
            ' this state.
            DA1S = 0 : DA2S = 0 : DA3S = 0 : DA4S = 0 : ASINTOTALDUE = 0
            Do While rsdet2.EOF = False
                ' I1 counts how many of the eight per-party queries below returned rows, from 0 to
                ' 8. A party is printed only when at least one did.
                I1 = 0
                YY = rsdet2.Fields("pcode").Value
                ' Opening balances of type 'Distribution' whose paid is still below dramount,
                ' oldest first. The pcode is inserted as digits from Str, trimmed of its leading
                ' space.
                s = "select openingbalance.* from openingbalance where paid < dramount and type = 'Distribution' and pcode = " & LTrim(Str(YY)) & " order by date,[no1]"
                ' State = 1 is ADO's adStateOpen. The previous party's recordset is closed before
                ' the variable is replaced, so each query reuses one variable per source.
                If rsdetj2 IsNot Nothing AndAlso rsdetj2.State = 1 Then rsdetj2.Close()
                rsdetj2 = Nothing
                rsdetj2 = New ADODB.Recordset
                rsdetj2.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdetj2.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdetj2.MoveFirst()
                End If
                ' Opening balances of type 'Credit' still partly unpaid against cramount. They are
                ' printed later as negative amounts.
                s = "select openingbalance.* from openingbalance where paid < cramount and type = 'Credit' and pcode = " & LTrim(Str(YY)) & " order by date,no1"
                If rsdetj1 IsNot Nothing AndAlso rsdetj1.State = 1 Then rsdetj1.Close()
                rsdetj1 = Nothing
                rsdetj1 = New ADODB.Recordset
                rsdetj1.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdetj1.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdetj1.MoveFirst()
                End If
                ' Sales with paid below gross, ordered by invoice date and then autoinc.
                s = "select sale.* from sale where paid < gross  and pcode = " & LTrim(Str(YY)) & " order by [invdate],autoinc"
                If rsdet1 IsNot Nothing AndAlso rsdet1.State = 1 Then rsdet1.Close()
                rsdet1 = Nothing
                rsdet1 = New ADODB.Recordset
                rsdet1.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdet1.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdet1.MoveFirst()
                End If

                ' Credit notes use paid <> gross, so a note paid beyond its gross is also listed,
                ' with a positive figure after the sign flip.
                s = "select credit.* from credit where paid <> gross and pcode = " & LTrim(Str(YY)) & " order by [creditdate],val(creditno)"
                If rsdet3 IsNot Nothing AndAlso rsdet3.State = 1 Then rsdet3.Close()
                rsdet3 = Nothing
                rsdet3 = New ADODB.Recordset
                rsdet3.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdet3.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdet3.MoveFirst()
                End If
                ' Transfer-outs with paid below gross, ordered by date and then by the numeric
                ' value of the invoice number.
                s = "select transferout.* from transferout where paid < gross and pcode = " & LTrim(Str(YY)) & " Order by [invdate],val(invno)"
                If rsdet5 IsNot Nothing AndAlso rsdet5.State = 1 Then rsdet5.Close()
                rsdet5 = Nothing
                rsdet5 = New ADODB.Recordset
                rsdet5.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdet5.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdet5.MoveFirst()
                End If
                ' Money receipt lines with paid below cramount. The LEFT JOIN brings the header
                ' narration, which is null when no money header matches the line's mno.
                s = "select moneydetail.*,money.narration from moneydetail LEFT JOIN [money] ON [money].mno=moneydetail.mno where paid < cramount and pcode = " & LTrim(Str(YY)) & " order by moneydetail.[mdate],val(moneydetail.mno)"
                If rsdetm IsNot Nothing AndAlso rsdetm.State = 1 Then rsdetm.Close()
                rsdetm = Nothing
                rsdetm = New ADODB.Recordset
                rsdetm.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdetm.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdetm.MoveFirst()
                End If
                ' Journal lines where either side is not fully paid. The sign is chosen later from
                ' cramount.
                s = "select journaldetail.*,journal.narration from journaldetail LEFT JOIN journal ON journal.mno=journaldetail.mno where (paid < dramount or paid < cramount) and pcode = " & LTrim(Str(YY)) & " order by journaldetail.[mdate],val(journaldetail.mno)"
                If rsdet4 IsNot Nothing AndAlso rsdet4.State = 1 Then rsdet4.Close()
                rsdet4 = Nothing
                rsdet4 = New ADODB.Recordset
                rsdet4.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdet4.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdet4.MoveFirst()
                End If
                ' Same rule as the journal query, applied to mjournal lines.
                s = "select mjournaldetail.*,Mjournal.narration from mjournaldetail LEFT JOIN Mjournal ON Mjournal.mno=Mjournaldetail.mno where (paid < dramount or paid < cramount) and pcode = " & LTrim(Str(YY)) & " order by mjournaldetail.[mdate],val(mjournaldetail.mno)"
                If rsdetp IsNot Nothing AndAlso rsdetp.State = 1 Then rsdetp.Close()
                rsdetp = Nothing
                rsdetp = New ADODB.Recordset
                rsdetp.Open(s, conpks, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdetp.RecordCount > 0 Then
                    I1 = I1 + 1
                    rsdetp.MoveFirst()
                End If
                ' Only parties with some open item get a header block, a TOTAL row and a
                ' separator.
                If I1 > 0 Then
                    If rsdet1.RecordCount > 0 Then rsdet1.MoveFirst()
                    If rsdetm.RecordCount > 0 Then rsdetm.MoveFirst()
                    ' The day scan runs from cdt1, so rows dated before cdt1 or after cdt2 never
                    ' reach the grid. The opening-balance rows printed before the scan have no
                    ' such date limit.
                    curdate = cdt1
                    DR1 = 0 : DA1 = 0 : DA2 = 0 : DA3 = 0 : DA4 = 0 : DAT = 0
                    myform.MSHFlexGrid1.Row = depth2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Name, plus ", city" when city is not blank after trimming. The result goes
                    ' in column 0 of the first header row.
                    I2 = "" : I2 = "Name:" + rsdet2.Fields("pname").Value
                    If Len(LTrim(RTrim(rsdet2.Fields("city").Value))) > 0 Then
                        I2 = I2 + ", " + rsdet2.Fields("city").Value
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(depth2, 0, I2)
                    depth2 = depth2 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = depth2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Each header line moves depth2 down one row and adds a grid row. After CL BAL
                    ' the block spans five rows starting at the party's first row.
                    myform.MSHFlexGrid1.set_TextMatrix(depth2, 0, "HQtr:" + rsdet2.Fields("districtname").Value)
                    depth2 = depth2 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = depth2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(depth2, 0, "PH :" + rsdet2.Fields("phone1").Value + "," + rsdet2.Fields("phone2").Value)
                    ' The value returned by ReturnBalance for this party at the start date is
                    ' shown as OP BAL. The call at the end date, further down, is shown as CL BAL.
                    BAL = ReturnBalance(YY, cdt1, constring)
                    depth2 = depth2 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = depth2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Format "########0.00" has no thousands separator and always at least one
                    ' integer digit. For example, 1234.5 gives "1234.50" and 0.4 gives "0.40".
                    myform.MSHFlexGrid1.set_TextMatrix(depth2, 0, "OP BAL : " & Format(BAL, "########0.00"))
                    BAL = 0
                    BAL = ReturnBalance(YY, cdt2, constring)
                    depth2 = depth2 + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = depth2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(depth2, 0, "CL BAL : " & Format(BAL, "########0.00"))
                    '-----------------------DISTRIBUTION TYPE OPENING BALANCE-----------------------------
                    If rsdetj2.RecordCount > 0 Then rsdetj2.MoveFirst()
                    ' Each unpaid distribution opening balance takes the next transaction row,
                    ' depth1 + 1, and always adds a grid row. The repeated Row/Col/CellBackColor
                    ' lines colour column 0 of the current header row, depth2, not the row being
                    ' written.
                    Do While rsdetj2.EOF = False
                        depth1 = depth1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.Row = depth2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, "O-Dist.-" & LTrim(rsdetj2.Fields("no1").Value))
                        myform.MSHFlexGrid1.Row = depth2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdetj2.Fields("dramount").Value, "########0.00"))
                        myform.MSHFlexGrid1.Row = depth2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(rsdetj2.Fields("date").Value, "dd/MM/yy"))
                        myform.MSHFlexGrid1.Row = depth2
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        If Not IsDBNull(rsdetj2.Fields("duedate").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, Format(rsdetj2.Fields("duedate").Value, "dd/MM/yy"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, "")
                        End If
                        ' The date is formatted and parsed back, which drops any time part.
                        ' Parsing "dd/MM/yy" with CDate relies on the current culture reading day
                        ' before month.
                        CONDUPDT = Format(rsdetj2.Fields("date").Value, "dd/MM/yy")
                        ' The unpaid part (dramount - paid) goes into one age column by days since
                        ' the entry date. At most AGE1 days goes to column 6, the next two tests
                        ' against AGE2 and AGE3 choose column 7 or 8, and the remainder goes to
                        ' column 9. For example, with AGE1 = 30, an entry 20 days old with
                        ' dramount 500 and paid 100 puts 400.00 in column 6.
                        If DateDiff(DateInterval.Day, CDate(CONDUPDT), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <= AGE1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value, "########0.00"))
                            DA1 = DA1 + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                            DA1S = DA1S + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        ElseIf (DateDiff(DateInterval.Day, CDate(rsdetj2.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE1 And DateDiff(DateInterval.Day, CDate(rsdetj2.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE2 Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format(rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value, "########0.00"))
                            DA2 = DA2 + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                            DA2S = DA2S + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        ElseIf (DateDiff(DateInterval.Day, CDate(rsdetj2.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE2 And DateDiff(DateInterval.Day, CDate(rsdetj2.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE3 Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format(rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value, "########0.00"))
                            DA3 = DA3 + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                            DA3S = DA3S + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format(rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value, "########0.00"))
                            DA4 = DA4 + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                            DA4S = DA4S + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        End If
                        ' Whatever the age column, the same unpaid amount is written in column 10
                        ' and added to the party total DAT and to the state total ASINTOTALDUE.
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value, "########0.00"))
                        DAT = DAT + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        ASINTOTALDUE = ASINTOTALDUE + (rsdetj2.Fields("dramount").Value - rsdetj2.Fields("paid").Value)
                        If Not IsDBNull(rsdetj2.Fields("narration").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdetj2.Fields("narration").Value)
                        End If
                        rsdetj2.MoveNext()
                    Loop
                    '-----------------------CREDIT TYPE OPENING BALANCE-----------------------------
                    If rsdetj1.RecordCount > 0 Then rsdetj1.MoveFirst()
                    ' Credit-type opening balances follow, reducing the outstanding. Each is
                    ' placed on its own row with the unpaid part negated.
                    Do While rsdetj1.EOF = False
                        depth1 = depth1 + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, "O-Credit-" & LTrim(rsdetj1.Fields("no1").Value))
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdetj1.Fields("cramount").Value, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(rsdetj1.Fields("date").Value, "dd/MM/yy"))
                        If Not IsDBNull(rsdetj1.Fields("duedate").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, Format(rsdetj1.Fields("duedate").Value, "dd/MM/yy"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, "")
                        End If
                        If DateDiff(DateInterval.Day, CDate(rsdetj1.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <= AGE1 Then
                            ' The sign is reversed for display and the amount is subtracted from
                            ' every sum. For example, cramount 1000 and paid 400 show -600.00 and
                            ' lower DA1, DA1S, DAT and ASINTOTALDUE by 600.
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format((rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value) * (-1), "########0.00"))
                            DA1 = DA1 - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                            DA1S = DA1S - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                            CONDT = Format(rsdetj1.Fields("date").Value, "dd/MM/yy")
                        ElseIf (DateDiff(DateInterval.Day, CDate(rsdetj1.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE1 And DateDiff(DateInterval.Day, CDate(rsdetj1.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE2 Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format((rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value) * (-1), "########0.00"))
                            DA2 = DA2 - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                            DA2S = DA2S - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                        ElseIf (DateDiff(DateInterval.Day, CDate(rsdetj1.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE2 And DateDiff(DateInterval.Day, CDate(rsdetj1.Fields("date").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE3 Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format((rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value) * (-1), "########0.00"))
                            DA3 = DA3 - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                            DA3S = DA3S - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format((rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value) * (-1), "########0.00"))
                            DA4 = DA4 - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                            DA4S = DA4S - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format((rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value) * (-1), "########0.00"))
                        DAT = DAT - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                        ASINTOTALDUE = ASINTOTALDUE - (rsdetj1.Fields("cramount").Value - rsdetj1.Fields("paid").Value)
                        If Not IsDBNull(rsdetj1.Fields("narration").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdetj1.Fields("narration").Value)
                        End If
                        rsdetj1.MoveNext()
                    Loop
                    ' One pass per calendar day from cdt1 to cdt2 inclusive. Each pass rescans
                    ' every source from MoveFirst and prints only rows dated that day, so lines
                    ' come out in date order across sources. For example, 1 to 3 January makes
                    ' three passes, and cost grows with days times rows.
                    Do Until curdate > cdt2
                        '-------------------------------SALE
                        If rsdet1.RecordCount > 0 Then rsdet1.MoveFirst()
                        Do While rsdet1.EOF = False
                            ' Stripping the time via format and parse makes the comparison with
                            ' curdate, which is always at midnight, match on the day alone.
                            If CDate(Format(rsdet1.Fields("invdate").Value, "dd/MM/yy")) = curdate Then
                                ' Header lines already added grid rows up to depth2. A new row is
                                ' added only once transaction lines have caught up with the header
                                ' block.
                                If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                depth1 = depth1 + 1
                                ' The sale prefix comes from parameter.salereportword and is
                                ' joined to the trimmed invoice number.
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, rsPAR.Fields("salereportword").Value + "-" + LTrim(rsdet1.Fields("invno").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdet1.Fields("gross").Value, "########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(rsdet1.Fields("invdate").Value, "dd/MM/yy"))
                                If Not IsDBNull(rsdet1.Fields("lrdate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 4, Format(rsdet1.Fields("lrdate").Value, "dd/MM/yy"))
                                End If
                                If Not IsDBNull(rsdet1.Fields("duedate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, Format(rsdet1.Fields("duedate").Value, "dd/MM/yy"))
                                End If
                                ' Sales are aged like opening balances, by days from invoice date
                                ' to today, with gross - paid placed in one of columns 6 to 9.
                                If DateDiff(DateInterval.Day, CDate(rsdet1.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <= AGE1 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value, "########0.00"))
                                    DA1 = DA1 + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                    DA1S = DA1S + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                ElseIf (DateDiff(DateInterval.Day, CDate(rsdet1.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE1 And DateDiff(DateInterval.Day, CDate(rsdet1.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE2 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format(rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value, "########0.00"))
                                    DA2 = DA2 + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                    DA2S = DA2S + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                ElseIf (DateDiff(DateInterval.Day, CDate(rsdet1.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE2 And DateDiff(DateInterval.Day, CDate(rsdet1.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE3 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format(rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value, "########0.00"))
                                    DA3 = DA3 + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                    DA3S = DA3S + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format(rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value, "########0.00"))
                                    DA4 = DA4 + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                    DA4S = DA4S + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value, "########0.00"))
                                DAT = DAT + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                ASINTOTALDUE = ASINTOTALDUE + rsdet1.Fields("gross").Value - rsdet1.Fields("paid").Value
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdet1.Fields("remarks").Value)
                            End If
                            rsdet1.MoveNext()
                        Loop
                        '-------------------------TRANSFEROUT
                        If rsdet5.RecordCount > 0 Then rsdet5.MoveFirst()
                        Do While rsdet5.EOF = False
                            If CDate(Format(rsdet5.Fields("invdate").Value, "dd/MM/yy")) = curdate Then
                                If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                depth1 = depth1 + 1
                                ' Transfer-outs use the toutreportword prefix and the same ageing
                                ' and totals as sales.
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, rsPAR.Fields("toutreportword").Value + "-" + LTrim(rsdet5.Fields("invno").Value))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdet5.Fields("gross").Value, "########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(rsdet5.Fields("invdate").Value, "dd/MM/yy"))
                                If Not IsDBNull(rsdet5.Fields("lrdate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 4, Format(rsdet5.Fields("lrdate").Value, "dd/MM/yy"))
                                End If
                                If Not IsDBNull(rsdet5.Fields("duedate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 5, Format(rsdet5.Fields("duedate").Value, "dd/MM/yy"))
                                End If
                                If DateDiff(DateInterval.Day, CDate(rsdet5.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <= AGE1 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value, "########0.00"))
                                    DA1 = DA1 + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                    DA1S = DA1S + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                ElseIf (DateDiff(DateInterval.Day, CDate(rsdet5.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE1 And DateDiff(DateInterval.Day, CDate(rsdet5.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE2 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format(rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value, "########0.00"))
                                    DA2 = DA2 + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                    DA2S = DA2S + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                ElseIf (DateDiff(DateInterval.Day, CDate(rsdet5.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > AGE2 And DateDiff(DateInterval.Day, CDate(rsdet5.Fields("invdate").Value), Date.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <= AGE3 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format(rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value, "########0.00"))
                                    DA3 = DA3 + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                    DA3S = DA3S + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format(rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value, "########0.00"))
                                    DA4 = DA4 + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                    DA4S = DA4S + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                End If
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value, "########0.00"))
                                DAT = DAT + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                ASINTOTALDUE = ASINTOTALDUE + rsdet5.Fields("gross").Value - rsdet5.Fields("paid").Value
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdet5.Fields("remarks").Value)
                            End If
                            rsdet5.MoveNext()
                        Loop
                        '-------------------------------CREDIT
                        If rsdet3.RecordCount > 0 Then rsdet3.MoveFirst()
                        Do While rsdet3.EOF = False
                            ' A credit note is always put in column 6 with its unpaid part
                            ' negated, whatever its age. Its date appears in column 3 but never
                            ' affects the bucket.
                            If CDate(Format(rsdet3.Fields("creditdate").Value, "dd/MM/yy")) = curdate Then
                                If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                depth1 = depth1 + 1
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, "Credit-" & LTrim(RTrim(Str(rsdet3.Fields("creditno").Value))))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdet3.Fields("gross").Value, "########0.00"))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(rsdet3.Fields("creditdate").Value, "dd/MM/yy"))
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format((rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value) * (-1), "########0.00"))
                                DA1 = DA1 - (rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value)
                                DA1S = DA1S - (rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format((rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value) * (-1), "########0.00"))
                                DAT = DAT - (rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value)
                                ASINTOTALDUE = ASINTOTALDUE - (rsdet3.Fields("gross").Value - rsdet3.Fields("paid").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdet3.Fields("REMARKS").Value)
                            End If
                            rsdet3.MoveNext()
                        Loop
                        '-----------------------MONEY
                        If rsdetm.RecordCount > 0 Then rsdetm.MoveFirst()
                        Do While rsdetm.EOF = False
                            If CDate(Format(rsdetm.Fields("mdate").Value, "dd/MM/yy")) = curdate Then
                                ' The party is checked again against the row's pcode before
                                ' printing. Money lines always land in column 6 as negative
                                ' amounts, and the date cell shows the day being scanned.
                                If rsdetm.Fields("pcode").Value = YY Then
                                    If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    depth1 = depth1 + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, "Money-" & LTrim(rsdetm.Fields("mno").Value))
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(rsdetm.Fields("cramount").Value, "########0.00"))
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(curdate, "dd/MM/yy"))
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format((rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value) * (-1), "########0.00"))
                                    DA1 = DA1 - (rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value)
                                    DA1S = DA1S - (rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value)
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format((rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value) * (-1), "########0.00"))
                                    DAT = DAT - (rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value)
                                    ASINTOTALDUE = ASINTOTALDUE - (rsdetm.Fields("cramount").Value - rsdetm.Fields("paid").Value)
                                    If Not IsDBNull(rsdetm.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdetm.Fields("narration").Value)
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, "")
                                    End If
                                End If
                            End If
                            rsdetm.MoveNext()
                        Loop
                        ' c1 and JRTOT are reset here but do not feed any cell or total.
                        c1 = 0
                        If rsdet4.RecordCount > 0 Then rsdet4.MoveFirst()
                        Do While rsdet4.EOF = False
                            JDATE = CDate(Format(rsdet4.Fields("mdate").Value, "dd/MM/yy"))
                            If CDate(Format(rsdet4.Fields("mdate").Value, "dd/MM/yy")) = curdate Then
                                ' Journal lines are printed only for this party and always counted
                                ' in column 6, whatever their age.
                                If rsdet4.Fields("pcode").Value = YY Then
                                    If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    depth1 = depth1 + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(curdate, "dd/MM/yy"))
                                    JNO = rsdet4.Fields("mno").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, "Journal-" & LTrim(rsdet4.Fields("mno").Value))
                                    T = Val(rsdet4.Fields("paid").Value)
                                    ' A positive cramount makes the line a negative amount,
                                    ' cramount - paid; otherwise it is dramount - paid. For
                                    ' example, cramount 500 and paid 200 give -300.00, while
                                    ' cramount 0, dramount 800 and paid 0 give 800.00. The same A4
                                    ' fills columns 2, 6 and 10.
                                    If Val(rsdet4.Fields("cramount").Value) > 0 Then
                                        A4 = (rsdet4.Fields("cramount").Value - T) * (-1)
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(A4, "########0.00"))
                                    Else
                                        A4 = rsdet4.Fields("dramount").Value - T
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(A4, "########0.00"))
                                    End If
                                    JRTOT = 0 : JRTOT = JRTOT + A4
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(A4, "########0.00"))
                                    DA1 = DA1 + A4
                                    DA1S = DA1S + A4
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(A4, "########0.00"))
                                    DAT = DAT + A4
                                    ASINTOTALDUE = ASINTOTALDUE + A4
                                    If Not IsDBNull(rsdet4.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdet4.Fields("narration").Value)
                                    End If
                                End If
                            End If
                            rsdet4.MoveNext()
                        Loop
                        c1 = 0
                        If rsdetp.RecordCount > 0 Then rsdetp.MoveFirst()
                        ' mjournal lines follow the journal rules but show only the bare mno in
                        ' column 1, with no prefix.
                        Do While rsdetp.EOF = False
                            JDATE = CDate(Format(rsdetp.Fields("mdate").Value, "dd/MM/yy"))
                            If CDate(Format(rsdetp.Fields("mdate").Value, "dd/MM/yy")) = curdate Then
                                If rsdetp.Fields("pcode").Value = YY Then
                                    If depth1 >= depth2 Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    depth1 = depth1 + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, Format(curdate, "dd/MM/yy"))
                                    JNO = rsdetp.Fields("mno").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 1, LTrim(rsdetp.Fields("mno").Value))
                                    T = Val(rsdetp.Fields("paid").Value)
                                    If Val(rsdetp.Fields("cramount").Value) > 0 Then
                                        A4 = (rsdetp.Fields("cramount").Value - T) * (-1)
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(A4, "########0.00"))
                                    Else
                                        A4 = rsdetp.Fields("dramount").Value - T
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 2, Format(A4, "########0.00"))
                                    End If
                                    JRTOT = 0 : JRTOT = JRTOT + A4
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(A4, "########0.00"))
                                    DA1 = DA1 + A4
                                    DA1S = DA1S + A4
                                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(A4, "########0.00"))
                                    DAT = DAT + A4
                                    ASINTOTALDUE = ASINTOTALDUE + A4
                                    If Not IsDBNull(rsdetp.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, rsdetp.Fields("narration").Value)
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(depth1, 11, "")
                                    End If
                                End If
                            End If
                            rsdetp.MoveNext()
                        Loop
                        ' The next day. The loop ends once curdate passes cdt2.
                        curdate = curdate.AddDays(1)
                    Loop
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ' The TOTAL row goes one row below the last transaction, or onto the last
                    ' header row (CL BAL) when the header block ran further. For example, with the
                    ' header ending on row 9 and transactions on rows 5 and 6, depth1 becomes 7,
                    ' is lifted to 9, and TOTAL shares the CL BAL row.
                    depth1 = depth1 + 1
                    If depth1 < depth2 Then
                        depth1 = depth2
                    Else
                        depth2 = depth1
                    End If
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, "TOTAL : ")
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(DA1, "########0.00"))
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format(DA2, "########0.00"))
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format(DA3, "########0.00"))
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format(DA4, "########0.00"))
                    myform.MSHFlexGrid1.Row = depth1
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(DAT, "########0.00"))
                    ' At least two rows must exist below the TOTAL row for the separator and the
                    ' next party.
                    If myform.MSHFlexGrid1.Rows <= depth1 + 2 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    End If
                    ' Column 0 of the row under TOTAL is painted blue as a divider. Both cursors
                    ' then jump two rows, so the next party's name row and first transaction row
                    ' start after the divider.
                    myform.MSHFlexGrid1.Row = depth1 + 1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Blue
                    depth1 = depth1 + 2
                    depth2 = depth1
                End If
                rsdet2.MoveNext()
            Loop
            ' Six of the per-party recordsets are closed after the state's last party. The next
            ' state's party loop again checks IsNot Nothing before closing any of them.
            If rsdetj2 IsNot Nothing Then
                If rsdetj2.State = 1 Then rsdetj2.Close()
                rsdetj2 = Nothing
            End If
            If rsdetj1 IsNot Nothing Then
                If rsdetj1.State = 1 Then rsdetj1.Close()
                rsdetj1 = Nothing
            End If
            If rsdet1 IsNot Nothing Then
                If rsdet1.State = 1 Then rsdet1.Close()
                rsdet1 = Nothing
            End If
            If rsdet3 IsNot Nothing Then
                If rsdet3.State = 1 Then rsdet3.Close()
                rsdet3 = Nothing
            End If
            If rsdetm IsNot Nothing Then
                If rsdetm.State = 1 Then rsdetm.Close()
                rsdetm = Nothing
            End If
            If rsdet2 IsNot Nothing Then
                If rsdet2.State = 1 Then rsdet2.Close()
                rsdet2 = Nothing
            End If
            ' depth1 - 1 is the blue divider row of the state's last printed party. If no party in
            ' the state printed anything, depth1 still points at the state name row, and the
            ' subtotal goes on the row above it.
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 3, "S Total : ")
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 6, Format(DA1S, "########0.00"))
            ' Each state age sum is written and then added into its grand total.
            DA1T = DA1T + DA1S
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 7, Format(DA2S, "########0.00"))
            DA2T = DA2T + DA2S
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 8, Format(DA3S, "########0.00"))
            DA3T = DA3T + DA3S
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 9, Format(DA4S, "########0.00"))
            DA4T = DA4T + DA4S
            myform.MSHFlexGrid1.Row = depth1 - 1
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.Cellfontbold = True
            ' The state's Total column figure feeds GTOTAL.
            myform.MSHFlexGrid1.set_TextMatrix(depth1 - 1, 10, Format(ASINTOTALDUE, "########0.00"))
            GTOTAL = GTOTAL + ASINTOTALDUE
            ' Moves to the next state and adds a row. The next state's name goes two rows below
            ' the subtotal, leaving one blank row between them.
            rsST.MoveNext()
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            depth1 = depth1 + 1
        Loop
        If rsST IsNot Nothing Then
            If rsST.State = 1 Then rsST.Close()
            rsST = Nothing
        End If
        ' The grand totals row goes on the row after the last state, with its cells shaded yellow.
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 3, "G TOTAL : ")
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 6, Format(DA1T, "########0.00"))
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 7, Format(DA2T, "########0.00"))
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 8, Format(DA3T, "########0.00"))
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 9, Format(DA4T, "########0.00"))
        myform.MSHFlexGrid1.Row = depth1
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(depth1, 10, Format(GTOTAL, "########0.00"))
        myform.Show()
        ' The log receives the window caption and at most the first 200 characters of the report
        ' caption.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        ' The progress handle opened for the first state is closed here, and then the shared
        ' connection is closed.
        pmsCloseProcess(PROCNO)
        conpks.Close()
        rsdet2 = Nothing
        rsdetj1 = Nothing
        rsdet1 = Nothing
        rsdet3 = Nothing
        rsdet4 = Nothing
        rsdet5 = Nothing
        rsdetp = Nothing
        rsST = Nothing
        rsdetm = Nothing
        rsdetj2 = Nothing
        rsPAR = Nothing
        ' Forces a garbage collection once every recordset reference has been dropped.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into digits joined by commas. Each item is stripped of spaces
    ''' and single quotes and kept only if it parses as a Long. For example, "'3', 7,abc" gives
    ''' "3,7". If no item survives, it returns "NULL", so the caller's IN list matches no rows.
    ''' </summary>
    Private Function StateNoList(ByVal list As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim n As Long
        For Each item As String In CStr(list).Split(","c)
            Dim v As String = item.Trim().Trim("'"c).Trim()
            ' Writing the number back with the invariant culture means only plain digits and a
            ' possible minus sign reach the SQL text, whatever the quoting or spacing of the
            ' input.
            If Long.TryParse(v, n) Then parts.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function
End Class
