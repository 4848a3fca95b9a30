Partial Public Class EvneVex
    ' Bill-series branch of the daily sales / collection sheet (BillSeeriesNames = 2): the same sheet,
    ' grouped by the first sizer characters of the bill number.
    Public Sub AS_BillSeriesWiseCollSheet_180212(ByVal myform As Object, ByVal constring As String, ByVal BillSeeriesNames As Integer, ByVal AllCreditorCodes As String, ByVal SPCode As Integer, ByVal sizer As Integer)
        AS_PrepairReport_141211(myform, constring, 2, AllCreditorCodes, SPCode, sizer)
    End Sub
End Class
