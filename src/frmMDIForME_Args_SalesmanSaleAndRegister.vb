' The questions of the salesman sale, salesman collection and sales register entries that take
' their period and selections as parameters.
Partial Class frmMDIForME
    ' Sale / transfer register as the salesman summary asks it: the period, then the invoice types
    ' (1 sale, 2 transfer, 3 both or none ticked) and whether to add the product-wise detail.
    Private Function AskPeriodAndType(ByRef detail As Integer) As Integer
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return 0
        Sk_LoadCusparty("|SL|DISTRIBUTION,TRANSFEROUT", 1, "SELECT", 3000, 1, 1, ADOStrcnn, 0, "", "INCLUDE PRODUCT WISE SALE DETAIL")
        If SK_FrmCusparty.cbCheckReject.Checked Then Return 0
        Dim g = SK_FrmCusparty.MSHFlexGrid1
        detail = If(SK_FrmCusparty.Check1.Checked, 1, 0)
        Dim rtype As Integer = If(g.get_TextMatrix(1, 1) = "1", 1, 0) + If(g.get_TextMatrix(2, 1) = "1", 2, 0)
        SK_FrmCusparty.Close()
        Return If(rtype = 0, 3, rtype)
    End Function

    ' The period, then the salesmen (codes as a comma list; none ticked = all).
    Private Function AskPeriodAndSalesmen() As String
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("Select PARTY.Pname,PARTY.PCODE  From Party  where accounttype=30 order by Pname", 0, "SELECT SALESMAN , SALESMAN NO", "5000,1500", "1,1", 1, ADOStrcnn)
        If SK_FrmCusparty.cbCheckReject.Checked Then Return Nothing
        Dim g = SK_FrmCusparty.MSHFlexGrid1, all As New List(Of String), ticked As New List(Of String)
        For r As Integer = 1 To g.Rows - 1
            all.Add(g.get_TextMatrix(r, 3))
            If g.get_TextMatrix(r, 1) = "1" Then ticked.Add(g.get_TextMatrix(r, 3))
        Next
        SK_FrmCusparty.Close()
        Return String.Join(",", If(ticked.Count > 0, ticked, all))
    End Function

    ' Combined salesman sale report: period and types, then the loads (company orders) to report.
    Private Function Args_Sk_SalesmanSaleReportCombined_250310(ByVal form As Extra1New) As Object()
        Dim detail As Integer, rtype As Integer = AskPeriodAndType(detail)
        If rtype = 0 Then Return Nothing
        Dim loads As String = Rpt.Sk_SalesmanBillsToTemp("", cdt1, cdt2, ADOStrcnn)
        If loads = "" Then Return Nothing
        form.MSHFlexGrid1.Cols = 11
        Return New Object() {ADOStrcnn, form.MSHFlexGrid1, loads, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), rtype, Nothing, detail}
    End Function

    Private Function Args_Sk_SalesmanSaleReportCombined_250310_g170318(ByVal form As Extra1New) As Object()
        Dim args() As Object = Args_Sk_SalesmanSaleReportCombined_250310(form)
        If args IsNot Nothing Then args(3) = cdt1 : args(4) = cdt2
        Return args
    End Function

    Private Function Args_RG_SalesManWiseMonthlyCollection_Detail(ByVal form As Extra1New) As Object()
        Dim codes As String = AskPeriodAndSalesmen()
        If codes Is Nothing Then Return Nothing
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, codes, LoginOperator}
    End Function

    Private Function Args_RG_SalesManWiseMonthlyCollection_Summary(ByVal form As Extra1New) As Object()
        Dim codes As String = AskPeriodAndSalesmen()
        If codes Is Nothing Then Return Nothing
        Return New Object() {form, ADOStrcnn, cdt1, cdt2, codes}
    End Function

    Private Function Args_SalesRegister(ByVal form As Extra1New) As Object()
        Dim detail As Integer, rtype As Integer = AskPeriodAndType(detail)
        If rtype = 0 Then Return Nothing
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, rtype, LoginOperator, "", ""}
    End Function
End Class
