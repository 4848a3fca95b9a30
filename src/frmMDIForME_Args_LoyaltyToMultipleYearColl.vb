' Builds the argument arrays for the loyalty, money-receipt, executive summary and multi-year
' collection entries. Most of these ask the shared date dialog, fill SK_FrmCusparty over a
' connection that is closed right afterwards, and turn its ticks into array slots. The loyalty
' summary and detail entries share LoyaltyArgs. The original loyalty entry asks nothing and passes
' cdt1 and cdt2 as text. The collection entry reuses MultiYearArgs. Each tick-based choice in the
' money-receipt entry is 1 or 2 by its first ticked row, or 0 when no row is ticked. Cancel or
' reject gives Nothing; the party and salesman entries also give Nothing when their list holds
' only its heading row.
Partial Class frmMDIForME
    ' LoyaltyDetailSummary_main_Original takes its dates as text; it asks the period itself.
    Private Function Args_LoyaltyDetailSummary_main_Original(ByVal form As Extra1New) As Object()
        Return New Object() {form, ADOStrcnn, UseReportDateUniv, CStr(cdt1), CStr(cdt2), DispStack, DispRecord, LoginOperator, Type.Missing, Type.Missing, Type.Missing}
    End Function

    ' As LoyaltyDetailSummary_main_Original: the period, then the customers (none ticked = all)
    ' and the INVOICE WISE option.
    Private Function LoyaltyArgs(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("SELECT pname, pcode FROM party WHERE accounttype = 1 ORDER BY pname", 0, "Party Name, Sno", "2000, 2000", "1,1", 1, cn, 0, "", "", "|SL|INVOICE WISE", 1, "SELECT", "2000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows <= 1 Then Return Nothing
        Dim invwise As Integer = If(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = "1", 1, 0)
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True), invwise, LoginOperator}
    End Function

    Private Function Args_LoyaltyDetailSummary(ByVal form As Extra1New) As Object()
        Return LoyaltyArgs(form)
    End Function

    Private Function Args_LoyaltyDetailDetail(ByVal form As Extra1New) As Object()
        Return LoyaltyArgs(form)
    End Function

    ' As Sk_MoneyReceiptRegister_NOV2009_Main: the period, then date/bill wise and daily/monthly;
    ' no hidden year start (the heading then names the period asked).
    Private Function Args_Sk_MoneyReceiptRegister_NOV2009_g311218(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("|SL|DATE WISE, BILL WISE", 1, "SELECT TYPE", 2000, "1", 2, cn, 0, "", "", "DAILY,|SL|MONTHLY", 1, "SELECT TYPE", 2000, "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Daily / Monthly Wise Report", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked Then Return Nothing
        Dim g1 = SK_FrmCusparty.MSHFlexGrid1, g2 = SK_FrmCusparty.MSHFlexGrid2
        Dim fmt As Integer = If(g1.get_TextMatrix(1, 1) = "1", 1, If(g1.get_TextMatrix(2, 1) = "1", 2, 0))
        Dim period As Integer = If(g2.get_TextMatrix(1, 1) = "1", 1, If(g2.get_TextMatrix(2, 1) = "1", 2, 0))
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, 1, fmt, period, Nothing, LoginOperator, Type.Missing, Type.Missing, Type.Missing}
    End Function

    ' As as_MonthExecutiveProductGroupWiseSummary_Main: the period, then the salesmen (none ticked =
    ' all), passed as quoted names and as codes.
    Private Function Args_as_Report2_SummaryEXP(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("SELECT pname, pcode FROM party WHERE accounttype = 30 ORDER BY pname", 0, "SALESMAN NAME,CODE", "3600,3000", "1,1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows <= 1 Then Return Nothing
        Return New Object() {form, ADOStrcnn, Picked(SK_FrmCusparty.MSHFlexGrid1, 2, True, True), Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True), Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), LoginOperator, Type.Missing, Type.Missing, Type.Missing}
    End Function

    ' Multi-year collection: the standard parameters, the files' password and the work area.
    Private Function Args_SK_MultipleYearCollectionHqr_090210_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function
End Class
