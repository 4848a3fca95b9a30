' Builds a month-by-month grid of sale, collection and credit-note totals, with one row for each
' state or area, year file and kind. For each connection it shifts the cdt1..cdt2 span into that
' file's year. It then unions the chosen source tables into one grouped query and adds each
' returned month sum into a row keyed by group, year and kind. The keys sort in a
' SortedDictionary, so rows come out grouped by state, then in connection order, then as SALE,
' COLLECTION and CREDIT. The grid is drawn from that dictionary only after every file has been
' read.
Partial Public Class EvneVex

    ' MULTIYEAR SALE COLL CREDIT [STATE/PARTY WISE]: for each year file (connections
    ' myconnectorary, years cdtary..cdtary1) the months of cdt1..cdt2 moved into that year; a row a
    ' state (an area when cbyarea = 1) of cstate (quoted names, none = all), year and kind: the
    ' sale (myitemcount2 1 sales, 2 transfers out, 3 both), the collection (receipts) and the
    ' credit notes, a column a month and the total.
    Public Sub SK_MultiYearSaleStateMonthly_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cmyprefdate1 As String, ByVal cmyprefdate2 As String, ByVal myconnectorary() As ADODB.Connection, ByVal cdtary() As Date, ByVal cdtary1() As Date, ByVal cbyarea As Integer, ByVal cttlname1 As String, ByVal cttlname As String, ByVal strsdate1 As String, ByVal strsdate2 As String, ByVal cstate As String, ByVal myitemcount2 As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim g As String = If(cbyarea = 1, "area.areaname", "[state].statename")
        Dim names() As Object = Rpt_Items(cstate)
        ' The names list filters the grouping column itself, so with cbyarea = 1 the quoted cstate
        ' names are matched against area names.
        Dim nf As String = If(names.Length > 0, " and " & g & " in (" & Rpt_Marks(names) & ")", "")
        ' {t}, {d}, {v} and {k} are filled in for each table in the loop below; district, area and
        ' state are left joins, so a party whose chain is incomplete still reaches the filter.
        Dim pj As String = " left join (((party left join district on party.partydistrict=district.districtno) left join area on district.areano=area.areano) left join [state] on area.stateno=[state].stateno) on {t}.pcode=party.pcode where {t}.{d} between ? and ?" & nf
        Dim part As String = "select " & g & " as g, {k} as ty, {t}.{d} as dt, {t}.{v} as v from {t}" & pj
        Dim months As New List(Of Date)
        ' Columns start at the first of cdt1's month and stop after cdt2 or at twelve, so each
        ' calendar month number appears at most once and a month number alone identifies a column.
        Dim m As Date = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do While m <= cdt2 And months.Count < 12
            months.Add(m)
            m = m.AddMonths(1)
        Loop
        Dim rows As New SortedDictionary(Of String, Double())
        Dim i, c As Integer
        For i = 0 To myconnectorary.Length - 1
            ' The range is moved into year file i: cdt1's month and day in that file's starting
            ' year, pushed one year on when that falls before the file starts. For a file starting
            ' in April and a January cdt1, the start year's January is earlier, so the following
            ' January is used.
            Dim d1 As Date = DateSerial(Year(cdtary(i)), Month(cdt1), cdt1.Day)
            If d1 < cdtary(i) Then d1 = d1.AddYears(1)
            ' d2 keeps the original span length, so a 30-day range stays 30 days in every file.
            Dim d2 As Date = d1.AddDays((cdt2 - cdt1).TotalDays)
            Dim sql As String = ""
            Dim vals As New List(Of Object)
            Dim t As String
            For Each t In New String() {"sale", "transferout", "moneydetail", "credit"}
                ' myitemcount2 = 3 keeps both sale and transferout; receipts and credit notes are
                ' always included.
                If (t = "sale" And myitemcount2 = 2) Or (t = "transferout" And myitemcount2 = 1) Then Continue For
                ' Sale and transfer-out rows both get the label '1 SALE', so with both kinds
                ' chosen they sum into one row; the digit prefixes fix the sort order of the
                ' kinds.
                sql = sql & If(sql = "", "", " union all ") & part.Replace("{k}", If(t = "moneydetail", "'2 COLLECTION'", If(t = "credit", "'3 CREDIT'", "'1 SALE'"))).Replace("{d}", If(t = "moneydetail", "mdate", If(t = "credit", "creditdate", "invdate"))).Replace("{v}", If(t = "moneydetail", "cramount", If(t = "credit", "amount", "total"))).Replace("{t}", t)
                ' Each union part has two date marks and the names list, pushed in the order they
                ' appear in that part.
                vals.Add(d1) : vals.Add(d2) : vals.Add(names)
            Next
            Dim rs As New ADODB.Recordset
            ' The query groups by month number only, which is enough because each column holds a
            ' distinct month number.
            rs.Open(Rpt_CmdT(myconnectorary(i), "select g, ty, month(dt), sum(v) from (" & sql & ") as x group by g, ty, month(dt)", vals.ToArray()))
            Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
                ' Key = group, tab, two-digit file index plus the year label, tab, kind label; the
                ' index makes years sort in connection order and is stripped before display.
                Dim key As String = rs.Fields(0).Value & vbTab & i.ToString("00") & Format(cdtary(i), "yyyy") & "-" & Format(cdtary1(i), "yy") & vbTab & rs.Fields(1).Value
                ' The array has months.Count + 1 slots: one for each column and the last for the
                ' row total.
                If Not rows.ContainsKey(key) Then rows(key) = New Double(months.Count) {}
                For c = 0 To months.Count - 1
                    ' If no column has this month, c ends at months.Count and the sum is skipped.
                    If months(c).Month = Val(rs.Fields(2).Value & "") Then Exit For
                Next
                ' The same sum goes into the month column and into the total slot.
                If c < months.Count Then rows(key)(c) = rows(key)(c) + Val(rs.Fields(3).Value & "") : rows(key)(months.Count) = rows(key)(months.Count) + Val(rs.Fields(3).Value & "")
                rs.MoveNext()
            Loop
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Next
        myform.Text = cttlname1
        myform.Label3.Text = cttlname
        myform.MSHFlexGrid1.Rows = 1
        ' There are three label columns, one column for each month, and TOTAL.
        myform.MSHFlexGrid1.set_Cols(months.Count + 4)
        Dim h() As String = New String() {If(cbyarea = 1, "AREA", "STATE"), "YEAR", "TYPE"}.Concat(months.Select(Function(x) UCase(Format(x, "MMM")))).Concat(New String() {"TOTAL"}).ToArray()
        For c = 0 To h.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, h(c))
            myform.MSHFlexGrid1.set_ColWidth(c, If(c = 0, 2500, 1200))
            myform.MSHFlexGrid1.set_ColAlignment(c, If(c < 3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        Dim kv As KeyValuePair(Of String, Double())
        For Each kv In rows
            Dim r As Integer = myform.MSHFlexGrid1.Rows
            Dim k() As String = Split(kv.Key, vbTab)
            myform.MSHFlexGrid1.Rows = r + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, k(0))
            ' Mid(..., 3) drops the two-digit index from the year and the digit and space from the
            ' kind, so '1 SALE' shows as SALE.
            myform.MSHFlexGrid1.set_TextMatrix(r, 1, Mid(k(1), 3))
            myform.MSHFlexGrid1.set_TextMatrix(r, 2, Mid(k(2), 3))
            For c = 0 To months.Count
                myform.MSHFlexGrid1.set_TextMatrix(r, c + 3, Format(kv.Value(c), "0.00"))
            Next
        Next
        ' FixedRows is set only when a data row exists, since it must stay below Rows.
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
