' Forwards its arguments to SalesCoMMissionCompGroupReport and passes True in the place where the
' other entry points pass P_RefBy, so this entry always runs with that flag set.
Partial Public Class EvneVex
    ' Commission report (company/group wise), version without the Ref By flag: a company's Ref By names its column when set.
    Public Sub SK_SalesCoMMissionCompGroupWise_OriginalRunningWorksBeforeMOdifiedbyU16_11092020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Type As Object, ByVal P_CompGrp As Object, ByVal P_Head As Object, ByVal P_Comm As Object, ByVal P_Commper As Object, ByVal P_Salesmen As Object, ByVal P_Parties As Object, ByVal P_Tds As Object, ByVal P_Bills As Object, ByVal P_OnColl As Object, ByVal P_SpShow As Object, ByVal P_Groups As Object, ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Nothing goes into the third argument, as in the other entry points; LetterFormat is
        ' passed through unchanged.
        SalesCoMMissionCompGroupReport(myform, constring, Nothing, p_Dt1, p_Dt2, cdt1, cdt2, P_Type, P_CompGrp, P_Head, P_Comm, P_Commper, P_Salesmen, P_Parties, P_Tds, P_Bills, P_OnColl, P_SpShow, P_Groups, True, LoginOperator, LetterFormat)
    End Sub
End Class
