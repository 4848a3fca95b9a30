Partial Public Class EvneVex
    ' g170318 entry of the bill collection detail: as_sales / as_head / as_col are the salesman, HQtr and
    ' collector code lists, as_ortyp / as_compfin / as_group the three "GROUP BY" ticks (same roles).
    Public Sub as_PrepairBillWiseCollectionReport_230911_g170318(ByVal myform As Object, ByVal constring As String, ByVal as_sales As String, ByVal as_head As String, ByVal as_col As String, ByVal as_ortyp As Boolean, ByVal as_compfin As Boolean, ByVal as_group As Boolean, ByVal cdt1str As String, ByVal cdt2str As String, ByVal LoginOperator As String)
        as_PrepairBillWiseCollectionReport_230911(myform, constring, as_sales, as_head, as_col, as_ortyp, as_compfin, as_group, cdt1str, cdt2str, LoginOperator)
    End Sub
End Class
