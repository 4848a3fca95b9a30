' Lists product sales grouped by salesman, and by HQtr as well when ngb is 1. The salesman, HQtr
' and load-order bill filters are each optional. The filter and its values go to SkProdSaleSql
' with the sale/transfer choice and the cdt11/cdt22 strings, Rpt_CmdT runs the command,
' SkFillGroupedGrid shows it, and the run is logged.
Partial Public Class EvneVex
    ' Salesman by product sale of cdt11..cdt22 (MM/dd/yyyy): cd = quoted salesman names, nh = quoted HQtr names
    ' (empty = all), nx1 1 = sale, 2 = transfer-out, 3 = both; when ldlcount > 0 only the load-order
    ' bills cz (sale) / cy (transfer-out) count; ngb = 1 groups by HQtr as well.
    Public Sub Sk_ProductWiseSalesmanSale(ByVal myform As Object, ByVal constring As String, ByVal cdt11 As String, ByVal cdt22 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cd As String, ByVal ng As String, ByVal nh As String, ByVal ndd As String, ByVal ndnewe As Integer, ByVal nx1 As Integer, ByVal nd As String, ByVal cz As String, ByVal cy As String, ByVal nx As String, ByVal n1 As String, ByVal nac As String, ByVal mains As String, ByVal mainw As String, ByVal nnc As Integer, ByVal npr As Integer, ByVal nincp As Integer, ByVal nml As Integer, ByVal nls As Integer, ByVal ngb As Integer, ByVal nsi As Integer, ByVal nhts As Integer, ByVal nyl As Integer, ByVal ldlcount As Double, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' Starting from "1 = 1" lets each optional filter be appended with " And"; when none
        ' applies, every row passes.
        Dim f As String = "1 = 1"
        If Trim(cd) <> "" Then f = f & " And party_1.pname In " & SkIn(cd, fv)
        If Trim(nh) <> "" Then f = f & " And district.districtname In " & SkIn(nh, fv)
        ' The sale and transfer-out bill lists are joined with a comma into one In list. For
        ' example, cz "'A1'" and cy "'B2'" give "'A1','B2'".
        If ldlcount > 0 Then f = f & " And {t}.invno In " & SkIn(cz & "," & cy, fv)
        ' A null salesman or HQtr shows as BLANK. With ngb = 1 a row keys as, for example, "BLANK
        ' / NORTH".
        Dim g As String = "iif(party_1.pname Is Null, 'BLANK', party_1.pname)" & If(ngb = 1, " & ' / ' & iif(district.districtname Is Null, 'BLANK', district.districtname)", "")
        Dim rs As New ADODB.Recordset
        ' Only cdt11 and cdt22 reach the query; cdt1 and cdt2 are used just in the title.
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(nx1, g, f, fv, cdt11, cdt22, vals), vals.ToArray()))
        SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| Salesman By Product ||", "Salesman By Product [Special Report] From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
