Partial Public Class EvneVex

    ' Salesman product-wise sale ('Company/Product Wise Debit Register' entry), one block a salesman.
    Public Sub MR_SPProdcutwise(ByVal myform As Object, ByVal constring As String, ByVal repspd As String, ByVal fdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal smnm3 As String, ByVal gn1 As Double, ByVal gn2 As Double, ByVal gn3 As Double, ByVal gn4 As Integer, ByVal zcl As Integer, ByVal fyf As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        MR_SPShow(myform, constring, "", cdt1, cdt2, smnm3, gn1, gn2, gn3, gn4, zcl, LoginOperator)
    End Sub

    ' The lines of cdt1..cdt2 sold by the salesmen smnm3 (codes), gn4 1 sales and transfers out,
    ' 2 sales, 3 transfers out; gn2 = 1 less the sales returns (credit notes and bill returns),
    ' gn3 = 1 less the transfer-out returns; a row a product with quantity, free, cases (zcl = 1),
    ' net weight (free included when gn1 = 0) and amount, in blocks of the salesman or, when gn
    ' (quoted group names) is given, of the product group limited to those groups.
    Private Sub MR_SPShow(ByVal myform As Object, ByVal constring As String, ByVal gn As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal smnm3 As String, ByVal gn1 As Double, ByVal gn2 As Double, ByVal gn3 As Double, ByVal gn4 As Integer, ByVal zcl As Integer, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sps() As Object = Rpt_Items(smnm3)
        Dim grps() As Object = Rpt_Items(gn).Where(Function(x) x & "" <> "").ToArray()
        Dim f As String = " and {sp} in (" & Rpt_Marks(sps) & ")" & If(grps.Length > 0, " and product.groupname in (" & Rpt_Marks(grps) & ")", "")
        Dim parts As String = Choose(If(gn4 = 2 Or gn4 = 3, gn4, 1), "sale,transferout", "sale", "transferout") & If(gn2 = 1, ",credit,salesreturn", "") & If(gn3 = 1, ",toutreturn", "")
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_LineSrc(parts, cdt1, cdt2, f, New Object() {sps, grps}, vals)
        Dim h As New List(Of String)(New String() {If(gn = "", "SALESMAN / PRODUCT", "GROUP / PRODUCT"), "QTY", "FREE", "NET WT", "AMOUNT"})
        Dim s As String = "select " & If(gn = "", "party.pname", "x.grp") & ", x.prod, sum(x.qty), sum(x.free)" & If(zcl = 1, ", sum(x.qty/iif(x.cases>0,x.cases,1))", "") & ", sum((x.qty" & If(gn1 = 0, "+x.free", "") & ")*x.wt), sum(x.amt) from (" & src & ") as x left join party on x.sp=party.pcode group by 1, 2 order by 1, 2"
        If zcl = 1 Then h.Insert(3, "CASES")
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, s, vals.ToArray()))
        SkFillGroupedGrid(myform, rs, h.ToArray(), h.Select(Function(x, i) If(i = 0, 3500, 1200)).ToArray(), 1, "Company/Product Wise Debit Register", If(gn = "", "SALESMAN", "GROUP") & " PRODUCT WISE SALE FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy"))
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
