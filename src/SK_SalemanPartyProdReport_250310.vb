' Builds a grouping label expression and a filter, lets SkProdSaleSql assemble the product sale
' query from them, and draws the opened recordset with SkFillGroupedGrid. Filter values collect in
' fv. SkProdSaleSql receives both fv and vals, and vals then goes to the command with the returned
' SQL.
Partial Public Class EvneVex
    ' Salesman / HQtr / party / product sale: retchkby 1 = sale, 2 = transfer-out, 3 = both; retbywhat1 and
    ' retbywhat2 = quoted salesman and HQtr names; retstring = the caller's party / product condition;
    ' rettbylevel 1 = party wise, 2 = product wise, 3 = HQtr/product wise; retchkgroupby1 = 1 groups by salesman.
    Public Sub SK_SalemanPartyProdReport_250310(ByVal myform As Object, ByVal constring As String, ByVal strdt1 As String, ByVal strdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal retchkby As Integer, ByVal rettbylevel As Integer, ByVal retbywhat1 As String, ByVal retbywhat2 As String, ByVal retbywhatparty As String, ByVal retbywhatproduct As String, ByVal retstring As String, ByVal retchkgroupby1 As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Party level labels rows by party name, HQtr level by district (BLANK when there is
        ' none), and product level puts every row under one ALL PRODUCTS label.
        Dim g As String = If(rettbylevel = 1, "party.pname", If(rettbylevel = 3, "iif(district.districtname Is Null, 'BLANK', district.districtname)", "'ALL PRODUCTS'"))
        ' With salesman grouping, the salesman name is put in front of that label.
        If retchkgroupby1 = 1 Then g = "party_1.pname & ' / ' & " & g
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' The salesman and HQtr lists always filter; retstring is appended as given.
        Dim f As String = "party_1.pname In " & SkIn(retbywhat1, fv) & " And district.districtname In " & SkIn(retbywhat2, fv) & If(Trim(retstring) = "", "", " And " & retstring)
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(retchkby, g, f, fv, strdt1, strdt2, vals), vals.ToArray()))
        ' The first header names the level; at product level it shows only / LEVEL.
        SkFillGroupedGrid(myform, rs, New String() {If(rettbylevel = 1, "PARTY", If(rettbylevel = 3, "HQtr", "")) & " / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| SalesMan HQtr / Party / Product Wise Report ||", "SalesMan HQtr / Party / Product Wise Report From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
