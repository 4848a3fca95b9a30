' Builds the argument arrays for a gross-profit detail report and a GST input/output report from
' the shared date dialog and the SK_FrmCusparty selection form. The GP entry asks twice. First it
' asks for product groups, and the group names picked from column 2 become the IN list of the
' product query. Then it asks for products, the parties invoiced in the period and a
' Transacted/All choice, closing the form after each successful reading. The GST entry asks for
' one Show Detail tick and a percent, where an empty or zero percent becomes 1. Both return
' Nothing on cancel, on reject or when a required list has only its heading row.
Partial Class frmMDIForME
    ' As MR_GPDetail_Main asks: the period, the groups, then products, parties and Transacted/All.
    Private Function Args_MR_GPDetail_g26042018(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("Select distinct [group].groupname,[group].gno from Product left join [group] on product.groupname=[group].groupname  order by [group].groupname", 0, "Group,No.", "3000,800", "1,1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim igroup As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 3, False, True), ss3 As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 2, True, True)
        SK_FrmCusparty.Close()
        Dim t1 As String = Format(cdt1, "MM/dd/yyyy"), t2 As String = Format(cdt2, "MM/dd/yyyy")
        Dim parties As String = " select distinct party.pname,party.pcode from (((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)  left join sale on quotation.invno=sale.lrno) left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode where SALE.invdate between # " & t1 & "# and # " & t2 & "# order by party.pname"
        Sk_LoadCusparty("Select distinct product.pname,Product.groupname,Product.pno1,Product.noofcase from Product where product.groupname in(" & ss3 & ")  order by product.pname ", 0, "Product,Group,Pno,NoofCase", "3000,2000,800,800", "1,1,1,1", 1, cn, 0, "", "Show Qty In Upper Limit", parties, 0, "PARTY,PCODE", "2500,1200", "1,1", 1, cn, "|SL|Transacted,All", 1, "PARTY,PCODE", "2500,1200", "1,1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 OrElse SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Return Nothing
        Dim g As Object = SK_FrmCusparty.MSHFlexGrid1
        Dim args() As Object = {form, ADOStrcnn, t1, t2, cdt1, cdt2, Picked(SK_FrmCusparty.MSHFlexGrid2, 3, False, True), If(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = "1", 1, 0), igroup, ss3, Picked(g, 4, False, True), Picked(g, 2, True, True), Picked(g, 5, False, True), SK_FrmCusparty.Check1.Checked, LoginOperator, Type.Missing, Type.Missing, Type.Missing}
        SK_FrmCusparty.Close()
        Return args
    End Function

    ' As MR_GstInputOutput_Main_SingleYear asks: the period, then Show Detail and the profit-on %.
    Private Function Args_MR_GstInputOutput_g23022019(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("Show Detail", 1, "Select:", "3000", "1", 1, cn, 0, "PROFIT ON %", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select To Show Detail Report", "", "", False)
        cn.Close()
        If SK_FrmCusparty.cbCheckReject.Checked OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim perval As Integer = Val(SK_FrmCusparty.Text1.Text)
        Dim args() As Object = {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, If(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = "1", 1, 0), If(perval = 0, 1, perval), LoginOperator, Type.Missing, Type.Missing}
        SK_FrmCusparty.Close()
        Return args
    End Function
End Class
