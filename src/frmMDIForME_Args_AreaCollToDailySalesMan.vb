' The questions of the area collection, company salesman, company comparison and daily salesman
' entries that take their period and selections as parameters.
Partial Class frmMDIForME
    ' Column col of the ticked rows of a selection list, comma-joined (quoted when asked);
    ' with none ticked, every row when allIfNone, else "".
    Private Shared Function Picked(ByVal g As Object, ByVal col As Integer, ByVal quote As Boolean, ByVal allIfNone As Boolean) As String
        Dim all As New List(Of String), ticked As New List(Of String)
        For r As Integer = 1 To g.Rows - 1
            Dim v As String = CStr(g.get_TextMatrix(r, col))
            If quote Then v = "'" & Replace(v, "'", "''") & "'"
            all.Add(v)
            If g.get_TextMatrix(r, 1) = "1" Then ticked.Add(v)
        Next
        Return String.Join(",", If(ticked.Count > 0 OrElse Not allIfNone, ticked, all))
    End Function

    ' 1 when only the first of two option rows is ticked, 2 when only the second, else 3 (both).
    Private Shared Function Kind(ByVal g As Object) As Integer
        Dim k As Integer = If(g.get_TextMatrix(1, 1) = "1", 1, 0) + If(g.get_TextMatrix(2, 1) = "1", 2, 0)
        Return If(k = 0, 3, k)
    End Function

    ' As the multi-year state sale entry asks by area: the period, then the areas; the current
    ' company's year is the one year reported.
    Private Function Args_MR_AreaCollMonthlyMYear_060116(ByVal form As Extra1New) As Object()
        Return OneYearArgs(form, "Select areaname From area Order By areaname", "Area Name ", "Select Area Wise Report")
    End Function

    ' The period, then the names of one list (quoted; none ticked = ""), for the multi-year
    ' monthly entries run on the current company's year alone.
    Private Function OneYearArgs(ByVal form As Extra1New, ByVal listSql As String, ByVal head As String, ByVal title As String) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty(listSql, 0, head, "3500", "1", 1, ADOStrcnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, title, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then Return Nothing
        Dim names As String = Picked(SK_FrmCusparty.MSHFlexGrid1, 2, True, False)
        SK_FrmCusparty.Close()
        Dim cn As New ADODB.Connection, rs As New ADODB.Recordset
        cn.Open(ADOStrcnn)
        rs.Open("SELECT yearfrom, yearto From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim args() As Object = {form, ADOStrcnn, cdt1, cdt2, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), New ADODB.Connection() {cn},
            New Date() {rs.Fields("yearfrom").Value}, New Date() {rs.Fields("yearto").Value}, names, form.Text, "", LoginOperator}
        rs.Close()
        Return args
    End Function

    ' As Sk_CompanySalesSalesmanWise_Main asks: the period, then invoice types, salesmen (none = all), companies and HQs.
    Private Function Args_Sk_CompanySalesSalesmanWise_G27052022(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("|SL|DISTRIBUTION,|CURP|TRANSFEROUT", 1, "SELECT", "3000", "1", 1, ADOStrcnn, 0, "", "", "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname",
            0, "SALESMAN", "3500", "1", 1, ADOStrcnn, "Select distinct Party.Pname From Product INNER JOIN Party On Product.Company = Party.pcode Order By Party.Pname", 0, "COMPANY", "3500", "1", 1, ADOStrcnn,
            "Select district.districtname From district Order By district.districtname", 0, "HQtr", "3500", "1", 1, ADOStrcnn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type/SalesMan/Company/HQtr", "", "", False)
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid1.Rows = 1 OrElse f.MSHFlexGrid2.Rows = 1 Then Return Nothing
        Dim args() As Object = {form, ADOStrcnn, Kind(f.MSHFlexGrid1), Picked(f.MSHFlexGrid2, 2, True, True), Picked(f.MSHFlexGrid4, 2, True, False), Picked(f.MSHFlexGrid3, 2, True, False),
            Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, LoginOperator, "", ""}
        f.Close()
        Return args
    End Function

    ' As the all-company monthly comparison asks: the period, then companies and months (none = all).
    Private Function Args_MRV_CompPartyWiseSaleReport_G100821(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim months As New List(Of String), d As Date = cdt1
        Do While d <= cdt2
            months.Add(Format(d, "MMM yy")) : d = d.AddMonths(1)
        Loop
        Sk_LoadCusparty("Select distinct party.pname,party.pcode From Product left join Party on Product.company=party.pcode Order By party.pname", 0, "SELECT PNAME,PCODE", "3000,1000", "1,1", 1, ADOStrcnn, 0, "", "",
            String.Join(",", months), 1, "SELECT MONTH", "3000", "1", 1, ADOStrcnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Party Wise ", "", "", False)
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim args() As Object = {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, Format(cdt1, "dd/MM/yyyy"),
            Picked(f.MSHFlexGrid1, 3, False, True), Picked(f.MSHFlexGrid2, 2, True, True), LoginOperator, "", ""}
        f.Close()
        Return args
    End Function

    ' The period, then invoice types, salesmen (none = all) and quantities (QTY / FREE / RPL, none = all).
    Private Function Args_SK_DailySalesManReport(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Sk_LoadCusparty("|SL|DISTRIBUTION,TRANSFEROUT", 1, "SELECT", "3000", "1", 1, ADOStrcnn, 0, "", "", "Select PARTY.Pname,PARTY.PCODE From Party where accounttype=30 order by Pname", 0, "SALESMAN,CODE", "3500,1", "1,1", 1, ADOStrcnn,
            "QTY,FREE,RPL", 1, "", "3500", "1", 1, ADOStrcnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / SalesMan / QTY / FREE / RPL", "", "", False)
        Dim f = SK_FrmCusparty
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid2.Rows = 1 Then Return Nothing
        Dim q As String = Replace(Replace(Replace(Replace(Picked(f.MSHFlexGrid3, 2, False, True), ",", "+"), "QTY", "Q"), "FREE", "F"), "RPL", "R")
        Dim args() As Object = {form, ADOStrcnn, Format(cdt1, "MM/dd/yyyy"), Format(cdt2, "MM/dd/yyyy"), cdt1, cdt2, Kind(f.MSHFlexGrid1), Picked(f.MSHFlexGrid2, 3, False, True), q, 1, LoginOperator, "", "", 0}
        f.Close()
        Return args
    End Function
End Class
