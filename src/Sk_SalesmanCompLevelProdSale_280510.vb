' Lists product sales for the chosen salesmen, ProdLevel4 levels and company codes, grouped by
' salesman and party_2 name. The filter and its values go with the bReportMode choice and the
' bcallfrom/bcallto strings to SkProdSaleSql. Rpt_CmdT runs the result, SkFillGroupedGrid shows
' it, and the run is logged.
Partial Public Class EvneVex
    ' SalesMan / company wise level product sale: bReportMode 1 = sale, 2 = transfer-out, 3 = both;
    ' bslevel = salesman codes, blevelsno = ProdLevel4 numbers, bscompsno = company codes.
    Public Sub Sk_SalesmanCompLevelProdSale_280510(ByVal myform As Object, ByVal constring As String, ByVal bcallfrom As String, ByVal bcallto As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal bReportMode As Integer, ByVal bslevel As String, ByVal blevelsno As String, ByVal bscompsno As String, ByVal temp2 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' The salesman filter is on {t}.salespersonno, so it is matched by number, not by name.
        Dim f As String = "{t}.salespersonno In " & SkIn(bslevel, fv) & " And ProdLevel4.Sno In " & SkIn(blevelsno, fv) & " And product.company In " & SkIn(bscompsno, fv)
        ' Unlike the HQtr report, the group key has no BLANK substitute for a missing name.
        ' SkProdSaleSql runs before vals.ToArray() is read.
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(bReportMode, "party_1.pname & ' / ' & party_2.pname", f, fv, bcallfrom, bcallto, vals), vals.ToArray()))
        SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / COMPANY / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| SalesMan / Company Wise Level Product Sale Report ||", "SalesMan / Company Wise Level Product Sale Report From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
