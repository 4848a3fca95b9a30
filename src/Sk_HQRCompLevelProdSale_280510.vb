' Lists the quantity, free quantity and amount of product sales for the chosen companies,
' ProdLevel4 levels and party districts, grouped by district and party_2 name. The filter text and
' its values go with the group key and the date strings to SkProdSaleSql. Its command then runs
' through Rpt_CmdT, SkFillGroupedGrid fills the form, and the run is logged.
Partial Public Class EvneVex
    ' Company wise level product sale by HQtr: Hqcounter 1 = sale, 2 = transfer-out, 3 = both;
    ' MzCompNo1 = company codes, Sm_LevelNos = ProdLevel4 numbers, Sm_HQChoice = district numbers.
    Public Sub Sk_HQRCompLevelProdSale_280510(ByVal myform As Object, ByVal constring As String, ByVal MrDateFrom As String, ByVal MrDateTo As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Hqcounter As Integer, ByVal MzCompNo1 As String, ByVal Sm_LevelNos As String, ByVal Sm_HQChoice As String, ByVal MzDt As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' fv is shared by all three SkIn calls and handed on with f, so the filter text and its
        ' values are built together, in this order.
        Dim f As String = "product.company In " & SkIn(MzCompNo1, fv) & " And ProdLevel4.Sno In " & SkIn(Sm_LevelNos, fv) & " And party.partydistrict In " & SkIn(Sm_HQChoice, fv)
        ' VB evaluates arguments left to right, so SkProdSaleSql fills vals before vals.ToArray()
        ' reads it. A party with no district and party_2 name ABC is grouped under "BLANK / ABC".
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(Hqcounter, "iif(district.districtname Is Null, 'BLANK', district.districtname) & ' / ' & party_2.pname", f, fv, MrDateFrom, MrDateTo, vals), vals.ToArray()))
        ' The query uses the MrDateFrom/MrDateTo strings as given; cdt1 and cdt2 only format the
        ' title.
        SkFillGroupedGrid(myform, rs, New String() {"HQTR / COMPANY / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| Company Wise Level Product Sale Report ||", "Company Wise Level Product Sale Report From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
