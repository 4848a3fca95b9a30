' Builds a per-headquarter coverage report in a flex grid on the passed form, from an Access-style
' database opened through ADODB with the given connection string. Four recordsets are opened up
' front. One lists the headquarters to show, one gives per-party invoice counts, one gives
' per-district sale amounts, and one gives per-district party totals. The main loop walks the
' headquarters list in order and, for each row, filters the other recordsets by district name to
' fill columns. Running totals are kept per company group and for the whole report, then written
' as bold total rows. FromData picks sales, transfer-outs or both, and isGroup adds company
' grouping with subtotals.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Diagnostics
Imports Microsoft.VisualBasic.FileIO

Partial Public Class EvneVex


    ''' <summary>
    ''' cdt1 and cdt2 bound the invoice dates inclusively, and CompCode and Hqtr are pasted directly
    ''' inside SQL IN (...) lists, so they must arrive as ready comma-separated value lists. myform
    ''' is late-bound, so MSHFlexGrid1, Label3 and Text are resolved only at run time.
    ''' </summary>
    Private Sub AS_PrepairReport_291111_g170318(ByVal myform As Object, ByVal constring As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal CompCode As String, ByVal Hqtr As String, ByVal FromData As Integer, ByVal isGroup As Boolean, ByVal loginoperator As String)

        ' From here on a failing statement is skipped and execution continues with the next one;
        ' the only explicit error check is the one after the recordsets are opened.
        On Error Resume Next

        Dim xCnn As New ADODB.Connection
        Dim xsql As String
        Dim xsql1 As String
        Dim xsql2 As String
        Dim Rc As ADODB.Recordset
        Dim Rc1 As ADODB.Recordset
        Dim Rc2 As ADODB.Recordset
        Dim Rc3 As ADODB.Recordset
        Dim g As Integer
        Dim k As Integer
        Dim wmiscstr As String
        Dim msg As String
        Dim tmpstr As String
        Dim districtname As String
        Dim rcCP As ADODB.Recordset
        Dim strfltrdisname As String

        ''make connection with database
        xCnn.Open(constring)

        ''clear flex grid
        myform.mshflexgrid1.rows = 0
        ' Emptying rows and columns first discards any earlier report before the header row is
        ' rebuilt below.
        myform.mshflexgrid1.set_cols(0)

        With myform
            Dim strCaption As String = ""

            With .MSHFlexGrid1
                ' Seven columns are used, in this order: headquarter name, total parties, active
                ' parties, bill count, bills per active party, total amount, and amount per bill.
                .set_Cols(7)
                .Rows = 0
                .Rows = .Rows + 1
                .set_TextMatrix(.Rows - 1, 0, "HQTR NAME")
                .set_ColWidth(0, 2500)
                .set_ColAlignment(0, 1)
                .set_TextMatrix(.Rows - 1, 1, "NO OF PARTY")
                .set_ColWidth(1, 1500)
                .set_ColAlignment(1, 7)
                .set_TextMatrix(.Rows - 1, 2, "ACTIVE PARTY")
                .set_ColWidth(2, 1600)
                .set_ColAlignment(2, 7)
                .set_TextMatrix(.Rows - 1, 3, "NO OF BILL")
                .set_ColWidth(3, 1500)
                .set_ColAlignment(3, 7)
                .set_TextMatrix(.Rows - 1, 4, "AP'S AVG BILL")
                .set_ColWidth(4, 1600)
                .set_ColAlignment(4, 7)
                .set_TextMatrix(.Rows - 1, 5, "TOT SALE AMT")
                .set_ColWidth(5, 1600)
                .set_ColAlignment(5, 7)
                .set_TextMatrix(.Rows - 1, 6, "AVG BILL AMT")
                .set_ColWidth(6, 1600)
                .set_ColAlignment(6, 7)

                ' In grouped mode a blank row sits between the header and the first company row;
                ' that is why the final selection below picks row 2 instead of row 1.
                If isGroup = True Then
                    .Rows = .Rows + 1
                End If

                Dim rcSumParty1 As String = ""
                Dim rcSumParty2 As String = ""
                Dim rcSumAmt1 As String = ""
                Dim rcSumAmt2 As String = ""

                Dim rcPartyStatus As String = ""

                Dim grpClause1 As String
                Dim grpClause2 As String

                Dim rcSumParty As String
                Dim rcSumAmt As String

                ' Adding company name and code to the select list, and sorting by company first,
                ' keeps all headquarters of one company contiguous; the company-break logic in the
                ' loop depends on that ordering.
                If isGroup = True Then
                    grpClause1 = " companyname,companycode, "
                    grpClause2 = " order by companyname,hqtrname "
                Else
                    grpClause1 = ""
                    grpClause2 = " order by hqtrname "
                End If

                ''sale data
                xsql1 = " SELECT DISTINCT Compx.pname AS CompanyName, Compx.pcode AS CompanyCode,iif(district.districtname is null,'BLANK',district.districtname) as HQTRName,IIF(district.districtno IS NULL,0,district.districtno) as HQTRCode " & _
                    "FROM (party Compx RIGHT OUTER JOIN (district RIGHT OUTER JOIN (party PartyTbl RIGHT OUTER JOIN ((product RIGHT OUTER JOIN  saledetail ON [product].[pno1] = saledetail.pno1) RIGHT OUTER JOIN sale ON saledetail.invno = sale.invno) ON PartyTbl.pcode = sale.pcode) ON district.districtno = PartyTbl.partydistrict) ON Compx.pcode = [product].[company]) " & _
                    "WHERE ([product].[company] IN (" & CompCode & ")) and partytbl.partydistrict in (" & Hqtr & ") and " & _
                    "sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"

                'transferoutdata
                xsql2 = " SELECT DISTINCT Compx.pname AS CompanyName, Compx.pcode AS CompanyCode,iif(district.districtname is null,'BLANK',district.districtname) as HQTRName,IIF(district.districtno IS NULL,0,district.districtno) as HQTRCode " & _
                    "FROM (party Compx RIGHT OUTER JOIN (district RIGHT OUTER JOIN (party PartyTbl RIGHT OUTER JOIN ((product RIGHT OUTER JOIN  transferoutdetail ON [product].[pno1] = transferoutdetail.pno1) RIGHT OUTER JOIN transferout ON transferoutdetail.invno = transferout.invno) ON PartyTbl.pcode = transferout.pcode) ON district.districtno = PartyTbl.partydistrict) ON Compx.pcode = [product].[company]) " & _
                    "WHERE ([product].[company] IN (" & CompCode & ")) and partytbl.partydistrict in (" & Hqtr & ") and " & _
                    "transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"

                ' Gives one row per party for sale invoices dated in range, in the selected
                ' districts, that contain at least one line of a selected company's product, with
                ' TotInv as that party's invoice count. Dates are written as month-first #...#
                ' literals, which is the Jet/Access SQL date syntax. Missing district names become
                ' 'BLANK' here and in every other query, so the district-name filters applied
                ' later still match for parties without a district.
                rcPartyStatus = " SELECT DISTINCT sale.pcode, party.pname, party.status, iif(district.districtname is null,'BLANK',district.districtname) AS districtname, COUNT(sale.invno) AS TotInv " & _
                    "FROM ((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN district ON party.partydistrict = district.districtno) " & _
                    "WHERE (sale.invno IN ( SELECT DISTINCT saledetail.invno FROM (saledetail INNER JOIN product ON saledetail.pno1 = [product].[pno1]) WHERE ([product].[company] IN (" & CompCode & ")))) AND (party.partydistrict IN (" & Hqtr & ")) and " & _
                    " sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY sale.pcode, party.pname, party.status, district.districtname"

                ' Same shape as the sale party query above, but built over transferout and
                ' transferoutdetail so the two can be combined row for row.
                rcSumParty1 = " SELECT DISTINCT transferout.pcode, party.pname, party.status, iif(district.districtname is null,'BLANK',district.districtname) AS districtname, COUNT(transferout.invno) AS TotInv " & _
                    "FROM ((transferout LEFT OUTER JOIN party ON transferout.pcode = party.pcode) LEFT OUTER JOIN district ON party.partydistrict = district.districtno) " & _
                    "WHERE (transferout.invno IN ( SELECT DISTINCT transferoutdetail.invno FROM (transferoutdetail INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) WHERE ([product].[company] IN (" & CompCode & ")))) AND (party.partydistrict IN (" & Hqtr & ")) and " & _
                    " transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY transferout.pcode, party.pname, party.status, district.districtname"

                ''sales data
                rcSumAmt1 = " SELECT SUM(saledetail.quantity * saledetail.rate) AS totAmt, iif(district.districtname is null,'BLANK',district.districtname) AS districtname, iif(district.districtno Is Null, 0, district.districtnO) As districtno" & _
                    " FROM (((((sale LEFT OUTER JOIN saledetail ON sale.invno = saledetail.invno) LEFT OUTER JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT OUTER JOIN party CompanyTbl ON [product].[company] = CompanyTbl.pcode) LEFT OUTER JOIN party PartyTbl ON sale.pcode = PartyTbl.pcode) LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) where [product].[company] in (" & CompCode & ") and partyTbl.partydistrict in (" & Hqtr & ")" & " and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname,district.districtno"

                ''transeferoutdatavalue
                rcSumAmt2 = " SELECT SUM(transferoutdetail.quantity * transferoutdetail.rate) AS totAmt, iif(district.districtname is null,'BLANK',district.districtname) AS districtname, iif(district.districtno Is Null, 0, district.districtno) As districtno" & _
                    " FROM (((((transferout LEFT OUTER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT OUTER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT OUTER JOIN party CompanyTbl ON [product].[company] = CompanyTbl.pcode) LEFT OUTER JOIN party PartyTbl ON transferout.pcode = PartyTbl.pcode) LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) where [product].[company] in (" & CompCode & ") and partyTbl.partydistrict in (" & Hqtr & ")" & " and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "GROUP BY district.districtname,district.districtno"

                'total parties per district
                rcSumParty2 = "SELECT iif(district.districtname IS NULL, 'BLANK', district.districtname) AS districtname, COUNT(party.pcode) AS TotParty" & _
                    " FROM (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict) Where (party.accounttype = 1) GROUP BY district.districtname"

                'Only Sales Data
                If FromData = 1 Then

                    ' Sales only: the headquarter list is the distinct company/district pairs from
                    ' the sale query, which keeps only sale rows whose product company and party
                    ' district fall in the selected lists and whose date falls in range.
                    xsql = "select distinct " & grpClause1 & " hqtrname,hqtrcode from (" & xsql1 & ")" & grpClause2
                    rcSumParty = rcPartyStatus
                    rcSumAmt = rcSumAmt1
                    strCaption = "Root Coverage Report (Sale)"

                ElseIf FromData = 2 Then

                    ' Transfer-outs only: the same three roles are filled from the transferout
                    ' versions of the queries.
                    xsql = "select distinct " & grpClause1 & " hqtrname,hqtrcode from (" & xsql2 & ")" & grpClause2
                    rcSumParty = rcSumParty1
                    rcSumAmt = rcSumAmt2
                    strCaption = "Root Coverage Report (Tout)"

                Else

                    ' Both sources: UNION removes duplicates, so a headquarter that has both sales
                    ' and transfers still appears once in the list.
                    xsql = "select distinct " & grpClause1 & " hqtrname,hqtrcode from (" & xsql1 & " union " & xsql2 & ")" & grpClause2
                    ' UNION ALL is needed before regrouping. A party with 2 sales and 2 transfers
                    ' yields two identical rows ending in 2, and plain UNION would keep only one
                    ' of them, giving 2 instead of 4 after the sum.
                    rcSumParty = "Select pcode,pname,status,districtname,sum(totInv) as totInv from (" & rcPartyStatus & " union all " & rcSumParty1 & ") group by pcode,pname,status,districtname"
                    ' Per-district amounts from both sources are added together, so a district
                    ' with 1000 in sales and 250 in transfers shows 1250.
                    rcSumAmt = "Select districtname,districtno,sum(totAmt) as totAmt from (" & rcSumAmt1 & " union all " & rcSumAmt2 & ") group by districtname,districtno"

                    strCaption = "Root Coverage Report (Sale/Tout)"

                End If

                Rc = New ADODB.Recordset
                Rc1 = New ADODB.Recordset
                Rc2 = New ADODB.Recordset
                Rc3 = New ADODB.Recordset

                ' Clearing first means the check below reflects only errors raised by these four
                ' Open calls.
                Err.Clear()
                ' Static cursors give a real RecordCount and support Filter, and both are used in
                ' the loop below.
                Rc.Open(xsql, xCnn, ADODB.CursorTypeEnum.adOpenStatic)
                Rc1.Open(rcSumParty, xCnn, ADODB.CursorTypeEnum.adOpenStatic)
                Rc2.Open(rcSumAmt, xCnn, ADODB.CursorTypeEnum.adOpenStatic)
                Rc3.Open(rcSumParty2, xCnn, ADODB.CursorTypeEnum.adOpenStatic)
                ' On any open failure the message is shown, the connection is closed, and the grid
                ' is left with only its header row.
                If Err.Number <> 0 Then
                    MsgBox(Err.Description)
                    If xCnn.State = ADODB.ObjectStateEnum.adStateOpen Then xCnn.Close()
                    Exit Sub
                End If

                Dim strqryResult As String
                Dim sum1 As Long
                ' The H-prefixed values, together with TotSaleAmt and RowCount, accumulate over
                ' one company group and are reset at each company break.
                Dim HTotParty As Double
                Dim HNOBill As Double
                Dim HNOBill1 As Double
                Dim HAvgBill1 As Double
                Dim TotSaleAmt As Double
                Dim HAvgSaleAmt As Double
                Dim TotParty As Double
                ' The Sum- values, together with TotParty, accumulate over the whole report and
                ' feed the grand-total row.
                Dim SumNOBill As Double
                Dim SumNOBill1 As Double
                Dim SumAvgBill1 As Double
                Dim SumTotSaleAmt As Double
                Dim SumAvgSaleAmt1 As Double
                ' GrandTotRow1 counts company groups, while GrandTotRow counts headquarter rows;
                ' each one decides whether a grand total is printed in its own mode.
                Dim GrandTotRow1 As Double
                Dim GrandTotRow As Double
                Dim RowCount As Double
                Dim ColCount As Integer

                ' With no headquarters matched, nothing is added and the grid keeps only the
                ' header, plus the padding row added after this block.
                If Rc.RecordCount > 0 Then
                    tmpstr = ""

                    While Not Rc.EOF
                        g = Rc.AbsolutePosition
                        k = g
                        msg = "SALES MAN WISE ROOT ACTIVITY REPORT " & cdt1 & " To " & cdt2
                        wmiscstr = "Gathering Information....."

                        If isGroup = True Then
                            ' A change in company name marks a group break; the first record also
                            ' triggers it because tmpstr starts empty.
                            If tmpstr = "" Or tmpstr <> Rc.Fields("companyname").Value Then

                                ' A subtotal is written only when the group just finished had more
                                ' than one headquarter row, since a single row would only repeat
                                ' itself.
                                If RowCount > 1 Then
                                    .Rows = .Rows + 1

                                    .set_TextMatrix(.Rows - 1, 0, "Group Total: " & RowCount)
                                    .set_TextMatrix(.Rows - 1, 1, CStr(HTotParty))
                                    .set_TextMatrix(.Rows - 1, 2, CStr(HNOBill))
                                    .set_TextMatrix(.Rows - 1, 3, CStr(HNOBill1))
                                    ' Group ratios come from the summed counts rather than from
                                    ' averaging the per-row ratios. For example, rows of (2
                                    ' active, 8 bills) and (3 active, 3 bills) give 11/5 = 2.20,
                                    ' not (4 + 1)/2.
                                    .set_TextMatrix(.Rows - 1, 4, Format(HNOBill1 / HNOBill, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 5, Format(TotSaleAmt, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(TotSaleAmt / HNOBill1, "#0.00"))

                                    .Row = .Rows - 1

                                    For ColCount = 0 To .get_Cols() - 1
                                        .Col = ColCount
                                        .CellFontBold = True
                                    Next

                                End If

                                ' The company header row has only its name cell filled, shown in
                                ' bold on a yellow background.
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, Rc.Fields("companyname").Value)
                                tmpstr = Rc.Fields("companyname").Value
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True

                                ' Group accumulators restart here, so the subtotal covers only the
                                ' headquarters that follow this header.
                                HTotParty = 0
                                HNOBill = 0
                                HNOBill1 = 0
                                HAvgBill1 = 0
                                TotSaleAmt = 0
                                HAvgSaleAmt = 0
                                RowCount = 0
                                GrandTotRow1 = GrandTotRow1 + 1

                            End If
                        End If
                        ' One grid row is added per headquarter record, in both grouped and
                        ' ungrouped mode.
                        .Rows = .Rows + 1

                        'populate hqtr name
                        If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                            .set_TextMatrix(.Rows - 1, 0, Rc.Fields("HqtrName").Value)
                        End If

                        ' Ungrouped mode fills every column from the preloaded recordsets by
                        ' filtering them on the headquarter name; no further queries run per row.
                        If isGroup = False Then
                            rcCP = New ADODB.Recordset

                            'total party
                            If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                                ' Single quotes in the name are doubled, so a district named
                                ' O'Brien becomes the filter districtname='O''Brien'.
                                strfltrdisname = " districtname='" & Replace(Rc.Fields("HqtrName").Value, "'", "''") & "'"
                                Rc3.Filter = strfltrdisname
                            End If

                            rcCP = Rc3
                            ' The party total comes from the first record Rc3 shows under the
                            ' filter. That query counts parties with accounttype 1 in the
                            ' district, without regard to company or dates.
                            .set_TextMatrix(.Rows - 1, 1, rcCP.Fields("TotParty").Value)
                            HTotParty = HTotParty + rcCP.Fields("TotParty").Value
                            TotParty = TotParty + rcCP.Fields("TotParty").Value

                            'active party
                            strfltrdisname = ""
                            ' Clearing and then reapplying the filter moves the cursor back to the
                            ' first matching record.
                            Rc1.Filter = ""

                            If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                                strfltrdisname = " districtname='" & Replace(Rc.Fields("HqtrName").Value, "'", "''") & "'"
                                Rc1.Filter = strfltrdisname
                            End If

                            rcCP = Rc1
                            ' Each Rc1 record is one party with qualifying invoices, so the
                            ' filtered record count is the number of active parties.
                            .set_TextMatrix(.Rows - 1, 2, CStr(rcCP.RecordCount))

                            HNOBill = HNOBill + rcCP.RecordCount
                            SumNOBill = SumNOBill + rcCP.RecordCount

                            'No of Bill
                            strfltrdisname = ""
                            ' The filter is reapplied here because the bill-count loop must start
                            ' from the first matching party.
                            Rc1.Filter = ""
                            If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                                strfltrdisname = " districtname='" & Replace(Rc.Fields("HqtrName").Value, "'", "''") & "'"
                                sum1 = 0
                                Rc1.Filter = strfltrdisname
                                rcCP = Rc1
                                ' This loop leaves Rc1 at EOF; the next row's filter reset
                                ' repositions it.
                                While rcCP.EOF = False

                                    sum1 = sum1 + rcCP.Fields("totInv").Value

                                    rcCP.MoveNext()
                                End While
                            End If


                            .set_TextMatrix(.Rows - 1, 3, sum1)
                            HNOBill1 = HNOBill1 + sum1
                            SumNOBill1 = SumNOBill1 + sum1

                            ' Bills per active party is read back from the grid cells; with no
                            ' active parties, 0 is written to avoid dividing by zero.
                            If Val(.get_TextMatrix(.Rows - 1, 2)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 4, Format(sum1 / Val(.get_TextMatrix(.Rows - 1, 2)), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 4, 0)
                            End If

                            HAvgBill1 = HAvgBill1 + Val(.get_TextMatrix(.Rows - 1, 4))
                            SumAvgBill1 = SumAvgBill1 + Val(.get_TextMatrix(.Rows - 1, 4))

                            'Total Sale Amount
                            strfltrdisname = ""
                            Rc1.Filter = ""

                            If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                                strfltrdisname = " districtname='" & Replace(Rc.Fields("HqtrName").Value, "'", "''") & "'"
                                Rc2.Filter = strfltrdisname
                            End If

                            rcCP = Rc2
                            ' The amount sums quantity times rate over lines of the selected
                            ' companies only, while the bill count covers whole invoices that
                            ' contain any such line.
                            .set_TextMatrix(.Rows - 1, 5, Format(rcCP.Fields("totAmt").Value, "#0.00"))

                            TotSaleAmt = TotSaleAmt + rcCP.Fields("totAmt").Value
                            SumTotSaleAmt = SumTotSaleAmt + rcCP.Fields("totAmt").Value

                            'average bill amount
                            If Val(.get_TextMatrix(.Rows - 1, 3)) > 0 Then
                                ' Amount per bill divides column 5 by column 3 as shown in the
                                ' grid. For example, 1200.00 over 8 bills gives 150.00, and 0
                                ' bills gives 0.
                                .set_TextMatrix(.Rows - 1, 6, Format(Val(.get_TextMatrix(.Rows - 1, 5)) / Val(.get_TextMatrix(.Rows - 1, 3)), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 6, 0)
                            End If

                            HAvgSaleAmt = HAvgSaleAmt + Val(.get_TextMatrix(.Rows - 1, 6))
                            SumAvgSaleAmt1 = SumAvgSaleAmt1 + Val(.get_TextMatrix(.Rows - 1, 6))
                            ' Rc2 is unfiltered again so the next headquarter starts from the full
                            ' set of district totals.
                            Rc2.Filter = ""

                        Else

                            strqryResult = ""
                            ' Grouped mode asks AS_GetResult_291111 for each company and
                            ' headquarter pair and splits the returned text on colons. Piece 0
                            ' fills the active-party column, piece 2 fills the bill column, and
                            ' piece 1 fills the amount column.
                            strqryResult = AS_GetResult_291111(constring, Rc.Fields("CompanyCode").Value, Rc.Fields("hqtrcode").Value, FromData)

                            If IsDBNull(Rc.Fields("HqtrName").Value) = False Then
                                districtname = " districtname='" & Replace(Rc.Fields("hqtrname").Value, "'", "''") & "'"
                            End If

                            Dim rcAmt As New ADODB.Recordset
                            ' districtname is only reassigned when the name is present, so
                            ' otherwise the previous row's filter text is reused.
                            Rc3.Filter = districtname
                            rcAmt = Rc3

                            Dim strQry() As String
                            strQry = Split(strqryResult, ":")

                            'Populate No Of party
                            .set_TextMatrix(.Rows - 1, 1, rcAmt.Fields("totParty").Value)
                            HTotParty = HTotParty + rcAmt.Fields("TotParty").Value
                            TotParty = TotParty + rcAmt.Fields("TotParty").Value

                            'Populate No Of Bill:
                            .set_TextMatrix(.Rows - 1, 2, strQry(0))
                            ' Val turns the text pieces into numbers; a non-numeric or empty piece
                            ' counts as 0.
                            HNOBill = HNOBill + Val(strQry(0))
                            SumNOBill = SumNOBill + Val(strQry(0))

                            'Populate No Of Bill1:
                            .set_TextMatrix(.Rows - 1, 3, strQry(2))
                            ' Piece 2 is taken as the bill count for this company and headquarter
                            ' pair.
                            HNOBill1 = HNOBill1 + Val(strQry(2))
                            SumNOBill1 = SumNOBill1 + Val(strQry(2))

                            'Average Bill1
                            If Val(strQry(2)) > 0 Then
                                ' Column 4 is written only when the bill count is positive; the
                                ' division uses piece 0, the active-party count.
                                .set_TextMatrix(.Rows - 1, 4, Format(Val(.get_TextMatrix(.Rows - 1, 3)) / strQry(0), "#0.00"))
                            End If

                            HAvgBill1 = HAvgBill1 + Val(.get_TextMatrix(.Rows - 1, 4))
                            SumAvgBill1 = SumAvgBill1 + Val(.get_TextMatrix(.Rows - 1, 4))

                            'Populate Total Sale Amount
                            .set_TextMatrix(.Rows - 1, 5, Format(Val(strQry(1)), "#0.00"))
                            ' Piece 1 is the amount, which is formatted to two decimals in the
                            ' grid and added as a number to both totals.
                            TotSaleAmt = TotSaleAmt + Val(strQry(1))
                            SumTotSaleAmt = SumTotSaleAmt + Val(strQry(1))

                            'Populate Avarage Bill Amount
                            If Val(.get_TextMatrix(.Rows - 1, 3)) > 0 Then
                                .set_TextMatrix(.Rows - 1, 6, Format((Val(.get_TextMatrix(.Rows - 1, 5))) / (Val(.get_TextMatrix(.Rows - 1, 3))), "#0.00"))
                            Else
                                .set_TextMatrix(.Rows - 1, 6, 0)
                            End If

                            HAvgSaleAmt = HAvgSaleAmt + Val(.get_TextMatrix(.Rows - 1, 6))
                            SumAvgSaleAmt1 = SumAvgSaleAmt1 + Val(.get_TextMatrix(.Rows - 1, 6))

                        End If

                        ' Both counters advance once per headquarter row. RowCount is zeroed at
                        ' each company break, while GrandTotRow runs for the whole report.
                        RowCount = RowCount + 1
                        GrandTotRow = GrandTotRow + 1

                        Rc.MoveNext()
                    End While

                    ' The last company group has no following break to flush it, so its subtotal
                    ' is written here under the same more-than-one-row rule.
                    If isGroup = True Then
                        If RowCount > 1 Then
                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 0, "Group Total: " & RowCount)
                            .set_TextMatrix(.Rows - 1, 1, CStr(HTotParty))
                            .set_TextMatrix(.Rows - 1, 2, CStr(HNOBill))
                            .set_TextMatrix(.Rows - 1, 3, CStr(HNOBill1))
                            .set_TextMatrix(.Rows - 1, 4, Format(HNOBill1 / HNOBill, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 5, Format(TotSaleAmt, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 6, Format(TotSaleAmt / HNOBill1, "#0.00"))

                            .Row = .Rows - 1
                            For ColCount = 0 To .get_Cols() - 1
                                .Col = ColCount
                                .CellFontBold = True
                            Next
                        End If

                        ' The grand total appears only when more than one company group was
                        ' listed. Its ratios use the report-wide sums in the same way as the group
                        ' rows.
                        If GrandTotRow1 > 1 Then

                            ' Adding three rows and writing to the middle one leaves a blank row
                            ' before and after the yellow grand-total row.
                            .Rows = .Rows + 3

                            .set_TextMatrix(.Rows - 2, 0, "Grand Total: " & GrandTotRow1)
                            .set_TextMatrix(.Rows - 2, 1, CStr(TotParty))
                            .set_TextMatrix(.Rows - 2, 2, CStr(SumNOBill))
                            .set_TextMatrix(.Rows - 2, 3, CStr(SumNOBill1))
                            .set_TextMatrix(.Rows - 2, 4, Format(SumNOBill1 / SumNOBill, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(SumTotSaleAmt, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(SumTotSaleAmt / SumNOBill1, "#0.00"))

                            .Row = .Rows - 2
                            For ColCount = 0 To .get_Cols() - 1
                                .Col = ColCount
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next

                        End If
                    Else
                        ' In ungrouped mode the grand total appears only when more than one
                        ' headquarter row was written.
                        If GrandTotRow > 1 Then
                            .Rows = .Rows + 3

                            .set_TextMatrix(.Rows - 2, 0, "Grand Total: " & GrandTotRow)
                            .set_TextMatrix(.Rows - 2, 1, CStr(TotParty))
                            .set_TextMatrix(.Rows - 2, 2, CStr(SumNOBill))
                            .set_TextMatrix(.Rows - 2, 3, CStr(SumNOBill1))
                            .set_TextMatrix(.Rows - 2, 4, Format(SumNOBill1 / SumNOBill, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 5, Format(SumTotSaleAmt, "#0.00"))
                            .set_TextMatrix(.Rows - 2, 6, Format(SumTotSaleAmt / SumNOBill1, "#0.00"))

                            .Row = .Rows - 2
                            For ColCount = 0 To .get_Cols() - 1
                                .Col = ColCount
                                .CellFontBold = True
                                .CellBackColor = Color.Yellow
                            Next

                        End If
                    End If
                End If


                ' When only the header exists, an empty row is added so that a scrollable row
                ' remains below the single fixed header row.
                If .Rows = 1 Then
                    .Rows = .Rows + 1
                End If


                ' Freezing the first column and the header row keeps the headquarter names and
                ' column titles visible while scrolling.
                .FixedCols = 1
                .FixedRows = 1
                .Col = 1

                ' The initial selection is the first data row, which is row 2 in grouped mode
                ' because of the blank spacer row.
                If isGroup = True Then
                    .Row = 2
                Else
                    .Row = 1
                End If

            End With


            ' The connection is closed once all grid work is done; the recordsets were already
            ' read into the grid.
            If xCnn.State = ADODB.ObjectStateEnum.adStateOpen Then
                xCnn.Close()
            End If

            'set the form caption
            .Text = strCaption

            ' The label repeats the caption, adds [Grouped] when grouping is on, and shows the
            ' date range as day/month/two-digit year.
            .Label3.Text = strCaption & " " & IIf(isGroup = True, "[Grouped]", "") & _
                " from " & Format(cdt1, "dd/MM/yy") & " to " & Format(cdt2, "dd/MM/yy")

        End With

    End Sub
End Class
