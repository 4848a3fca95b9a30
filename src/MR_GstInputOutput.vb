Partial Public Class EvneVex

    ' GST SALE BASED TAX REPORT as MR_GstInputOutput_Main asks it: Chk 1 shows the sale lines
    ' against their purchase tax (detail), Show_D is the profit-on % column. The report itself
    ' is MR_GstInputOutput_g23022019 on the current file (constring); dbstr, the connection of
    ' the company file picked from CompanySub ("" = none), is kept in DispRecord by the caller
    ' and not read here.
    Public Sub MR_GstInputOutput(ByVal myform As Object, ByVal constring As String, ByVal dt As String, ByVal dt1 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Chk As Integer, ByVal Show_D As Integer, ByVal dbstr As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        MR_GstInputOutput_g23022019(myform, constring, dt, dt1, cdt1, cdt2, Chk, Show_D, LoginOperator, RptMenuPath, RptLegend)
    End Sub

End Class
