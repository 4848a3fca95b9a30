' Draws the bill-level HQtr/party/company sale grid in two passes over one recordset. The union
' query returns one row for each bill and company, with that company's line amounts summed. A
' first pass collects the companies that occur into sorted columns; the recordset is then rewound,
' and rows are written as the HQtr, party and bill keys change. Each row feeds four running arrays
' (bill, party, HQtr, grand). HqrPartyTotalRow prints and clears the party and HQtr arrays at each
' break, so the breaks depend on the query's order by hq, pn, dt, kind, bno.
Partial Public Class EvneVex

    ' HQtr/Party wise sale, detail: the bills that make up SK_SaleReportCompHqrPartySuMMary's
    ' figures. Same selections: company codes P_TCOMP, HQtr codes P_THQR (empty = every HQtr,
    ' BLANK HQR for a party without one), P_RTYPE 1 sales, 2 transfers out, 3 both; the amount
    ' of a line is quantity * rate - discount, in the column of the product's company. Under each
    ' HQtr (yellow) each party (bold) has its bills (bill no, date, type, one column a company,
    ' TOTAL) and a PARTY TOTAL row; then HQtr TOTAL rows and G TOTAL.
    Public Sub SK_SaleReportCompHqrPartyDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOMP As String, ByVal P_THQR As String, ByVal P_RTYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim p_con As New ADODB.Connection
        p_con.Open(constring)
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Text = "|| HQtr Wise Party [Detail] Company Sale Report ||"
        myform.Label3.Text = "HQtr Party Wise Sale Detail Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' A LetterFormat other than 0 fills the grid while the form stays hidden.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        JK_ShowProgressbar("HQtr Wise Party [Detail] Company Sale", "Preparing...", myform, 0, 0, "")

        Dim vals As New List(Of Object)
        Dim comps() As Object = Rpt_Items(P_TCOMP)
        Dim hqrs() As Object = Rpt_Items(P_THQR)
        ' Here party is the company, reached through product.company, so P_TCOMP matches company
        ' codes. The HQtr test applies to the bill party's district and is added only when HQtr
        ' codes were given.
        Dim filt As String = " and party.pcode in (" & Rpt_Marks(comps) & ")" & IIf(hqrs.Length > 0, " and district.districtno in (" & Rpt_Marks(hqrs) & ")", "")
        Dim u As String = ""
        Dim t As String
        For Each t In New String() {"sale", "transferout"}
            If (t = "sale" And P_RTYPE = 2) Or (t = "transferout" And P_RTYPE = 1) Then Continue For
            If u <> "" Then u = u & " union all "
            ' Every {t} becomes the table name, so the same text serves sale/saledetail and
            ' transferout/transferoutdetail; kind holds the upper-cased table name.
            u = u & Replace("select district.districtname as hq, party_1.pname as pn, {t}.invdate as dt, {t}.invno as bno, '" & UCase(t) & "' as kind, party.pname as cname, party.pcode as cno, sum({t}detail.quantity*{t}detail.rate-{t}detail.discount) as amt" _
                & " from (((({t} inner join {t}detail on {t}.invno={t}detail.invno) inner join product on {t}detail.pno1=product.pno1) inner join party on product.company=party.pcode) left join party as party_1 on {t}.pcode=party_1.pcode) left join district on party_1.partydistrict=district.districtno" _
                & " where {t}.invdate between ? and ?" & filt & " group by district.districtname, party_1.pname, {t}.invdate, {t}.invno, party.pname, party.pcode", "{t}", t)
            ' Each union part pushes its two dates and then both lists.
            vals.Add(Rpt_MDY(p_Dt1)) : vals.Add(Rpt_MDY(p_Dt2)) : vals.Add(comps) : vals.Add(hqrs)
        Next
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(p_con, "select * from (" & u & ") as x order by hq, pn, dt, kind, bno", vals.ToArray()))

        ' One column a company that has a line, by name as in the summary.
        Dim cols As New SortedList(Of String, Integer)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' The key is name|code, so companies sort by name and two companies sharing a name
            ' still get separate columns.
            If Not cols.ContainsKey(rs.Fields("cname").Value & "|" & rs.Fields("cno").Value) Then cols.Add(rs.Fields("cname").Value & "|" & rs.Fields("cno").Value, 0)
            rs.MoveNext()
        Loop
        Dim g As Object = myform.MSHFlexGrid1
        Dim n As Integer = cols.Count
        Dim c As Integer
        g.Clear()
        g.Rows = 1
        ' There are three label columns, one column for each company, and TOTAL.
        g.set_Cols(n + 4)
        g.set_TextMatrix(0, 0, "HQtr / PARTY / BILL NO")
        g.set_TextMatrix(0, 1, "DATE")
        g.set_TextMatrix(0, 2, "TYPE")
        For c = 0 To n - 1
            g.set_TextMatrix(0, c + 3, Split(cols.Keys(c), "|")(0))
        Next
        g.set_TextMatrix(0, n + 3, "TOTAL")
        For c = 0 To n + 3
            g.set_ColWidth(c, IIf(c = 0, 3000, IIf(c < 3, 1200, 1500)))
            g.set_ColAlignment(c, IIf(c < 3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next

        ' Totals of the bill, party, HQtr and report: one slot a company and the last for TOTAL.
        Dim bill(n), party(n), hq(n), grand(n) As Double
        Dim hqName As String = Nothing, pName As String = Nothing, bKey As String = Nothing, h As String
        Dim r As Integer
        ' The column pass left the recordset at EOF, so it is rewound before the drawing pass;
        ' this needs a cursor that can move back.
        If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.RecordCount > 0 Then rs.MoveFirst()
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' A cancel from the progress bar closes the recordset and connection and leaves the
            ' grid partly filled.
            If JK_ReSetProgressbar("HQtr Wise Party [Detail] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                rs.Close() : p_con.Close()
                Exit Sub
            End If
            ' A party with no district is shown under BLANK HQR.
            h = IIf(rs.Fields("hq").Value & "" <> "", rs.Fields("hq").Value & "", "BLANK HQR")
            ' On a break the previous party is closed first, then the previous HQtr if it changed,
            ' so PARTY TOTAL always comes before HQtr TOTAL. At the first row both names are
            ' Nothing and nothing is flushed.
            If h <> hqName Or rs.Fields("pn").Value & "" <> pName Then
                If pName IsNot Nothing Then HqrPartyTotalRow(g, "PARTY TOTAL : ", party, False)
                If hqName IsNot Nothing And h <> hqName Then HqrPartyTotalRow(g, "HQtr TOTAL : ", hq, False)
                If h <> hqName Then
                    r = g.Rows : g.Rows = r + 1
                    g.set_TextMatrix(r, 0, h)
                    g.Row = r : g.Col = 0 : g.CellFontBold = True : g.CellBackColor = Color.Yellow
                End If
                r = g.Rows : g.Rows = r + 1
                g.set_TextMatrix(r, 0, rs.Fields("pn").Value & "")
                g.Row = r : g.Col = 0 : g.CellFontBold = True
                ' bKey is reset so that the first bill of a new party always opens its own row.
                hqName = h : pName = rs.Fields("pn").Value & "" : bKey = Nothing
            End If
            ' A bill spans several recordset rows (one for each company), so a new grid row and a
            ' cleared bill array come only when kind or bill number changes.
            If rs.Fields("kind").Value & "|" & rs.Fields("bno").Value <> bKey Then
                ReDim bill(n)
                r = g.Rows : g.Rows = r + 1
                g.set_TextMatrix(r, 0, rs.Fields("bno").Value & "")
                g.set_TextMatrix(r, 1, Format(CDate(rs.Fields("dt").Value), "dd/MM/yyyy"))
                g.set_TextMatrix(r, 2, rs.Fields("kind").Value & "")
                bKey = rs.Fields("kind").Value & "|" & rs.Fields("bno").Value
            End If
            ' Finds this company's column with the same name|code key used to build the columns.
            c = cols.IndexOfKey(rs.Fields("cname").Value & "|" & rs.Fields("cno").Value)
            ' Every row adds its amount to the company slot and to the last (TOTAL) slot of all
            ' four arrays.
            For Each tot As Double() In New Double()() {bill, party, hq, grand}
                tot(c) = tot(c) + Val(rs.Fields("amt").Value & "")
                tot(n) = tot(n) + Val(rs.Fields("amt").Value & "")
            Next
            ' The bill row is rewritten after each company row, so it ends up showing the full
            ' bill totals.
            For c = 0 To n
                g.set_TextMatrix(r, c + 3, Format(bill(c), "0.00"))
            Next
            rs.MoveNext()
        Loop
        ' With no rows nothing was written, so no totals are added; otherwise the last party and
        ' HQtr are closed and G TOTAL follows.
        If pName IsNot Nothing Then
            HqrPartyTotalRow(g, "PARTY TOTAL : ", party, False)
            HqrPartyTotalRow(g, "HQtr TOTAL : ", hq, False)
            HqrPartyTotalRow(g, "G TOTAL : ", grand, True)
        End If
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        g.FixedRows = 1
        JK_CloseProgressbar()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        p_con.Close()
    End Sub

    ' A bold total row of the HQtr/party detail (yellow when grand): caption, the amounts of
    ' tot from column 3 on; tot is then cleared.
    Private Sub HqrPartyTotalRow(ByVal g As Object, ByVal caption As String, ByVal tot() As Double, ByVal grand As Boolean)
        Dim c As Integer
        Dim r As Integer = g.Rows
        g.Rows = r + 1
        g.set_TextMatrix(r, 0, caption)
        ' Columns 0 to tot.Length + 2 cover the three caption columns plus one column for each
        ' slot of tot. For example, three companies give tot four slots and columns 0..6; only
        ' columns from 3 on get amounts.
        For c = 0 To tot.Length + 2
            If c >= 3 Then g.set_TextMatrix(r, c, Format(tot(c - 3), "0.00"))
            g.Row = r : g.Col = c : g.CellFontBold = True
            If grand Then g.CellBackColor = Color.Yellow
        Next
        ' Clearing tot lets the caller reuse the same party and HQtr arrays for the next group.
        Array.Clear(tot, 0, tot.Length)
    End Sub

End Class
