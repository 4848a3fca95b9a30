' Builds a month-by-month contribution grid on the passed form, totalling invoice net amounts
' (quantity times rate minus discount) from sale, transferout or both, for the chosen headquarters
' districts and companies. One query gives party-month totals; these drive the row loop and the
' overall total. A second gives month totals for the month header rows, and a third gives
' party-by-company amounts for the company columns of each party row. The grid shows a month
' header followed by its parties, a group total per month and a grand total at the end, and each
' percentage is a figure's share of the level above it. QuoteInList turns the comma-separated
' district and company codes into SQL IN lists.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' cdt1 and cdt2 set the month range, hqtrNo and CompCode are comma-separated codes, and
    ''' compName is a comma-separated list of company names that become column headers. tblfrom
    ''' picks the source: 1 for sale, 2 for transferout, anything else for both. myform is
    ''' late-bound and must expose Label3 and MSHFlexGrid1.
    ''' </summary>
    Public Sub AS_PrepairReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal hqtrNo As String, ByVal CompCode As String, ByVal compName As String, ByVal tblfrom As Integer, ByVal loginoperator As String)
        ' A failing statement is skipped and the next one runs, so errors leave cells blank or
        ' totals short rather than stopping the report.
        On Error Resume Next
        Dim FormMode
        Dim ErrorLog As New clsPmsErrorLog
        Dim pmscnQry As New ADODB.Connection
        ' The connection stays open until ReportDone, which both the normal end and a cancelled
        ' run reach.
        pmscnQry.Open(constring)
        Dim tb As Integer
        Dim rowindex As Long
        Dim i As Integer, vProcessID As Integer
        Dim PreItem As String
        Dim pmsBarMstr As String
        Dim RepID As Long
        Dim CodeNo As Long
        Dim PartyTotal As Double
        Dim OverallTotal As Double
        Dim CodeNO1 As String
        Dim CodeNo2 As String
        Dim Loopcnt As Long
        Dim Status As String
        Dim currGrandTotal As Double
        Dim BonusTotalNet As Double
        Dim GrandTotalNet As Double
        Dim SKU As String
        Dim grandtotal As Double
        Dim wRate As Double
        Dim PreGrandTotal As Double
        Dim Loopcnt1 As Long, k As Long
        Dim TQty(), TBonus(), TRate() As Double, TAmount() As Double
        Dim PARTYNAME As String
        Dim MainStr As String
        Dim AddFilter As String
        Dim strGroupBy As String = ""
        Dim LoginInfo As String
        Dim iRecCount As Long, sRowCount As Long
        Dim CitemSum As String
        Dim Subtotal As Double
        Dim year1 As String
        Dim sdate As Date, tdate As Date
        Dim sdate1 As Date, tdate1 As Date
        Dim cityName As String
        Dim Cityrep As String
        Dim Seaborder As Long
        Dim CustPrevMonthPurchase As Double
        Dim CustPrevQtrPurchase As Double
        Dim gCityName As String
        Dim CitemSum2 As String
        Dim Sno As Long
        Dim GrpCount As Long
        Dim col As Long
        Dim ContributionPER As Double
        Dim cnRecordset As New ADODB.Recordset
        Dim cnRecordset1 As New ADODB.Recordset
        Dim cnRecordset2 As New ADODB.Recordset
        Dim cnRecordset5 As New ADODB.Recordset
        Dim rst As New ADODB.Recordset
        Dim SubTotal2 As Double
        Dim CurrPurchase As Double
        Dim supportValue As Double
        Dim selval As Long
        ' FormMode is declared without a value, so this comparison with 0 is true and the form is
        ' shown.
        If FormMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        Dim sstr As String = ""


        sstr = "Contribution Analysis Party Vs Company"
        ' The label shows the month range in MMM-yy form, because the queries cover whole months.
        sstr = sstr & " From : " & Format(cdt1, "MMM-yy") & " To " & Format(cdt2, "MMM-yy")
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, System.Single), System.Drawing.FontStyle.Bold)
        myform.Label3.Text = sstr
        myform.Text = "|| Contribution Report Total Month Company (Special Report) ||"

        If tblfrom = 1 Then
            sstr = sstr & " [Sale] "
        ElseIf tblfrom = 2 Then
            sstr = sstr & " [Tout] "
        Else
            sstr = sstr & " [Sale/Tout] "
        End If

        With myform
            Dim myBool() As Object
            Dim Speclowstock() As Object
            Dim myArr() As String
            ' The names are not trimmed, and each one must equal the CompName returned by the
            ' queries exactly, because the company columns are matched by header text.
            myArr = Split(compName, ",")
            Dim icount As Long = UBound(myArr) + 1
            ' Moves cdt1 back to day 1 of its month: for a date on day 15 this subtracts 14 days.
            sdate = DateAdd("d", -DateAndTime.Day(cdt1) + 1, cdt1)
            tdate = DateAdd("d", -DateAndTime.Day(cdt2) + 1, cdt2)
            tdate = DateAdd("m", 1, tdate)
            tdate = DateAdd("d", -1, tdate)
            ' tdate1 is built as day 1 of cdt2's month, and the next two lines take the day before
            ' the following month's first day as the inclusive end date used in every query.
            sdate1 = "1/" & Month(cdt1) & "/" & Year(cdt1)
            tdate1 = "1/" & Month(cdt2) & "/" & Year(cdt2)
            tdate = DateAdd("m", 1, tdate1)
            tdate = DateAdd("d", -1, tdate)

            With .MSHFlexGrid1
                ' Four fixed columns plus an amount/percentage pair per company: three companies
                ' give 10 columns.
                .set_Cols(4 + (icount * 2))
                .Rows = 0
                ' myBool holds the current month's per-company sums, and Speclowstock the sums for
                ' all months. Entry ColIdx-4 belongs to grid column ColIdx, so only the even
                ' entries carry amounts.
                ReDim myBool(icount * 2)
                ReDim Speclowstock(icount * 2)
                ' Row 0 is the header and row 1 is left blank. Report rows start at row 2.
                .Rows = .Rows + 2
                .set_TextMatrix(0, 0, "PARTY / MONTH / COMPANY")
                ' Alignment 1 is left-centre for the text columns, and 7 is right-centre for the
                ' amount and percentage columns.
                .set_ColWidth(0, 3000) : .set_ColAlignment(0, 1) : .set_ColAlignmentFixed(0, 1)
                .set_TextMatrix(0, 1, "HQtr NAME")
                .set_ColWidth(1, 1500) : .set_ColAlignment(1, 1) : .set_ColAlignmentFixed(1, 1)
                .set_TextMatrix(0, 2, "NET AMT")
                .set_ColWidth(2, 1500) : .set_ColAlignment(2, 7) : .set_ColAlignmentFixed(2, 7)

                .set_TextMatrix(0, 3, "PARTY COS(%)")
                .set_ColWidth(3, 1700) : .set_ColAlignment(3, 7) : .set_ColAlignmentFixed(3, 7)


                ' Each company gets an amount column at an even index from 4 upward, followed by
                ' its COS(%) column.
                col = 4
                For CodeNo = LBound(myArr) To UBound(myArr)
                    .set_TextMatrix(0, col, myArr(CodeNo))
                    .set_ColWidth(col, 1200) : .set_ColAlignment(col, 7) : .set_ColAlignmentFixed(col, 7)

                    .set_TextMatrix(0, col + 1, "COS(%)")
                    .set_ColWidth(col + 1, 1000) : .set_ColAlignment(col + 1, 7) : .set_ColAlignmentFixed(col + 1, 7)

                    col = col + 2
                Next CodeNo
                .FixedRows = 1

                Dim str, strpur, strSale, strSaleo, strPuro As String
                Dim stradd1 As String
                Dim stradd2 As String
                Dim AddFilter2 As String
                Dim SelGrpByFld1 As String
                Dim SelGrpByFld2 As String
                ' Both lists go straight into the IN clauses below, so codes are quoted or left
                ' numeric by QuoteInList.
                Dim hqtrList As String = QuoteInList(hqtrNo)
                Dim compList As String = QuoteInList(CompCode)
                ' Net amount per party, district, company and month from sale. The month name,
                ' month number and year are all returned so that the outer query can order rows by
                ' date instead of by month text.
                str = "SELECT format(sale.invdate,'MMM-yy') as MonthNM,val(format(sale.invdate,'MM')) as MonthNo, val(format(sale.invdate,'yyyy')) as monthYear, party.pname AS PartyName, district.districtname, CompTbl.pname AS CompName, Sum(format((saledetail.quantity*saledetail.rate)-saledetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode"
                str = str & " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode "
                str = str & " where party.partydistrict in (" & hqtrList & ") and [product].[company] in (" & compList & ")"
                ' Access date literals in MM/dd/yyyy form, and BETWEEN includes both the first and
                ' the last day.
                str = str & " and sale.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#"
                str = str & " GROUP BY party.pname, district.districtname, CompTbl.pname, party.pcode, format(sale.invdate,'MMM-yy'),format(sale.invdate,'MM'), format(sale.invdate,'yyyy')"

                ' Same breakdown as the sale query, taken from transferout and its detail lines.
                strpur = "SELECT format(transferout.invdate,'MMM-yy') as MonthNM,val(format(transferout.invdate,'MM')) as MonthNo, val(format(transferout.invdate,'yyyy')) as monthYear, party.pname AS PartyName, district.districtname, CompTbl.pname AS CompName, Sum(format((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode"
                strpur = strpur & " FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode "
                strpur = strpur & " where party.partydistrict in (" & hqtrList & ") and [product].[company] in (" & compList & ")"
                strpur = strpur & " and transferout.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#"
                strpur = strpur & " GROUP BY party.pname, district.districtname, CompTbl.pname, party.pcode, format(transferout.invdate,'MMM-yy'),format(transferout.invdate,'MM'), format(transferout.invdate,'yyyy')"

                ' Party-month totals from sale with no company column, one row per party, district
                ' and month.
                strSale = "SELECT Format(sale.invdate,'MMM-yy') AS MonthNM, Val(Format(sale.invdate,'MM')) AS MonthNo, Val(Format(sale.invdate,'yyyy')) AS monthYear, party.pname AS PartyName, district.districtname, Sum(format((saledetail.quantity*saledetail.rate)-saledetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode"
                strSale = strSale & " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode"
                strSale = strSale & " where party.partydistrict in (" & hqtrList & ") and [product].[company] in (" & compList & ")"
                strSale = strSale & " and sale.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#"
                strSale = strSale & " GROUP BY Format(sale.invdate,'MMM-yy'), party.pname, district.districtname, party.pcode, Format(sale.invdate,'MM'), Format(sale.invdate,'yyyy')"


                ' Party-month totals from transferout, matching the sale version column for column
                ' so the two can be unioned.
                strSaleo = "SELECT Format(transferout.invdate,'MMM-yy') AS MonthNM, Val(Format(transferout.invdate,'MM')) AS MonthNo, Val(Format(transferout.invdate,'yyyy')) AS monthYear, party.pname AS PartyName, district.districtname, Sum(format((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode"
                strSaleo = strSaleo & " FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode"
                strSaleo = strSaleo & " where party.partydistrict in (" & hqtrList & ") and [product].[company] in (" & compList & ")"
                strSaleo = strSaleo & " and transferout.invdate between #" & Format(sdate, "MM/dd/yyyy") & "# and #" & Format(tdate, "MM/dd/yyyy") & "#"
                strSaleo = strSaleo & " GROUP BY Format(transferout.invdate,'MMM-yy'), party.pname, district.districtname, party.pcode, Format(transferout.invdate,'MM'), Format(transferout.invdate,'yyyy')"


                ' The outer GROUP BY sums again because a UNION ALL of sale and transferout can
                ' return two rows for the same party and month.
                stradd1 = " Group by MonthNM,MonthNo,MonthYear,PartyName,DistrictName,CompName,PartyCode "
                stradd2 = " Group by MonthNM,MonthNo,MonthYear,PartyName,DistrictName,PartyCode "

                ' Rows come by year, then month number, then party. The main loop relies on this
                ' to keep each month's rows together.
                SelGrpByFld1 = " order by  MonthYear,MonthNo,partyname,districtname,compname"
                SelGrpByFld2 = " order by  MonthYear,MonthNo,partyname,districtname"


                Dim stradd As String
                If tblfrom = 1 Then

                    ' A party with no district gets the placeholder 'BALNK', so the district
                    ' column is never null.
                    stradd = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & str & ")" & stradd1 & SelGrpByFld1
                    AddFilter2 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & strSale & ")" & stradd2 & SelGrpByFld2

                    ' Month totals keyed only by the MMM-yy name, which already includes the year.
                    strGroupBy = "Select monthnm,sum(SaleAmt) as SaleAmt from (" & str & ") group by monthnm"

                ElseIf tblfrom = 2 Then

                    stradd = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & strpur & ")" & stradd1 & SelGrpByFld1
                    AddFilter2 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & strSaleo & ")" & stradd2 & SelGrpByFld2

                    strGroupBy = "Select monthnm,sum(SaleAmt) as SaleAmt from (" & strpur & ") group by monthnm"
                Else
                    Dim uniname As String
                    stradd = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & str & " union all " & strpur & ")" & stradd1 & SelGrpByFld1
                    AddFilter2 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & strSale & " union all " & strSaleo & ")" & stradd2 & SelGrpByFld2

                    ' In the combined case, each SaleAmt is converted to a number rounded to two
                    ' places before the month sum.
                    strGroupBy = "Select monthnm,sum(val(format(SaleAmt,'#0.00'))) as SaleAmt from (" & str & " union all " & strpur & ") group by monthnm"
                End If

                ' OverallTotal is the sum of every party-month amount and is the denominator for
                ' the month percentages.
                OverallTotal = 0

                rst = Nothing
                rst = New Recordset
                rst.Open(AddFilter2, pmscnQry, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                Do Until rst.EOF
                    OverallTotal = OverallTotal + rst.Fields("SaleAmt").Value
                    rst.MoveNext()
                Loop
                ' Rewinds after the summing pass so the main loop starts from the first row.
                If Not rst.BOF Then rst.MoveFirst()


                cnRecordset1 = Nothing
                cnRecordset1 = New Recordset
                ' Static cursors let the Filter property be changed repeatedly on these recordsets
                ' inside the loop.
                cnRecordset1.Open(strGroupBy, pmscnQry, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                cnRecordset = Nothing
                cnRecordset = New Recordset
                cnRecordset.Open(stradd, pmscnQry, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' With a static cursor RecordCount is exact. With zero rows, only the header and
                ' the blank row stay in the grid.
                iRecCount = rst.RecordCount
                If iRecCount > 0 Then
                    CodeNO1 = ""
                    CitemSum = ""
                    ' Two rows are added: the overall row at index 2 and a blank spacer below it.
                    .Rows = .Rows + 2
                    .set_TextMatrix(.Rows - 2, 0, "OVERALL SALE AMT")
                    .set_TextMatrix(.Rows - 2, 2, Format(OverallTotal, "#0.00"))
                    .Row = .Rows - 2 : .Col = 0 : .Cellbackcolor = Color.Yellow
                    .Col = 2 : .Cellbackcolor = Color.Yellow

                    ContributionPER = 0
                    While (Not rst.EOF)
                        ' Position 1 starts the progress display. Later rows check it, and if it
                        ' is cancelled the recordsets are closed and the sub jumps to the log
                        ' entry and closing steps at the end.
                        i = rst.AbsolutePosition
                        Loopcnt = i
                        Status = "Contribution Analysis Party Vs Company From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(Loopcnt) = 1 Then
                            vProcessID = pmsSetProcess("Please Wait !!! Preparing Report.....", Status)
                        Else
                            If pmsProcessStatus(vProcessID, "") = True Then
                                If rst.State = 1 Then rst.Close()
                                If cnRecordset.State = 1 Then cnRecordset.Close()
                                If cnRecordset1.State = 1 Then cnRecordset1.Close()
                                GoTo ReportDone
                            End If
                        End If
                        PreItem = "Gathering Information....."
                        RepID = RepID + 1

                        ' A new month name, including the first row, closes the previous month's
                        ' group and opens a header row for the new month.
                        If CodeNO1 = "" Or CodeNO1 <> rst.Fields("monthnm").Value Then
                            If CodeNO1 <> "" Then
                                ' A group total is written only when the month had more than one
                                ' party, since a single party row already shows the same figures.
                                If Sno > 1 Then
                                    .Rows = .Rows + 1
                                    .col = 0 : .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 0, "GROUP TOTAL : " & Sno)
                                    .col = 2 : .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 2, Format(PartyTotal, "#0.00"))
                                    col = 4
                                    ' k walks the even myBool entries. The guard skips k =
                                    ' icount*2, which has no company column.
                                    For k = 0 To icount * 2 Step 2
                                        If k < icount * 2 Then
                                            .set_TextMatrix(.Rows - 1, col, Format(myBool(k), "#0.00"))
                                        End If
                                        col = col + 2
                                    Next k


                                    ' Company columns with no purchases in that month get 0.00
                                    ' instead of staying blank.
                                    For k = 4 To .get_Cols - 1
                                        If k Mod 2 = 0 Then
                                            If Trim(.get_TextMatrix(.Rows - 1, k)) = "" Then .set_TextMatrix(.Rows - 1, k, "0.00")
                                        End If
                                    Next k


                                    .Row = .Rows - 1
                                    For k = 0 To .get_Cols - 1
                                        .Col = k
                                        .CellFontBold = True
                                        .CellFontItalic = True
                                    Next k
                                End If
                            End If
                            CodeNO1 = rst.Fields("monthnm").Value
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, CodeNO1)

                            ' Narrows the month totals to the current month. cnRecordset2 refers
                            ' to the same recordset, so it sees this filter.
                            cnRecordset1.Filter = " monthnm='" & rst.Fields("monthnm").Value & "'"
                            cnRecordset2 = cnRecordset1
                            If cnRecordset2.RecordCount > 0 Then
                                .set_TextMatrix(.Rows - 1, 2, Format(cnRecordset2.Fields("saleamt").Value, "#0.00"))
                            End If

                            ' ContributionPER keeps the month total for the party percentages
                            ' below. With an overall total of 1000 and a month total of 250, the
                            ' header shows 25.00.
                            ContributionPER = Val(Format(cnRecordset2.Fields("saleamt").Value, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 3, Format(((Val(Format(cnRecordset2.Fields("saleamt").Value, "#0.00")) * 100) / OverallTotal), "#0.00"))
                            ' The filter is cleared so the next month's filter applies to the full
                            ' set.
                            cnRecordset1.Filter = ""

                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            .Col = 2
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            .Col = 3
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            ' Per-month counters are reset here, while currGrandTotal and
                            ' Speclowstock keep running across all months.
                            Sno = 0
                            PartyTotal = 0
                            GrpCount = GrpCount + 1

                            ' ReDim without Preserve clears the month's company sums.
                            ReDim myBool(icount * 2)

                        End If

                        .Rows = .Rows + 1

                        .set_TextMatrix(.Rows - 1, 0, rst.Fields("partyname").Value)
                        .set_TextMatrix(.Rows - 1, 1, rst.Fields("districtname").Value)

                        .set_TextMatrix(.Rows - 1, 2, Format(rst.Fields("SaleAmt").Value, "#0.00"))
                        ' The party's share of the month: 50 out of a month total of 250 gives
                        ' 20.00.
                        .set_TextMatrix(.Rows - 1, 3, Format((rst.Fields("SaleAmt").Value * 100) / ContributionPER, "#0.00"))

                        Sno = Sno + 1
                        ' PartyTotal uses the value rounded to two places, the same figure as
                        ' shown in the cell.
                        PartyTotal = PartyTotal + Val(Format(rst.Fields("SaleAmt").Value, "#0.00"))

                        currGrandTotal = currGrandTotal + Val(Format(rst.Fields("SaleAmt").Value, "#0.00"))

                        ' Selects this party's per-company rows for the month. Quotes in the name
                        ' are doubled so the filter string stays valid.
                        cnRecordset.Filter = " monthnm='" & rst.Fields("monthnm").Value & "' and partyname='" & Replace(rst.Fields("partyname").Value & "", "'", "''") & "'"
                        cnRecordset5 = cnRecordset
                        col = 4
                        While cnRecordset5.EOF = False
                            Dim ColIdx As Long
                            For ColIdx = 4 To .get_Cols - 1 Step 2
                                ' The header text must equal the company name. The party code
                                ' check separates parties whose names are the same.
                                If .get_TextMatrix(0, ColIdx) = cnRecordset5.Fields("compname").Value AndAlso cnRecordset5.Fields("partycode").Value = rst.Fields("partycode").Value Then
                                    .set_TextMatrix(.Rows - 1, ColIdx, Format(cnRecordset5.Fields("saleAmt").Value, "#0.00"))
                                    If cnRecordset5.Fields("saleAmt").Value > 0 Then
                                        ' The company's share of the party's month amount: 50 out
                                        ' of 200 gives 25.00. A zero party amount gives 0.00
                                        ' instead of dividing.
                                        .set_TextMatrix(.Rows - 1, ColIdx + 1, IIf(rst.Fields("SaleAmt").Value = 0, "0.00", Format(((cnRecordset5.Fields("saleAmt").Value * 100) / rst.Fields("SaleAmt").Value), "#0.00")))
                                    Else
                                        .set_TextMatrix(.Rows - 1, ColIdx + 1, "0.00")
                                    End If
                                    ' Grid column ColIdx maps to entry ColIdx-4, so column 4 is
                                    ' entry 0 and column 6 is entry 2.
                                    myBool(ColIdx - 4) = Val(myBool(ColIdx - 4)) + cnRecordset5.Fields("saleAmt").Value
                                    myBool(ColIdx - 4 + 1) = 0

                                    Speclowstock(ColIdx - 4) = Val(Speclowstock(ColIdx - 4)) + cnRecordset5.Fields("saleAmt").Value
                                    Speclowstock(ColIdx - 4 + 1) = 0
                                End If
                                col = col + 2
                            Next ColIdx
                            cnRecordset5.MoveNext()
                        End While
                        cnRecordset.Filter = ""
                        rst.MoveNext()
                    End While

                    ' Closes the last month's group, because the loop only writes a group total
                    ' when the month changes.
                    If Sno > 1 Then
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "GROUP TOTAL : " & Sno)
                        .set_TextMatrix(.Rows - 1, 2, Format(PartyTotal, "#0.00"))
                        col = 4
                        For k = 0 To icount * 2 Step 2
                            If k < icount * 2 Then
                                .set_TextMatrix(.Rows - 1, col, Format(myBool(k), "#0.00"))
                            End If
                            col = col + 2
                        Next k


                        For k = 4 To .get_Cols - 1
                            If k Mod 2 = 0 Then
                                If Trim(.get_TextMatrix(.Rows - 1, k)) = "" Then .set_TextMatrix(.Rows - 1, k, "0.00")
                            End If
                        Next k


                        .Row = .Rows - 1
                        For k = 0 To .get_Cols - 1
                            .Col = k
                            .CellFontBold = True
                        Next k
                    End If
                    ' A grand total is written only when more than one month was listed.
                    If GrpCount > 1 Then

                        ' Three rows are added and the middle one holds the grand total, leaving a
                        ' blank row above and below it.
                        .Rows = .Rows + 3

                        .set_TextMatrix(.Rows - 2, 0, "G TOTAL : ")
                        ' currGrandTotal is the sum of the party amounts, rounded to two places,
                        ' over all months.
                        .set_TextMatrix(.Rows - 2, 2, Format(currGrandTotal, "#0.00"))
                        col = 4
                        For k = 0 To icount * 2 Step 2
                            If k < icount * 2 Then
                                .set_TextMatrix(.Rows - 2, col, Format(Speclowstock(k), "#0.00"))
                            End If
                            col = col + 2
                        Next k

                        For k = 4 To .get_Cols - 1
                            If k Mod 2 = 0 Then
                                If Trim(.get_TextMatrix(.Rows - 2, k)) = "" Then .set_TextMatrix(.Rows - 2, k, "0.00")
                            End If
                        Next k

                        .Row = .Rows - 2
                        For k = 0 To .get_Cols - 1
                            .Col = k
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                        Next k
                    End If
                End If

                .Col = 0
                ' Puts the cursor on the overall row when it exists.
                If .Rows > 2 Then .Row = 2
                If Not IsNothing(cnRecordset) Then
                    If cnRecordset.State = 1 Then cnRecordset.Close()
                    cnRecordset = Nothing
                End If
                If Not IsNothing(rst) Then
                    If rst.State = 1 Then rst.Close()
                    rst = Nothing
                End If
                If Not IsNothing(cnRecordset1) Then
                    If cnRecordset1.State = 1 Then cnRecordset1.Close()
                    cnRecordset1 = Nothing
                End If
            End With
            If Not IsNothing(rst) Then
                If rst.State = 1 Then rst.Close()
                rst = Nothing
            End If

        End With

ReportDone:
        ' Logs the form title and the first 200 characters of the label, after both a finished and
        ' a cancelled run.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ' Ends the progress display started on the first row.
        pmsCloseProcess(vProcessID)
        pmscnQry.Close()
        cnRecordset5 = Nothing
        cnRecordset2 = Nothing
        cnRecordset = Nothing
        cnRecordset1 = Nothing
        rst = Nothing
        ' Forces a collection so the released COM recordsets and connection can be freed promptly.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into SQL IN-list items. Numbers stay bare and every other item
    ''' is single-quoted: 12, 'A''B', x becomes 12,'A''B','x'. An empty input yields a single empty
    ''' string literal.
    ''' </summary>
    Private Function QuoteInList(ByVal values As String) As String
        Dim items() As String = Split(values & "", ",")
        For n As Integer = 0 To UBound(items)
            Dim item As String = Trim(items(n))
            Dim num As Double
            ' Only digits with an optional sign and decimal point count as numbers. Items are
            ' trimmed first, so surrounding spaces do not prevent a match.
            If Double.TryParse(item, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, num) Then
                items(n) = item
            Else
                ' A value already wrapped in single or double quotes is unwrapped and its doubled
                ' quotes are collapsed. This keeps it from being quoted twice.
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = item.Substring(1, item.Length - 2).Replace("''", "'")
                ElseIf item.Length >= 2 AndAlso item.StartsWith("""") AndAlso item.EndsWith("""") Then
                    item = item.Substring(1, item.Length - 2).Replace("""""", """")
                End If
                ' Inner single quotes are doubled so the literal cannot end early inside the
                ' query.
                items(n) = "'" & item.Replace("'", "''") & "'"
            End If
        Next
        Return Join(items, ",")
    End Function

End Class
