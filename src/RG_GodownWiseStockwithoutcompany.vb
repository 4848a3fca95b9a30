Partial Public Class EvneVex

    ' Godown Wise Stock: the company-wise report over all companies (Summa = BATCH WISE).
    Public Sub RG_GodownWiseStockwithoutcompany(ByVal myform As Object, ByVal constring As String, ByVal dt1 As String, ByVal dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Summa As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        RG_GodownWiseStockwithcompany(myform, constring, dt1, dt2, cdt1, cdt2, "", Summa, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
    End Sub

End Class
