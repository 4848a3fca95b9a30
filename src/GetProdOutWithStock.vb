Partial Public Class EvneVex

    ' The layout flag of the Replace Out Product Wise Report: 0 shows the products replaced out,
    ' 1 would add their stock. ProdwiseROutRegister reads it and builds the product layout only.
    Public Function GetProdOutWithStock() As Integer
        Return 0
    End Function

End Class
