' Lists the sale and/or transfer-out bills of the chosen salesmen within the date range, grouped
' by salesman with subtotals and a grand total. It builds one SELECT per chosen bill table, joins
' them with UNION ALL and appends each part's parameter values in the same order. The ordered
' recordset then goes to SkFillGroupedGrid, which draws the grid.
Partial Public Class EvneVex
    ' Bill-wise sale by salesman: onnumberofcheck 1 = sale bills, 2 = transfer-out bills, 3 = both;
    ' selectedparty = salesman codes (comma list); date1/date2 = MM/dd/yyyy.
    Public Sub SaleReportBillAllBillBySalesMan(ByVal myform As Object, ByVal constring As String, ByVal onnumberofcheck As Integer, ByVal selectedparty As String, ByVal date1 As String, ByVal date2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' {t} stays a placeholder so one filter text serves both tables. SkIn adds the salesman
        ' list to fv once, and fv is then re-added to vals for every table pass.
        Dim f As String = " WHERE {t}.salespersonno In " & SkIn(selectedparty, fv) & " And {t}.invdate Between ? And ?"
        Dim query As String = "", t As String
        For Each t In New String() {"sale", "transferout"}
            ' Only 1 and 2 skip a table, so 3 or any other value reads both.
            If (t = "sale" And onnumberofcheck = 2) Or (t = "transferout" And onnumberofcheck = 1) Then Continue For
            If query <> "" Then query = query & " UNION ALL "
            query = query & Replace("SELECT party_1.pname As Salesman, {t}.invno As invno, {t}.invdate As invdate, party.pname As party, {t}.gross As gross, {t}.prodwisetax As tax, {t}.total As total FROM ({t} LEFT JOIN party ON {t}.pcode = party.pcode) INNER JOIN party AS party_1 ON {t}.salespersonno = party_1.pcode" & f, "{t}", t)
            ' The order follows the ? marks in f: the salesman list first, then the two dates.
            vals.AddRange(fv) : vals.Add(Rpt_MDY(date1)) : vals.Add(Rpt_MDY(date2))
        Next
        Dim rs As New ADODB.Recordset
        ' The ORDER BY covers the whole union. Sorting by Salesman first keeps each salesman's
        ' bills together, which matters because SkFillGroupedGrid starts a new group whenever
        ' field 0 changes.
        rs.Open(Rpt_CmdT(cn, query & " ORDER BY Salesman, invdate, invno", vals.ToArray()))
        Dim h() As String = {"SALES EXEC / BILL NO", "DATE", "PARTY", "GROSS", "TAX", "BILL AMOUNT"}
        ' With nt = 3, bill no, date and party are text columns, and gross, tax and bill amount
        ' are summed.
        SkFillGroupedGrid(myform, rs, h, New Integer() {2500, 1100, 3500, 1400, 1200, 1500}, 3, "|| Bill Wise Sale By Sales Exec ||", "Bill Wise Sale By Sales Exec From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
