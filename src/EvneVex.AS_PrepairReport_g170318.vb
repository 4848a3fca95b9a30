' Builds a monthly "party versus company" contribution report in the form's MSHFlexGrid from
' Jet/Access SQL over sales, transfers-out or both, chosen by tblfrom. Three static recordsets
' work together: party totals per month drive the rows, month totals give the month header
' figures, and party-by-company amounts fill the company column pairs. Each party row filters the
' other two recordsets by month name and party, so the ORDER BY on year and month number is what
' makes month breaks work. A group total row ends each month that has more than one party, and a
' grand total follows when there is more than one month. The recordsets and the passed connection
' are closed before the form is shown.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Math
Partial Public Class EvneVex
    Private Sub AS_PrepairReport_g170318(ByVal myform As Object, ByVal con As ADODB.Connection, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal loginoperator As String, ByVal hqtrNo As String, ByVal CompCode As String, ByVal compName As String, ByVal tblfrom As Integer)
        ' Any failing statement is skipped and the next one runs. A bad SQL string or a failed
        ' Open therefore leaves the grid partly built, with no error raised to the caller.
        On Error Resume Next
        Dim i As Object
        Dim Rpttitle As String
        Dim distcounter As Long
        Dim cellcol As Long
        Dim mcompName() As String
        Dim mcolsno As Long
        Dim AryC(), grdistC1() As Object

        Dim strQry1, strQry3, StrQry4, StrQryM3, strQStr3, strQStrM3, strOrd3, strOrd3M, strgrpby, strgrpbym As String
        Dim rsRowM, rsRowM3, rsRow2, rsRowM2, rstempTotSaleM As ADODB.Recordset
        Dim OvrAllTotSaleAmt, rssaleAmtM As Double
        Dim aryCount As Long
        Dim rsdr As Long
        Dim grcol As Long
        ' The form is held late-bound in an Object, with Option Strict Off, so MSHFlexGrid1,
        ' Label3 and Show are resolved at run time.
        i = myform

        ' compName is a comma-separated list of company names, one amount/COS column pair per
        ' name. For example, "A,B" gives mcolsno 2 and 4 + 2*2 = 8 grid columns. Each name must
        ' equal the query's CompTbl.pname exactly, because the headers are matched by text later.
        mcompName = Split(compName, ",")
        mcolsno = UBound(mcompName) + 1
        Rpttitle = "Contribution Analysis Party Vs Company"

        Dim mfromCdt, mtoCdt As Date
        ' Subtracting (day - 1) moves a date to the first of its month, for example 17th to 1st.
        mfromCdt = DateAdd("d", -(DateAndTime.Day(cdt1) - 1), cdt1)
        mtoCdt = DateAdd("d", -(DateAndTime.Day(cdt2) - 1), cdt2)

        ' The first day of the next month minus one day gives the last day of cdt2's month, for
        ' example 1 Mar to 1 Apr to 31 Mar.
        mtoCdt = DateAdd("m", 1, mtoCdt)
        mtoCdt = DateAdd("d", -1, mtoCdt)

        Dim fromdate1, todate1 As Date
        ' These dates are parsed from "1/month/year" text, so CDate reads them through the current
        ' culture's day/month order. The mtoCdt that the queries use is taken from todate1 here,
        ' replacing the value computed above.
        fromdate1 = CDate("1/" & Month(cdt1) & "/" & Year(cdt1))
        todate1 = CDate("1/" & Month(cdt2) & "/" & Year(cdt2))
        mtoCdt = DateAdd("m", 1, todate1)
        mtoCdt = DateAdd("d", -1, mtoCdt)

        ' Columns 0 to 3 are party, headquarter, net amount and party share. From column 4 on,
        ' each company gets an even amount column and an odd COS% column.
        With i.MSHFlexGrid1
            .set_Cols((4 + mcolsno * 2))
            ' Setting Rows to 0 clears any earlier report. The grid then gets header row 0 and a
            ' blank row 1.
            .Rows = 0
            ' AryC (per-month sums) and grdistC1 (whole-report sums) are indexed by grid column
            ' minus 4. Their even entries hold company amounts, and the extra last entry has no
            ' column.
            ReDim AryC(((mcolsno * 2))), grdistC1(((mcolsno * 2)))
            .Rows = .Rows + 2
            .set_TextMatrix(0, 0, "PARTY NAME")
            .set_ColWidth(0, 2500)
            ' Alignment 1 is left-centred and 7 is right-centred, so text columns sit left and
            ' figures sit right.
            .set_ColAlignment(0, 1)
            .set_TextMatrix(0, 1, "HQTR NAME")
            .set_ColWidth(1, 1500)
            .set_ColAlignment(1, 1)
            .set_TextMatrix(0, 2, "NET AMT")
            .set_ColWidth(2, 1500)
            .set_ColAlignment(2, 7)
            .set_TextMatrix(0, 3, "PARTY COS(%)")
            .set_ColWidth(3, 1700)
            .set_ColAlignment(3, 7)
            cellcol = 4
            For distcounter = LBound(mcompName) To UBound(mcompName)
                .set_TextMatrix(0, cellcol, mcompName(distcounter))
                .set_ColWidth(cellcol, 1500)
                .set_ColAlignment(cellcol, 7)
                .set_TextMatrix(0, cellcol + 1, "COS(%)")
                .set_ColWidth(cellcol + 1, 1000)
                .set_ColAlignment(cellcol + 1, 7)
                cellcol = cellcol + 2
            Next distcounter
            ' With one fixed column and one fixed row, the party name and the header stay visible
            ' while scrolling.
            .FixedCols = 1
            .FixedRows = 1

        End With
        ' This query returns sale amounts per month, party and company. Each line is quantity*rate
        ' - discount rounded to two places through Format and then summed. hqtrNo and CompCode are
        ' pasted in as raw IN lists, and the dates use MM/dd/yyyy inside # literals as Jet
        ' expects. The WHERE on product.company drops lines that have no product match despite the
        ' LEFT JOIN.
        strQry1 = "SELECT format(sale.invdate,'MMM-yy') as MonthNM,val(format(sale.invdate,'MM')) as MonthNo, val(format(sale.invdate,'yyyy')) as monthYear, party.pname AS PartyName, district.districtname, CompTbl.pname AS CompName, Sum(format((saledetail.quantity*saledetail.rate)-saledetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode " & " where party.partydistrict in (" & hqtrNo & ") and [product].[company] in (" & CompCode & ") and sale.invdate between #" & Format(mfromCdt, "MM/dd/yyyy") & "# and #" & Format(mtoCdt, "MM/dd/yyyy") & "# " & "GROUP BY party.pname, district.districtname, CompTbl.pname, party.pcode, format(sale.invdate,'MMM-yy'),format(sale.invdate,'MM'), format(sale.invdate,'yyyy')"
        ' This is the same query over transferout and transferoutdetail, so both sources yield
        ' identical columns for UNION ALL.
        strQry3 = "SELECT format(transferout.invdate,'MMM-yy') as MonthNM,val(format(transferout.invdate,'MM')) as MonthNo, val(format(transferout.invdate,'yyyy')) as monthYear, party.pname AS PartyName, district.districtname, CompTbl.pname AS CompName, Sum(format((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode " & " where party.partydistrict in (" & hqtrNo & ") and [product].[company] in (" & CompCode & ") and transferout.invdate between #" & Format(mfromCdt, "MM/dd/yyyy") & "# and #" & Format(mtoCdt, "MM/dd/yyyy") & "# " & "GROUP BY party.pname, district.districtname, CompTbl.pname, party.pcode, format(transferout.invdate,'MMM-yy'),format(transferout.invdate,'MM'), format(transferout.invdate,'yyyy')"

        ' This variant has no company column, so it totals each party per month across all
        ' selected companies. It feeds the row-driving recordset.
        StrQry4 = "SELECT Format(sale.invdate,'MMM-yy') AS MonthNM, Val(Format(sale.invdate,'MM')) AS MonthNo, Val(Format(sale.invdate,'yyyy')) AS monthYear, party.pname AS PartyName, district.districtname, Sum(format((saledetail.quantity*saledetail.rate)-saledetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode " & "where party.partydistrict in (" & hqtrNo & ") and [product].[company] in (" & CompCode & ") and sale.invdate between #" & Format(mfromCdt, "MM/dd/yyyy") & "# and #" & Format(mtoCdt, "MM/dd/yyyy") & "# " & "GROUP BY Format(sale.invdate,'MMM-yy'), party.pname, district.districtname, party.pcode, Format(sale.invdate,'MM'), Format(sale.invdate,'yyyy')"
        StrQryM3 = "SELECT Format(transferout.invdate,'MMM-yy') AS MonthNM, Val(Format(transferout.invdate,'MM')) AS MonthNo, Val(Format(transferout.invdate,'yyyy')) AS monthYear, party.pname AS PartyName, district.districtname, Sum(format((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount,'#0.00')) AS SaleAmt, party.pcode AS PartyCode FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN party AS CompTbl ON [product].[company] = CompTbl.pcode " & "where party.partydistrict in (" & hqtrNo & ") and [product].[company] in (" & CompCode & ") and transferout.invdate between #" & Format(mfromCdt, "MM/dd/yyyy") & "# and #" & Format(mtoCdt, "MM/dd/yyyy") & "# " & "GROUP BY Format(transferout.invdate,'MMM-yy'), party.pname, district.districtname, party.pcode, Format(transferout.invdate,'MM'), Format(transferout.invdate,'yyyy')"

        Rpttitle = "Contribution Analysis Party Vs Company"
        Dim LvStr As String = ""

        ' The outer GROUP BY re-aggregates after UNION ALL, so a party with both sales and
        ' transfers in a month becomes one row.
        strgrpby = " Group by MonthNM,MonthNo,MonthYear,PartyName,DistrictName,CompName,PartyCode "
        strgrpbym = " Group by MonthNM,MonthNo,MonthYear,PartyName,DistrictName,PartyCode "
        ' Sorting by year, then month number, then party keeps months in calendar order and each
        ' month's parties contiguous, which the month-break detection below relies on.
        strOrd3 = " order by  MonthYear,MonthNo,partyname,districtname,compname"
        strOrd3M = " order by  MonthYear,MonthNo,partyname,districtname"

        ' tblfrom 1 uses sales only and 2 uses transfers only. Any other value unions both, and
        ' the title suffix records the choice. A null district is shown as the literal 'BALNK'.
        If tblfrom = 1 Then
            strQStr3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & strQry1 & ")" & strgrpby & strOrd3
            strQStrM3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & StrQry4 & ")" & strgrpbym & strOrd3M
            LvStr = "Select monthnm,sum(SaleAmt) as SaleAmt from (" & strQry1 & ") group by monthnm"
            Rpttitle &= " [SALE]"
        ElseIf tblfrom = 2 Then
            strQStr3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & strQry3 & ")" & strgrpby & strOrd3
            strQStrM3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & StrQryM3 & ")" & strgrpbym & strOrd3M
            LvStr = "Select monthnm,sum(SaleAmt) as SaleAmt from (" & strQry3 & ") group by monthnm"
            Rpttitle &= " [TOUT]"
        Else
            strQStr3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,CompName,PartyCode,sum(SaleAmt) as SaleAmt from (" & strQry1 & " union all " & strQry3 & ")" & strgrpby & strOrd3
            strQStrM3 = "Select MonthNM,MonthNo,MonthYear,PartyName,iif(DistrictName is null,'BALNK',districtname) as districtname,PartyCode,sum(SaleAmt) as SaleAmt from (" & StrQry4 & " union all " & StrQryM3 & ")" & strgrpbym & strOrd3M
            ' LvStr gives one total per "MMM-yy" month name. It is filtered by that name for each
            ' month header.
            LvStr = "Select monthnm,sum(val(format(SaleAmt,'#0.00'))) as SaleAmt from (" & strQry1 & " union all " & strQry3 & ") group by monthnm"
            Rpttitle &= " [SALE/TOUT]"
        End If


        Rpttitle = Rpttitle & " From " & Format(mfromCdt, "MMM-yy") & " to " & Format(mtoCdt, "MMM-yy")
        myform.Label3.Text = Rpttitle
        myform.Text = "Contribution Analysis Party Vs Company"
        rsRow2 = New ADODB.Recordset
        rsRowM2 = New ADODB.Recordset
        rstempTotSaleM = New ADODB.Recordset
        OvrAllTotSaleAmt = 0
        ' The first pass sums every party-month amount into the overall total, which is the
        ' denominator for the month share in column 3. MoveFirst rewinds for the second pass,
        ' which the static cursor allows.
        rsRowM2.Open(strQStrM3, con, ADODB.CursorTypeEnum.adOpenStatic)
        Do While rsRowM2.EOF = False
            OvrAllTotSaleAmt += rsRowM2.Fields("SaleAmt").Value
            rsRowM2.MoveNext()
        Loop
        rsRowM2.MoveFirst()
        rstempTotSaleM.Open(LvStr, con, ADODB.CursorTypeEnum.adOpenStatic)
        rsRow2.Open(strQStr3, con, ADODB.CursorTypeEnum.adOpenStatic)
        ' A static cursor reports a real RecordCount. With zero rows, only the header and the
        ' blank row stay in the grid.
        aryCount = rsRowM2.RecordCount
        Dim rsnarration1 As String
        Dim rsnarration2 As String
        Dim mdisttotal As Double
        Dim iarrcounter As Long
        Dim pCounter As Long
        pCounter = 0
        If aryCount > 0 Then
            rsnarration1 = ""
            rsnarration2 = ""

            With i.MSHFlexGrid1
                ' This overall row is added before any month, so it sits at the top of the report.
                .Rows = .Rows + 2
                .set_TextMatrix((.Rows - 2), 0, "Overall Sale Amount")
                .set_TextMatrix((.Rows - 2), 2, Format(OvrAllTotSaleAmt, "#0.00"))
                .Row = (.Rows - 2)
                .Col = 0
                .CellFontBold = True
                .Col = 2
                .CellFontBold = True
                Dim ovrallMtot As Double
                ovrallMtot = 0

                ' Each record is one party in one month, in month order.
                Do While rsRowM2.EOF = False
                    pCounter = pCounter + 1
                    ' A change of month name closes the previous month and opens a header row for
                    ' the new one.
                    If rsnarration1 = "" Or rsnarration1 <> rsRowM2.Fields("monthnm").Value Then
                        If rsnarration1 <> "" Then
                            'Print Total and sub total column
                            If rsdr > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix((.Rows - 1), 0, "Group Total: " & rsdr)
                                .set_TextMatrix((.Rows - 1), 2, Format(mdisttotal, "#0.00"))
                                cellcol = 4
                                ' Stepping by 2 maps AryC index 0 to column 4, index 2 to column
                                ' 6, and so on. With mcolsno 2 the loop visits 0, 2 and 4, and the
                                ' If skips 4 because it has no column.
                                For iarrcounter = 0 To (mcolsno * 2) Step 2
                                    If iarrcounter < (mcolsno * 2) Then
                                        .set_TextMatrix((.Rows - 1), cellcol, Format(AryC(iarrcounter), "#0.00"))
                                    End If
                                    cellcol = cellcol + 2
                                Next
                                ' Even columns from 4 are amount columns, and companies with no
                                ' sales get "0.00". The COS% cells in total rows stay empty.
                                For iarrcounter = 4 To (.get_Cols() - 1)
                                    If (iarrcounter Mod 2) = 0 Then
                                        If Trim(.get_TextMatrix((.Rows - 1), iarrcounter)) = "" Then
                                            .set_TextMatrix((.Rows - 1), iarrcounter, "0.00")
                                        End If
                                    End If
                                Next

                                .Row = (.Rows - 1)
                                For iarrcounter = 0 To (.get_Cols() - 1)
                                    .Col = iarrcounter
                                    .CellFontBold = True
                                    .CellFontItalic = True
                                Next
                            End If
                        End If
                        ' The month header row takes the month total from the filtered LvStr
                        ' recordset. Its share of the overall total goes in column 3, for example
                        ' 2000 of 8000 gives 25.00.
                        rsnarration1 = rsRowM2.Fields("monthnm").Value
                        .Rows = .Rows + 1
                        .set_TextMatrix((.Rows - 1), 0, rsnarration1)
                        rsRowM3 = New ADODB.Recordset
                        rstempTotSaleM.Filter = " monthnm='" & rsRowM2.Fields("monthnm").Value & "'"
                        ' rsRowM3 refers to the same recordset as rstempTotSaleM, so the new
                        ' instance created just before is discarded and the filter applies to
                        ' both.
                        rsRowM3 = rstempTotSaleM
                        If rsRowM3.RecordCount > 0 Then
                            .set_TextMatrix((.Rows - 1), 2, Format(rsRowM3.Fields("saleamt").Value, "#0.00"))
                        End If
                        ' rssaleAmtM keeps the month total as the denominator for each party's
                        ' share in this month.
                        rssaleAmtM = Val(Format(rsRowM3.Fields("saleamt").Value, "#0.00"))
                        .set_TextMatrix((.Rows - 1), 3, Format((Val(Format(rsRowM3.Fields("saleamt").Value, "#0.00")) * 100) / OvrAllTotSaleAmt, "#0.00"))
                        ' The filter is cleared so the next month's filter starts from all rows.
                        rstempTotSaleM.Filter = ""
                        'set color for the fixed rows
                        .Row = (.Rows - 1)
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        .Col = 2
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        .Col = 3
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        ' Per-month counters are reset. ReDim without Preserve empties AryC, and
                        ' grcol counts months for the grand total decision.
                        rsdr = 0
                        mdisttotal = 0
                        grcol = grcol + 1
                        ReDim AryC(((mcolsno * 2)))
                    End If
                    ' Each party row shows its month amount and its share of the month total, for
                    ' example 500 of 2000 gives 25.00.
                    .Rows = .Rows + 1
                    .set_TextMatrix((.Rows - 1), 0, rsRowM2.Fields("partyname").Value)
                    .set_TextMatrix((.Rows - 1), 1, rsRowM2.Fields("districtname").Value)
                    .set_TextMatrix((.Rows - 1), 2, Format(rsRowM2.Fields("SaleAmt").Value, "#0.00"))
                    .set_TextMatrix((.Rows - 1), 3, Format(((rsRowM2.Fields("SaleAmt").Value * 100) / rssaleAmtM), "#0.00"))
                    rsdr = rsdr + 1
                    mdisttotal = mdisttotal + Val(Format(rsRowM2.Fields("SaleAmt").Value, "#0.00"))
                    ovrallMtot = ovrallMtot + Val(Format(rsRowM2.Fields("SaleAmt").Value, "#0.00"))
                    rsRowM = New ADODB.Recordset
                    ' Single quotes in the party name are doubled so names with apostrophes do not
                    ' break the filter expression. The month name comes from "MMM-yy" text.
                    rsRow2.Filter = " monthnm='" & rsRowM2.Fields("monthnm").Value & "' and partyname='" & Replace(rsRowM2.Fields("partyname").Value & "", "'", "''") & "'"

                    rsRowM = rsRow2
                    cellcol = 4
                    ' This walks every company row for this party and month and places it under
                    ' the matching header column.
                    Do While rsRowM.EOF = False
                        'go towards clumns
                        ' i param count number of colums
                        Dim iparam As Long
                        For iparam = 4 To (.get_Cols() - 1) Step 2
                            ''append value of rssaleamtm is in same column name convention
                            If .get_TextMatrix(0, iparam) = rsRowM.Fields("compname").Value AndAlso rsRowM.Fields("partycode").Value = rsRowM2.Fields("partycode").Value Then
                                .set_TextMatrix((.Rows - 1), iparam, Format((rsRowM.Fields("saleAmt").Value), "#0.00"))
                                If (rsRowM.Fields("saleAmt").Value) > 0 Then
                                    ' COS% is the company amount as a share of the party's month
                                    ' total. For example, 200 of 500 gives 40.00, and a zero total
                                    ' shows "0.00".
                                    .set_TextMatrix((.Rows - 1), iparam + 1, IIf(rsRowM2.Fields("SaleAmt").Value = 0, "0.00", Format((rsRowM.Fields("saleAmt").Value * 100) / rsRowM2.Fields("SaleAmt").Value, "#0.00")))
                                Else
                                    .set_TextMatrix((.Rows - 1), iparam + 1, "0.00")
                                End If
                                ' The amount is added to the month sum and the report-wide sum at
                                ' the same index. The odd entries are zeroed because COS% is never
                                ' totalled.
                                AryC(iparam - 4) = Val(AryC(iparam - 4)) + rsRowM.Fields("saleAmt").Value
                                AryC(iparam - 4 + 1) = 0
                                grdistC1(iparam - 4) = Val(grdistC1(iparam - 4)) + rsRowM.Fields("saleAmt").Value
                                grdistC1(iparam - 4 + 1) = 0
                            End If
                            cellcol = cellcol + 2
                        Next
                        rsRowM.MoveNext()
                    Loop
                    ' Clearing the filter lets the next party's filter see the whole company
                    ' recordset again.
                    rsRow2.Filter = ""
                    rsRowM2.MoveNext()
                Loop
                ' The last month's group total is written after the loop, since inside the loop
                ' totals are only emitted on a month change.
                If rsdr > 1 Then
                    .Rows = .Rows + 1
                    .set_TextMatrix((.Rows - 1), 0, "Group Total: " & rsdr)
                    .set_TextMatrix((.Rows - 1), 2, Format(mdisttotal, "#0.00"))
                    cellcol = 4

                    'Value PUT IN THE VARIABLE AND PUT IT IN THE ROW WHICH COLUMN ARE NOT HAVING TOTAL SALE AMT
                    For iarrcounter = 0 To (mcolsno * 2) Step 2
                        If iarrcounter < (mcolsno * 2) Then
                            .set_TextMatrix((.Rows - 1), cellcol, Format(AryC(iarrcounter), "#0.00"))
                        End If
                        cellcol = cellcol + 2
                    Next
                    'BLANK VALUE IN CELL GOES TO ZERO
                    For iarrcounter = 4 To (.get_Cols() - 1)
                        If (iarrcounter Mod 2) = 0 Then
                            If Trim(.get_TextMatrix((.Rows - 1), iarrcounter)) = "" Then
                                .set_TextMatrix((.Rows - 1), iarrcounter, "0.00")
                            End If
                        End If
                    Next

                    .Row = (.Rows - 1)
                    For iarrcounter = 0 To (.get_Cols() - 1)
                        .Col = iarrcounter
                        .CellFontBold = True
                        .CellFontItalic = True
                    Next
                End If
                ' A grand total is written only when more than one month was reported. It uses
                ' ovrallMtot and grdistC1, which are summed across all months.
                If grcol > 1 Then
                    ' Adding three rows and writing to Rows - 2 leaves a blank row before and
                    ' after the grand total.
                    .Rows = .Rows + 3
                    .set_TextMatrix((.Rows - 2), 0, "Grand Total")
                    .set_TextMatrix((.Rows - 2), 2, Format(ovrallMtot, "#0.00"))
                    cellcol = 4
                    For iarrcounter = 0 To (mcolsno * 2) Step 2
                        If iarrcounter < (mcolsno * 2) Then
                            .set_TextMatrix((.Rows - 2), cellcol, Format(grdistC1(iarrcounter), "#0.00"))
                        End If
                        cellcol = cellcol + 2
                    Next
                    For iarrcounter = 4 To (.get_Cols() - 1)
                        If (iarrcounter Mod 2) = 0 Then
                            If Trim(.get_TextMatrix((.Rows - 2), iarrcounter)) = "" Then
                                .set_TextMatrix((.Rows - 2), iarrcounter, "0.00")
                            End If
                        End If
                    Next
                    .Row = (.Rows - 2)
                    For iarrcounter = 0 To (.get_Cols() - 1)
                        .Col = iarrcounter
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                    Next
                End If
            End With
        End If
        ''///////////////////// THE GRID COLUMN CALCULATION ARE DONE /////////////////////////////////////
        ''////////////////// cell normal /////////////////////////////////////////////////////////
        With i.MSHFlexGrid1
            ' The current cell is moved to column 0, row 2, the first row after the header and
            ' overall row.
            .Col = 0
            .Row = 2
        End With
        ''//////////////////fianl closing condition ////////////////////////////////////////
        If rsRow2.State = 1 Then
            rsRow2.Close()
        End If
        If rsRowM2.State = 1 Then
            rsRowM2.Close()
        End If
        If rstempTotSaleM.State = 1 Then
            rstempTotSaleM.Close()
        End If

        ' The form is shown only after the grid is filled.
        i.Show()
        ''//////////////////// close connection /////////////////////////////////
        If con.State = 1 Then
            con.Close()
        End If
        i = Nothing
    End Sub

End Class
