' Lists unpaid bills for each salesman by unioning up to four sources (opening balances, sale,
' transfer-out and journal detail) into one parameterised query. Each source's table, bill number,
' date, amount, extra join and date condition come from one row of src, so all union parts share a
' single column list. Parameter values are pushed in the order their marks appear, and the sorted
' result is handed to SkFillGroupedGrid to draw.
Partial Public Class EvneVex
    ' Salesman-wise outstanding bills (amount > paid): opening balances, then sale (vtran 1, 3) and
    ' transfer-out (vtran 2, 3) bills of sfromdate..stoDate, journals when verpage = 1.
    ' vcus = quoted salesman names, vpro = quoted HQtr names (may be empty), ICusbill = 5 when vproduct
    ' holds bill-series conditions on Cinvno, vbrkpg = 1 sub-totals by HQtr, vbonus = 1 orders by party,
    ' ifoot = 1 limits to the party codes vcust.
    Public Sub SK_OutStandingsSalesManWise(ByVal myform As Object, ByVal constring As String, ByVal vtran As Integer, ByVal vcus As String, ByVal vpro As String, ByVal ICusbill As Integer, ByVal vproduct As String, ByVal vbrkpg As Integer, ByVal vclosing As Integer, ByVal vbonus As Integer, ByVal verpage As Integer, ByVal sfromdate As String, ByVal stoDate As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal ifoot As Integer = 0, Optional ByVal vcust As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' table, bill no, bill date, amount, detail join, date condition
        Dim src(,) As String = {{"Openingbalance", "Openingbalance.no1", "Openingbalance.[date]", "Openingbalance.dramount", "", "Openingbalance.Type = 'Distribution'"},
            {"sale", "sale.invno", "sale.invdate", "sale.gross", "", "sale.invdate Between ? And ?"},
            {"Transferout", "Transferout.invno", "Transferout.invdate", "Transferout.gross", "", "Transferout.invdate Between ? And ?"},
            {"journal", "journal.mno", "journal.mdate", "journaldetail.dramount", " INNER JOIN journaldetail ON journal.mno = journaldetail.mno", "journal.mdate Between ? And ?"}}
        Dim query As String = ""
        Dim vals As New List(Of Object)
        Dim t, p As String
        Dim i As Integer
        ' And binds tighter than Or, so each test pairs a source with its own switch: sale is
        ' skipped for vtran 2, transfer-out for vtran 1, and journals unless verpage is 1; opening
        ' balances are always read.
        For i = 0 To 3
            If i = 1 And vtran = 2 Or i = 2 And vtran = 1 Or i = 3 And verpage <> 1 Then Continue For
            t = src(i, 0)
            ' Journal paid amounts sit on the detail rows; the other sources keep paid on their
            ' header table.
            p = If(i = 3, "journaldetail.paid", t & ".paid")
            If query <> "" Then query = query & " UNION ALL "
            ' The salesman is the party linked through Salespersonno. With vbrkpg = 1 the bill
            ' party's district is appended, so the grouping label splits by HQtr. Only rows whose
            ' amount exceeds paid are kept, and balance is the difference between the two.
            query = query & "SELECT party.pname" & If(vbrkpg = 1, " & ' / ' & iif(district.districtname Is Null, '', district.districtname)", "") & " As Salesman, " & src(i, 1) & " As billno, " & src(i, 2) & " As billdate, party_1.pname As Party, " & src(i, 3) & " As billamt, " & p & " As paidamt, " & src(i, 3) & "-" & p & " As balance FROM ((" & If(i = 3, "(" & t & src(i, 4) & ")", t) & " LEFT JOIN party AS party_1 ON " & If(i = 3, "journaldetail", t) & ".pcode = party_1.pcode) LEFT JOIN party ON " & t & ".Salespersonno = party.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno WHERE Ltrim(rtrim(Party.Pname)) In " & SkIn(vcus, vals) & " And " & src(i, 3) & " > " & p & " And " & src(i, 5)
            ' Opening balances filter by Type rather than by the period, so only the dated sources
            ' take the two dates, placed after the salesman clause as their marks are.
            If i > 0 Then vals.Add(Rpt_MDY(sfromdate)) : vals.Add(Rpt_MDY(stoDate))
            If Trim(vpro) <> "" Then query = query & " And district.districtname In " & SkIn(vpro, vals)
            ' Adds one LIKE test for each bill-series pattern on the bill number; the whole
            ' pattern array is pushed as a single value.
            If ICusbill = 5 And Trim(vproduct) <> "" Then query = query & " And " & Rpt_LikeAny(src(i, 1), Rpt_Likes(vproduct).Length) : vals.Add(Rpt_Likes(vproduct))
            If ifoot = 1 And Trim(vcust) <> "" Then query = query & " And party_1.pcode In " & SkIn(vcust, vals)
        Next
        Dim rs As New ADODB.Recordset
        ' With vbonus = 1, bills are ordered by party within each salesman; otherwise they are
        ' ordered by date and bill number.
        rs.Open(Rpt_CmdT(cn, query & If(vbonus = 1, " ORDER BY Salesman, Party, billdate", " ORDER BY Salesman, billdate, billno"), vals.ToArray()))
        Dim h() As String = {"SALESMAN / BILL NO", "DATE", "PARTY", "BILL AMT", "PAID", "BALANCE"}
        SkFillGroupedGrid(myform, rs, h, New Integer() {2500, 1100, 3500, 1400, 1400, 1400}, 3, "|| Salesman Wise Outstandings ||", "Salesman Wise Outstandings From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
