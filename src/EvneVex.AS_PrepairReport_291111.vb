' Builds a root activity report in a form's hierarchical flex grid, with one row per headquarters
' district and, when grouped, one block per company. Each row shows party count, active parties,
' bill count, bills per active party, total amount and amount per bill, taken from sale invoices,
' transfer-out invoices or both. Jet SQL strings are built from the company list, the district
' list and the date range, and opened as static ADODB recordsets on one shared connection. The sub
' then walks the row list and filters the other recordsets by district name for each row. In
' grouped mode the per-row figures come from AS_GetResult_291111 instead, and total rows are added
' when the company changes and after the last row.
Imports ADODB
Imports MSHierarchicalFlexGridLib

Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. CompCode and
    ''' Hqtr are pasted straight into SQL IN lists, so each must be a comma-separated list that is
    ''' valid in SQL. cdt1 and cdt2 bound the invoice dates inclusively through BETWEEN. FromData
    ''' picks the data source, isGroup adds the company level, and loginoperator is passed only to
    ''' the user log.
    ''' </summary>
    Sub AS_PrepairReport_291111(ByVal myform As Object, ByVal constring As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal CompCode As String, ByVal Hqtr As String, ByVal FromData As Integer, ByVal isGroup As Boolean, ByVal loginoperator As String)
        ' From here on every runtime error is skipped and execution moves to the next statement. A
        ' failing field read therefore leaves its cell or total unchanged instead of stopping the
        ' report. Err is consulted only once, after the recordsets are opened.
        On Error Resume Next
        Dim RptMode
        Dim i As New clsPmsErrorLog

        ' All four recordsets share this one connection, which is closed at the end, on the
        ' open-failure path and on the progress-cancel path.
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim StrSQL, StrSQL1, StrSql2 As String
        Dim subSQL1, subSQL2 As String
        Dim strGroupCols, strOrderBy As String
        Dim StrCompSQL, StrPartySQL, StrAmtSQL As String
        ' The Tot variables hold the current company's subtotals and the GrandTot variables the
        ' whole report. The names do not match the columns: NoOfBillTot sums ACTIVE PARTY,
        ' SaleAmtTot sums NO OF BILL and SaleAmtGrTot sums TOT SALE AMT. The total rows use them
        ' in that sense.
        Dim NoOfPartyTot As Double
        Dim NoOfBillTot As Double
        Dim SaleAmtTot As Double
        Dim AvgBillTot As Double
        Dim SaleAmtGrTot As Double
        Dim AvgAmtTot As Double
        Dim NoOfPartyGrandTot As Double
        Dim NoOfBillGrandTot As Double
        Dim SaleAmtGrandTot As Double
        Dim AvgBillGrandTot As Double
        Dim TotAmtGrandTot As Double
        Dim AvgAmtGrandTot As Double
        Dim PrevCompany, rptHqtr As String
        Dim x As Integer
        Dim r As Integer
        Dim Itm As Integer
        Dim cRecAff As Integer
        ' SRNO counts every district row written in the report. SRNOTot counts only the rows in
        ' the current company block and is reset at each company change.
        Dim SRNO As Double, SRNOTot As Double
        Dim lngPos As Long

        Dim rsComp As New ADODB.Recordset
        Dim rsParty As New ADODB.Recordset
        Dim rsPartySale As New ADODB.Recordset
        Dim rsPartyTout As New ADODB.Recordset

        StrSQL = ""
        StrSQL1 = ""
        subSQL1 = ""
        subSQL2 = ""
        StrSql2 = ""
        rptHqtr = ""

        If RptMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "|| Root Activity Report (Special Report) ||"

        ' Rebuilds Label3's font with the same face and size but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The title prefix is still empty at this point; the label is rewritten once FromData has
        ' chosen the report kind.
        myform.Label3.Text = rptHqtr & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            With .MSHFlexGrid1
                ' Seven columns; row 0 receives the headings and is made the fixed row after all
                ' data rows have been added.
                .set_Cols(7)
                ' Setting Rows to zero discards anything left in the grid from an earlier run
                ' before the heading row is added back.
                .Rows = 0
                .Rows = .Rows + 1
                .set_TextMatrix(.Rows - 1, 0, "COMPANY / HQtr NAME")
                .set_ColWidth(0, 2200)
                .set_ColAlignment(0, AlignmentSettings.flexAlignLeftCenter)
                .set_ColAlignmentFixed(0, AlignmentSettings.flexAlignLeftCenter)

                .set_TextMatrix(.Rows - 1, 1, "NO OF PARTY")
                .set_ColWidth(1, 1500)
                .set_ColAlignment(1, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(1, AlignmentSettings.flexAlignRightCenter)

                .set_TextMatrix(.Rows - 1, 2, "ACTIVE PARTY")
                .set_ColWidth(2, 1600)
                .set_ColAlignment(2, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(2, AlignmentSettings.flexAlignRightCenter)

                .set_TextMatrix(.Rows - 1, 3, "NO OF BILL")
                .set_ColWidth(3, 1500)
                .set_ColAlignment(3, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(3, AlignmentSettings.flexAlignRightCenter)

                .set_TextMatrix(.Rows - 1, 4, "APS AVG BILL")
                .set_ColWidth(4, 1800)
                .set_ColAlignment(4, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(4, AlignmentSettings.flexAlignRightCenter)

                .set_TextMatrix(.Rows - 1, 5, "TOT SALE AMT")
                .set_ColWidth(5, 1600)
                .set_ColAlignment(5, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(5, AlignmentSettings.flexAlignRightCenter)

                .set_TextMatrix(.Rows - 1, 6, "AVG BILL AMT")
                .set_ColWidth(6, 1600)
                .set_ColAlignment(6, AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(6, AlignmentSettings.flexAlignRightCenter)

                ' Grouped mode leaves an empty row 1 under the headings, which is why the final
                ' selection goes to row 2 rather than row 1.
                If isGroup = True Then
                    .Rows = .Rows + 1
                End If

                ' Grouping adds the company columns to the DISTINCT list, so a district used by
                ' two companies yields two rows. Ordering by company keeps each company's rows
                ' together, which the change test in the loop depends on.
                If isGroup = True Then
                    strGroupCols = " companyname,companycode, "
                    strOrderBy = " order by companyname,hqtrname "
                Else
                    strGroupCols = ""
                    strOrderBy = " order by hqtrname "
                End If

                Dim SQLSale1, SQLTout1 As String

                ' Lists the distinct company and district pairs that have at least one sale line
                ' in the range. The query uses Jet syntax: iif for null handling and
                ' #month/day/year# date literals. A missing district name becomes 'BLANK' and a
                ' missing number becomes 0, the same substitution the other queries make.
                SQLSale1 = " SELECT DISTINCT " & _
                                "Compx.pname AS CompanyName, " & _
                                "Compx.pcode AS CompanyCode," & _
                                "iif(district.districtname is null,'BLANK',district.districtname) as HQTRName," & _
                                "IIF(district.districtno IS NULL,0,district.districtno) as HQTRCode " & _
                            "FROM (party Compx " & _
                                "RIGHT OUTER JOIN (district " & _
                                    "RIGHT OUTER JOIN (party PartyTbl " & _
                                        "RIGHT OUTER JOIN ((product " & _
                                            "RIGHT OUTER JOIN  saledetail " & _
                                                "ON [product].[pno1] = saledetail.pno1) " & _
                                            "RIGHT OUTER JOIN sale " & _
                                                "ON saledetail.invno = sale.invno) " & _
                                            "ON PartyTbl.pcode = sale.pcode) " & _
                                        "ON district.districtno = PartyTbl.partydistrict) " & _
                                    "ON Compx.pcode = [product].[company]) " & _
                            "WHERE ([product].[company] IN (" & CompCode & ")) " & _
                            "and partytbl.partydistrict in (" & Hqtr & ") " & _
                            "and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                            "and #" & Format(cdt2, "MM/dd/yyyy") & "#"

                ' Same pairs as the sale query, taken from the transfer-out header and detail
                ' tables.
                SQLTout1 = " SELECT DISTINCT " & _
                                "Compx.pname AS CompanyName, " & _
                                "Compx.pcode AS CompanyCode," & _
                                "iif(district.districtname is null,'BLANK',district.districtname) as HQTRName," & _
                                "IIF(district.districtno IS NULL,0,district.districtno) as HQTRCode " & _
                            "FROM (party Compx " & _
                                "RIGHT OUTER JOIN (district " & _
                                    "RIGHT OUTER JOIN (party PartyTbl " & _
                                        "RIGHT OUTER JOIN ((product " & _
                                            "RIGHT OUTER JOIN  transferoutdetail " & _
                                                "ON [product].[pno1] = transferoutdetail.pno1) " & _
                                            "RIGHT OUTER JOIN transferout " & _
                                                "ON transferoutdetail.invno = transferout.invno) " & _
                                            "ON PartyTbl.pcode = transferout.pcode) " & _
                                        "ON district.districtno = PartyTbl.partydistrict) " & _
                                    "ON Compx.pcode = [product].[company]) " & _
                            "WHERE ([product].[company] IN (" & CompCode & ")) " & _
                            "and partytbl.partydistrict in (" & Hqtr & ") " & _
                            "and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                            "and #" & Format(cdt2, "MM/dd/yyyy") & "#"

                ' Produces one row per party that has sale invoices in the district list and date
                ' range. An invoice qualifies when any of its lines is a product of a listed
                ' company, and TotInv counts the qualifying invoices. After filtering by district,
                ' RecordCount gives active parties and the sum of TotInv gives bills.
                StrSQL = " SELECT DISTINCT sale.pcode, party.pname, party.status, " & _
                            "iif(district.districtname is null,'BLANK',district.districtname) AS districtname, " & _
                            "COUNT(sale.invno) AS TotInv " & _
                            "FROM ((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) " & _
                            "LEFT OUTER JOIN district ON party.partydistrict = district.districtno) " & _
                            "WHERE (sale.invno IN ( " & _
                            "SELECT DISTINCT saledetail.invno " & _
                            "FROM (saledetail INNER JOIN product " & _
                            "ON saledetail.pno1 = [product].[pno1]) " & _
                            "WHERE ([product].[company] IN (" & CompCode & ")))) " & _
                            "AND (party.partydistrict IN (" & Hqtr & ")) and  sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                            "and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                            "GROUP BY sale.pcode, party.pname, party.status, district.districtname"
                ' Transfer-out counterpart of the party query, with one row per party and TotInv
                ' as the number of qualifying transfer-out invoices.
                StrSQL1 = " SELECT DISTINCT transferout.pcode, party.pname, party.status, " & _
                            "iif(district.districtname is null,'BLANK',district.districtname) AS districtname, " & _
                            "COUNT(transferout.invno) AS TotInv " & _
                            "FROM ((transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) " & _
                            "LEFT OUTER JOIN district ON party.partydistrict = district.districtno) " & _
                            "WHERE (transferout.invno IN ( " & _
                            "SELECT DISTINCT transferoutdetail.invno " & _
                            "FROM (transferoutdetail INNER JOIN product " & _
                            "ON transferoutdetail.pno1 = [product].[pno1]) " & _
                            "WHERE ([product].[company] IN (" & CompCode & ")))) " & _
                            "AND (party.partydistrict IN (" & Hqtr & ")) and  transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                            "and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                            "GROUP BY transferout.pcode, party.pname, party.status, district.districtname"

                ' Sums quantity times rate per district, counting only lines whose product belongs
                ' to a listed company. An invoice with 2 x 50 from a listed company and 1 x 30
                ' from another adds 100, although the whole invoice still counts as one bill.
                subSQL1 = " SELECT SUM(saledetail.quantity * saledetail.rate) AS totAmt, " & _
                "iif(district.districtname is null,'BLANK',district.districtname) AS districtname, " & _
                "iif(district.districtno Is Null, 0, district.districtnO) As districtno " & _
                "FROM (((((sale LEFT OUTER JOIN saledetail " & _
                "ON sale.invno = saledetail.invno) " & _
                "LEFT OUTER JOIN product " & _
                "ON saledetail.pno1 = [product].[pno1]) " & _
                "LEFT OUTER JOIN party CompanyTbl " & _
                "ON [product].[company] = CompanyTbl.pcode) " & _
                "LEFT OUTER JOIN party PartyTbl " & _
                "ON sale.pcode = PartyTbl.pcode) " & _
                "LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) " & _
                "where [product].[company] in (" & CompCode & ") " & _
                "and partyTbl.partydistrict in (" & Hqtr & ") " & _
                "and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
                "and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                "GROUP BY district.districtname,district.districtno"

                ' Transfer-out counterpart of the amount query, with the same per-line company
                ' restriction and district grouping.
                subSQL2 = " SELECT SUM(transferoutdetail.quantity * transferoutdetail.rate) AS totAmt, " & _
               "iif(district.districtname is null,'BLANK',district.districtname) AS districtname, " & _
               "iif(district.districtno Is Null, 0, district.districtno) As districtno " & _
               "FROM (((((transferout LEFT OUTER JOIN transferoutdetail " & _
               "ON transferout.invno = transferoutdetail.invno) " & _
               "LEFT OUTER JOIN product " & _
               "ON transferoutdetail.pno1 = [product].[pno1]) " & _
               "LEFT OUTER JOIN party CompanyTbl " & _
               "ON [product].[company] = CompanyTbl.pcode) " & _
               "LEFT OUTER JOIN party PartyTbl " & _
               "ON transferout.pcode = PartyTbl.pcode) " & _
               "LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) " & _
               "where [product].[company] in (" & CompCode & ") " & _
               "and partyTbl.partydistrict in (" & Hqtr & ") " & _
               "and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# " & _
               "and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
               "GROUP BY district.districtname,district.districtno"

                ' Counts parties with accounttype 1 per district across the whole party table,
                ' with no company, district or date condition. Parties without a district fall
                ' under 'BLANK'. This is the NO OF PARTY column.
                StrSql2 = "SELECT iif(district.districtname IS NULL, 'BLANK', district.districtname) AS districtname, COUNT(party.pcode) AS TotParty " & _
                      "FROM (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict) " & _
                      "Where (party.accounttype = 1) " & _
                      "GROUP BY district.districtname"

                ' FromData 1 reads sales only and 2 reads transfer-outs only. Any other value
                ' merges both sources and titles the report as a coverage report.
                If FromData = 1 Then
                    StrCompSQL = "select distinct " & strGroupCols & " hqtrname,hqtrcode from (" & SQLSale1 & ")" & strOrderBy
                    StrPartySQL = StrSQL
                    StrAmtSQL = subSQL1
                    rptHqtr = "Root Activity Report [Sale] "
                ElseIf FromData = 2 Then
                    StrCompSQL = "select distinct " & strGroupCols & " hqtrname,hqtrcode from (" & SQLTout1 & ")" & strOrderBy
                    StrPartySQL = StrSQL1
                    StrAmtSQL = subSQL2
                    rptHqtr = "Root Activity Report (Tout)"
                Else
                    ' UNION removes duplicates, so a company and district pair present in both
                    ' sources gives a single report row.
                    StrCompSQL = "select distinct " & strGroupCols & " hqtrname,hqtrcode from (" & SQLSale1 & " union " & SQLTout1 & ")" & strOrderBy

                    ' UNION ALL keeps a party's sale row and transfer-out row, and the outer GROUP
                    ' BY adds them. A party with 3 sale invoices and 2 transfer-out invoices ends
                    ' up as one row with totInv 5, so it still counts as one active party.
                    StrPartySQL = "Select pcode,pname,status,districtname,sum(totInv) as totInv from (" & StrSQL & " union all " & StrSQL1 & ") group by pcode,pname,status,districtname"
                    ' The district amounts are merged the same way; a district with 1000 in sales
                    ' and 250 in transfer-outs gets one row with totAmt 1250.
                    StrAmtSQL = "Select districtname,districtno,sum(totAmt) as totAmt from (" & subSQL1 & " union all " & subSQL2 & ") group by districtname,districtno"
                    rptHqtr = "Root Coverage Report (Sale/Tout)"
                End If
                ' Replaces the provisional label text with the title chosen for this FromData
                ' value plus the date range.
                myform.Label3.Text = rptHqtr & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                rsComp = Nothing
                rsComp = New ADODB.Recordset
                ' Err is cleared just before the opens, so the check after them reports only a
                ' failure raised while opening these recordsets.
                Err.Clear()
                ' The static cursor is what lets the loop use RecordCount, AbsolutePosition and
                ' Filter on these recordsets.
                rsComp.Open(StrCompSQL, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rsPartySale = Nothing
                rsPartySale = New ADODB.Recordset
                rsPartySale.Open(StrPartySQL, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rsPartyTout = Nothing
                rsPartyTout = New ADODB.Recordset
                ' Despite its name, rsPartyTout holds the per-district amount query chosen above,
                ' for sales, transfer-outs or both.
                rsPartyTout.Open(StrAmtSQL, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rsParty = Nothing
                rsParty = New ADODB.Recordset
                rsParty.Open(StrSql2, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' On failure the error text is shown, the connection is closed and the sub
                ' returns, leaving the grid with its headings only.
                If Err.Number <> 0 Then
                    MsgBox(Err.Description)
                    ' State 1 is adStateOpen.
                    If cn.State = 1 Then cn.Close()
                    Exit Sub
                End If

                NoOfPartyTot = 0
                NoOfBillTot = 0
                SaleAmtTot = 0
                AvgBillTot = 0
                SaleAmtGrTot = 0
                AvgAmtTot = 0
                NoOfPartyGrandTot = 0
                NoOfBillGrandTot = 0
                SaleAmtGrandTot = 0
                AvgBillGrandTot = 0
                TotAmtGrandTot = 0
                AvgAmtGrandTot = 0
                SRNO = 0
                SRNOTot = 0
                r = 0


                ' With no company and district pairs, the loop and all total rows are skipped; the
                ' empty row added further down keeps the grid valid.
                If rsComp.RecordCount > 0 Then
                    PrevCompany = ""
                    While rsComp.EOF = False
                        ' AbsolutePosition starts at 1, so the first record creates the progress
                        ' entry and each later record polls it.
                        x = rsComp.AbsolutePosition

                        lngPos = x

                        Dim cDescription, cProcessDesc As String

                        cDescription = "Root Activity Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(lngPos) = 1 Then
                            ' Itm is the progress handle used by the polling below and by
                            ' pmsCloseProcess at the end.
                            Itm = pmsSetProcess("Please Wait !!! Preparing Report.....", cDescription)
                        Else
                            ' When the status call returns True, all recordsets and the connection
                            ' are closed and the sub returns at once. Rows already written stay in
                            ' the grid, with no total rows and no user log entry.
                            If pmsProcessStatus(Itm, "") = True Then
                                rsComp.Close()
                                rsPartySale.Close()
                                rsPartyTout.Close()
                                rsParty.Close()
                                cn.Close()
                                Exit Sub
                            End If
                        End If
                        cProcessDesc = "Gathering Information....."


                        If isGroup = True Then
                            ' A company block starts on the first row, where PrevCompany is empty,
                            ' and whenever companyname differs from the previous row's.
                            If PrevCompany = "" Or PrevCompany <> rsComp.Fields("companyname").Value Then
                                ' A subtotal is written only when the finished company had more
                                ' than one district row. On the very first row SRNOTot is 0, so
                                ' nothing is written.
                                If SRNOTot > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "GROUP TOTAL : " & SRNOTot)
                                    .set_TextMatrix(.Rows - 1, 1, CStr(NoOfPartyTot))
                                    .set_TextMatrix(.Rows - 1, 2, CStr(NoOfBillTot))
                                    .set_TextMatrix(.Rows - 1, 3, CStr(SaleAmtTot))
                                    ' Column 4 is recomputed from the subtotals rather than by
                                    ' adding row averages. For rows with 3 and 5 active parties
                                    ' and 12 and 20 bills it gives 32 / 8 = 4.00. Column 6
                                    ' likewise divides the amount by the bills, so 6400 / 32 =
                                    ' 200.00.
                                    .set_TextMatrix(.Rows - 1, 4, Format(SaleAmtTot / NoOfBillTot, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 5, Format(SaleAmtGrTot, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(SaleAmtGrTot / SaleAmtTot, "#0.00"))

                                    ' CellFontBold acts on the current cell only, so the loop
                                    ' moves Col across the row to bold each cell.
                                    .Row = .Rows - 1
                                    For r = 0 To .get_Cols() - 1
                                        .Col = r
                                        .CellFontBold = True
                                    Next
                                End If

                                ' The company header row fills only column 0, which is highlighted
                                ' in yellow and bold.
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsComp.Fields("companyname").Value)
                                PrevCompany = rsComp.Fields("companyname").Value
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True


                                ' Only the company subtotals restart here; the grand totals keep
                                ' accumulating across companies.
                                NoOfPartyTot = 0
                                NoOfBillTot = 0
                                SaleAmtTot = 0
                                AvgBillTot = 0
                                SaleAmtGrTot = 0
                                AvgAmtTot = 0
                                SRNOTot = 0
                                ' cRecAff counts company blocks, and the grouped grand total is
                                ' written only when there is more than one.
                                cRecAff = cRecAff + 1

                            End If
                        End If

                        ' Each record adds one district row, which in grouped mode falls under its
                        ' company header.
                        .Rows = .Rows + 1

                        ' The queries already turn a missing district name into 'BLANK', so this
                        ' name matches the districtname values the filters below compare against.
                        If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                            .set_TextMatrix(.Rows - 1, 0, rsComp.Fields("HqtrName").Value)
                        End If

                        If isGroup = False Then

                            Dim rsall As New ADODB.Recordset
                            Dim lngTotInv As Long
                            If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                                ' Single quotes in the name are doubled so the filter string stays
                                ' valid: a name A'B becomes 'A''B'.
                                StrSQL = " districtname=" & "'" & Replace(CStr(rsComp.Fields("HqtrName").Value), "'", "''") & "'"
                                rsParty.Filter = StrSQL
                            End If
                            ' rsall is a second reference to the same recordset, so it sees the
                            ' filter just applied.
                            rsall = rsParty

                            ' rsParty has one row per district name, so the filtered first row
                            ' carries that district's party count.
                            .set_TextMatrix(.Rows - 1, 1, rsall.Fields("TotParty").Value)
                            NoOfPartyTot = NoOfPartyTot + rsall.Fields("TotParty").Value
                            NoOfPartyGrandTot = NoOfPartyGrandTot + rsall.Fields("TotParty").Value


                            StrSQL = ""
                            ' Any filter left by a previous row is cleared before the new one is
                            ' applied.
                            rsPartySale.Filter = ""
                            If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                                StrSQL = " districtname=" & "'" & Replace(CStr(rsComp.Fields("HqtrName").Value), "'", "''") & "'"
                                rsPartySale.Filter = StrSQL
                            End If
                            rsall = rsPartySale
                            ' Each filtered row is one party with qualifying invoices in this
                            ' district, so the row count is the active party count.
                            .set_TextMatrix(.Rows - 1, 2, CStr(rsPartySale.RecordCount))
                            NoOfBillTot = NoOfBillTot + rsPartySale.RecordCount
                            NoOfBillGrandTot = NoOfBillGrandTot + rsPartySale.RecordCount
                            StrSQL = ""
                            rsPartySale.Filter = ""
                            If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                                StrSQL = " districtname=" & "'" & Replace(CStr(rsComp.Fields("HqtrName").Value), "'", "''") & "'"
                                lngTotInv = 0
                                rsPartySale.Filter = StrSQL
                                rsall = rsPartySale
                                ' Walks the filtered party rows and adds their invoice counts.
                                ' Parties with 4, 5 and 3 invoices give 12 bills.
                                Do While rsall.EOF = False
                                    lngTotInv = lngTotInv + rsall.Fields("totInv").Value
                                    rsall.MoveNext()
                                Loop
                            End If
                            .set_TextMatrix(.Rows - 1, 3, lngTotInv)
                            SaleAmtTot = SaleAmtTot + lngTotInv
                            SaleAmtGrandTot = SaleAmtGrandTot + lngTotInv

                            ' Active parties are read back from column 2 of this row; 12 bills
                            ' across 3 active parties gives 4.00. With no active parties the cell
                            ' gets 0 instead of a division.
                            If Val(.get_TextMatrix(.Rows - 1, 2)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 4, Format(lngTotInv / Val(.get_TextMatrix(.Rows - 1, 2)), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 4, 0)
                            End If
                            AvgBillTot = AvgBillTot + Val(.get_TextMatrix(.Rows - 1, 4))
                            AvgBillGrandTot = AvgBillGrandTot + Val(.get_TextMatrix(.Rows - 1, 4))

                            StrSQL = ""
                            rsPartySale.Filter = ""
                            If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                                StrSQL = " districtname=" & "'" & Replace(CStr(rsComp.Fields("HqtrName").Value), "'", "''") & "'"
                                rsPartyTout.Filter = StrSQL
                            End If
                            rsall = rsPartyTout
                            ' totAmt is the amount for this district, shown with two decimals.
                            .set_TextMatrix(.Rows - 1, 5, Format(rsall.Fields("totAmt").Value, "#0.00"))
                            SaleAmtGrTot = SaleAmtGrTot + rsall.Fields("totAmt").Value
                            TotAmtGrandTot = TotAmtGrandTot + rsall.Fields("totAmt").Value

                            ' Amount per bill divides column 5 by column 3, so 6000.00 over 12
                            ' bills gives 500.00; with no bills the cell gets 0.
                            If Val(.get_TextMatrix(.Rows - 1, 3)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 6, Format(Val(.get_TextMatrix(.Rows - 1, 5)) / Val(.get_TextMatrix(.Rows - 1, 3)), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 6, 0)
                            End If
                            AvgAmtTot = AvgAmtTot + Val(.get_TextMatrix(.Rows - 1, 6))
                            AvgAmtGrandTot = AvgAmtGrandTot + Val(.get_TextMatrix(.Rows - 1, 6))

                            ' The amount filter is cleared so the recordset is unfiltered again
                            ' before the next row.
                            rsPartyTout.Filter = ""

                        Else

                            Dim strCom As String = ""
                            ' In grouped mode the per-company figures come from
                            ' AS_GetResult_291111 as one colon-separated string. Field 0 fills
                            ' ACTIVE PARTY, field 2 fills NO OF BILL and field 1 fills TOT SALE
                            ' AMT.
                            strCom = AS_GetResult_291111(constring, rsComp.Fields("CompanyCode").Value, rsComp.Fields("hqtrcode").Value, FromData)
                            ' Starts from the 'BLANK' district so the filter still targets a
                            ' district row when the name is null.
                            Dim strFilter As String = " districtname='BLANK'"
                            If IsDBNull(rsComp.Fields("HqtrName").Value) = False Then
                                strFilter = " districtname=" & "'" & Replace(CStr(rsComp.Fields("hqtrname").Value), "'", "''") & "'"
                            End If
                            Dim rsall As New Recordset
                            rsParty.Filter = strFilter
                            rsall = rsParty

                            Dim str() As String
                            str = Split(strCom, ":")

                            ' rsParty has no company dimension, so a district that appears under
                            ' two companies shows the same party count in both blocks.
                            .set_TextMatrix(.Rows - 1, 1, rsall.Fields("totParty").Value)
                            NoOfPartyTot = NoOfPartyTot + rsParty.Fields("TotParty").Value
                            NoOfPartyGrandTot = NoOfPartyGrandTot + rsParty.Fields("TotParty").Value
                            .set_TextMatrix(.Rows - 1, 2, str(0))
                            NoOfBillTot = NoOfBillTot + Val(str(0))
                            NoOfBillGrandTot = NoOfBillGrandTot + Val(str(0))
                            .set_TextMatrix(.Rows - 1, 3, str(2))
                            SaleAmtTot = SaleAmtTot + Val(str(2))
                            SaleAmtGrandTot = SaleAmtGrandTot + Val(str(2))

                            ' Column 4 is written only when the bill count is positive, dividing
                            ' bills by active parties. Otherwise the cell stays empty, and Val
                            ' reads it as 0 when adding to the totals.
                            If Val(str(2)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 4, Format(Val(.get_TextMatrix(.Rows - 1, 3)) / str(0), "#0.00"))
                            End If
                            AvgBillTot = AvgBillTot + Val(.get_TextMatrix(.Rows - 1, 4))
                            AvgBillGrandTot = AvgBillGrandTot + Val(.get_TextMatrix(.Rows - 1, 4))
                            .set_TextMatrix(.Rows - 1, 5, Format(Val(str(1)), "#0.00"))
                            SaleAmtGrTot = SaleAmtGrTot + Val(str(1))
                            TotAmtGrandTot = TotAmtGrandTot + Val(str(1))
                            ' Amount per bill is computed exactly as in the ungrouped branch, from
                            ' columns 5 and 3 of this row.
                            If Val(.get_TextMatrix(.Rows - 1, 3)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 6, Format(Val(.get_TextMatrix(.Rows - 1, 5)) / Val(.get_TextMatrix(.Rows - 1, 3)), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 6, 0)
                            End If
                            AvgAmtTot = AvgAmtTot + Val(.get_TextMatrix(.Rows - 1, 6))
                            AvgAmtGrandTot = AvgAmtGrandTot + Val(.get_TextMatrix(.Rows - 1, 6))
                        End If

                        ' Both counters advance once per district row; SRNOTot drives the subtotal
                        ' test and SRNO the ungrouped grand total test.
                        SRNOTot = SRNOTot + 1
                        SRNO = SRNO + 1
                        rsComp.MoveNext()

                    End While
                    ' The last company never meets a company change inside the loop, so its
                    ' subtotal is written here under the same more-than-one-row rule.
                    If isGroup = True Then
                        If SRNOTot > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "GROUP TOTAL : " & SRNOTot)
                            .set_TextMatrix(.Rows - 1, 1, CStr(NoOfPartyTot))
                            .set_TextMatrix(.Rows - 1, 2, CStr(NoOfBillTot))
                            .set_TextMatrix(.Rows - 1, 3, CStr(SaleAmtTot))
                            .set_TextMatrix(.Rows - 1, 4, Format(SaleAmtTot / NoOfBillTot, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 5, Format(SaleAmtGrTot, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 6, Format(SaleAmtGrTot / SaleAmtTot, "#0.00"))
                            .Row = .Rows - 1
                            For r = 0 To .get_Cols() - 1
                                .Col = r
                                .CellFontBold = True
                            Next
                        End If
                        ' Adding three rows and writing into the middle one leaves a blank row
                        ' above and below the grand total. Its averages are again recomputed from
                        ' the grand sums.
                        If cRecAff > 1 Then
                            .Rows = .Rows + 3
                            .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & cRecAff)
                            .set_TextMatrix(.Rows - 2, 1, CStr(NoOfPartyGrandTot))
                            .set_TextMatrix(.Rows - 2, 2, CStr(NoOfBillGrandTot))
                            .set_TextMatrix(.Rows - 2, 3, CStr(SaleAmtGrandTot))
                            .set_TextMatrix(.Rows - 2, 4, Format(SaleAmtGrandTot / NoOfBillGrandTot, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(TotAmtGrandTot, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(TotAmtGrandTot / SaleAmtGrandTot, "#0.00"))
                            .Row = .Rows - 2
                            For r = 0 To .get_Cols() - 1
                                .Col = r
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next
                        End If
                    Else
                        ' Without grouping, the grand total appears only when more than one
                        ' district row was written. Its layout matches the grouped one.
                        If SRNO > 1 Then
                            .Rows = .Rows + 3
                            .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & SRNO)

                            .set_TextMatrix(.Rows - 2, 1, CStr(NoOfPartyGrandTot))
                            .set_TextMatrix(.Rows - 2, 2, CStr(NoOfBillGrandTot))
                            .set_TextMatrix(.Rows - 2, 3, CStr(SaleAmtGrandTot))
                            .set_TextMatrix(.Rows - 2, 4, Format(SaleAmtGrandTot / NoOfBillGrandTot, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(TotAmtGrandTot, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(TotAmtGrandTot / SaleAmtGrandTot, "#0.00"))

                            .Row = .Rows - 2
                            For r = 0 To .get_Cols() - 1
                                .Col = r
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next

                        End If
                    End If
                End If

                ' The three filtered recordsets are closed here; rsComp stays open until after the
                ' user log is written.
                If IsNothing(rsPartySale) = False Then
                    If rsPartySale.State = ObjectStateEnum.adStateOpen Then rsPartySale.Close()
                    rsPartySale = Nothing
                End If

                If IsNothing(rsPartyTout) = False Then
                    If rsPartyTout.State = ObjectStateEnum.adStateOpen Then rsPartyTout.Close()
                    rsPartyTout = Nothing
                End If

                If IsNothing(rsParty) = False Then
                    If rsParty.State = ObjectStateEnum.adStateOpen Then rsParty.Close()
                    rsParty = Nothing
                End If

                ' When only the heading row exists, an empty row is added so the grid still has a
                ' row below the fixed heading once FixedRows is set.
                If .Rows = 1 Then
                    .Rows = .Rows + 1
                End If

                .FixedRows = 1

                .Col = 1

                ' Row 2 is the first company header in grouped mode, after the heading and the
                ' blank row; otherwise row 1 is the first district.
                If isGroup = True Then
                    .Row = 2
                Else
                    .Row = 1
                End If

            End With

            ' Logs the form title and at most the first 200 characters of the report label for the
            ' operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)

            ' Closes the progress entry opened on the first record.
            pmsCloseProcess(Itm)

            If Not IsNothing(rsComp) Then
                If rsComp.State = ObjectStateEnum.adStateOpen Then rsComp.Close()
                rsComp = Nothing
            End If
        End With

        cn.Close()
        rsComp = Nothing
        rsPartySale = Nothing
        rsPartyTout = Nothing
        rsParty = Nothing
        GC.Collect()
    End Sub

End Class
