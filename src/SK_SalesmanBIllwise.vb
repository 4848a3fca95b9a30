Partial Public Class EvneVex
    ' Salesman / route (party district) wise bills: company 1 = sale, 2 = transfer-out, 3 = both;
    ' vouchertype = salesman codes, csround = district numbers; cs/cs1 = MM/dd/yyyy.
    Public Sub SK_SalesmanBIllwise(ByVal myform As Object, ByVal constring As String, ByVal cs As String, ByVal cs1 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal company As Integer, ByVal vouchertype As String, ByVal csround As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim q1 As String = "SELECT party_1.pname & ' / ' & iif(district.districtname Is Null, '', district.districtname) As Salesman, sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.gross As gross, sale.prodwisetax As tax, sale.total As total FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode WHERE sale.salespersonno In (" & vouchertype & ") And party.partydistrict In (" & csround & ") And sale.invdate Between #" & cs & "# And #" & cs1 & "#"
        Dim q2 As String = "SELECT party_1.pname & ' / ' & iif(district.districtname Is Null, '', district.districtname) As Salesman, transferout.invno As invno, transferout.invdate As invdate, party.pname As party, transferout.gross As gross, transferout.prodwisetax As tax, transferout.total As total FROM ((transferout LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON transferout.salespersonno = party_1.pcode WHERE transferout.salespersonno In (" & vouchertype & ") And party.partydistrict In (" & csround & ") And transferout.invdate Between #" & cs & "# And #" & cs1 & "#"
        Dim query As String = IIf(company = 1, q1, IIf(company = 2, q2, q1 & " UNION ALL " & q2))
        Dim rs As New ADODB.Recordset
        rs.Open(query & " ORDER BY Salesman, invdate, invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim h() As String = {"SALESMAN / ROUTE / BILL NO", "DATE", "PARTY", "GROSS", "TAX", "BILL AMOUNT"}
        SkFillGroupedGrid(myform, rs, h, New Integer() {2500, 1100, 3500, 1400, 1200, 1500}, 3, "|| Sales Man / Route Wise Bill Report ||", "Sales Man / Route Wise Bill Report From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
