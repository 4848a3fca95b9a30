' Arguments of the replacement and purchase register entries that take their period and
' selections as parameters, asked as their sibling entries ask them.
Partial Class frmMDIForME

    ' As NK_ReplaceInOutBillCopy_status_MAIN: the period, then the parties with replacements in it
    ' and the status types (none ticked = all), "Group By Party" in Check1.
    Private Function Args_NK_ReplaceInOutBillCopy_status_g160318(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim d1 As String = Format(cdt1, "MM/dd/yyyy"), d2 As String = Format(cdt2, "MM/dd/yyyy")
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("Select distinct pname,pcode from (SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & d1 & "# and #" & d2 & "# Union All SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & d1 & "# and #" & d2 & "#) order by pname",
                        0, "PARTY NAME,CODE", "3600", "0", 1, cn, 0, "", "Group By Party", "EXPIRY, BREAKAGE,PRICEDIFF,SALES RETURN", 1, "SELECT STATUS TYPE", "3000,1000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn.Close()
        Dim parties As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True)
        If SK_FrmCusparty.cbCheckReject.Checked OrElse parties = "" Then Return Nothing
        Dim statuses As New List(Of String)
        For r As Integer = 1 To 4
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(r, 1) = "1" Then statuses.Add("'" & "EBPF".Substring(r - 1, 1) & "'")
        Next
        If statuses.Count = 0 Then statuses.AddRange({"'E'", "'B'", "'P'", "'F'"})
        Return New Object() {form, ADOStrcnn, cdt1, cdt2, d1, d2, parties, 3, SK_FrmCusparty.Check1.Checked, String.Join(",", statuses), LoginOperator}
    End Function

    ' As ReplInReplOutRegister_MAIN_g160318: the period, then the customers and suppliers.
    Private Function Args_ReplInReplOutRegister(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("select pname,pcode  from party where accounttype= 1 or accounttype= 2 order by pname", 0, "SELECT PNAME,PCODE", "3000,1000", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows <= 1 Then Return Nothing
        Return New Object() {form, ADOStrcnn, cdt1, cdt2, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True), LoginOperator}
    End Function

    ' The multi-company purchase registers: the standard parameters, the data files' password and
    ' the folder of the open company file, where the other companies' files are.
    Private Function Args_MR_PurchaseRegisterParty_main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_MR_PurchaseRegisterR_MAIN(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function
End Class
