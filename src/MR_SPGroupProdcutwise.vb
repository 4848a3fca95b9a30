' Hands the group selection to the shared salesman product-wise body, so its rows come in blocks
' of product group rather than salesman.
Partial Public Class EvneVex

    ' Group-wise layout of MR_SPProdcutwise: one block a product group of gn (quoted names).
    Public Sub MR_SPGroupProdcutwise(ByVal myform As Object, ByVal constring As String, ByVal gn As String, ByVal repspd As String, ByVal fdt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal smnm3 As String, ByVal gn1 As Double, ByVal gn2 As Double, ByVal gn3 As Double, ByVal gn4 As Integer, ByVal zcl As Integer, ByVal fyf As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A gn that is blank once quotes and commas are stripped is passed as '' rather than
        ' empty, so MR_SPShow, which tests gn = "", still takes the group layout and title.
        MR_SPShow(myform, constring, If(Trim(Replace(Replace(gn & "", "'", ""), ",", "")) = "", "''", gn), cdt1, cdt2, smnm3, gn1, gn2, gn3, gn4, zcl, LoginOperator)
    End Sub

End Class
