' Lists sale and transfer-out bills by salesman and party district. It unions one SELECT for each
' chosen table, with {t} replaced by the table name, and draws the sorted result through
' SkFillGroupedGrid.
Partial Public Class EvneVex
    ' Salesman / route (party district) wise bills: company 1 = sale, 2 = transfer-out, 3 = both;
    ' vouchertype = salesman codes, csround = district numbers; cs/cs1 = MM/dd/yyyy.
    Public Sub SK_SalesmanBIllwise(ByVal myform As Object, ByVal constring As String, ByVal cs As String, ByVal cs1 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal company As Integer, ByVal vouchertype As String, ByVal csround As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' The filter keeps {t} unresolved so each union part fills in its own table, and its list
        ' values are collected once in fv.
        Dim f As String = " WHERE {t}.salespersonno In " & SkIn(vouchertype, fv) & " And party.partydistrict In " & SkIn(csround, fv) & " And {t}.invdate Between ? And ?"
        Dim query As String = "", t As String
        For Each t In New String() {"sale", "transferout"}
            If (t = "sale" And company = 2) Or (t = "transferout" And company = 1) Then Continue For
            If query <> "" Then query = query & " UNION ALL "
            ' The inner join on the salesman drops bills whose salespersonno matches no party. The
            ' label joins the salesman name with the bill party's district.
            query = query & Replace("SELECT party_1.pname & ' / ' & iif(district.districtname Is Null, '', district.districtname) As Salesman, {t}.invno As invno, {t}.invdate As invdate, party.pname As party, {t}.gross As gross, {t}.prodwisetax As tax, {t}.total As total FROM (({t} LEFT JOIN party ON {t}.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON {t}.salespersonno = party_1.pcode" & f, "{t}", t)
            ' Every part repeats the salesman and district marks and the two dates, so fv is
            ' pushed again for each table, followed by the dates.
            vals.AddRange(fv) : vals.Add(Rpt_MDY(cs)) : vals.Add(Rpt_MDY(cs1))
        Next
        Dim rs As New ADODB.Recordset
        ' Ordering by the label keeps each salesman/route's bills together for the grouped grid.
        rs.Open(Rpt_CmdT(cn, query & " ORDER BY Salesman, invdate, invno", vals.ToArray()))
        Dim h() As String = {"SALESMAN / ROUTE / BILL NO", "DATE", "PARTY", "GROSS", "TAX", "BILL AMOUNT"}
        SkFillGroupedGrid(myform, rs, h, New Integer() {2500, 1100, 3500, 1400, 1200, 1500}, 3, "|| Sales Man / Route Wise Bill Report ||", "Sales Man / Route Wise Bill Report From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
