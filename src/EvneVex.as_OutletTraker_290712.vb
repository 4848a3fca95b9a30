' Builds a weekly outlet tracker grid on the caller's form. Rows are grouped by district, then
' company, then outlet. Each seven-day slice gets a three-column block, running from the first day
' of the start month to the last day of the end month. One query lists the distinct
' district/company/outlet triples in sorted order. For each outlet, a second query per week
' fetches that week's invoices from sales, transfer-outs or both, chosen by ReportType. Four
' string buffers accumulate counts and amounts at outlet, company, district and grand level, and
' are flushed as total rows whenever a higher-level name changes and once more after the last
' record. A progress handle lets the user cancel between records, and the run is logged before the
' connection closes.
Imports VB = Microsoft.VisualBasic

Imports EvneVex.SK_ModGlobal
Imports EvneVex.SK_ModPOS
Imports EvneVex.SK_ModRptSelect
Imports EvneVex.SK_CmnRoutine
Imports EvneVex.SK_ModGlobal_InvCode

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. compName and
    ''' DistCode are pasted unchanged inside SQL IN (...) lists, so they must already be
    ''' comma-separated literals. cdt1 and cdt2 fix the months covered.
    ''' </summary>
    Public Sub as_OutletTraker_290712(ByVal myform As Object, ByVal constring As String, ByVal DistCode As String, ByVal compName As String, ByVal ReportType As Integer, _
                                        ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, Optional ByVal ConType As Integer = 0, Optional ByVal LoginOperator As String = "", _
                                        Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Every runtime error from here on falls through to the next statement. If the connection
        ' or the triple query fails, RecordCount raises, c keeps its initial 0 and the grid ends
        ' with its header rows only.
        On Error Resume Next

        Dim I As Integer, J As Integer
        Dim le As New clsPmsErrorLog

        Dim CN As New ADODB.Connection
        ' This one connection serves the triple query and every per-week invoice query.
        CN.Open(constring)

        Dim dt1 As Date, dt2 As Date, dt4 As String, TotalWeek As Long, CheckWeek As Long
        Dim c As Long, TOpt As Integer, prcs As String, Pr As Long, Bar As Integer
        Dim qr_slsQty As String, qr_sfctQty As String, WhereClause As String, prcsInfo As String
        Dim J1 As Integer, I1 As Integer, K1 As Integer, CmpName As String, distName As String
        Dim OutletName As String, LastMonthAMT As Double, LastMonthAMT1 As Double
        Dim CheckRow As Long, PrRow As Long
        Dim tmpStr As String, WkDates() As String, wkDt1 As Date, wkDt2 As Date
        Dim qr_slsQty1 As String, qr_sfctQty1 As String, WhereClause1 As String

        Dim tRs As New ADODB.Recordset
        Dim tRs11 As New ADODB.Recordset

        ' ConType 0 shows the form while it fills, and any other value keeps it hidden. The same
        ' value is passed on to as_LastMonthAmt_290712.
        If ConType = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| SalesMan Wise Outlet Tracker (Special Report) ||"
        ' The caption shows the dates as requested, while the queries below use the widened
        ' whole-month range.
        myform.Label3.Text = "Outlet Tracker Wise Party Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' dt1 is the first day of cdt1's month. The text is built day first, so CDate must read it
        ' under a day/month/year culture for this to hold.
        dt4 = "01/" & Format(cdt1, "MM") & "/" & Format(cdt1, "yyyy")
        dt1 = CDate(dt4)

        dt4 = ""
        ' dt2 is the last day of cdt2's month: the first of the following month minus one day. A
        ' December cdt2 rolls into January of the next year and then steps back to the 31st.
        dt4 = "01/" & Format(DateAdd("m", 1, cdt2), "MM") & "/" & Format(DateAdd("m", 1, cdt2), "yyyy")
        dt2 = DateAdd("d", -1, CDate(dt4))
        dt2 = dt2

        ' Inclusive day count of the range; one 31-day month gives 31.
        CheckWeek = DateDiff("d", dt1, dt2) + 1
        ' Storing the Double quotient in a Long rounds to nearest, so 31/7 = 4.43 becomes 4 while
        ' 60/7 = 8.57 becomes 9. The check below raises only a rounded-down value, which yields
        ' the ceiling: 31 days need 5 weeks, and 28 days exactly 4.
        TotalWeek = CheckWeek / 7

        If (TotalWeek * 7) < CheckWeek Then
            TotalWeek = TotalWeek + 1
        End If

        With myform.MSHFlexGrid1

            ' Setting Rows to 0 drops any earlier report. Row 0 becomes the header, and row 1 a
            ' helper row holding each week's range text for the data loop.
            .Rows = 0
            .set_Cols(9)
            .Rows = 2
            ' Three fixed columns (name, AVG (L3M), LMS) plus three per week. Five weeks give 3 +
            ' 15 = 18 columns, indexes 0 to 17.
            .set_Cols(3 + (TotalWeek * 3))

            .set_TextMatrix(0, 0, "OUTLET / COMPANY / PARTY")
            .set_ColWidth(0, 3000)
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)

            .set_TextMatrix(0, 1, "AVG (L3M)")
            .set_ColWidth(1, 1500)
            .set_ColAlignment(1, 7)
            .set_ColAlignmentFixed(1, 7)

            .set_TextMatrix(0, 2, "LMS")
            .set_ColWidth(2, 1500)
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)

            Dim tmpDt4 As String, tmpDt5 As Date, TmpDt6 As Date, tmpDt7 As String
            J = 3
            tmpDt5 = dt1

            ' Declaring with upper bound get_Cols gives one slot per grid column plus a spare.
            ' Values are kept as strings and read through Val, so an empty slot counts as 0.
            ' MStrBfr sums a district (route), MStrBfr1 a company, MStrBfr2 an outlet and MStrBfr3
            ' everything. Slots 1 and 2 hold the two monthly figures, a week's first column holds
            ' its invoice count and its AMT column the amount.
            Dim MStrBfr(.get_Cols) As String
            Dim MStrBfr1(.get_Cols) As String
            Dim MStrBfr2(.get_Cols) As String
            Dim MStrBfr3(.get_Cols) As String

            ' TmpDt6 holds the end of the week just labelled. Starting it at dt1 sends the first
            ' pass through the full-week branch.
            TmpDt6 = dt1

            For I = 0 To TotalWeek - 1
                ' Once the previous week's end has reached dt2, the label is cut off at dt2. For a
                ' 31-day month, passes give 1-7, 8-14, 15-21 and 22-28; TmpDt6 then lies six days
                ' past day 29, beyond dt2, so the fifth label is 29-31.
                If TmpDt6 >= dt2 Then
                    tmpDt4 = Format(tmpDt5, "dd/MM/yy") & "-" & Format(dt2, "dd/MM/yy")
                    tmpDt7 = Format(tmpDt5, "dd/MM/yy") & "-" & Format(dt2, "dd/MM/yy")
                Else
                    tmpDt4 = Format(tmpDt5, "dd/MM/yy") & "-" & Format(DateAdd("d", 6, tmpDt5), "dd/MM/yy")
                    tmpDt7 = Format(tmpDt5, "dd/MM/yy") & "-" & Format(DateAdd("d", 6, tmpDt5), "dd/MM/yy")
                    ' Advance to the next week's start and its end, which the test above compares
                    ' with dt2 on the next pass.
                    tmpDt5 = DateAdd("d", 7, tmpDt5)
                    TmpDt6 = DateAdd("d", 6, tmpDt5)
                End If

                .set_TextMatrix(0, J, tmpDt4)
                .set_ColWidth(J, 2300)
                .set_ColAlignment(J, 7)
                .set_ColAlignmentFixed(J, 7)

                ' The week loop below splits this row-1 copy on "-" to get each query's dates, so
                ' it must stay in the dd/MM/yy-dd/MM/yy form.
                .set_TextMatrix(1, J, tmpDt7)

                J = J + 1

                .set_TextMatrix(0, J, "DATE")
                .set_ColWidth(J, 1100)
                .set_ColAlignment(J, 1)
                .set_ColAlignmentFixed(J, 1)

                J = J + 1

                .set_TextMatrix(0, J, "AMT")
                .set_ColWidth(J, 1500)
                .set_ColAlignment(J, 7)
                .set_ColAlignmentFixed(J, 7)

                J = J + 1
            Next

            ' Gives one row per sales invoice with its outlet, company and district. amt sums
            ' quantity times rate minus the line discount over the invoice's lines, restricted to
            ' the chosen companies and districts. Dates are formatted MM/dd/yyyy because the #
            ' date literals are read month first.
            qr_slsQty = " SELECT Outlet.pname AS OutletName, sale.invno, sale.invdate, cmp.pname AS CompanyName, district.districtname, " & _
            " SUM(saledetail.quantity * saledetail.Rate - saledetail.DISCOUNT) As amt" & _
            " FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = [product].[pno1])" & _
            " INNER JOIN party cmp ON [product].[company] = cmp.pcode) INNER JOIN party Outlet ON sale.pcode = Outlet.pcode) INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
            " where [product].[company] in (" & compName & ")" & _
            " and outlet.partydistrict in (" & DistCode & ")" & _
            " and sale.invdate between #" & Format(dt1, "MM/dd/yyyy") & "# and #" & Format(dt2, "MM/dd/yyyy") & "# " & _
            " GROUP BY Outlet.pname, sale.invno, sale.invdate, cmp.pname, district.districtname"

            ' Same shape as the sales query, over transferout and transferoutdetail instead.
            qr_sfctQty = " SELECT Outlet.pname AS OutletName, transferout.invno, transferout.invdate, cmp.pname AS CompanyName, district.districtname, " & _
            " SUM(transferoutdetail.quantity * transferoutdetail.Rate - transferoutdetail.DISCOUNT) As amt" & _
            " FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1])" & _
            " INNER JOIN party cmp ON [product].[company] = cmp.pcode) INNER JOIN party Outlet ON transferout.pcode = Outlet.pcode) INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
            " where [product].[company] in (" & compName & ")" & _
            " and outlet.partydistrict in (" & DistCode & ")" & _
            " and transferout.invdate between #" & Format(dt1, "MM/dd/yyyy") & "# and #" & Format(dt2, "MM/dd/yyyy") & "# " & _
            " GROUP BY Outlet.pname, transferout.invno, transferout.invdate, cmp.pname, district.districtname"

            ' ReportType 1 reads sales only, 2 reads transfer-outs only, and any other value reads
            ' the union of both. The triples are sorted by district, company, outlet, and the
            ' break logic relies on that order because it only compares each record with the one
            ' before it.
            If ReportType = 1 Then
                WhereClause = "select * from (Select distinct districtname,companyname,outletname from (" & qr_slsQty & ") ) order by districtname,companyname,outletname"
            ElseIf ReportType = 2 Then
                WhereClause = "select * from (Select distinct districtname,companyname,outletname from (" & qr_sfctQty & ") ) order by districtname,companyname,outletname"
            Else
                WhereClause = "select * from (Select distinct districtname,companyname,outletname from (" & qr_slsQty & " union " & qr_sfctQty & ") ) order by districtname,companyname,outletname"
            End If

            tRs = Nothing : tRs = New ADODB.Recordset
            tRs.Open(WhereClause, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' With a static cursor RecordCount is the real count. When it is 0 the whole body is
            ' skipped, and since Bar stays 0 no grand total is written either.
            c = tRs.RecordCount

            distName = ""
            CmpName = ""
            OutletName = ""
            ' I1 counts invoice rows of the current outlet, K1 outlets in the current company, J1
            ' companies in the current district and Bar districts overall. A level's total row is
            ' written only when its counter is above 1, so a group with a single member gets no
            ' total line.
            I1 = 0 : Bar = 0 : J1 = 0 : K1 = 0

            If c > 0 Then

                Do While tRs.EOF = False

                    ' AbsolutePosition is 1 on the first record, which opens the progress display
                    ' and keeps its handle in TOpt. On later records a True from pmsProcessStatus
                    ' closes the recordset and connection and returns, leaving the rows built so
                    ' far without totals.
                    Pr = tRs.AbsolutePosition
                    prcs = "Outlet Traker SalesMan Wise" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(Pr) = 1 Then
                        TOpt = pmsSetProcess("Please Wait !!! Preparing Report.....", prcs)
                    Else
                        If pmsProcessStatus(TOpt) = True Then
                            If tRs.State = ADODB.ObjectStateEnum.adStateOpen Then tRs.Close()
                            CN.Close()
                            Exit Sub
                        End If
                    End If
                    prcsInfo = "Gathering Information....."

                    ' A new district closes all three open levels in order: outlet total, then
                    ' company total, then route total. Each level uses its own buffer, and each
                    ' buffer is cleared whether or not its row was written.
                    If distName = "" Or distName <> tRs.Fields("districtname").Value Then

                        If I1 > 1 Then
                            .Rows += 1
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 0, "OUTLET TOTAL : ")

                            J = 0
                            .Col = 0
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr2(1)), "#######0.00"))

                            .Col = 1
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr2(2)), "#######0.00"))

                            .Col = 2
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            ' Week columns whose header is neither DATE nor AMT carry invoice
                            ' counts and are written as plain numbers. AMT columns get two
                            ' decimals, and DATE columns stay empty in total rows.
                            For I = 3 To UBound(MStrBfr2) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr2(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr2(I)), "#######0.00"))
                                    End If
                                End If
                            Next
                        End If

                        ' Styling applies only when the total row was just added; the clearing
                        ' always runs.
                        For I = 0 To UBound(MStrBfr2) - 1
                            If I1 > 1 Then
                                .Col = I
                                .Row = .Rows - 1
                                .CellFontItalic = True
                            End If
                            MStrBfr2(I) = ""
                        Next

                        ' Company total for the previous district's last company, written only if
                        ' that company had two or more outlets.
                        If K1 > 1 Then
                            .Rows += 1
                            .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : ")

                            J = 0
                            .Col = 0
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr1(1)), "#######0.00"))

                            .Col = 1
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr1(2)), "#######0.00"))

                            .Col = 2
                            .Row = .Rows - 1
                            .CellFontBold = True
                            For I = 3 To UBound(MStrBfr1) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr1(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr1(I)), "#######0.00"))
                                    End If
                                End If
                            Next
                        End If

                        For I = 0 To UBound(MStrBfr1) - 1
                            If K1 > 1 Then
                                .Col = I
                                .Row = .Rows - 1
                                .CellFontBold = True
                            End If
                            MStrBfr1(I) = ""
                        Next

                        ' The route total is highlighted yellow like the district heading row it
                        ' closes.
                        If J1 > 1 Then
                            .Rows += 1
                            .set_TextMatrix(.Rows - 1, 0, "ROUTE TOTAL : ")

                            J = 0
                            .Col = 0
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr(1)), "#######0.00"))
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr(2)), "#######0.00"))

                            .Col = 1
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow

                            .Col = 2
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                            For I = 3 To UBound(MStrBfr) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr(I)), "#######0.00"))
                                    End If
                                    .Col = I
                                    .Row = .Rows - 1
                                    .CellFontBold = True
                                    .CellBackColor = Color.Yellow
                                End If
                            Next
                        End If

                        ' The route buffer is cleared only on a district change, so company and
                        ' outlet changes leave it accumulating.
                        For I = 0 To UBound(MStrBfr) - 1
                            MStrBfr(I) = ""
                        Next

                        ' The new district's heading goes in before its first company. Resetting
                        ' the lower names and counters makes the company and outlet checks below
                        ' both fire for this same record.
                        distName = tRs.Fields("districtname").Value
                        .Rows += 1
                        .set_TextMatrix(.Rows - 1, 0, distName)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        CmpName = ""
                        OutletName = ""

                        ' Bar is never reset, so it ends as the number of districts and gates the
                        ' grand total.
                        Bar = Bar + 1
                        I1 = 0
                        K1 = 0
                        J1 = 0
                    End If

                    ' A company change within the same district closes the open outlet and company
                    ' totals but leaves the route total running.
                    If CmpName = "" Or CmpName <> tRs.Fields("companyname").Value Then

                        If I1 > 1 Then
                            .Rows += 1
                            .set_TextMatrix(.Rows - 1, 0, "OUTLET TOTAL : ")

                            J = 0
                            .Col = 0
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr2(1)), "#######0.00"))

                            .Col = 1
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr2(2)), "#######0.00"))

                            .Col = 2
                            .Row = .Rows - 1
                            .CellFontItalic = True
                            .CellFontBold = True
                            For I = 3 To UBound(MStrBfr2) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr2(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr2(I)), "#######0.00"))
                                    End If
                                End If
                            Next
                        End If

                        For I = 0 To UBound(MStrBfr2) - 1
                            If I1 > 1 Then
                                .Col = I
                                .Row = .Rows - 1
                                .CellFontItalic = True
                            End If
                            MStrBfr2(I) = ""
                        Next

                        If K1 > 1 Then
                            .Rows += 1
                            .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : ")

                            J = 0
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr1(1)), "#######0.00"))
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr1(2)), "#######0.00"))
                            For I = 3 To UBound(MStrBfr1) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr1(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr1(I)), "#######0.00"))
                                    End If
                                End If
                            Next
                        End If

                        For I = 0 To UBound(MStrBfr1) - 1
                            If K1 > 1 Then
                                .Col = I
                                .Row = .Rows - 1
                                .CellFontBold = True
                            End If
                            MStrBfr1(I) = ""
                        Next

                        CmpName = tRs.Fields("companyname").Value
                        .Rows += 1
                        .set_TextMatrix(.Rows - 1, 0, CmpName)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontBold = True

                        OutletName = ""
                        I1 = 0
                        ' J1 counts companies in this district, and a route total needs at least
                        ' two.
                        J1 = J1 + 1
                        K1 = 0
                    End If

                    ' A new outlet first closes the previous outlet's total, then starts a row
                    ' with the outlet name and its two monthly figures.
                    If OutletName = "" Or OutletName <> tRs.Fields("outletname").Value Then

                        If I1 > 1 Then
                            .Rows += 1
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True
                            .CellFontItalic = True
                            .set_TextMatrix(.Rows - 1, 0, "OUTLET TOTAL :  ")

                            J = 0
                            .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr2(1)), "#######0.00"))
                            .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr2(2)), "#######0.00"))
                            For I = 3 To UBound(MStrBfr2) - 1
                                If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                                    If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                        .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr2(I))))
                                    Else
                                        .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr2(I)), "#######0.00"))
                                    End If
                                End If
                            Next
                        End If

                        For I = 0 To UBound(MStrBfr2) - 1
                            If I1 > 1 Then
                                .Col = I
                                .Row = .Rows - 1
                                .CellFontItalic = True
                            End If
                            MStrBfr2(I) = ""
                        Next

                        OutletName = tRs.Fields("outletname").Value
                        .Rows += 1
                        .set_TextMatrix(.Rows - 1, 0, OutletName)

                        LastMonthAMT = 0
                        LastMonthAMT1 = 0
                        ' Both figures come from as_LastMonthAmt_290712 for this outlet, company
                        ' and district from dt1. The call passing 3 fills the AVG (L3M) column and
                        ' the call passing 1 the LMS column. Each is added to all four buffers, so
                        ' every total row sums them over its members.
                        LastMonthAMT = as_LastMonthAmt_290712(constring, OutletName, CmpName, distName, dt1, ReportType, 3, ConType)
                        LastMonthAMT1 = as_LastMonthAmt_290712(constring, OutletName, CmpName, distName, dt1, ReportType, 1, ConType)

                        .set_TextMatrix(.Rows - 1, 1, Format(LastMonthAMT, "#######0.00"))
                        .set_TextMatrix(.Rows - 1, 2, Format(LastMonthAMT1, "#######0.00"))

                        MStrBfr(1) = Val(MStrBfr(1)) + LastMonthAMT
                        MStrBfr(2) = Val(MStrBfr(2)) + LastMonthAMT1

                        MStrBfr1(1) = Val(MStrBfr1(1)) + LastMonthAMT
                        MStrBfr1(2) = Val(MStrBfr1(2)) + LastMonthAMT1

                        MStrBfr2(1) = Val(MStrBfr2(1)) + LastMonthAMT
                        MStrBfr2(2) = Val(MStrBfr2(2)) + LastMonthAMT1

                        MStrBfr3(1) = Val(MStrBfr3(1)) + LastMonthAMT
                        MStrBfr3(2) = Val(MStrBfr3(2)) + LastMonthAMT1

                        ' CheckRow marks the bottom row of this outlet, so the first invoice of
                        ' the first week lands on the name row itself.
                        CheckRow = .Rows - 1

                        ' I1 restarts here and rises once per invoice row in the week loop. An
                        ' outlet total therefore appears only when the outlet had two or more
                        ' invoice rows in the whole range.
                        I1 = 0
                        K1 = K1 + 1
                    End If

                    J = 3 : I = 0
                    ' One invoice query per week for the current outlet. The distinct triple list
                    ' brings each outlet of a company and district through once.
                    For I = 0 To TotalWeek - 1

                        ' PrRow starts equal to CheckRow, so a week's first invoice reuses the
                        ' current bottom row and only later invoices append rows. Because CheckRow
                        ' follows the newest row, the next week starts where this one ended. An
                        ' outlet with 2 invoices in week 1 and 1 in week 2 uses 2 rows, with the
                        ' week-2 invoice beside the second week-1 invoice.
                        PrRow = CheckRow
                        tmpStr = .get_TextMatrix(1, J)

                        ' wkDt1 and wkDt2 come from implicit String-to-Date conversion of the
                        ' dd/MM/yy halves, which also relies on the culture reading day first.
                        WkDates = Split(tmpStr, "-", , CompareMethod.Binary)
                        wkDt1 = WkDates(0)
                        wkDt2 = WkDates(1)

                        ' Invoices are matched by company, district and outlet name rather than by
                        ' code. Single quotes are doubled so names stay inside their SQL literals.
                        ' The 'SALE' or 'TOUT' tag becomes the prefix of the invoice number in the
                        ' grid.
                        qr_slsQty1 = " SELECT 'SALE' AS tp,Outlet.pname AS OutletName, sale.invno, sale.invdate, cmp.pname AS CompanyName, district.districtname, " & _
                        " SUM(saledetail.quantity * saledetail.Rate - saledetail.DISCOUNT) As amt" & _
                        " FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
                        " INNER JOIN party cmp ON product.company = cmp.pcode) INNER JOIN party Outlet ON sale.pcode = Outlet.pcode) INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
                        " where cmp.pname ='" & Replace(CmpName, "'", "''") & "' and district.districtname = '" & Replace(distName, "'", "''") & "'" & _
                        " and sale.invdate between #" & Format(wkDt1, "MM/dd/yyyy") & "# and #" & Format(wkDt2, "MM/dd/yyyy") & "# " & _
                        " and outlet.pname='" & Replace(OutletName, "'", "''") & "' GROUP BY Outlet.pname, sale.invno, sale.invdate, cmp.pname, district.districtname"

                        qr_sfctQty1 = " SELECT 'TOUT' AS tp,Outlet.pname AS OutletName, transferout.invno, transferout.invdate, cmp.pname AS CompanyName, district.districtname, " & _
                         " SUM(transferoutdetail.quantity * transferoutdetail.Rate - transferoutdetail.DISCOUNT) As amt" & _
                         " FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
                         " INNER JOIN party cmp ON product.company = cmp.pcode) INNER JOIN party Outlet ON transferout.pcode = Outlet.pcode) INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
                         " where cmp.pname ='" & Replace(CmpName, "'", "''") & "' and district.districtname = '" & Replace(distName, "'", "''") & "'" & _
                         " and transferout.invdate between #" & Format(wkDt1, "MM/dd/yyyy") & "# and #" & Format(wkDt2, "MM/dd/yyyy") & "# " & _
                         " and outlet.pname='" & Replace(OutletName, "'", "''") & "' GROUP BY Outlet.pname, transferout.invno, transferout.invdate, cmp.pname, district.districtname"

                        ' Each branch sorts by invoice date within the outlet, so a week's
                        ' invoices fill rows top to bottom in date order. The union branch wraps
                        ' both parts in a subquery and sorts by its output column names.
                        If ReportType = 1 Then
                            WhereClause1 = qr_slsQty1 & " order by district.districtname,cmp.pname,outlet.pname,sale.invdate"
                        ElseIf ReportType = 2 Then
                            WhereClause1 = qr_sfctQty1 & " order by district.districtname,cmp.pname,outlet.pname,transferout.invdate"
                        Else
                            WhereClause1 = "Select * from (" & qr_slsQty1 & " Union " & qr_sfctQty1 & ") order by districtname,companyname,outletname,invdate"
                        End If

                        tRs11 = Nothing : tRs11 = New ADODB.Recordset
                        tRs11.Open(WhereClause1, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        ' An empty week writes nothing and leaves CheckRow unchanged, so the next
                        ' week starts on the same row.
                        If tRs11.RecordCount > 0 Then
                            Do While tRs11.EOF = False

                                ' Only a week's second and later invoices add a grid row.
                                If PrRow > CheckRow Then
                                    .Rows += 1
                                End If

                                CheckRow = .Rows - 1
                                PrRow = CheckRow

                                .set_TextMatrix(PrRow, J, tRs11.Fields("TP").Value & "-" & tRs11.Fields("invno").Value)
                                .set_TextMatrix(PrRow, J + 1, Format(tRs11.Fields("invdate").Value, "dd/MM/yy"))
                                .set_TextMatrix(PrRow, J + 2, Format(tRs11.Fields("amt").Value, "#######0.00"))

                                ' The week column counts invoices and the AMT column sums amounts,
                                ' in all four buffers alike. The amount is read back from the cell
                                ' just formatted, so sums use values already rounded to two
                                ' decimals.
                                MStrBfr(J) = Val(MStrBfr(J)) + 1
                                MStrBfr(J + 2) = Val(MStrBfr(J + 2)) + Val(.get_TextMatrix(PrRow, J + 2))

                                MStrBfr1(J) = Val(MStrBfr1(J)) + 1
                                MStrBfr1(J + 2) = Val(MStrBfr1(J + 2)) + Val(.get_TextMatrix(PrRow, J + 2))

                                MStrBfr2(J) = Val(MStrBfr2(J)) + 1
                                MStrBfr2(J + 2) = Val(MStrBfr2(J + 2)) + Val(.get_TextMatrix(PrRow, J + 2))

                                MStrBfr3(J) = Val(MStrBfr3(J)) + 1
                                MStrBfr3(J + 2) = Val(MStrBfr3(J + 2)) + Val(.get_TextMatrix(PrRow, J + 2))

                                ' The DATE column has nothing to total, so its buffer slot is kept
                                ' empty.
                                MStrBfr(J + 1) = ""
                                MStrBfr1(J + 1) = ""
                                MStrBfr2(J + 1) = ""
                                MStrBfr3(J + 1) = ""

                                PrRow = PrRow + 1
                                I1 = I1 + 1
                                tRs11.MoveNext()
                            Loop

                        End If

                        ' Each week's recordset is closed and released before the next week reuses
                        ' tRs11.
                        If IsNothing(tRs11) = False Then

                            If tRs11.State = ADODB.ObjectStateEnum.adStateOpen Then tRs11.Close()
                            tRs11 = Nothing
                        End If

                        ' Step to the next week's three-column block.
                        J = J + 3

                    Next

                    tRs.MoveNext()

                Loop

                ' Row 1 only carried week ranges for the queries; blanking it leaves an empty line
                ' under the header.
                For I = 0 To .get_Cols - 1
                    .set_TextMatrix(1, I, "")
                Next

                ' The progress display closes before the final totals are written.
                pmsCloseProcess(TOpt)

                ' No name change follows the last record, so the last outlet, company and route
                ' totals are flushed here under the same counter rules as inside the loop.
                If I1 > 1 Then
                    .Rows += 1
                    .set_TextMatrix(.Rows - 1, 0, "OUTLET TOTAL : ")

                    J = 0
                    .Col = 0
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellFontItalic = True
                    .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr2(1)), "#######0.00"))

                    .Col = 1
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellFontItalic = True
                    .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr2(2)), "#######0.00"))

                    .Col = 2
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellFontItalic = True
                    For I = 3 To UBound(MStrBfr2) - 1
                        If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                            If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr2(I))))
                            Else
                                .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr2(I)), "#######0.00"))
                            End If
                        End If
                    Next

                End If

                For I = 0 To UBound(MStrBfr2) - 1
                    If I1 > 1 Then
                        .Col = I
                        .Row = .Rows - 1
                        .CellFontBold = True
                    End If
                    MStrBfr2(I) = ""
                Next

                If K1 > 1 Then
                    .Rows += 1
                    .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : ")

                    J = 0
                    .Col = 0
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr1(1)), "#######0.00"))

                    .Col = 1
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr1(2)), "#######0.00"))

                    .Col = 2
                    .Row = .Rows - 1
                    .CellFontBold = True
                    For I = 3 To UBound(MStrBfr1) - 1
                        If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                            If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr1(I))))
                            Else
                                .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr1(I)), "#######0.00"))
                            End If
                        End If
                    Next

                End If

                For I = 0 To UBound(MStrBfr1) - 1
                    If K1 > 1 Then
                        .Col = I
                        .Row = .Rows - 1
                        .CellFontBold = True
                    End If
                    MStrBfr1(I) = ""
                Next

                ' Route total for the final district, styled yellow like those inside the loop.
                If J1 > 1 Then
                    .Rows += 1
                    .set_TextMatrix(.Rows - 1, 0, "ROUTE TOTAL : ")

                    J = 0
                    .Col = J
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow

                    .set_TextMatrix(.Rows - 1, 1, Format(Val(MStrBfr(1)), "#######0.00"))
                    .set_TextMatrix(.Rows - 1, 2, Format(Val(MStrBfr(2)), "#######0.00"))

                    .Col = 1
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow

                    .Col = 2
                    .Row = .Rows - 1
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                    For I = 3 To UBound(MStrBfr) - 1
                        If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                            If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                                .set_TextMatrix(.Rows - 1, I, CStr(Val(MStrBfr(I))))
                            Else
                                .set_TextMatrix(.Rows - 1, I, Format(Val(MStrBfr(I)), "#######0.00"))
                            End If
                            .Col = I
                            .Row = .Rows - 1
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                        End If
                    Next
                End If

                For I = 0 To UBound(MStrBfr) - 1
                    MStrBfr(I) = ""
                Next

            End If

            ' The grand total is written only when more than one district appeared; MStrBfr3 is
            ' never cleared, so it holds every outlet. Adding three rows and writing to Rows-2
            ' leaves one empty row before the total and one after it.
            If Bar > 1 Then
                .Rows += 3
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : ")

                J = 0
                .Col = J
                .Row = .Rows - 2
                .CellFontBold = True
                .CellBackColor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 1, Format(Val(MStrBfr3(1)), "#######0.00"))
                .set_TextMatrix(.Rows - 2, 2, Format(Val(MStrBfr3(2)), "#######0.00"))

                .Col = 1
                .Row = .Rows - 2
                .CellFontBold = True
                .CellBackColor = Color.Yellow

                .Col = 2
                .Row = .Rows - 2
                .CellFontBold = True
                .CellBackColor = Color.Yellow
                For I = 3 To UBound(MStrBfr3) - 1
                    If UCase(.get_TextMatrix(0, I)) <> "DATE" Then
                        If UCase(.get_TextMatrix(0, I)) <> "AMT" Then
                            .set_TextMatrix(.Rows - 2, I, CStr(Val(MStrBfr3(I))))
                        Else
                            .set_TextMatrix(.Rows - 2, I, Format(Val(MStrBfr3(I)), "#######0.00"))
                        End If
                        .Col = I
                        .Row = .Rows - 2
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                    End If
                Next

            End If

            ' Only header row 0 stays fixed; the blanked helper row scrolls with the data.
            .FixedRows = 1

            ' Mid keeps the first 200 characters of the caption for the log entry.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(TOpt)

            ' The triple recordset stays open through the loop, since only MoveNext reached EOF,
            ' and is closed here.
            If IsNothing(tRs) = False Then

                If tRs.State = ADODB.ObjectStateEnum.adStateOpen Then tRs.Close()
                tRs = Nothing
            End If

        End With

        ' On the normal path the connection is closed only after all grid writing and logging; on
        ' cancel it was closed in the progress check instead.
        CN.Close()
        tRs = Nothing
        tRs11 = Nothing

        GC.Collect()

    End Sub

End Class
