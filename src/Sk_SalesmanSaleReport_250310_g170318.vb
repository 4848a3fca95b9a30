Partial Public Class EvneVex
    ' g170318 SalesMan summary: the caller passes the same layout as Sk_SalesmanSaleReport_250310 (VDimension6 =
    ' load salesmen, VDimension4 = loads, VDimension5 = invoice type, VDimension3 = salesmen, varInteger =
    ' load-wise, varSTOCK = product-wise detail).
    Public Sub Sk_SalesmanSaleReport_250310_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal VarStr6 As String, ByVal VarStr7 As String, ByVal VDimension6 As String, ByVal VDimension4 As String, ByVal VDimension5 As Integer, ByVal VDimension2 As String, ByVal VDimension3 As String, ByVal VDimension1 As String, ByVal varInteger As Integer, ByVal VarStr4 As String, ByVal VarStr4a As String, ByVal LoginOperator As String, Optional ByVal varSTOCK As Integer = 0)
        Sk_SalesmanSaleReport_250310(myform, constring, cdt1, cdt2, VarStr6, VarStr7, VDimension6, VDimension4, VDimension5, VDimension2, VDimension3, VDimension1, varInteger, VarStr4, VarStr4a, LoginOperator, varSTOCK)
    End Sub
End Class
