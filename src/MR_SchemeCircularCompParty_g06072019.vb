' Opens the scheme circular summary with rows grouped by company and then party, limited to the
' given companies, parties and groups.
Partial Public Class EvneVex
    ' Company-then-party summary for company codes P_TCOM, party codes P_Party and quoted group names grpname.
    Public Sub MR_SchemeCircularCompParty_g06072019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal stype1 As Object, ByVal P_TCOM As String, ByVal P_Party As String, ByVal grpname As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Passing detail False leaves out the invoice rows, and partyFirst False puts the company
        ' name in the outer grouping column.
        MR_SchemeCircularReport(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Scheme Circular Company/Party wise Summary Report", False, False, P_TCOM, P_Party, grpname, LoginOperator, letterformat)
    End Sub
End Class
