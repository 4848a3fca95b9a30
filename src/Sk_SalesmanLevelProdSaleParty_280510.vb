' Lists product sales grouped by salesman and party for the chosen salesmen, ProdLevel4 level
' names, parties and HQtrs, optionally limited to bill series. The filter and its values go with
' the saletype choice and the lycdt1/lycdt2 strings to SkProdSaleSql. Rpt_CmdT runs the command,
' SkFillGroupedGrid shows it, and the run is logged.
Partial Public Class EvneVex
    ' Level wise salesman / party / product sale: saletype 1 = sale, 2 = transfer-out, 3 = both; quoted
    ' names: pcode1 salesmen, pcode2 levels, pcode11 parties, pcode22 HQtrs; pcode23 bill series (prefixes).
    Public Sub Sk_SalesmanLevelProdSaleParty_280510(ByVal myform As Object, ByVal constring As String, ByVal lycdt1 As String, ByVal lycdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal saletype As Integer, ByVal pcode1 As String, ByVal pcode2 As String, ByVal pcode11 As String, ByVal pcode22 As String, ByVal pcode23 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' Levels are matched on ProdLevel4.Sname, that is, by name rather than by number.
        Dim f As String = "party_1.pname In " & SkIn(pcode1, fv) & " And ProdLevel4.Sname In " & SkIn(pcode2, fv) & " And party.pname In " & SkIn(pcode11, fv) & " And district.districtname In " & SkIn(pcode22, fv)
        ' The series filter is added only when pcode23 is not blank. A bill counts when its invno
        ' starts with a chosen series name; for example, series AB matches AB123.
        If Trim(pcode23) <> "" Then f = f & " And Exists (SELECT 1 FROM billseries WHERE billseries.seriesname In " & SkIn(pcode23, fv) & " And {t}.invno Like billseries.seriesname & '%')"
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(saletype, "party_1.pname & ' / ' & party.pname", f, fv, lycdt1, lycdt2, vals), vals.ToArray()))
        SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / PARTY / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| Level Wise SalesMan / Party / Product ||", "Level Wise SalesMan / Party / Product From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
