' The arguments of the multiple-year sale, product stock, party credit, bill salesman and
' non-moving stock entries that take more than the standard report parameters.
Partial Class frmMDIForME
    ' Multi-year reports: the standard parameters, the data files' password, and the work area
    ' that holds the other years' files (the folder of the open company file).
    Private Function MultiYearArgs(ByVal form As Extra1New) As Object()
        ' The work area is FILE cut before its last backslash, so "D:\A\B.mdb" gives "D:\A". A
        ' FILE with no backslash makes LastIndexOf return -1, and Substring then throws. No dialog
        ' is asked, and cdt1 and cdt2 go in unformatted.
        Return New Object() {form, ADOStrcnn, UseReportDateUniv, cdt1, cdt2, DispStack, DispRecord, LoginOperator, PWD, FILE.Substring(0, FILE.LastIndexOf("\"c))}
    End Function

    ''' <summary>
    ''' This entry and the two below pass exactly the MultiYearArgs array.
    ''' </summary>
    Private Function Args_SK_MultipleYearSaleReportComp_090210_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_SK_MultipleYearSaleReportHqr_090210_Main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    Private Function Args_SK_MultipleYearSaleReportHqrParty_090210_main(ByVal form As Extra1New) As Object()
        Return MultiYearArgs(form)
    End Function

    ' As SK_ProductStockReport_Main asks: the transaction types, transacted or all products, the rate.
    Private Function Args_SK_ProductStockReport_g221218(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        ' Here the connection string is passed instead of an opened connection. The first list
        ' holds 21 transaction types, the second the Transacted/All choice, and the third six
        ' rates.
        Sk_LoadCusparty("SALE,PACKING SLIP,SAMPLE,PURCHASE INVOICE,CHALLAN,CREDIT NOTE,STOCK TRANSFER IN,STOCK TRANSFER OUT,REPLACE IN,REPLACE OUT,STOCK SHORTAGE,STOCK SURPLUS,GODOWN BREAKAGE/EXPIRY,STOCK HOLD,STOCK RELEASE,RETURN TO SUPPLIER,SALES RETURN,PACK RETURN,TOUT RETURN,PURCHASE RETURN,TIN RETURN", 1, "", "3000", "1", 1, ADOStrcnn, 0, "", "",
                        " |SL|PRODUCT IN TRANSACTION,ALL PRODUCTS", 1, "", "3000", "1", 2, ADOStrcnn, "|SL|PURCHASE RATE,SALE RATE,TRADE RATE,INST RATE,NET RATE,MRP RATE", 1, "", "3000", "1", 2, ADOStrcnn,
                        "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Rate Wise Products")
        If SK_FrmCusparty.cbCheckReject.Checked Then Return Nothing
        ' fld1 has 22 slots, indexes 0 to 21. Row r of the type list lands in slot r-1, so the 21
        ' rows use slots 0 to 20, and every unticked row leaves its slot Nothing, keeping
        ' positions aligned with the list.
        Dim fld1(21) As String, types() As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 2, False, True).Split(","c), rate As String = Nothing
        For r As Integer = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' If only row 5 is ticked, its text lands in fld1(4) and every other slot stays
            ' Nothing.
            If types.Contains(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(r, 2)) Then fld1(r - 1) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(r, 2)
        Next
        ' The loop walks from row 6 down to row 1, so the lowest ticked row is assigned last and
        ' wins. With rows 2 and 5 ticked, rate ends as First(Stock.SaleRate); with no tick it
        ' stays Nothing.
        For r As Integer = 6 To 1 Step -1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(r, 1) = "1" Then rate = "First(Stock." & Split("Purchaserate,SaleRate,Traderate,InstRate,NetRate,Mrp", ",")(r - 1) & ")"
        Next
        ' Any state other than row 1 ticked, including no tick, gives the All Products heading.
        Dim kind As String = If(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = "1", "Transacted Products Stock Report", "All Products Stock Report")
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, fld1, kind, rate, LoginOperator, "", ""}
    End Function

    ' As Sk_PartyProdCreditRegister_NOV2009_Main asks: the credit types, parties, companies and returns to include.
    Private Function Args_Sk_PartyProdCreditRegister_NOV2009_g25022019(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim d1 As String = Format(cdt1, "MM/dd/yyyy"), d2 As String = Format(cdt2, "MM/dd/yyyy")
        ' These are the parties with credits in the period, plus customers (accounttype 1) with
        ' sales or transfer-outs in it. UNION removes repeats, and Order By uses the first
        ' select's alias Party.
        Dim parties As String = "Select Distinct Party.Pname As Party ,party.pcode From Credit " & _
        "INNER JOIN Party On Credit.Pcode = Party.Pcode where credit.creditdate between # " & d1 & "# and # " & d2 & "# " & _
        " union select distinct (party.pname), party.pcode from party left join sale on sale.pcode=party.pcode where party.accounttype=1 and sale.invdate between # " & d1 & "# and # " & d2 & "# union select distinct (party.pname), party.pcode from party left join transferout on transferout.pcode=party.pcode where party.accounttype=1 and transferout.invdate between # " & d1 & "# and # " & d2 & "# Order By Party"
        ' These are companies (accounttype 2) whose products are on credit lines in the period,
        ' plus the companies of any product in sales-return or transfer-out-return details; those
        ' two parts have no date filter.
        Dim companies As String = "select distinct(party.pname) as pname ,party.pcode as pcode from (((party right join product on product.company=party.pcode)right join creditdetail on creditdetail.pno1=product.pno1)left join credit on credit.creditno=creditdetail.creditno)where party.accounttype=2 and credit.creditdate between # " & d1 & "# and # " & d2 & "# UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN salesreturndetail ON product.pno1 = salesreturndetail.pno1) INNER JOIN party ON product.company = party.pcode UNION SELECT DISTINCT party.pname, party.pcode FROM (product INNER JOIN TOUTreturndetail ON product.pno1 = TOUTreturndetail.pno1) INNER JOIN party ON product.company = party.pcode order by pname"
        Sk_LoadCusparty("EXPIRY, BREAKAGE,|SL|PRICEDIFF,SALES RETURN", 1, "Select Type", "3000", "1", 1, ADOStrcnn, 0, "", "", parties, 0, "Select Party", "3500,1000", "1,1", 1, ADOStrcnn, companies, 0, "Select Company", "3500,1000", "1,1", 1, ADOStrcnn,
                        "INCLUDEING SALE RETURN,INCLUDING TOUT RETURN", 1, "Select Type", "3000", "1", 1, ADOStrcnn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Party Company Report")
        Dim f = SK_FrmCusparty
        ' The type list is not required; the party and company lists must have rows.
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid2.Rows = 1 OrElse f.MSHFlexGrid3.Rows = 1 Then Return Nothing
        ' Each digit 1 to 4 is swapped for a quoted letter, so "1,3" becomes "'E','P'". The
        ' inserted letters hold no digits, so the later Replace calls do not touch them.
        Dim types As String = Picked(f.MSHFlexGrid1, 3, False, True).Replace("1", "'E'").Replace("2", "'B'").Replace("3", "'P'").Replace("4", "'F'")
        ' The two flags come from rows 1 and 2 of the fourth list; h_cdt1 is passed as it stands.
        Return New Object() {form, ADOStrcnn, d1, d2, cdt1, cdt2, Picked(f.MSHFlexGrid2, 3, False, True), Picked(f.MSHFlexGrid3, 3, False, True), types, If(f.MSHFlexGrid4.get_TextMatrix(1, 1) = "1", 1, 0), If(f.MSHFlexGrid4.get_TextMatrix(2, 1) = "1", 1, 0), h_cdt1, LoginOperator, "", "", 0}
    End Function

    ' Bill salesman-wise sales: the sale or transfer-out bills, the salesmen and head quarters.
    Private Function Args_AS_PrepairReport_041211(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("|SL|SALE,TRANSFEROUT", 1, "Select Type", "3000", "1", 1, ADOStrcnn, 0, "", "", "Select PARTY.Pname,PARTY.PCODE  From Party  where accounttype=30 order by Pname", 0, "SELECT SALESMAN,PCODE", "3500,1000", "1,1", 1, ADOStrcnn,
                        "select districtname, districtno from district order by districtname", 0, "SELECT HQTR,CODE", "3500,1000", "1,1", 1, ADOStrcnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Type / SalesMan / HQtr")
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked Then Return Nothing
        ' The sale tick adds 1 and the transfer-out tick adds 2, so both ticked give 3. Neither
        ' ticked gives 0, which is passed on unchanged here.
        Dim tblfrom As Long = If(f.MSHFlexGrid1.get_TextMatrix(1, 1) = "1", 1, 0) + If(f.MSHFlexGrid1.get_TextMatrix(2, 1) = "1", 2, 0)
        ' Unlike most entries here, the raw dates come before their MM/dd/yyyy text.
        Return New Object() {form, ADOStrcnn, cdt1, cdt2, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), Picked(f.MSHFlexGrid2, 3, False, True), Picked(f.MSHFlexGrid3, 3, False, True), tblfrom, False, LoginOperator}
    End Function

    ' Non-moving stock volume/value: sale, transfer-out or both, and the products.
    Private Function Args_nk_NonMvngStkReportVolVal(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        ' Only two lists are passed; every later parameter is left at its optional default.
        Sk_LoadCusparty("|SL|SALE,TRANSFEROUT", 1, "Select Type", "3000", "1", 1, ADOStrcnn, 0, "", "", "select pname, pno1 from product order by pname", 0, "SELECT PRODUCT,PNO", "3500,1000", "1,1", 1, ADOStrcnn)
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked Then Return Nothing
        Dim rtype As Integer = If(f.MSHFlexGrid1.get_TextMatrix(1, 1) = "1", 1, 0) + If(f.MSHFlexGrid1.get_TextMatrix(2, 1) = "1", 2, 0)
        ' A rtype of 0, meaning neither tick, is sent as 3, the same as both.
        Return New Object() {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, If(rtype = 0, 3, rtype), Picked(f.MSHFlexGrid2, 3, False, True), LoginOperator, "", ""}
    End Function
End Class
