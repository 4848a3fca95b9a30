' Builds a salesman-wise daily outlet tracker in the form's MSHFlexGrid, covering whole calendar
' months split into week blocks of five columns each, from sales, transfer-outs or both as
' ReportType selects. A distinct-combination query of salesman, company and outlet district drives
' the outer loop. For each combination, one query per week gathers invoice lines, which are
' summarised into dates, weekday names, a distinct-date count, an amount and lines per date.
' Running totals kept in three string arrays indexed by grid column feed company, salesman and
' grand total rows, written when the control-break values change and once more at the end. Week
' ranges are parked in grid row 1 so the inner queries can read them back, and that row is cleared
' afterwards. Progress goes through pmsSetProcess, pmsProcessStatus and pmsCloseProcess, and the
' run is logged with WriteUserlog.
Partial Public Class EvneVex


    Public Sub as_dailysalestracker_290712(ByVal myform As Object, ByVal constring As String, ByVal DistCode As String, _
                                           ByVal compName As String, ByVal ReportType As Integer, ByVal p_Dt1 As String, _
                                           ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                           Optional ByVal ConType As Integer = 0, Optional ByVal LoginOperator As String = "", _
                                           Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Every runtime error from here on is skipped and execution continues with the next
        ' statement, so a failed query or conversion leaves the variables involved at their
        ' earlier values rather than stopping the report.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog

        ' A single connection serves every query in the method; it is closed either on the early
        ' exit inside the record loop or at the very end.
        Dim cn As New ADODB.Connection


        cn.Open(constring)


        Dim oRS As New ADODB.Recordset
        Dim oRSCR As New ADODB.Recordset

        Dim lngCount As Long
        Dim ThisProcess As Integer
        Dim lngerr As Integer
        Dim strsql As String


        Dim lngRowCounter As Integer
        Dim lngColCounter As Integer
        Dim lngColAddCounter As Integer


        Dim Sql As String
        Dim strReportTitle As String
        Dim strTitle As String

        Dim sdt As Date
        Dim edt As Date

        Dim nwk As Long
        Dim wk As Long

        Dim i As Integer

        ' The start date is widened to the first day of cdt1's month, built as a "01/MM/yyyy"
        ' string and assigned to a Date.
        strsql = "01/" & Format(cdt1, "MM") & "/" & Format(cdt1, "yyyy")
        sdt = strsql

        strsql = ""
        ' The end date is the day before the first of the month after cdt2, i.e. the last day of
        ' cdt2's month; for example cdt2 in April gives 30 April.
        strsql = "01/" & Format(DateAdd("m", 1, cdt2), "MM") & "/" & Format(DateAdd("m", 1, cdt2), "yyyy")

        edt = DateAdd("d", -1, CDate(strsql))

        edt = edt

        ' Inclusive day count of the widened range; 1 March to 30 April gives 61.
        nwk = DateDiff("d", sdt, edt) + 1

        ' Assigning the Double quotient to a Long rounds it, and the check below bumps it when
        ' seven whole weeks fall short, so wk ends up as the ceiling of days/7: 31 days gives
        ' 4.43, rounded to 4, and 28 < 31 so 5; 61 days gives 8.71, rounded to 9, and 63 is not <
        ' 61 so it stays 9; 28 days gives exactly 4.
        wk = nwk / 7
        If (7 * wk) < nwk Then
            wk = wk + 1
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "||  Daily Outlet Tracker SalesMan Wise ||"

        myform.Label3.Text = "Daily Outlet Tracker SalesMan Wise Report From : " & Format(sdt, "dd/MM/yy") & " To " & Format(edt, "dd/MM/yy")

        ' The form is shown before the grid is filled, so the grid builds up on screen while the
        ' progress display runs.
        myform.Show()


        With myform.MSHFlexGrid1
            ' The grid is reset to a header row (row 0) and a helper row (row 1), plus one label
            ' column and five columns per week.
            .Rows = 0
            .Cols = 9
            .Rows = 2
            .Cols = (5 * wk) + 1
            .TextMatrix(0, 0) = " SALESMAN / COMPANY / OUTLET"
            .ColWidth(0) = 3500
            .ColAlignment(0) = 1
            .ColAlignmentFixed(0) = 1
            lngColCounter = 1

            Dim Dt1 As Date = sdt

            ' These arrays are declared with upper bound .Cols, so every grid column index has a
            ' slot; totals are stored as strings and re-read with Val on each addition.
            Dim str1(.Cols) As String
            Dim str2(.Cols) As String
            Dim str3(.Cols) As String
            Dim str50(.Cols) As String
            Dim s1 As String
            Dim Dt As Date

            Dt = sdt

            ' Each pass writes one five-column week block. While Dt is before edt the block covers
            ' Dt1 to Dt1+6 and both move on by a week; once Dt reaches or passes edt the block is
            ' clipped to end at edt. For 1 March to 30 April with wk = 9, the blocks run 1–7 Mar,
            ' 8–14, 15–21, 22–28, 29 Mar–4 Apr, 5–11, 12–18, 19–25, and then 26–30 Apr, because Dt
            ' has become 2 May.
            For i = 0 To ((wk) - 1)
                If Dt >= edt Then
                    s1 = Format(Dt1, "dd/MM/yy") & "-" & Format(edt, "dd/MM/yy")
                    strTitle = Format(Dt1, "dd/MM/yy") & "-" & Format(edt, "dd/MM/yy")

                Else

                    s1 = Format(Dt1, "dd/MM/yy") & "-" & Format(DateAdd("d", 6, Dt1), "dd/MM/yy")
                    strTitle = Format(Dt1, "dd/MM/yy") & "-" & Format(DateAdd("d", 6, Dt1), "dd/MM/yy")


                    Dt1 = DateAdd("d", 7, Dt1)

                    Dt = DateAdd("d", 6, Dt1)

                End If
                .TextMatrix(0, lngColCounter) = s1
                .ColWidth(lngColCounter) = 2400
                .ColAlignment(lngColCounter) = 1
                .ColAlignmentFixed(lngColCounter) = 1
                ' Row 1 holds the same "dd/MM/yy-dd/MM/yy" range as the header; the per-week
                ' queries later split this text on "-" to get their date limits, and the row is
                ' blanked after the loop.
                .TextMatrix(1, lngColCounter) = strTitle

                lngColCounter = lngColCounter + 1
                ' The three column headers below are the exact texts the total routines search for
                ' in row 0, so renaming them would stop totals from being written in those
                ' columns.
                .TextMatrix(0, lngColCounter) = "DAY"
                .ColWidth(lngColCounter) = 1200
                .ColAlignment(lngColCounter) = 1
                .ColAlignmentFixed(lngColCounter) = 1

                lngColCounter = lngColCounter + 1
                .TextMatrix(0, lngColCounter) = "NO OF BILL"
                .ColWidth(lngColCounter) = 1300
                .ColAlignment(lngColCounter) = 7
                .ColAlignmentFixed(lngColCounter) = 7

                lngColCounter = lngColCounter + 1
                .TextMatrix(0, lngColCounter) = "AMT"
                .ColWidth(lngColCounter) = 1500
                .ColAlignment(lngColCounter) = 7
                .ColAlignmentFixed(lngColCounter) = 7

                lngColCounter = lngColCounter + 1
                .TextMatrix(0, lngColCounter) = "ALPC"
                .ColWidth(lngColCounter) = 1000
                .ColAlignment(lngColCounter) = 7
                .ColAlignmentFixed(lngColCounter) = 7

                lngColCounter = lngColCounter + 1

            Next


            Dim OutletQry As String

            ' Everything except digits, commas, hyphens and spaces is removed because both values
            ' are pasted straight into SQL IN (...) lists; DistCode is matched against the
            ' salesperson number, not a district.
            If compName IsNot Nothing Then compName = System.Text.RegularExpressions.Regex.Replace(compName, "[^0-9,\- ]", "")
            If DistCode IsNot Nothing Then DistCode = System.Text.RegularExpressions.Regex.Replace(DistCode, "[^0-9,\- ]", "")

            ' One row per sale detail line, carrying the product's company, the outlet's district
            ' and the salesperson, restricted to the chosen companies, salespersons and the
            ' widened month range.
            OutletQry = " SELECT cmp.pname AS CompanyName,cmp.pcode as cCode, district.districtname, district.districtno as Dcode, " _
                        & "IIF(SM.pname = NULL, 'BLANK', SM.pname) AS Salesman, sale.salespersonno as scode " _
                        & "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " _
                        & "INNER JOIN product ON saledetail.pno1 = [product].[pno1]) " _
                        & "INNER JOIN party cmp ON [product].[company] = cmp.pcode) " _
                        & "INNER JOIN party Outlet ON sale.pcode = Outlet.pcode) " _
                        & "INNER JOIN district ON Outlet.partydistrict = district.districtno) " _
                        & "LEFT OUTER JOIN party SM ON sale.salespersonno = SM.pcode) " _
                        & "WHERE ([product].[company] IN (" & compName & ")) AND (sale.invdate BETWEEN #" & Format(sdt, "MM/dd/yyyy") & "#" _
                        & " AND #" & Format(edt, "MM/dd/yyyy") & "#)  AND (sale.salespersonno IN (" & DistCode & "))"

            Dim OutletQryPO As String

            ' Same shape as the sales query but read from transfer-out tables, so the two can be
            ' combined with UNION when ReportType is neither 1 nor 2.
            OutletQryPO = " SELECT cmp.pname AS CompanyName,cmp.pcode as cCode, district.districtname, district.districtno as Dcode, " _
                        & "IIF(SM.pname = NULL, 'BLANK', SM.pname) AS Salesman, transferout.salespersonno as scode " _
                        & "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " _
                        & "INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " _
                        & "INNER JOIN party cmp ON [product].[company] = cmp.pcode) " _
                        & "INNER JOIN party Outlet ON transferout.pcode = Outlet.pcode) " _
                        & "INNER JOIN district ON Outlet.partydistrict = district.districtno) " _
                        & "LEFT OUTER JOIN party SM ON transferout.salespersonno = SM.pcode) " _
                        & "WHERE ([product].[company] IN (" & compName & ")) AND (transferout.invdate BETWEEN #" & Format(sdt, "MM/dd/yyyy") & "#" _
                        & " AND #" & Format(edt, "MM/dd/yyyy") & "#)  AND (transferout.salespersonno IN (" & DistCode & "))"

            Dim SMQry As String

            ' The distinct salesman/company/district combinations, ordered by salesman, then
            ' company, then district, drive the grid layout; that ordering is what lets the
            ' control-break logic below emit each header and total only once.
            If ReportType = 1 Then
                'SM Qry sales slip
                SMQry = "select salesman,scode,companyname,ccode,districtname,dcode from" _
                        & " (Select distinct salesman,scode,companyname,ccode,districtname,dcode from (" & OutletQry & ")) order by salesman,companyname,districtname"
            ElseIf ReportType = 2 Then
                'SM Qry transferout
                SMQry = "select salesman,scode,companyname,ccode,districtname,dcode from" _
                        & " (Select distinct salesman,scode,companyname,ccode,districtname,dcode from (" & OutletQryPO & ") ) order by salesman,companyname,districtname"
            Else
                'SM Qry sales slip + transferout
                SMQry = "select salesman,scode,companyname,ccode,districtname,dcode from" _
                        & " (Select distinct salesman,scode,companyname,ccode,districtname,dcode from (" & OutletQry & " union " & OutletQryPO & ") ) order by salesman,companyname,districtname"
            End If


            oRS = Nothing


            oRS = New ADODB.Recordset

            ' A static cursor is opened so that RecordCount returns the real row count used by the
            ' empty-result check below.
            oRS.Open(SMQry, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


            Dim lngCntbill As Long
            Dim Sbill As String

            Dim sqry As String
            Dim sqryPO As String
            Dim sqry1 As String
            Dim s As String


            Dim Br As String
            Dim dr As String
            Dim drct As String

            Dim Cnt_Br As Integer
            Dim Cnt_dr As Integer
            Dim cnt_drct As Integer

            Dim F As Integer


            ' When no combination is found, the record loop and the row 1 clean-up are skipped;
            ' the closing total blocks also add nothing, because all their counters are still
            ' zero.
            lngCntbill = oRS.RecordCount

            ' Br, dr and drct hold the current salesman, company and district. Cnt_Br counts
            ' salesmen, Cnt_dr counts companies under the current salesman, and F counts district
            ' rows under the current company.
            Br = ""
            dr = ""
            drct = ""

            Cnt_Br = 0
            Cnt_dr = 0
            cnt_drct = 0

            F = 0

            If lngCntbill > 0 Then
                Do While oRS.EOF = False
                    ThisProcess = oRS.AbsolutePosition
                    lngCount = ThisProcess

                    'Initializing Progress Bar

                    strReportTitle = "Daily Sales Tracker From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' On the first record the progress display is started and its handle kept in
                    ' lngerr; on later records a True result from pmsProcessStatus closes the
                    ' recordset and connection and leaves the method without writing any totals.
                    If Val(lngCount) = 1 Then
                        lngerr = pmsSetProcess("Please Wait !!! Preparing Report.....", strReportTitle)
                    Else
                        If pmsProcessStatus(lngerr, "") Then
                            oRS.Close()
                            cn.Close()
                            Exit Sub
                        End If
                    End If

                    'Filling Grid Start
                    strTitle = "Gathering Information....."


                    Dim SM As String
                    Dim cCode As Integer
                    Dim dcode As Integer
                    Dim sCode As Integer

                    ' A null salesman name becomes "BLANK" and a null salesperson number becomes
                    ' 0, so rows from sales without a salesperson still form their own group.
                    SM = IIf(IsDBNull(oRS.Fields("salesman").Value) = True, "BLANK", oRS.Fields("salesman").Value)
                    sCode = IIf(IsDBNull(oRS.Fields("scode").Value) = True, 0, oRS.Fields("scode").Value)
                    cCode = oRS.Fields("ccode").Value
                    dcode = oRS.Fields("dcode").Value

                    ' Salesman change: the pending company total and then the salesman total are
                    ' flushed before the new salesman header is written.
                    If Br = "" Or Br <> SM Then

                        ' A company total is only written when the company had more than one
                        ' district row; with a single district the row itself already shows the
                        ' figures.
                        If F > 1 Then
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = "COMPANY TOTAL : "

                            lngColCounter = 1
                            ' Total columns are found by their row 0 header text rather than by
                            ' position; both branches use the same two-decimal format, so counts
                            ' and ALPC also show decimals.
                            For i = 1 To UBound(str3) - 1
                                If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                                    If UCase(.TextMatrix(0, i)) = "AMT" Then
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                                    Else
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                                    End If
                                End If
                            Next i
                        End If
                        ' The company accumulator is cleared in every case, and italics are
                        ' applied across the total row only when one was written.
                        For i = 0 To UBound(str3) - 1
                            If F > 1 Then
                                .Col = i
                                .Row = .Rows - 1
                                .CellFontItalic = True
                            End If
                            str3(i) = ""
                        Next

                        ' A salesman total appears only when the salesman spans more than one
                        ' company.
                        If Cnt_dr > 1 Then
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = "SM TOTAL : "

                            lngColCounter = 1
                            For i = 1 To UBound(str2) - 1
                                If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                                    If UCase(.TextMatrix(0, i)) = "AMT" Then
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str2(i)), "#######0.00")
                                    Else
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str2(i)), "#######0.00")
                                    End If
                                End If
                            Next i
                        End If
                        For i = 0 To UBound(str2) - 1
                            If Cnt_dr > 1 Then
                                .Col = i
                                .Row = .Rows - 1
                                .CellFontBold = True
                            End If
                            str2(i) = ""
                        Next

                        Br = SM

                        ' The new salesman header row is highlighted in bold on yellow in the
                        ' label column.
                        .Rows = .Rows + 1
                        .TextMatrix(.Rows - 1, 0) = Br
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        ' Resetting dr forces the company header to be written next for the new
                        ' salesman, even when the company name equals the previous salesman's last
                        ' company.
                        dr = ""
                        drct = ""

                        Cnt_Br = Cnt_Br + 1
                        Cnt_dr = 0
                        F = 0

                        dr = ""

                    End If


                    ' Company change within the same salesman: the previous company's total is
                    ' flushed before the new company header is added.
                    If dr = "" Or dr <> oRS.Fields("companyname").Value Then

                        If F > 1 Then
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 0) = "COMPANY TOTAL : "

                            lngColCounter = 1
                            For i = 1 To UBound(str3) - 1
                                If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                                    If UCase(.TextMatrix(0, i)) = "AMT" Then
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                                    Else
                                        .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                                    End If
                                End If
                            Next i
                        End If
                        For i = 0 To UBound(str3) - 1
                            If F > 1 Then
                                .Col = i
                                .Row = .Rows - 1
                                .CellFontbold = True
                            End If
                            str3(i) = ""
                        Next

                        dr = oRS.Fields("companyname").Value
                        .Rows = .Rows + 1
                        .TextMatrix(.Rows - 1, 0) = dr

                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontBold = True

                        drct = ""
                        cnt_drct = 0
                        ' Cnt_dr counts companies under the current salesman and decides later
                        ' whether a salesman total is written; F restarts at zero for the new
                        ' company's districts.
                        Cnt_dr = Cnt_dr + 1
                        F = 0

                        drct = ""

                    End If

                    ' lngColCounter points at the first column of the current week block and moves
                    ' on by five per week at the end of each pass.
                    lngColCounter = 1

                    i = 0

                    ' Clearing drct before the week loop means the district row is added on the
                    ' first week that has data and reused for that combination's later weeks.
                    drct = ""

                    For i = 0 To wk - 1

                        Dim pdt As String
                        Dim pdt1 As String
                        Dim wdt As String

                        Dim cdt() As String

                        Dim cDat As Date
                        Dim cDat1 As Date
                        Dim qDat As Date
                        Dim qDat1 As Date


                        Dim Aabill As Double
                        Dim nobill As Integer


                        ' The week's limits come back from the helper row 1 text written during
                        ' header setup, split at the hyphen into start and end dates.
                        wdt = .TextMatrix(1, lngColCounter)

                        cdt = Split(wdt, "-")

                        cDat = cdt(0)
                        cDat1 = cdt(1)

                        ' Detail lines for this exact salesperson, company, outlet district and
                        ' week, each with amount = quantity × rate − discount.
                        sqry = "SELECT sale.invno,sale.invdate, saledetail.quantity * saledetail.rate - saledetail.discount AS Amt,  saledetail.pno1, district.districtname, Cmp.pname AS companyName, SM.pname AS Salesman " _
                               & "FROM ((party SM RIGHT OUTER JOIN (((product INNER JOIN saledetail ON product.pno1 = saledetail.pno1) " _
                               & "INNER JOIN party Cmp ON product.company = Cmp.pcode) INNER JOIN sale ON saledetail.invno = sale.invno) " _
                               & "ON SM.pcode = sale.salespersonno) LEFT OUTER JOIN (district RIGHT OUTER JOIN party Cust ON district.districtno = Cust.partydistrict) " _
                               & "ON sale.pcode = Cust.pcode) " _
                               & "WHERE sale.salespersonno =" & sCode & _
                               " and [product].[company]=" & cCode & _
                               " and cust.partydistrict =" & dcode & _
                               " and sale.invdate between #" & Format(cDat, "MM/dd/yyyy") & "# and #" & Format(cDat1, "MM/dd/yyyy") & "#"


                        sqryPO = "SELECT transferout.invno,transferout.invdate, transferoutdetail.quantity * transferoutdetail.rate - transferoutdetail.discount AS Amt,  transferoutdetail.pno1, district.districtname, Cmp.pname AS companyName, SM.pname AS Salesman " _
                               & "FROM ((party SM RIGHT OUTER JOIN (((product INNER JOIN transferoutdetail ON product.pno1 = transferoutdetail.pno1) " _
                               & "INNER JOIN party Cmp ON product.company = Cmp.pcode) INNER JOIN transferout ON transferoutdetail.invno = transferout.invno) " _
                               & "ON SM.pcode = transferout.salespersonno) LEFT OUTER JOIN (district RIGHT OUTER JOIN party Cust ON district.districtno = Cust.partydistrict) " _
                               & "ON transferout.pcode = Cust.pcode) " _
                               & "WHERE transferout.salespersonno =" & sCode & _
                               " and [product].[company]=" & cCode & _
                               " and cust.partydistrict =" & dcode & _
                               " and transferout.invdate between #" & Format(cDat, "MM/dd/yyyy") & "# and #" & Format(cDat1, "MM/dd/yyyy") & "#"

                        ' The combined case uses UNION ALL, so identical lines from sales and
                        ' transfer-outs are both kept and counted, unlike the UNION used in the
                        ' combination query.
                        If ReportType = 1 Then
                            'SM Qry salesslip
                            sqry1 = sqry & " order by sm.pname,cmp.pname,district.districtname,sale.invdate"
                        ElseIf ReportType = 2 Then
                            'SM Qry transferout
                            sqry1 = sqryPO & " order by sm.pname,cmp.pname,district.districtname,transferout.invdate"
                        Else
                            'SM Qry salesslip + transferout
                            sqry1 = "Select invno,invdate,Amt, pno1,districtname,companyname,salesman from (" & sqry & " Union All " & sqryPO & ") order by salesman,companyname,districtname,invdate"
                        End If

                        oRSCR = Nothing

                        oRSCR = New ADODB.Recordset


                        oRSCR.Open(sqry1, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        ' Weeks with no lines leave their cells empty; a combination whose weeks
                        ' are all empty gets no district row and does not raise F.
                        If oRSCR.RecordCount > 0 Then
                            If drct = "" Or drct <> oRS.Fields("districtname").Value Then
                                drct = oRS.Fields("districtname").Value
                                .Rows = .Rows + 1
                                .TextMatrix(.Rows - 1, 0) = drct

                                F = F + 1
                            End If

                            ' I1 collects distinct invoice dates, i2 distinct weekday
                            ' abbreviations, i3 counts the distinct dates, i4 sums the amounts,
                            ' and i5 counts the lines.
                            Dim I1 As String
                            Dim i2 As String
                            Dim i3 As Integer
                            Dim i4 As Double
                            Dim i5 As Integer

                            I1 = ""
                            i2 = ""

                            i3 = 0
                            i4 = 0
                            i5 = 0

                            Do While oRSCR.EOF = False


                                Dim sDate As String
                                Dim sDay As String

                                sDate = ""
                                sDate = Format(oRSCR.Fields("invdate").Value, "dd/MM/yy")
                                ' A date is added only if its "dd/MM/yy" text is not already in
                                ' the comma list, so i3 counts distinct dates rather than
                                ' invoices.
                                If InStr(I1, sDate) = 0 Then
                                    If I1 = "" Then
                                        I1 = sDate
                                    Else
                                        I1 = I1 & "," & sDate
                                    End If

                                    i3 = i3 + 1
                                End If

                                sDay = ""
                                ' The day name is abbreviated and worked out with Sunday as the
                                ' first day of the week; repeated names are left out of the list.
                                sDay = WeekdayName(Weekday(oRSCR.Fields("invdate").Value), True, FirstDayOfWeek.Sunday)
                                If InStr(i2, sDay) = 0 Then
                                    If i2 = "" Then
                                        i2 = sDay
                                    Else
                                        i2 = i2 & ", " & sDay
                                    End If
                                End If

                                i4 = i4 + oRSCR.Fields("amt").Value

                                i5 = i5 + 1
                                oRSCR.MoveNext()
                            Loop


                            'Allocating Date Value in Appropriate Cell
                            .TextMatrix(.Rows - 1, lngColCounter) = I1

                            .TextMatrix(.Rows - 1, lngColCounter + 1) = i2

                            .TextMatrix(.Rows - 1, lngColCounter + 2) = i3

                            ' Each figure is added at the same column index to the salesman
                            ' (str2), company (str3) and grand (str50) accumulators, which the
                            ' total rows read back by column.
                            str2(lngColCounter + 2) = Val(str2(lngColCounter + 2)) + i3

                            str3(lngColCounter + 2) = Val(str3(lngColCounter + 2)) + i3

                            str50(lngColCounter + 2) = Val(str50(lngColCounter + 2)) + i3


                            .TextMatrix(.Rows - 1, lngColCounter + 3) = Format(Val(i4), "#######0.00")

                            ' The amount is accumulated from the two-decimal text just written, so
                            ' totals add the rounded per-week amounts.
                            str2(lngColCounter + 3) = Val(str2(lngColCounter + 3)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 3))

                            str3(lngColCounter + 3) = Val(str3(lngColCounter + 3)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 3))

                            str50(lngColCounter + 3) = Val(str50(lngColCounter + 3)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 3))


                            ' ALPC is lines per distinct date; i3 is at least 1 here because the
                            ' recordset had rows. For example, three lines on one date and one on
                            ' another give i3 = 2, i5 = 4, ALPC = 2.
                            .TextMatrix(.Rows - 1, lngColCounter + 4) = i5 / i3

                            str2(lngColCounter + 4) = Val(str2(lngColCounter + 4)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 4))

                            str3(lngColCounter + 4) = Val(str3(lngColCounter + 4)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 4))

                            str50(lngColCounter + 4) = Val(str50(lngColCounter + 4)) + Val(.TextMatrix(.Rows - 1, lngColCounter + 4))

                        End If

                        ' The per-week recordset is closed and released on every pass, whether or
                        ' not it returned rows.
                        If IsNothing(oRSCR) = False Then
                            If oRSCR.State = ADODB.ObjectStateEnum.adStateOpen Then
                                oRSCR.Close()
                            End If
                            oRSCR = Nothing
                        End If
                        lngColCounter = lngColCounter + 5


                    Next


                    oRS.MoveNext()
                Loop


                ' Once all combinations are written, the helper row of week ranges is blanked,
                ' since it was only needed for reading back query dates.
                For i = 0 To .Cols - 1
                    .TextMatrix(1, i) = ""
                Next

            End If


            ' After the last record, the final company and salesman totals are flushed under the
            ' same conditions as at a control break.
            If F > 1 Then
                .Rows = .Rows + 1
                .TextMatrix(.Rows - 1, 0) = "COMPANY TOTAL : "

                lngColCounter = 1
                For i = 1 To UBound(str3) - 1
                    If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                        If UCase(.TextMatrix(0, i)) = "AMT" Then
                            .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                        Else
                            .TextMatrix(.Rows - 1, i) = Format(Val(str3(i)), "#######0.00")
                        End If
                    End If
                Next i
                For i = 0 To UBound(str3) - 1
                    If F > 1 Then
                        .Col = i
                        .Row = .Rows - 1
                        .CellFontbold = True
                    End If
                    str3(i) = ""
                Next

            End If

            If Cnt_dr > 1 Then
                .Rows = .Rows + 1
                .TextMatrix(.Rows - 1, 0) = "SM TOTAL : "

                lngColCounter = 1
                For i = 1 To UBound(str2) - 1
                    If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                        If UCase(.TextMatrix(0, i)) = "AMT" Then
                            .TextMatrix(.Rows - 1, i) = Format(Val(str2(i)), "#######0.00")
                        Else
                            .TextMatrix(.Rows - 1, i) = Format(Val(str2(i)), "#######0.00")
                        End If
                    End If
                Next i
                For i = 0 To UBound(str2) - 1
                    If Cnt_dr > 1 Then
                        .Col = i
                        .Row = .Rows - 1
                        .CellFontBold = True
                    End If
                    str2(i) = ""
                Next

            End If


            ' A grand total is written only when more than one salesman appeared; three rows are
            ' added and the total sits on the middle one, leaving a blank row on each side.
            If Cnt_Br > 1 Then
                .Rows = .Rows + 3
                .TextMatrix(.Rows - 2, 0) = "GRAND TOTAL : "

                lngColCounter = 1
                ' The loop runs over every non-label column and highlights both the label cell and
                ' each column's cell in bold on yellow.
                For i = 1 To UBound(str50) - 1
                    If UCase(.TextMatrix(0, i)) = "NO OF BILL" Or UCase(.TextMatrix(0, i)) = "AMT" Or UCase(.TextMatrix(0, i)) = "ALPC" Then
                        If UCase(.TextMatrix(0, i)) = "AMT" Then
                            .TextMatrix(.Rows - 2, i) = Format(Val(str50(i)), "#######0.00")
                        Else
                            .TextMatrix(.Rows - 2, i) = Format(Val(str50(i)), "#######0.00")
                        End If
                    End If

                    .Col = 0
                    .Row = .Rows - 2

                    .CellFontBold = True

                    .CellBackColor = Color.Yellow

                    .Col = i
                    .Row = .Rows - 2

                    .CellFontBold = True

                    .CellBackColor = Color.Yellow
                Next i

            End If


            ' Only the header row stays fixed; the cursor is then placed on row 2, column 1, whose
            ' text is what .Text passes to the activity log.
            .FixedRows = 1

            .Col = 1
            .Row = 2

            '----------Write User Login Activity ---------------------
            WriteUserlog(.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            '----------Write User Login Activity ---------------------
            pmsCloseProcess(lngerr)


            ' The combination recordset is closed only if it is still open, because the early-exit
            ' path closes it on its own.
            If IsNothing(oRS) = False Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
                oRS = Nothing
            End If

        End With

        ' The shared connection is closed and both recordset references are released before a
        ' forced garbage collection.
        cn.Close()
        oRS = Nothing
        oRSCR = Nothing
        GC.Collect()

    End Sub




End Class
