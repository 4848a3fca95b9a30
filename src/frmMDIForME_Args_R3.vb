Partial Class frmMDIForME
    ' LoyaltyDetailSummary_main_Original takes its dates as text; it asks the period itself.
    Private Function Args_LoyaltyDetailSummary_main_Original(ByVal form As Extra1New) As Object()
        Return New Object() {form, ADOStrcnn, UseReportDateUniv, CStr(cdt1), CStr(cdt2), DispStack, DispRecord, LoginOperator, Type.Missing, Type.Missing, Type.Missing}
    End Function
End Class
