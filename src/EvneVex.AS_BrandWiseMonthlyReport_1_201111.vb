' Fills a flex grid on a caller-supplied form with monthly amounts: one column per calendar month
' and a final total column. Rows are grouped by a product-side name and a salesperson, party or
' district name, in either order. AS_BrandWiseMonthlyReport_1_201111 first lays out the month
' header, then passes both ID lists through SqlInList, which turns each into SQL IN-list text or
' the literal NULL. It picks one of several queries (written with # date literals and iif) by
' ReportOn and ReportFor, and wraps the sale query, the transfer-out query or their union in an
' outer regrouping query. It then walks the sorted recordset once, writing group, detail, subtotal
' and grand-total rows as the keys change, with progress reported through pmsSetProcess and
' pmsProcessStatus and the run logged through WriteUserlog.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

	''' <summary>
	''' Turns a comma-separated list into text that can sit inside SQL IN ( ... ). Each item is
	''' either quoted with ' or " (a doubled quote character inside stands for one literal quote) or
	''' an unquoted number. Quoted items are re-emitted in single quotes with any ' doubled, and
	''' numbers pass through trimmed. Malformed input, an empty or Nothing list, or an exception all
	''' give the string NULL, so IN (NULL) keeps no rows instead of breaking the query. Example: [
	''' 'O''Brien', 12 , -3.5] yields ['O''Brien',12,-3.5], and ["a""b"] yields ['a"b'].
	''' </summary>
	Private Function SqlInList(ByVal list As String) As String
		Try
			Dim parts As New System.Collections.Generic.List(Of String)
			' Nothing is treated as an empty string, which parses no items and therefore ends in
			' NULL.
			Dim s As String = If(list, "")
			Dim i As Integer = 0
			' A single index i scans the text; each pass consumes leading whitespace, one item,
			' trailing whitespace and at most one comma. A trailing comma is accepted, so [1,]
			' gives [1]. An empty item, as in the middle of [1,,2], reaches the numeric branch as
			' an empty token and fails the pattern.
			While i < s.Length
				While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
					i += 1
				End While
				If i >= s.Length Then Exit While
				' The first non-blank character decides the item kind: a quote character starts a
				' quoted item, anything else starts an unquoted numeric token.
				Dim q As Char = s(i)
				' The opening quote character is kept in q, so an item opened with " closes only
				' at ", and a ' inside it is ordinary text.
				If q = "'"c OrElse q = """"c Then
					Dim sb As New System.Text.StringBuilder
					Dim closed As Boolean = False
					' Skips the opening quote so the builder collects only the item's content.
					i += 1
					While i < s.Length
						If s(i) = q Then
							' Two quote characters in a row inside the item stand for one literal
							' quote and do not close it; inside single quotes, [it''s] appends
							' [it's] and moves i past both characters.
							If i + 1 < s.Length AndAlso s(i + 1) = q Then
								sb.Append(q)
								i += 2
							Else
								i += 1
								' closed marks that a lone matching quote ended the item; running
								' off the end without one leaves it False.
								closed = True
								Exit While
							End If
						Else
							sb.Append(s(i))
							i += 1
						End If
					End While
					' A quoted item with no closing quote rejects the whole list, not just that
					' item.
					If Not closed Then Return "NULL"
					' The collected text is re-quoted in single quotes with every ' doubled,
					' whichever quote character opened it, so ["a'b"] becomes ['a''b'].
					parts.Add("'" & sb.ToString().Replace("'", "''") & "'")
				Else
					' An unquoted item runs up to the next comma or the end of the string and is
					' then trimmed, so internal spaces such as [1 2] stay in the token and fail
					' the pattern.
					Dim j As Integer = s.IndexOf(","c, i)
					If j < 0 Then j = s.Length
					Dim token As String = s.Substring(i, j - i).Trim()
					' Accepts an optional sign, digits, and an optional fraction with digits after
					' the point. So [7], [-3.5] and [+10] pass, while [1e5], [.5], [5.], [0x1F]
					' and [12abc] turn the whole list into NULL.
					If Not System.Text.RegularExpressions.Regex.IsMatch(token, "^[+-]?[0-9]+(\.[0-9]+)?$") Then Return "NULL"
					parts.Add(token)
					' i moves to the comma (or the end) so the shared separator check below
					' consumes it.
					i = j
				End If
				' Whitespace between an item and its comma is allowed for both item kinds.
				While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
					i += 1
				End While
				If i < s.Length Then
					' After an item only a comma may follow; ['a' b] gives NULL here because b is
					' neither whitespace nor a comma.
					If s(i) <> ","c Then Return "NULL"
					i += 1
				End If
			End While
			' Reached when the input is empty or whitespace only, since no item was parsed.
			If parts.Count = 0 Then Return "NULL"
			' Items are joined with bare commas, e.g. parts ['x'] and [5] give ['x',5].
			Return String.Join(",", parts.ToArray())
		Catch
			' Any unexpected exception is also reported as NULL, so the caller always gets text it
			' can place inside IN ( ).
			Return "NULL"
		End Try
	End Function
	
	''' <summary>
	''' myform must expose Label3, Text, Show/Hide and a grid MSHFlexGrid1. cdt1 and cdt2 bound both
	''' the month columns and the invoice-date filter. Item1 holds product-level or product IDs and
	''' Item2 holds salesperson, party or district IDs, both in SqlInList form. isGroup chooses
	''' which name forms the yellow group rows. DataFrom picks sale (1), transfer-out (2) or both.
	''' ReportOn picks product level 1 to 4 or single products (5). ReportFor picks salesperson (1),
	''' party district (2) or party (3).
	''' </summary>
	Public Sub AS_BrandWiseMonthlyReport_1_201111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1 As String, ByVal Item2 As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal ReportOn As Integer, ByVal ReportFor As Integer, ByVal loginoperator As String)
		' With On Error Resume Next, any runtime error from the late-bound form and grid calls or
		' from ADO is skipped, and execution continues with the next statement. A failing step
		' therefore does not stop the remaining grid work or the cleanup at the end.
		On Error Resume Next
		'UPGRADE_WARNING: Couldn't resolve default property of object Process. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		Dim Process As Object
		Dim ProcessNo As Integer
		Dim RcdSet As ADODB.Recordset
		Dim errlog As clsPmsErrorLog
		
		errlog = New clsPmsErrorLog
		
		Dim Connection As New ADODB.Connection
		' This one connection serves the single report query; it is closed either at the end or on
		' the early exit inside the record loop.
		Connection.Open(constring)
		
		Dim tRcd As Integer
		Dim cnt As Long
		Dim sname As String
		Dim totsno As Double
		Dim tempsname As String
		Dim tempname As String
		Dim Totalt As Double
		Dim totalxx As Double
		Dim CriteriaStr As String
		Dim mindate As Date
		Dim maxdate As Date
		Dim temp As Double
		Dim totsqty() As Object
		Dim totsamt() As Object
		Dim counter As Long
		Dim counteritem As Long
		Dim tcols As Long
		Dim ty As String
		Dim row As Integer
		Dim totaliteam As Long
		Dim Titles As String
		Dim splstr As String
		Dim index As Integer
		Dim t As Integer
		Dim bb As Integer
		
		RcdSet = New ADODB.Recordset
		Dim STRDATE, STRDATE1, STRDATEF As String
		' sname starts empty and later holds the report title used in the caption.
		sname = ""
		
		If Process = 0 Then
			'UPGRADE_WARNING: Couldn't resolve default property of object myform. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.Show()
		Else
			'UPGRADE_WARNING: Couldn't resolve default property of object myform. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.Hide()
		End If
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Font. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)

        ' sname is still empty here, so the label shows only the date range until the report kind
        ' sets sname and the caption is rewritten.
        myform.Label3.Text = sname & " From : " & Format(cdt1, "dd/MM/yy") & " to " & Format(cdt2, "dd/MM/yy")
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.Text. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.Text = "|| Brand Wise SalesMan-HQtr-Party Wise Sale Report (Monthly) SPECIAL REPORT ||"

        ' Builds text of the form 1/month/year from cdt1 and converts it with CDate. When that
        ' text is read day first, mindate is the first day of cdt1's month, and the time of day in
        ' cdt1 plays no part.
        mindate = CDate("1/" & Month(cdt1) & "/" & Year(cdt1))
        maxdate = CDate("1/" & Month(cdt2) & "/" & Year(cdt2))
        ' Adding one month and then stepping back one day turns the first of cdt2's month into its
        ' last day. For a cdt2 in February of a leap year, this goes from the 1st of February to
        ' the 1st of March and back to the 29th of February.
        maxdate = DateAdd("m", 1, maxdate)
        maxdate = DateAdd("d", -1, maxdate)

        ' Counts calendar months from mindate to maxdate inclusive. For example, cdt1 on the 15th
        ' of November and cdt2 on the 10th of the following January give November, December and
        ' January, so months is 3. A cdt2 before cdt1's month leaves months at 0.
        Dim months As Long = 0
        Dim monthyear As Date = mindate
        While monthyear <= maxdate
            months += 1
            ' Stepping by whole months from a day-1 date always lands on day 1, so the loop ends
            ' exactly after maxdate's month.
            monthyear = DateAdd("M", 1, monthyear)
        End While

        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        With myform.MSHFlexGrid1

            ' One name column, one column per month and a final total column; with months = 3 that
            ' makes 5 columns, numbered 0 to 4. Later code relies on get_Cols() - 2 being the
            ' month count and get_Cols() - 1 being the total column.
            .set_Cols(1 + months + 1)
            ' Setting Rows to 0 discards any earlier report before row 0 is added back as the
            ' header row.
            .Rows = 0
            .Rows = .Rows + 1
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .set_TextMatrix(.Rows - 1, 0, "BRAND [SALESMAN / HQtr / PNAME]")
            ' Column 0 is the wide label column shared by group, detail, subtotal and grand-total
            ' rows.
            .set_ColWidth(0, 4000)
            ' Column 0 uses alignment 1, while the month and total columns below use 7.
            .set_ColAlignment(0, 1)

            ' pd is the grid column of the current month, starting at 1 because column 0 holds the
            ' names.
            Dim pd As Long
            pd = 1
            monthyear = mindate
            ' Header text is the month as upper-case "MMM yy". The record loop compares each row's
            ' invdate against exactly this text, so changing this format without changing the
            ' queries' month format stops every amount from matching a column.
            Do While monthyear <= maxdate
                'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                .set_TextMatrix(.Rows - 1, pd, UCase(Format(monthyear, "MMM yy")))
                .set_ColWidth(pd, 1300)
                ' Alignment is set for both the fixed header cell and the data cells of each month
                ' column.
                .set_ColAlignment(pd, 7)
                .set_ColAlignmentFixed(pd, 7)
                ' pd and monthyear advance together, so column pd always holds the pd-th month
                ' after mindate's month.
                monthyear = DateAdd("M", 1, monthyear)
                pd = pd + 1
            Loop
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .set_TextMatrix(.Rows - 1, .get_Cols() - 1, "TOTAL AMT")
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .set_ColWidth(.get_Cols() - 1, 1600)
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .set_ColAlignment(.get_Cols() - 1, 7)
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .set_ColAlignmentFixed(.get_Cols() - 1, 7)
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .Rows = .Rows + 1


            ' The grid now holds the header in row 0 and an empty row 1 added just above, so data
            ' starts at row 2. Item1 and Item2 are replaced by their SqlInList form. A malformed
            ' list becomes NULL, and its IN condition then keeps no rows, giving an empty grid.
            Item1 = SqlInList(Item1)
            Item2 = SqlInList(Item2)

            ' CriteriaStr is appended only to the outer query. The record loop relies on this sort
            ' order, because it starts a new group or detail row only when a key differs from the
            ' previous record's.
            CriteriaStr = ""
            If isGroup Then
                ' With isGroup the product-side name sorts first, so each sname becomes a group
                ' and each pname a detail line within it.
                CriteriaStr = " order by sname,pname,invdate "
            Else
                ' Without isGroup the roles swap: each pname (salesperson, party or district name)
                ' becomes a group and each sname a detail line.
                CriteriaStr = " order by pname,sname,invdate "
            End If

            ' ReportOn 1 reports at ProdLevel1. It walks from each detail line through
            ' LevelProducts and ProdLevel4, 3 and 2 up to ProdLevel1 for the name and the ID that
            ' Item1 filters.
            If ReportOn = 1 Then
                If ReportFor <> 2 Then
                    ' The sale's salespersonno (ReportFor 1) or pcode (any other value) is both
                    ' left-joined to party.pcode and filtered by Item2. A sale whose code has no
                    ' party row therefore still counts and shows as BLANK. Amounts are quantity
                    ' times rate less discount, summed per full invoice date but labelled only
                    ' with the month, so one month can yield several rows for the outer query to
                    ' merge.
                    STRDATE = "SELECT format(SUM((saledetail.quantity * saledetail.rate)-saledetail.discount), '#0.00') AS TotAmt, " &
                                "format(sale.invdate, 'MMM yy') AS invdate, ProdLevel1.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                                "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " &
                                "INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                                " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                                "ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON " &
                                "ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON " &
                                "ProdLevel2.Level1no = ProdLevel1.Sno) LEFT OUTER JOIN " &
                                " party ON sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                                "where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                                "and prodlevel1.sno in (" & Item1 & ") and sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                                "GROUP BY sale.invdate, ProdLevel1.Sname, party.pname"
                    ' Same query over transferout and transferoutdetail, with the same column
                    ' order and aliases so it can run alone or be appended with union all.
                    STRDATE1 = "SELECT format(SUM((transferoutdetail.quantity * transferoutdetail.rate)-transferoutdetail.discount), '#0.00') AS TotAmt, " &
                         "format(transferout.invdate, 'MMM yy') AS invdate, ProdLevel1.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                         "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " &
                         "INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                         " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                         "ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON " &
                         "ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON " &
                         "ProdLevel2.Level1no = ProdLevel1.Sno) LEFT OUTER JOIN " &
                         " party ON transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " = party.pcode) " &
                         "where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                         "and prodlevel1.sno in (" & Item1 & ") and transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                         "GROUP BY transferout.invdate, ProdLevel1.Sname, party.pname"
                Else
                    ' ReportFor 2 groups by the party's district. Party is inner-joined on pcode,
                    ' so sales without a matching party drop out. The district join is outer, so a
                    ' district number with no district row shows as BLANK. Item2 filters
                    ' party.partydistrict, and the district name is aliased pname so the outer
                    ' query and the grid treat it like any other second key.
                    STRDATE = "SELECT format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt," &
                        "format(sale.invdate,'MMM yy') as invdate, ProdLevel1.Sname, " &
                        "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                        "FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER " &
                        "JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                        "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                        "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN " &
                        "ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON " &
                        "ProdLevel2.Level1no = ProdLevel1.Sno) INNER JOIN party ON " &
                        "sale.pcode = party.pcode) left outer JOIN district ON " &
                        "party.partydistrict = district.districtno WHERE " &
                        "(((party.partydistrict) In (" & Item2 & ")) AND " &
                        "((ProdLevel1.Sno) In (" & Item1 & ")) AND " &
                        "((sale.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#))  " &
                        "GROUP BY ProdLevel1.Sname, district.districtname,sale.invdate"
                    ' Transfer-out counterpart of the district query, with the same column order
                    ' and aliases so the union lines up.
                    STRDATE1 = "SELECT format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt," &
                       "format(transferout.invdate,'MMM yy') as invdate, ProdLevel1.Sname, " &
                       "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                       "FROM (((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER " &
                       "JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                       "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                       "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN " &
                       "ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN ProdLevel1 ON " &
                       "ProdLevel2.Level1no = ProdLevel1.Sno) INNER JOIN party ON " &
                       "transferout.pcode = party.pcode) left outer JOIN district ON " &
                       "party.partydistrict = district.districtno WHERE " &
                       "(((party.partydistrict) In (" & Item2 & ")) AND " &
                       "((ProdLevel1.Sno) In (" & Item1 & ")) AND " &
                       " ((transferout.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                       "GROUP BY ProdLevel1.Sname, district.districtname,transferout.invdate"

                End If
                ' sname only sets the caption. A ReportFor outside 1 to 3 leaves it empty, while
                ' the queries above treat any value other than 1 and 2 like party, joining on
                ' pcode.
                If ReportFor = 1 Then
                    sname = "Brand/SalesMan Wise Monthly Report"
                ElseIf ReportFor = 2 Then
                    sname = "Brand/HQtr Wise Monthly Report"
                ElseIf ReportFor = 3 Then
                    sname = "Brand/Party Wise Monthly Report"
                End If
            ElseIf ReportOn = 2 Then
                ' ReportOn 2 stops the hierarchy walk at ProdLevel2, so the FROM clause has one
                ' join and one opening parenthesis fewer, and Item1 filters ProdLevel2.Sno.
                If ReportFor <> 2 Then
                    ' Same shape as the ProdLevel1 salesperson/party query, with ProdLevel2.Sname
                    ' as the name column and the same BLANK rule for unmatched parties.
                    STRDATE = "SELECT format(SUM((saledetail.quantity * saledetail.rate)-saledetail.discount), '#0.00') AS TotAmt, " &
                                "format(sale.invdate, 'MMM yy') AS invdate, ProdLevel2.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                                "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " &
                                "INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                                " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                                "ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON " &
                                "ProdLevel3.Level2no = ProdLevel2.Sno) LEFT OUTER JOIN " &
                                " party ON sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                                "where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                                "and prodlevel2.sno in (" & Item1 & ") and sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                                "GROUP BY sale.invdate, ProdLevel2.Sname, party.pname"
                    ' Transfer-out version of the ProdLevel2 salesperson/party query.
                    STRDATE1 = "SELECT format(SUM((transferoutdetail.quantity * transferoutdetail.rate)-transferoutdetail.discount), '#0.00') AS TotAmt, " &
                               "format(transferout.invdate, 'MMM yy') AS invdate, ProdLevel2.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                               "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " &
                               "INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                               " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                               "ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN ProdLevel2 ON " &
                               "ProdLevel3.Level2no = ProdLevel2.Sno) LEFT OUTER JOIN " &
                               " party ON transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " = party.pcode) " &
                               "where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                               "and prodlevel2.sno in (" & Item1 & ") and transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                               "GROUP BY transferout.invdate, ProdLevel2.Sname, party.pname"

                Else
                    ' District form at ProdLevel2: inner join to party, outer join to district,
                    ' Item2 filtering party.partydistrict.
                    STRDATE = "SELECT format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt," &
                        "format(sale.invdate,'MMM yy') as invdate, ProdLevel2.Sname, " &
                        "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                        "FROM ((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER " &
                        "JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                        "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                        "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN " &
                        "ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN party ON " &
                        "sale.pcode = party.pcode) left outer  JOIN district ON " &
                        "party.partydistrict = district.districtno WHERE " &
                        "(((party.partydistrict) In (" & Item2 & ")) AND " &
                        "((ProdLevel2.Sno) In (" & Item1 & ")) AND " &
                        "((sale.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                        "GROUP BY ProdLevel2.Sname, district.districtname,sale.invdate"
                    ' Transfer-out version of the ProdLevel2 district query, kept
                    ' column-compatible for union all.
                    STRDATE1 = "SELECT format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt," &
                       "format(transferout.invdate,'MMM yy') as invdate, ProdLevel2.Sname, " &
                       "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                       "FROM ((((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER " &
                       "JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                       "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                       "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) INNER JOIN " &
                       "ProdLevel2 ON ProdLevel3.Level2no = ProdLevel2.Sno) INNER JOIN party ON " &
                       "transferout.pcode = party.pcode) left outer  JOIN district ON " &
                       "party.partydistrict = district.districtno WHERE " &
                       "(((party.partydistrict) In (" & Item2 & ")) AND " &
                       "((ProdLevel2.Sno) In (" & Item1 & ")) AND " &
                       " ((transferout.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                          "GROUP BY ProdLevel2.Sname, district.districtname,transferout.invdate"
                End If
                ' Captions for the ProdLevel2 report, one per ReportFor value.
                If ReportFor = 1 Then
                    sname = "Sub Brand/SalesMan Wise Monthly Report"
                ElseIf ReportFor = 2 Then
                    sname = "Sub Brand/HQtr Wise Monthly Report"
                ElseIf ReportFor = 3 Then
                    sname = "Sub Brand/Party Wise Monthly Report"
                End If
            ElseIf ReportOn = 3 Then
                ' ReportOn 3 walks only as far as ProdLevel3 and filters on ProdLevel3.Sno.
                If ReportFor <> 2 Then
                    ' ProdLevel3 salesperson/party query over sales, grouped per invoice date,
                    ' level name and party name.
                    STRDATE = "SELECT format(SUM((saledetail.quantity * saledetail.rate)-saledetail.discount), '#0.00') AS TotAmt, " &
                                "format(sale.invdate, 'MMM yy') AS invdate, ProdLevel3.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                                "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " &
                                "INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                                " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                                "ProdLevel4.Level3no = ProdLevel3.Sno) LEFT OUTER JOIN " &
                                " party ON sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                                "where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                                "and prodlevel3.sno in (" & Item1 & ") and sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                                "GROUP BY sale.invdate, ProdLevel3.Sname, party.pname"
                    ' Transfer-out version of the ProdLevel3 salesperson/party query.
                    STRDATE1 = "SELECT format(SUM((transferoutdetail.quantity * transferoutdetail.rate)-transferoutdetail.discount), '#0.00') AS TotAmt, " &
                       "format(transferout.invdate, 'MMM yy') AS invdate, ProdLevel3.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                       "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " &
                       "INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                       " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN ProdLevel3 ON " &
                       "ProdLevel4.Level3no = ProdLevel3.Sno) LEFT OUTER JOIN " &
                       " party ON transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " = party.pcode) " &
                       "where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                       "and prodlevel3.sno in (" & Item1 & ") and transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                       "GROUP BY transferout.invdate, ProdLevel3.Sname, party.pname"
                Else
                    ' ProdLevel3 district query over sales; parties without a district row appear
                    ' as BLANK.
                    STRDATE = "SELECT format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt," &
                        "format(sale.invdate,'MMM yy') as invdate, ProdLevel3.Sname, " &
                        "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                        "FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER " &
                        "JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                        "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                        "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) " &
                        " INNER JOIN party ON sale.pcode = party.pcode) left outer JOIN district ON party.partydistrict = district.districtno WHERE (((party.partydistrict) In (" &
                        Item2 & ")) AND ((ProdLevel3.Sno) In (" & Item1 & ")) AND ((sale.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                        "GROUP BY ProdLevel3.Sname, district.districtname,sale.invdate"
                    ' Transfer-out version of the ProdLevel3 district query.
                    STRDATE1 = "SELECT format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt," &
                       "format(transferout.invdate,'MMM yy') as invdate, ProdLevel3.Sname, " &
                       "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                       "FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER " &
                       "JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                       "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) " &
                       "INNER JOIN ProdLevel3 ON ProdLevel4.Level3no = ProdLevel3.Sno) " &
                       "INNER JOIN party ON transferout.pcode = party.pcode) left outer JOIN district ON party.partydistrict = district.districtno WHERE (((party.partydistrict) In (" &
                       Item2 & ")) AND ((ProdLevel3.Sno) In (" & Item1 & ")) AND  ((transferout.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                       "GROUP BY ProdLevel3.Sname, district.districtname,transferout.invdate"
                End If
                ' All three ReportFor values give ReportOn 3 the same caption.
                If ReportFor = 1 Then
                    sname = "SM-HQ-PY BRAND QTY WISE SALE RPT (M)"
                ElseIf ReportFor = 2 Then
                    sname = "SM-HQ-PY BRAND QTY WISE SALE RPT (M)"
                ElseIf ReportFor = 3 Then
                    sname = "SM-HQ-PY BRAND QTY WISE SALE RPT (M)"
                End If
            ElseIf ReportOn = 4 Then
                ' ReportOn 4 reaches ProdLevel4 directly through LevelProducts, the shortest join
                ' chain of the hierarchy queries, and Item1 filters ProdLevel4.Sno.
                If ReportFor <> 2 Then
                    ' ProdLevel4 salesperson/party query over sales, with unmatched parties shown
                    ' as BLANK.
                    STRDATE = "SELECT format(SUM((saledetail.quantity * saledetail.rate)-saledetail.discount), '#0.00') AS TotAmt, " &
                                "format(sale.invdate, 'MMM yy') AS invdate, ProdLevel4.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                                "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " &
                                "INNER JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                                " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT OUTER JOIN " &
                                " party ON sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                                "where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                                "and prodlevel4.sno in (" & Item1 & ") and sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                                "GROUP BY sale.invdate, ProdLevel4.Sname, party.pname"
                    ' Transfer-out version of the ProdLevel4 salesperson/party query.
                    STRDATE1 = "SELECT format(SUM((transferoutdetail.quantity * transferoutdetail.rate)-transferoutdetail.discount), '#0.00') AS TotAmt, " &
                              "format(transferout.invdate, 'MMM yy') AS invdate, ProdLevel4.Sname, iif(party.pname IS NULL, 'BLANK', party.pname) AS pname " &
                              "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " &
                              "INNER JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                              " ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) LEFT OUTER JOIN " &
                              " party ON transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " = party.pcode) " &
                              "where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                              "and prodlevel4.sno in (" & Item1 & ") and transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                              "GROUP BY transferout.invdate, ProdLevel4.Sname, party.pname"
                Else
                    ' ProdLevel4 district query over sales.
                    STRDATE = "SELECT format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt," &
                        "format(sale.invdate,'MMM yy') as invdate, ProdLevel4.Sname, " &
                        "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                        "FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER " &
                        "JOIN LevelProducts ON saledetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                        "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN party ON sale.pcode = party.pcode) left outer JOIN district ON party.partydistrict = district.districtno WHERE (((party.partydistrict) In (" & Item2 & ")) AND ((ProdLevel4.Sno) In (" & Item1 & ")) AND ((sale.invdate) " &
                        "Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                        "GROUP BY ProdLevel4.Sname, district.districtname,sale.invdate"
                    ' Transfer-out version of the ProdLevel4 district query.
                    STRDATE1 = "SELECT format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt," &
                      "format(transferout.invdate,'MMM yy') as invdate, ProdLevel4.Sname, " &
                      "iif(district.districtname is null,'BLANK',district.districtname) as pname " &
                      "FROM ((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER " &
                      "JOIN LevelProducts ON transferoutdetail.pno1 = LevelProducts.Pno1) INNER JOIN " &
                      "ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) INNER JOIN party ON transferout.pcode = party.pcode) left outer JOIN district ON party.partydistrict = district.districtno WHERE (((party.partydistrict) In (" & Item2 & ")) AND ((ProdLevel4.Sno) In (" & Item1 & ")) AND " &
                      " ((transferout.invdate) " &
                      "Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) " &
                      "GROUP BY ProdLevel4.Sname, district.districtname,transferout.invdate"
                End If
                ' Captions for the ProdLevel4 report.
                If ReportFor = 1 Then
                    sname = "Sub Group/SalesMan Wise Monthly Report"
                ElseIf ReportFor = 2 Then
                    sname = "Sub Group/HQtr Wise Monthly Report"
                ElseIf ReportFor = 3 Then
                    sname = "Sub Group/Party Wise Monthly Report"
                End If
            ElseIf ReportOn = 5 Then
                ' ReportOn 5 skips the level tables and joins product directly, so Item1 holds
                ' product pno1 values and the product's own pname is aliased sname.
                If ReportFor <> 2 Then
                    ' The month format here is lower-case 'mmm yy', unlike the other levels. The
                    ' record loop upper-cases both sides before comparing, so these rows still
                    ' match the header. The party join is a left join, as in the other
                    ' salesperson/party queries.
                    STRDATE = "SELECT Format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt, " &
                           "Format(sale.invdate,'mmm yy') AS invdate, product.pname as sname, " &
                           "IIF(party.pname IS NULL,'BLANK',party.pname) as pname " &
                           "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN " &
                           "party ON sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                           "INNER JOIN product ON saledetail.pno1 = product.pno1 " &
                           "where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                           "and product.pno1 in (" & Item1 & ") and sale." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                           "GROUP BY product.pname, party.pname, sale.invdate"
                    ' Transfer-out version of the product salesperson/party query.
                    STRDATE1 = "SELECT Format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt, " &
                               "Format(transferout.invdate,'mmm yy') AS invdate, product.pname as sname, " &
                               "IIF(party.pname IS NULL,'BLANK',party.pname) as pname " &
                               "FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN " &
                               "party ON transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & "= party.pcode) " &
                               "INNER JOIN product ON transferoutdetail.pno1 = product.pno1 " &
                               "where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " &
                               "and product.pno1 in (" & Item1 & ") and transferout." & IIf(ReportFor = 1, "salespersonno", "pcode") & " in (" & Item2 & ") " &
                               "GROUP BY product.pname, party.pname, transferout.invdate"
                Else
                    ' In the district form the select list puts pname before sname. Both halves of
                    ' the union use this same order, and the outer query refers to the columns
                    ' only by alias.
                    STRDATE = "SELECT Format(Sum((saledetail.quantity*saledetail.rate)-saledetail.discount),'0.00') AS TotAmt, " &
                               "Format(sale.invdate,'mmm yy') AS invdate, iif(district.districtname is null,'BLANK',district.districtname) as pname, " &
                               "product.pname AS sname " &
                               "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.pcode = party.pcode) left outer " &
                               "JOIN district ON party.partydistrict = district.districtno) " &
                               "INNER JOIN product ON saledetail.pno1 = product.pno1 " &
                               "WHERE (((party.partydistrict) In (" & Item2 & ")) AND ((sale.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) and product.pno1 in (" & Item1 & ") " &
                               "GROUP BY district.districtname, sale.invdate, product.pname"
                    ' Transfer-out version of the product district query.
                    STRDATE1 = "SELECT Format(Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount),'0.00') AS TotAmt, " &
                              "Format(transferout.invdate,'mmm yy') AS invdate, iif(district.districtname is null,'BLANK',district.districtname) as pname, " &
                              "product.pname AS sname " &
                              "FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN party ON transferout.pcode = party.pcode) left outer " &
                              "JOIN district ON party.partydistrict = district.districtno) " &
                              "INNER JOIN product ON transferoutdetail.pno1 = product.pno1 " &
                              "WHERE (((party.partydistrict) In (" & Item2 & ")) AND ((transferout.invdate) Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "#)) and product.pno1 in (" & Item1 & ") " &
                              "GROUP BY district.districtname, transferout.invdate, product.pname"
                End If
                ' Captions for the product-level report.
                If ReportFor = 1 Then
                    sname = "Product/SalesMan Wise Monthly Report"
                ElseIf ReportFor = 2 Then
                    sname = "Product/HQtr Wise Monthly Report"
                ElseIf ReportFor = 3 Then
                    sname = "Product/Party Wise Monthly Report"
                End If

            End If
            ' Rewrites the caption now that sname holds the title, followed by the two dates
            ' formatted dd/MM/yy.
            myform.Label3.Text = sname & " From : " & Format(cdt1, "dd/MM/yy") & " to " & Format(cdt2, "dd/MM/yy")
            ' The outer query sums totamt again by month text, sname and pname. This merges a
            ' month's several per-invoice-date rows and, when both sources are used, the sale and
            ' transfer-out rows for the same keys. For example, rows of 100.00 and 50.00 for the
            ' same keys and month come back as one row of 150. The CriteriaStr sort applies only
            ' at this level.
            If DataFrom = 1 Then   'SALE
                STRDATEF = "Select sum(totamt) as totamt,invdate,sname,pname from (" & STRDATE & ") group by invdate,sname,pname " & CriteriaStr
            ElseIf DataFrom = 2 Then 'TRANSFEROUT
                STRDATEF = "Select sum(totamt) as totamt,invdate,sname,pname  from (" & STRDATE1 & ") group by invdate,sname,pname " & CriteriaStr
            Else
                ' Any DataFrom other than 1 or 2 combines both sources with union all, which keeps
                ' duplicate rows, so equal amounts from sale and transfer-out are both counted.
                STRDATEF = "Select sum(totamt) as totamt,invdate,sname,pname from (" & STRDATE & " union all " &
                            STRDATE1 & ") group by invdate,sname,pname " & CriteriaStr
            End If
            'end sale & transferout
            RcdSet = Nothing
            RcdSet = New ADODB.Recordset
            ' A static cursor lets RecordCount and AbsolutePosition below return real values; an
            ' ADO forward-only cursor reports -1 for RecordCount.
            RcdSet.Open(STRDATEF, Connection, ADODB.CursorTypeEnum.adOpenStatic)
            Dim TotRcd As Long
            ' tempname and tempsname hold the previous record's detail key and group key; clearing
            ' them makes the first record open both a group and a detail row.
            tempname = ""
            tempsname = ""
            ' counter counts groups written and drives the grand-total row; counteritem counts
            ' records already placed.
            counter = 0
            counteritem = 0
            ' tcols is the number of month columns, so each array gets indexes 0 to tcols: one per
            ' month plus a spare. Month column c maps to index c - 1.
            tcols = .get_Cols() - 2

            ' totsqty accumulates month amounts for the current group and is cleared at each group
            ' change; totsamt accumulates month amounts across all groups for the grand-total row.
            ReDim totsqty(tcols)
            ReDim totsamt(tcols)

            If DataFrom = 1 Then   'SALE
                ty = "SALE"
            ElseIf DataFrom = 2 Then 'TRANSFEROUT
                ty = "TRANSFEROUT"
            Else
                ty = "SALE/TRANSFEROUT"
            End If

            cnt = 0
            ' With no rows the loop and both totals are skipped, leaving only the header and the
            ' empty row, and no progress window is opened.
            If RcdSet.RecordCount > 0 Then
                TotRcd = RcdSet.RecordCount
                While Not RcdSet.EOF
                    cnt = cnt + 1
                    ' AbsolutePosition is 1 on the first record, which opens the progress window
                    ' below; every later record instead polls pmsProcessStatus.
                    row = RcdSet.AbsolutePosition
                    totaliteam = row
                    Titles = "BRAND SalesMan-HQtr-Party Wise Sale Report (Monthly) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(totaliteam) = 1 Then
                        ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", Titles)
                    Else
                        ' When pmsProcessStatus returns True, the recordset and connection are
                        ' closed and the method returns at once. This leaves a partly filled grid
                        ' and skips WriteUserlog and pmsCloseProcess.
                        If pmsProcessStatus(ProcessNo, "") Then
                            RcdSet.Close()
                            Connection.Close()
                            Exit Sub
                        End If
                    End If
                    splstr = "Gathering Information....."
                    If isGroup Then
                        ' A new group starts on the first record or whenever sname differs from
                        ' the previous record's, which groups correctly only because the outer
                        ' query sorts by sname first when isGroup is set.
                        If tempsname = "" Or (tempsname <> RcdSet.Fields("sname").Value) Then
                            ' counteritem > 0 means an earlier group exists whose subtotal may be
                            ' due before the new group header is written.
                            If counteritem > 0 Then

                                ' index counts the detail rows of the closing group. A group with
                                ' a single detail row gets no TOTAL row, since that row would only
                                ' repeat the detail row's figures.
                                If index > 1 Then
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .Rows = .Rows + 1
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL : " & Format(index, ""))
                                    ' Month columns run from 1 to Cols - 2 and read totsqty(t -
                                    ' 1); with three months, columns 1, 2 and 3 take totsqty(0),
                                    ' totsqty(1) and totsqty(2).
                                    For t = 1 To .get_Cols() - 2
                                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        .set_TextMatrix(.Rows - 1, t, Format(IIf(IsDBNull(totsqty(t - 1)), 0, Val(totsqty(t - 1))), "#0.00"))
                                    Next t
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(Val(Totalt), "#0.00"))
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .Row = .Rows - 1
                                    ' CellFontBold acts only on the current cell, so Row is fixed
                                    ' and Col is stepped across every column to bold the whole
                                    ' subtotal row.
                                    For t = 0 To .get_Cols() - 1
                                        .Col = t
                                        .CellFontBold = True
                                    Next t
                                End If
                            End If

                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Rows = .Rows + 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(.Rows - 1, 0, RcdSet.Fields("sname").Value)
                            ' Stores the new group key so that later records with the same key
                            ' skip this block.
                            tempsname = RcdSet.Fields("sname").Value
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Row = .Rows - 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Col = 0
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .CellBackColor = System.Drawing.Color.Yellow
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .CellFontBold = True
                            ' Resets the per-group state: detail counter, group total Totalt and
                            ' month subtotals. Clearing tempname forces a fresh detail row even
                            ' when the next detail key equals the one that ended the previous
                            ' group.
                            totsno = 0
                            tempname = ""
                            counter = counter + 1
                            ' index restarts at 0 and is raised by each new detail row, so the
                            ' subtotal label reads "TOTAL : n" for n detail rows.
                            index = 0
                            Totalt = 0
                            ' ReDim without Preserve discards every element, so the month
                            ' subtotals start again for the new group.
                            ReDim totsqty(tcols)
                        End If
                    Else
                        ' Same group logic with pname as the group key, used when isGroup is False
                        ' and the outer query sorts by pname first.
                        If tempsname = "" Or (tempsname <> RcdSet.Fields("pname").Value) Then
                            If counteritem > 0 Then

                                ' Writes the closing group's subtotal exactly as in the isGroup
                                ' branch.
                                If index > 1 Then
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .Rows = .Rows + 1
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL : " & Format(index, ""))
                                    t = 0
                                    For t = 1 To .get_Cols() - 2
                                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        .set_TextMatrix(.Rows - 1, t, Format(IIf(IsDBNull(totsqty(t - 1)), 0, Val(totsqty(t - 1))), "#0.00"))
                                    Next t
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(Val(Totalt), "#0.00"))
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .Row = .Rows - 1
                                    For t = 0 To .get_Cols() - 1
                                        .Col = t
                                        .CellFontBold = True
                                    Next t
                                End If
                            End If

                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Rows = .Rows + 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(.Rows - 1, 0, RcdSet.Fields("pname").Value)
                            ' Stores the new pname group key.
                            tempsname = RcdSet.Fields("pname").Value
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Row = .Rows - 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Col = 0
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .CellBackColor = System.Drawing.Color.Yellow
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .CellFontBold = True
                            ' Same per-group reset as in the isGroup branch.
                            totsno = 0
                            tempname = ""
                            counter = counter + 1
                            index = 0
                            Totalt = 0
                            ReDim totsqty(tcols)
                        End If
                    End If

                    If isGroup Then
                        ' A detail row is added when pname changes within the group; records
                        ' sharing it, one per month, keep adding into the same last row. With
                        ' sorted records (A,X,NOV), (A,X,DEC), (A,Y,NOV), (B,X,NOV), the grid gets
                        ' header A, row X holding NOV and DEC, row Y, TOTAL : 2, header B and row
                        ' X. Group B has one detail row, so no subtotal is written for it.
                        If tempname = "" Or (tempname <> RcdSet.Fields("pname").Value) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Rows = .Rows + 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            bb = .Rows - 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(bb, 0, RcdSet.Fields("pname").Value)
                            ' Remembers the detail key so that further months for the same name
                            ' stay on this row.
                            tempname = RcdSet.Fields("pname").Value
                            index = index + 1
                            ' totsno holds the current row's total across months and restarts with
                            ' each detail row.
                            totsno = 0
                        End If
                    Else
                        ' Detail break on sname when pname forms the groups.
                        If tempname = "" Or (tempname <> RcdSet.Fields("sname").Value) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .Rows = .Rows + 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            bb = .Rows - 1
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(bb, 0, RcdSet.Fields("sname").Value)
                            tempname = RcdSet.Fields("sname").Value
                            ' Counts this detail row toward the group's subtotal rule.
                            index = index + 1
                            totsno = 0
                        End If
                    End If

                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    TotRcd = .get_Cols() - 2
                    ' Finds the month column whose header equals the record's month text, ignoring
                    ' case, and adds the amount into the current last row. That row is always the
                    ' detail row, because rows are only ever appended. A month matching no header
                    ' adds nothing anywhere, not even to the totals.
                    For tRcd = 1 To TotRcd
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        If UCase(RcdSet.Fields("invdate").Value) = UCase(.get_TextMatrix(0, tRcd)) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(.Rows - 1, tRcd, Format(Val(.get_TextMatrix(.Rows - 1, tRcd)) + RcdSet.Fields("totamt").Value, "#0.00"))
                            ' One matched amount feeds every running total: the row total here,
                            ' the group total Totalt, the grand total totalxx, and the per-month
                            ' arrays for the group and for the whole report.
                            totsno = totsno + RcdSet.Fields("totamt").Value
                            Totalt = Val(Totalt) + RcdSet.Fields("totamt").Value
                            ' totalxx is never reset and starts from the Double default of 0, so
                            ' it sums every matched amount in the report.
                            totalxx = Val(totalxx) + RcdSet.Fields("totamt").Value
                            'UPGRADE_WARNING: Couldn't resolve default property of object totsqty(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            totsqty(tRcd - 1) = Val(totsqty(tRcd - 1)) + RcdSet.Fields("totamt").Value
                            'UPGRADE_WARNING: Couldn't resolve default property of object totsamt(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            totsamt(tRcd - 1) = Val(totsamt(tRcd - 1)) + RcdSet.Fields("totamt").Value
                            ' A record carries one month, so the search stops at the first
                            ' matching column.
                            Exit For
                        End If
                    Next tRcd
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    For tRcd = 1 To .get_Cols() - 1
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.get_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        If Trim(.get_TextMatrix(.Rows - 1, tRcd)) = "" Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            .set_TextMatrix(.Rows - 1, tRcd, "0.00")
                        End If
                    Next tRcd
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(Val(totsno), "#0.00"))
                    ' The blank-fill loop above also reaches the total column, which is then
                    ' overwritten with totsno. counteritem only has to be nonzero after the first
                    ' record, to tell the group break that an earlier group exists.
                    counteritem = counteritem + 1
                    RcdSet.MoveNext()
                End While
                ' The final group has no later key change to trigger its subtotal, so it is
                ' written here after the loop, under the same more-than-one-row rule.
                If index > 1 Then
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .Rows = .Rows + 1
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .set_TextMatrix(.Rows - 1, 0, "TOTAL : " & index)
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    For t = 1 To .get_Cols() - 2
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .set_TextMatrix(.Rows - 1, t, Format(IIf(IsDBNull(totsqty(t - 1)), 0, Val(totsqty(t - 1))), "#0.00"))
                    Next t
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(Val(Totalt), "#0.00"))
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .Row = .Rows - 1
                    ' Bolds every cell of the last subtotal row, one column at a time.
                    For t = 0 To .get_Cols() - 1
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .Col = t
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .CellFontBold = True
                    Next t
                End If

                ' A grand total appears only with two or more groups. Three rows are added and the
                ' middle one (Rows - 2) receives the totals, leaving one empty row before and one
                ' after it.
                If counter > 1 Then
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .Rows = .Rows + 3
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & counter)
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 1, Format(Val(totalxx), "#0.00"))
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    For t = 1 To .get_Cols() - 2
                        ' temp starts at 0 for each month, so months with no matched amount are
                        ' written as 0.00.
                        temp = 0
                        If Not IsDBNull(totsamt(t - 1)) Then
                            temp = totsamt(t - 1)
                        End If
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .set_TextMatrix(.Rows - 2, t, Format(Val(temp), "#0.00"))
                    Next t

                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    .Row = .Rows - 2
                    'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    For t = 0 To .get_Cols() - 1
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .Col = t
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .CellBackColor = System.Drawing.Color.Yellow
                        'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                        .CellFontBold = True
                    Next t
                End If
            End If

            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.FixedRows. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .FixedRows = 1
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .Col = 1
            'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            .Row = 2
        End With

        ' Runs after the grid is finished, which includes fixing the header row and selecting row
        ' 2, column 1. It logs the form caption plus at most the first 200 characters of the
        ' label, cut with Mid.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ' ProcessNo is still 0 here when the query returned no rows, since pmsSetProcess runs only
        ' on the first record.
        Call pmsCloseProcess(ProcessNo)
        'End of processing


        If Not IsNothing(RcdSet) Then
            ' State 1 is ADO's open state, so Close is called only on an open recordset.
            If RcdSet.State = 1 Then
                RcdSet.Close()
            End If
            RcdSet = Nothing
        End If

        ' myform is a ByVal parameter, so this clears only the local reference; the caller's form
        ' object is unaffected.
        myform = Nothing

        ' Closes the connection opened at the start; the early-exit path closes it on its own.
        Connection.Close()

        RcdSet = Nothing
        ' Forces a garbage collection once the ADO references have been dropped.
        System.GC.Collect()
		
	End Sub
End Class
