Partial Public Class EvneVex
    ' Bill-wise sale by salesman: onnumberofcheck 1 = sale bills, 2 = transfer-out bills, 3 = both;
    ' selectedparty = salesman codes (comma list); date1/date2 = MM/dd/yyyy.
    Public Sub SaleReportBillAllBillBySalesMan(ByVal myform As Object, ByVal constring As String, ByVal onnumberofcheck As Integer, ByVal selectedparty As String, ByVal date1 As String, ByVal date2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim q1 As String = "SELECT party_1.pname As Salesman, sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.gross As gross, sale.prodwisetax As tax, sale.total As total FROM (sale LEFT JOIN party ON sale.pcode = party.pcode) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode WHERE sale.salespersonno In (" & selectedparty & ") And sale.invdate Between #" & date1 & "# And #" & date2 & "#"
        Dim q2 As String = "SELECT party_1.pname As Salesman, transferout.invno As invno, transferout.invdate As invdate, party.pname As party, transferout.gross As gross, transferout.prodwisetax As tax, transferout.total As total FROM (transferout LEFT JOIN party ON transferout.pcode = party.pcode) INNER JOIN party AS party_1 ON transferout.salespersonno = party_1.pcode WHERE transferout.salespersonno In (" & selectedparty & ") And transferout.invdate Between #" & date1 & "# And #" & date2 & "#"
        Dim query As String = IIf(onnumberofcheck = 1, q1, IIf(onnumberofcheck = 2, q2, q1 & " UNION ALL " & q2))
        Dim rs As New ADODB.Recordset
        rs.Open(query & " ORDER BY Salesman, invdate, invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim h() As String = {"SALES EXEC / BILL NO", "DATE", "PARTY", "GROSS", "TAX", "BILL AMOUNT"}
        SkFillGroupedGrid(myform, rs, h, New Integer() {2500, 1100, 3500, 1400, 1200, 1500}, 3, "|| Bill Wise Sale By Sales Exec ||", "Bill Wise Sale By Sales Exec From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
