Partial Public Class EvneVex
    ' Scheme Circular Detail Report (Detail choice of the g06072019 entry) for the companies P_TCOM.
    Public Sub MR_SchemeCircularDetail_g06072019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal returnlevel As Object, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        MR_SchemeCircularReport(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Scheme Circular Detail Report", True, False, P_TCOM, "", "", LoginOperator, letterformat)
    End Sub
End Class
