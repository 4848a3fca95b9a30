' The questions of the state collection, HQ trial balance, untransacted party, stock detail and
' tax-wise input credit entries that take their period and selections as parameters.
Partial Class frmMDIForME
    ' As the multi-year area collection asks: the period, then the states (none = all); the
    ' current company's year is the one year reported.
    Private Function Args_SK_StateCollMonthlyMYear_090210(ByVal form As Extra1New) As Object()
        Return OneYearArgs(form, "Select statename From state Order By statename", "State Name ", "Select State Wise Report")
    End Function

    ' The HQ trial balance reads its HQs from temp (dstring): the period, then the HQs (none = all).
    Private Function Args_TrailBalanceHqtr(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("Select districtname, districtno From district Order By districtname", 0, "HQtr,CODE", "3500,1000", "1,1", 1, ADOStrcnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select HQtr", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim hq() As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 2, False, True).Split(","c)
        SK_FrmCusparty.Close()
        Dim cn As New ADODB.Connection, cmd As New ADODB.Command
        cn.Open(ADOStrcnn)
        cn.Execute("delete * from temp")
        cmd.ActiveConnection = cn
        cmd.CommandText = "insert into temp (dstring) values (?)"
        cmd.Parameters.Append(cmd.CreateParameter("hq", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, ""))
        For Each name As String In hq
            cmd.Parameters(0).Value = name
            cmd.Execute()
        Next
        cn.Close()
        Return New Object() {form, ADOStrcnn, cdt1, cdt2, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), "", LoginOperator}
    End Function

    ' As NK_UN_TRANSACTED_PARTY_MAIN asks: the period, then invoice types (with the last-invoice
    ' option), companies and districts (none = all); the year's start from the company row.
    Private Function Args_NK_UN_TRANSACTED_PARTY_g10052019(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT ", "2500,1000", "1,1", 1, ADOStrcnn, 0, "", "SHOW LAST INVOICE AND BALANCE OF EACH PARTY",
            "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 ORDER BY pname", 0, "COMPANY NAME,PCODE", "3000,1000", "1,1", 1, ADOStrcnn,
            "SELECT district.districtname,district.districtno FROM district ORDER BY district.districtname", 0, "DISTRICT NAME,DISTIRCT NO", "3000,1000", "1,1", 1, ADOStrcnn,
            "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Company Wise Report ", "", "", False)
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid2.Rows = 1 OrElse f.MSHFlexGrid3.Rows = 1 Then Return Nothing
        Dim args() As Object = {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, Kind(f.MSHFlexGrid1), If(f.Check1.Checked, 1, 0),
            Picked(f.MSHFlexGrid2, 3, False, True), Picked(f.MSHFlexGrid3, 3, False, True), Nothing, LoginOperator, "", "", 0}
        f.Close()
        Dim cn As New ADODB.Connection, rs As New ADODB.Recordset
        cn.Open(ADOStrcnn)
        rs.Open("SELECT yearfrom From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
        args(10) = rs.Fields("yearfrom").Value
        cn.Close()
        Return args
    End Function

    ' The older ALL SOPC: the standard parameters, the files' password and the work area.
    Private Function Args_MR_StockReportDetail_Main_Original(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    ' As RG_VatWise_ProductInputCredit_Main asks: the period, then the GST tax accounts (none = all).
    Private Function Args_RG_VatWise_ProductInputCredit(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("select distinct party.pname, party.pcode from (taxplan inner join party on taxplan.account=party.pcode) inner join taxplanstructure on party.pcode=taxplanstructure.accountno where taxplanstructure.gsttype<>0 order by party.pname", 0, "TAX ACCOUNT,CODE", "4000,1000", "1,1", 1, ADOStrcnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Tax Account", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim ptax As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True)
        SK_FrmCusparty.Close()
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, ptax, ""}
    End Function
End Class
