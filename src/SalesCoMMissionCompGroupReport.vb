' Builds a commission grid from sale and/or transfer-out bill lines, read from one or more year
' databases through the same SQL. For each database it first loads commission rates keyed by
' account group plus company or product group. It then adds the bill lines into a sorted
' dictionary of bills, each holding per-column amounts and a running commission. Column names
' gather in a second sorted dictionary, so the amount columns come out in text order. The grid is
' written bill by bill, and SalesCoMMissionTotalRow writes and clears the person subtotal whenever
' the person changes, then writes the grand total at the end.
Partial Public Class EvneVex
    ' Body shared by the company/group wise commission reports (the SK_ and MR_
    ' SalesCoMMissionCompGroupWise routines). One row per chosen bill under its salesman (or party),
    ' one amount column per company (its Ref By, or its code, as column name) or per product group,
    ' then the bill total, the commission, the TDS on it and the net commission.
    ' conns: the year databases to read (Nothing = constring alone), each through the same SQL.
    ' P_Type: 1 sale, 2 transfer out, 3 both. P_CompGrp: 1 company wise, 2 group wise.
    ' P_Comm: "SALESMAN COMMISSION" or "PARTY COMMISSION". P_Commper: flat commission % on the
    ' bill total (0 = the rates of the Commission table for the chosen account groups P_Groups).
    ' P_Salesmen, P_Parties, P_Bills: quoted name / bill lists. P_OnColl: 1 = on the collected
    ' part of each bill (paid / total). P_SpShow: 2 = salesman taken from the bill lines.
    Private Sub SalesCoMMissionCompGroupReport(ByVal myform As Object, ByVal constring As String, ByVal conns As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Type As Object, ByVal P_CompGrp As Object, ByVal P_Head As Object, ByVal P_Comm As Object, ByVal P_Commper As Object, ByVal P_Salesmen As Object, ByVal P_Parties As Object, ByVal P_Tds As Object, ByVal P_Bills As Object, ByVal P_OnColl As Object, ByVal P_SpShow As Object, ByVal P_Groups As Object, ByVal P_RefBy As Object, ByVal LoginOperator As Object, ByVal LetterFormat As Integer)
        On Error Resume Next
        Dim partyComm As Boolean = (P_Comm & "" = "PARTY COMMISSION")
        Dim grpWise As Boolean = (Val(P_CompGrp) = 2)
        ' When no connections are passed, one is opened here and closed at the end. Connections
        ' the caller passes are left open.
        Dim own As Boolean = IsNothing(conns)
        If own Then
            conns = New ADODB.Connection() {New ADODB.Connection}
            conns(0).Open(constring)
        End If
        Dim cols As New SortedDictionary(Of String, Integer)
        Dim bills As New SortedDictionary(Of String, Object())
        Dim rates As New Dictionary(Of String, Double)
        Dim rs As ADODB.Recordset
        Dim sql, colName, key As String
        Dim y, t As Integer
        Dim amt, rate As Double
        Dim bill() As Object
        For y = 0 To UBound(conns)
            ' Rates are reloaded for each database because each one has its own Commission table.
            ' The first row read for a key wins when periods overlap.
            rates.Clear()
            If Val(P_Commper) = 0 And P_Groups & "" <> "" Then
                rs = New ADODB.Recordset
                ' The ? values are the group list, then p_Dt2, then p_Dt1. This picks periods that
                ' overlap the report range: Fromdate on or before its end and Todate on or after
                ' its start.
                rs.Open(Rpt_CmdT(conns(y), "SELECT CoMMission.acGroup, CoMMissiondetail.Company, CoMMissiondetail.Gno, CoMMissiondetail.CoMMissionper FROM CoMMission INNER JOIN CoMMissiondetail ON CoMMission.Sno = CoMMissiondetail.Sno WHERE CoMMission.acGroup IN (" & Rpt_Marks(Rpt_Items(P_Groups)) & ") AND CoMMission.Fromdate <= ? AND CoMMission.Todate >= ?", Rpt_Items(P_Groups), Rpt_MDY(p_Dt2), Rpt_MDY(p_Dt1)), conns(y), ADODB.CursorTypeEnum.adOpenStatic)
                Do While Not rs.EOF
                    ' The key is the account group, then "|G" and Gno or "|C" and the company
                    ' code, e.g. group AGENTS with company 12 gives "AGENTS|C12".
                    key = rs.Fields("acGroup").Value & IIf(grpWise, "|G" & rs.Fields("Gno").Value, "|C" & rs.Fields("Company").Value)
                    If Not rates.ContainsKey(key) Then rates.Add(key, Val(rs.Fields("CoMMissionper").Value & ""))
                    rs.MoveNext()
                Loop
                rs.Close()
            End If
            For t = 1 To 2
                ' t = 1 reads sale/saledetail and t = 2 reads transferout/transferoutdetail;
                ' P_Type 3 runs both.
                If Val(P_Type) <> t And Val(P_Type) <> 3 Then Continue For
                ' For party commission the "person" is the bill's own party. Otherwise it is the
                ' salesman from the bill header, or from the bill lines when P_SpShow is 2. The
                ' salesman filter is only added for salesman commission with a non-empty list.
                sql = "SELECT h.invno, h.invdate, h.total, h.paid, prt.pname AS party, sp.pname AS person, sp.accounttype AS acgrp, product.company, cmp.pcode AS ccode, cmp.prefby, product.groupname, d.amount" _
                    & " FROM ((((" & IIf(t = 1, "sale AS h INNER JOIN saledetail AS d", "transferout AS h INNER JOIN transferoutdetail AS d") & " ON h.invno=d.invno) INNER JOIN product ON d.pno1=product.pno1)" _
                    & " INNER JOIN party AS cmp ON product.company=cmp.pcode) INNER JOIN party AS prt ON h.pcode=prt.pcode) INNER JOIN party AS sp ON " & IIf(partyComm, "h.pcode", IIf(Val(P_SpShow) = 2, "d.salespersonno", "h.salespersonno")) & "=sp.pcode" _
                    & " WHERE h.invdate BETWEEN ? AND ? AND prt.pname IN (" & Rpt_Marks(Rpt_Items(P_Parties)) & ") AND h.invno IN (" & Rpt_Marks(Rpt_Items(P_Bills)) & ")" _
                    & IIf(partyComm Or P_Salesmen & "" = "", "", " AND sp.pname IN (" & Rpt_Marks(Rpt_Items(P_Salesmen)) & ")")
                rs = New ADODB.Recordset
                ' Values follow the ? order: two dates, parties, bills, then salesmen. An empty
                ' array is passed for party commission because that clause is absent.
                rs.Open(Rpt_CmdT(conns(y), sql, Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2), Rpt_Items(P_Parties), Rpt_Items(P_Bills), IIf(partyComm, New Object() {}, Rpt_Items(P_Salesmen))), conns(y), ADODB.CursorTypeEnum.adOpenStatic)
                Do While Not rs.EOF
                    If grpWise Then
                        colName = rs.Fields("groupname").Value & ""
                        key = rs.Fields("acgrp").Value & "|G" & colName
                    Else
                        ' The company column is headed by its Ref By when P_RefBy is set and Ref
                        ' By is non-empty, otherwise by the company's party code.
                        colName = IIf(P_RefBy = True And rs.Fields("prefby").Value & "" <> "", rs.Fields("prefby").Value & "", rs.Fields("ccode").Value & "")
                        key = rs.Fields("acgrp").Value & "|C" & rs.Fields("company").Value
                    End If
                    rate = 0
                    If rates.ContainsKey(key) Then rate = rates(key)
                    ' A flat P_Commper replaces any table rate for every line.
                    If Val(P_Commper) <> 0 Then rate = Val(P_Commper)
                    amt = Val(rs.Fields("amount").Value & "")
                    ' On the collected basis a line counts in proportion to paid / total. For
                    ' example, 500 on a bill of total 2000 with 1000 paid counts 250. A zero total
                    ' counts 0 instead of dividing.
                    If Val(P_OnColl) = 1 Then amt = IIf(Val(rs.Fields("total").Value & "") <> 0, amt * Val(rs.Fields("paid").Value & "") / Val(rs.Fields("total").Value & ""), 0)
                    If Not cols.ContainsKey(colName) Then cols.Add(colName, 0)
                    ' Chr(1) separators and a yyyyMMdd date make the sorted dictionary order bills
                    ' by person, then date, then invoice number compared as text. The year index
                    ' and table number keep the same invoice number from different years or tables
                    ' apart.
                    key = rs.Fields("person").Value & Chr(1) & Format(rs.Fields("invdate").Value, "yyyyMMdd") & Chr(1) & rs.Fields("invno").Value & Chr(1) & y & t
                    If Not bills.ContainsKey(key) Then
                        ' Slots: 0 person, 1 date text, 2 bill no, 3 party, 4 amounts per column
                        ' name, 5 commission so far.
                        bills.Add(key, New Object() {rs.Fields("person").Value & "", Format(rs.Fields("invdate").Value, "dd/MM/yyyy"), rs.Fields("invno").Value & "", rs.Fields("party").Value & "", New Dictionary(Of String, Double), 0.0})
                    End If
                    bill = bills(key)
                    If bill(4).ContainsKey(colName) Then bill(4)(colName) = bill(4)(colName) + amt Else bill(4).Add(colName, amt)
                    ' Each line adds commission at its own rate, so a bill mixing companies mixes
                    ' rates: 1000 at 2% plus 500 at 5% gives 45.
                    bill(5) = bill(5) + amt * rate / 100
                    rs.MoveNext()
                Loop
                rs.Close()
            Next
        Next

        Dim g As Object = myform.MSHFlexGrid1
        ' A non-zero LetterFormat fills the grid with the form hidden.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        myform.Text = "COMMISSION REPORT"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), Drawing.FontStyle.Bold)
        myform.Label3.Text = P_Head & P_Comm & " From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim n As Integer = cols.Count
        Dim c, r As Integer
        g.Rows = 1
        ' There are 3 text columns, n amount columns, then TOTAL, COMMISSION, TDS and NET COMM.,
        ' which is n + 7 in all.
        g.set_Cols(n + 7)
        g.FixedRows = 1
        Dim heads As New List(Of String)(New String() {"BILL NO", "DATE", "PARTY"})
        heads.AddRange(cols.Keys)
        heads.AddRange(New String() {"TOTAL", "COMMISSION", "TDS", "NET COMM."})
        For c = 0 To n + 6
            g.set_TextMatrix(0, c, heads(c))
            g.set_ColWidth(c, IIf(c = 2, 2800, IIf(c < 2, 1100, 1200)))
            g.set_ColAlignment(c, IIf(c < 3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        ' sums(0) = this salesman, sums(1) = grand total; per column, then total, comm, tds, net.
        Dim sums(1, n + 3) As Double
        ' v holds the current bill's n column amounts at 0..n-1, then total, commission, TDS and
        ' net at n..n+3.
        Dim v(n + 3) As Double
        Dim person As String = Nothing
        Dim nCnt As Integer = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        For Each bill In bills.Values
            ' When pmsProcessStatus returns True the routine leaves at once, keeping the rows
            ' already written.
            If pmsProcessStatus(nCnt, "") Then Exit Sub
            ' Bills arrive sorted by person, so a change of person means the previous person's
            ' subtotal is complete and is written before the new heading row.
            If person IsNot Nothing And bill(0) <> person Then SalesCoMMissionTotalRow(g, person & " Total :", sums, 0, n)
            If bill(0) <> person Then
                r = g.Rows : g.Rows = r + 1
                g.set_TextMatrix(r, 0, bill(0))
                g.Row = r : g.Col = 0 : g.CellFontBold = True
                person = bill(0)
            End If
            r = g.Rows : g.Rows = r + 1
            g.set_TextMatrix(r, 0, bill(2)) : g.set_TextMatrix(r, 1, bill(1)) : g.set_TextMatrix(r, 2, bill(3))
            For c = 0 To n - 1
                v(c) = 0
                ' Amounts are matched by column header name; a column the bill has no lines for
                ' shows 0.
                If bill(4).ContainsKey(heads(c + 3)) Then v(c) = bill(4)(heads(c + 3))
            Next
            v(n) = 0
            For c = 0 To n - 1
                v(n) = v(n) + v(c)
            Next
            ' Commission is rounded per bill and TDS is taken on the rounded figure: 45.678
            ' becomes 45.68, TDS at 10% is 4.57, and net is 41.11.
            v(n + 1) = Math.Round(bill(5), 2)
            v(n + 2) = Math.Round(v(n + 1) * Val(P_Tds) / 100, 2)
            v(n + 3) = v(n + 1) - v(n + 2)
            For c = 0 To n + 3
                g.set_TextMatrix(r, c + 3, Format(v(c), "0.00"))
                ' Each value is added to both the person level and the grand level; the person
                ' level is cleared by each subtotal row.
                sums(0, c) = sums(0, c) + v(c)
                sums(1, c) = sums(1, c) + v(c)
            Next
        Next
        ' With no bills, no total rows are written and the grid keeps only its heading.
        If person IsNot Nothing Then
            SalesCoMMissionTotalRow(g, person & " Total :", sums, 0, n)
            SalesCoMMissionTotalRow(g, "Grand Total :", sums, 1, n)
        End If
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(nCnt)
        If own Then conns(0).Close()
    End Sub

    ' Writes a bold total row from sums(which, ...) and clears that level.
    Private Sub SalesCoMMissionTotalRow(ByVal g As Object, ByVal caption As String, ByVal sums(,) As Double, ByVal which As Integer, ByVal n As Integer)
        ' The array is a reference type, so zeroing sums(which, ...) here also clears it for the
        ' caller, and the next person starts from zero.
        Dim r As Integer = g.Rows
        Dim c As Integer
        g.Rows = r + 1
        g.set_TextMatrix(r, 0, caption)
        For c = 0 To n + 3
            g.set_TextMatrix(r, c + 3, Format(sums(which, c), "0.00"))
            sums(which, c) = 0
        Next
        ' Every column of the row is bolded, the caption included.
        For c = 0 To n + 6
            g.Row = r : g.Col = c : g.CellFontBold = True
        Next
    End Sub
End Class
