' Builds a remarks report that lists records from up to six document types for chosen parties over
' a date range. It first settles the date range, falling back to the company year when no dates
' are given. It then shows the SK_FrmCusparty selector filled by Sk_LoadCusparty and reads the
' ticked document types from its MSHFlexGrid1 and the ticked parties from its MSHFlexGrid2. From
' these it builds one UNION query over sale, Transferout, Pack, Purchase, Transferin and Challan,
' where each row carries the party, a prefixed number, the date, the gross and the remarks. The
' query, party list and dates are pushed as a new DispRecord entry, handed to
' Sk_RemarksReport_160510 for display, and the stack is returned in retval11.
Imports EvneVex.clsPmsErrorLog
Imports EvneVex.SK_ModCusparty
Imports EvneVex.SK_ModGlobal
Partial Public Class EvneVex

    Function Sk_RemarksReport_160510_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error skips only the failing statement and carries on, so a bad field read
        ' or a failed query does not stop the report; it just leaves that value unset.
        On Error Resume Next
        Dim counti As Object
        Dim i As Object
        Dim ErrLog As New clsPmsErrorLog
        Dim MkCon1 As New ADODB.Connection
        MkCon1.Open(constring)

        ' The target form's grid and captions are cleared first, so they stay empty even if the
        ' user cancels the date dialog or the selector later.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.label3.text = ""
        myForm.text = ""

        Dim yearfromx As Date
        Dim gbOpTRca3yearfromcusparty As Date
        Dim rs As New ADODB.Recordset
        Dim paitems As String, citems As String, pitems As String, CityNicknameTag As String, cityque As String, cityques As String, cityquer3 As String, cityquer3s As String, hotbusinessabbr As String
        Dim gOpstring As String
        Dim areque As String, stateque As String
        Dim hotbusiness As Integer, CatItemsCause As Integer
        Dim citemsis As Integer, cpitems As Integer
        Dim citemsset As String, ant As String, employeetype As Integer
        Dim cdt3 As Date, cdt4 As Date, cdt5 As Date, cdt6 As Date, cdt1s As Date, cdt2s As Date, cdt3s As Date
        Dim NumNodes As Object
        Dim pitemset As String
        Dim pitemcause As String, acitemcause As String, acitemcauses As String, acattnickname As String, acitemcauser3 As String, acitemcauser3s As String
        Dim citemcause As String, pcitemcause As String, areused As String, stateused As String
        Dim pcitemcauses As String, attnick As String
        Dim pitems1 As String, pitemyeardates As String
        Dim ans As String, rpt As String, rptname As String, rpttype As String, chk As String
        Dim Combocitypartyname As String, Combocityparty As Integer, Combocitypartys As String
        Dim repdate1 As String, repdate2 As String
        Dim leadgroupbyitems As String, attgroupbyitems As String, itemvalue As String, itemvalues As String
        Dim cularea As String, curstate As String
        Dim pcitems As String
        Dim InvoiceTypeCause As String
        Dim WhereCitiesItemCond As String
        Dim lblprefix As String
        Dim selectstring As String, colwidth As String, colabr As String, partyquery As String, partyheading As String, partywidth As String, partyabr As String, thiswhere As String

        Dim tablenamei As String
        Dim tablecoloi As String
        Dim havingcoli As String
        Dim groupbycoli As String
        Dim groupbyi As String
        Dim SaleReportWord, ToutReportWord, PurchaseReportWord, TinReportWord As String

        Dim InvnoWord As String
        Dim tablenamej As String
        Dim tablenamej1 As String
        Dim tablenamej2 As String
        Dim tablenamej3 As String
        Dim tablenamej4 As String
        Dim tablenamej5 As String
        Dim tablenamej6 As String
        Dim tablenamej7 As String

        Dim whereconj As String
        Dim tablecoloj As String
        Dim havingcolj As String
        Dim groupbycolj As String

        Dim whereconj1 As String
        Dim tablecoloj1 As String
        Dim havingcolj1 As String
        Dim groupbycolj1 As String

        Dim whereconj2 As String
        Dim tablecoloj2 As String
        Dim havingcolj2 As String
        Dim groupbycolj2 As String

        Dim whereconj3 As String
        Dim tablecoloj3 As String
        Dim havingcolj3 As String
        Dim groupbycolj3 As String

        Dim whereconj4 As String
        Dim tablecoloj4 As String
        Dim havingcolj4 As String
        Dim groupbycolj4 As String

        Dim whereconj5 As String
        Dim tablecoloj5 As String
        Dim havingcolj5 As String
        Dim groupbycolj5 As String

        Dim whereconj6 As String
        Dim tablecoloj6 As String
        Dim havingcolj6 As String
        Dim groupbycolj6 As String

        Dim groupbyj As String
        Dim havingj As String
        Dim orderbyj As String

        Dim billamountj As String

        Dim whereconsi As String
        Dim whereconsi1 As String
        Dim whereconsi2 As String
        Dim whereconsi3 As String
        Dim whereconsi4 As String
        Dim whereconsi5 As String
        Dim whereconsi6 As String

        Dim billamountor As String

        Dim lblp As String
        Dim lblto As String

        Dim whereconsi2o1 As String
        Dim whereconsi2o2 As String
        Dim whereconsi2o3 As String
        Dim whereconsi2o4 As String
        Dim whereconsi2o5 As String
        Dim whereconsi2o6 As String

        Dim whereconsiicat As String

        Dim repdatecon, repdateconj1, repdateconj2, repdateconj3, repdateconj4, repdateconj5, repdateconj6 As String

        Dim itemsetnot As String
        Dim itemcausenot As String
        Dim inss As String


        Dim partyoption As String

        Dim linkoutcause, linkincause, linkpackcause, linkpurchasecause, linktincause, linkchallancause As String

        Dim prvw As String

        Dim putprvw As String
        Dim grossprvw As String
        Dim totalcolprvw As String

        Dim putdate As String

        Dim totalcolset As String

        Dim exepurchasecause As String
        Dim SC As String

        Dim MEPAceshipcause As String, totalcol As String
        Dim totalcolnam As String, totalcolnome As String

        Dim popcolvalues As String
        'variables for passing Window catex hide columns
        Dim passinghidecolvalues As String
        Dim newpassinghidecolvalues As String

        Dim cj As Object = myForm


        cdt1 = cddt1
        cdt2 = cddt2
        Dim rsinv As ADODB.Recordset

        ' When UseReportDateUniv is False, the company table is opened so that its yearfrom and
        ' yearto can stand in for missing bounds. When it is True, only the date dialog is
        ' offered, and only if a bound is missing.
        If UseReportDateUniv = False Then
            rsinv = New ADODB.Recordset
            gOpstring = "SELECT yearfrom, yearto,prefix From company"
            rsinv.Open(gOpstring, MkCon1, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date equals #12:00:00 AM#, so a bound that was never filled in fails this
            ' test and the company's yearfrom and yearto are used for both bounds.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or _
                Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsinv.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsinv.Fields("yearto").Value
                cdt1.AddDays(1)
                yearfromx = rsinv.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsinv.Close()

            ' A return of 5 from the date dialog ends the report here; the connection is closed
            ' before leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then MkCon1.Close() : Exit Function
        Else
            'cdt1 value is inheritated from code above
            'cdt2 value is inheritated from code above
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or _
                Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then MkCon1.Close() : Exit Function
            End If
        End If

        ' The dates are written month first because they go into #...# date literals in the
        ' queries below. For example, 1 April 2016 becomes 04/01/2016.
        repdate1 = Format(cdt1, "MM/dd/yyyy")
        repdate2 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        ' The six comma-separated entries are the document-type choices. The checks further down
        ' read rows 1 to 6 of MSHFlexGrid1 in this same order: sale, transfer-out, pack, purchase,
        ' transfer-in, challan.
        pitems = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,PACKING,PURCHASE,TRANSFERIN,CHALLAN"
        selectstring = "SELECT"
        colwidth = "3000"
        colabr = "1"
        ' Every party name is offered, sorted by name. Column 2 of MSHFlexGrid2 is read later as
        ' the name matched against Party.Pname.
        partyquery = "Select Party.PNAME AS [PARTY NAME] From Party Order By Party.Pname"
        partyheading = "PARTY NAME"
        partywidth = "3500"
        partyabr = "1"
        rptname = "Select Invoice Type / Party Wise Report"

        Sk_LoadCusparty(pitems, 1, _
                        selectstring, colwidth, colabr, 1,
                        MkCon1, 1, "", "", _
                        partyquery, 0, thiswhere, _
                        partywidth, partyabr, 1, MkCon1, "", _
                        0, "", "", "", 0, Nothing, _
                        "", 0, "", "", _
                        "", 0, Nothing, "", _
                        0, 0, 0, 0, 0, _
                        0, 0, False, rptname, "", "", False)

        ' A ticked reject box closes the connection and skips the whole report. The function then
        ' ends without a Return and yields Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MkCon1.Close()
        Else
            ' The data loops start at row 1, so a row count of 1 means the grid holds no choices
            ' beyond row 0, and there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then MkCon1.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then MkCon1.Close() : Exit Function

            ' SC becomes 5 as soon as any party row has 1 in column 1. It stays 0 when none is
            ' ticked, which the next loop treats as "take every party".
            SC = 0

            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then

                    SC = 5
                    Exit For

                End If
            Next

            ' Names are quoted and any single quote is doubled so that they can sit inside the SQL
            ' In list. For example, ticking A'B and C gives 'A''B','C'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SC = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then

                    If citems = "" Then
                        citems = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        citems = citems & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If

                End If

            Next

            If rs.State = 1 Then rs.Close()

            Dim linkdisp, purchaselinkdisp, toutlinkdisp, saleslinkdisp, tinlinkdisp As String

            ' Each of the four report words from Parameter becomes a quoted SQL literal with a
            ' trailing hyphen, ready to be joined to a number with + in the queries.
            rs.Open("Select * From Parameter", MkCon1, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDBNull(rs.Fields("PurchaseReportWord").Value) Then
                ' For example, a stored word INV becomes 'INV-', so invoice 123 shows as INV-123.
                ' A NULL word gives '', which leaves the bare number.
                PurchaseReportWord = "'" & Replace(rs.Fields("PurchaseReportWord").Value, "'", "''") & "-'"
            Else
                PurchaseReportWord = "''"
            End If

            If Not IsDBNull(rs.Fields("TinReportWord").Value) Then
                TinReportWord = "'" & Replace(rs.Fields("TinReportWord").Value, "'", "''") & "-'"
            Else
                TinReportWord = "''"
            End If

            If Not IsDBNull(rs.Fields("SaleReportWord").Value) Then
                SaleReportWord = "'" & Replace(rs.Fields("SaleReportWord").Value, "'", "''") & "-'"
            Else
                SaleReportWord = "''"
            End If

            If Not IsDBNull(rs.Fields("ToutReportWord").Value) Then
                ToutReportWord = "'" & Replace(rs.Fields("ToutReportWord").Value, "'", "''") & "-'"
            Else
                ToutReportWord = "''"

            End If

            rs.Close()

            ' This first SELECT matches only Pcode 0. It serves as a fixed head, so each chosen
            ' block can be added with a leading " UNION " without tracking which block comes
            ' first.
            linkdisp = "SELECT party.pname As Party, " + SaleReportWord + " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Party.Pcode = (0)"

            ' All the blocks share the same five output columns in the same order and the same
            ' date-range and party-list filters. UNION requires matching columns, so any added
            ' column must go into every block.
            saleslinkdisp = "SELECT party.pname As Party, " + SaleReportWord + " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Sale.Invdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"
            toutlinkdisp = "SELECT party.pname As Party, " + ToutReportWord + " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.gross As gross, Transferout.remarks As Remarks FROM Transferout INNER JOIN party ON Transferout.pcode = party.pcode Where Transferout.Invdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"
            ' purchaselinkdisp holds the Pack query, with a fixed PACK- prefix, and tinlinkdisp
            ' holds the Purchase query. Purchase, Transferin and Challan alias Sno and Sdate to
            ' Invno and Invdate so that the columns line up.
            purchaselinkdisp = "SELECT party.pname As Party, " + "'PACK-' + Pack.invno As Invno, Pack.invdate As Invdate, Pack.gross As gross, Pack.remarks As Remarks FROM Pack INNER JOIN party ON Pack.pcode = party.pcode Where Pack.Invdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"
            tinlinkdisp = "SELECT party.pname As Party, " + PurchaseReportWord + " + Purchase.Sno As Invno, Purchase.Sdate As Invdate, Purchase.gross As gross, Purchase.remarks As Remarks FROM Purchase INNER JOIN party ON Purchase.pcode = party.pcode Where Purchase.Sdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"
            linktincause = "SELECT party.pname As Party, " + TinReportWord + " + Transferin.Sno As Invno, Transferin.Sdate As Invdate, Transferin.gross As gross, Transferin.remarks As Remarks FROM Transferin INNER JOIN party ON Transferin.pcode = party.pcode Where Transferin.Sdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"
            linkchallancause = "SELECT party.pname As Party, " + "'CHLN-' + Challan.Sno As Invno, Challan.Sdate As Invdate, Challan.gross As gross, Challan.remarks As Remarks FROM Challan INNER JOIN party ON Challan.pcode = party.pcode Where Challan.Sdate Between #" & repdate1 & "# And #" & repdate2 & "# And Party.Pname In (" & citems & ")"

            ' A 1 in column 1 of a MSHFlexGrid1 row adds that document type. Row 1 adds sale, row
            ' 2 Transferout, row 3 Pack, row 4 Purchase, row 5 Transferin and row 6 Challan. Plain
            ' UNION also drops rows that are exact duplicates.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then

                linkdisp = linkdisp & " UNION " & saleslinkdisp & ""

            End If


            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                linkdisp = linkdisp & " UNION " & toutlinkdisp & ""

            End If


            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then

                linkdisp = linkdisp & " UNION " & purchaselinkdisp & ""

            End If


            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then

                linkdisp = linkdisp & " UNION " & tinlinkdisp & ""

            End If

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then

                linkdisp = linkdisp & " UNION " & linktincause & ""

            End If

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then

                linkdisp = linkdisp & " UNION " & linkchallancause & ""

            End If

            ' The selector is closed only after both of its grids have been fully read, because
            ' every value above comes from them.
            SK_FrmCusparty.Close()

            cj = Nothing

            If MkCon1.State = 1 Then MkCon1.Close()

            ' A new DispRecord entry is pushed. Slot 0 tags the report, slot 1 holds the form and
            ' slot 2 the connection string. Slots 3 to 9 keep the dates, the #-formatted dates,
            ' the query, the party list and SC, so that the same report can be rebuilt from the
            ' stack.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OTHER REPORT->REMARKS REPORT|PMS|" & 3
            DispRecord(DispStack, 1) = myForm
            DispRecord(DispStack, 2) = constring

            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = repdate1
            DispRecord(DispStack, 6) = repdate2
            DispRecord(DispStack, 7) = linkdisp
            DispRecord(DispStack, 8) = citems


            DispRecord(DispStack, 9) = SC


            ' The report is drawn with exactly the values just stored in the stack entry, so what
            ' is displayed and what is saved stay the same.
            Sk_RemarksReport_160510(myForm, constring, cdt1, cdt2, repdate1, repdate2, linkdisp, citems, SC, LoginOperator)

            ' DispStack is passed ByVal, so its incremented count reaches the caller only through
            ' this returned collection, under key "1", with DispRecord under key "2".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If
    End Function

End Class 'EvneVex
