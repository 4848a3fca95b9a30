''' <summary>
''' Arguments for the commission entries that take their period and selections as parameters, asked as their
''' nearest sibling entry asks them.
''' </summary>
Partial Class frmMDIForME
    ' Sale, transfer-out or both, from the first list's two ticks (3 when both or neither).
    Private Shared Function SaleOrTout(ByVal grid As Object) As Integer
        ' Row 1 is the sale tick and row 2 the transfer-out tick, each ticked when column 1 holds
        ' "1". With only row 2 ticked, s is False and t is True, so the inner If yields 2.
        Dim s As Boolean = grid.get_TextMatrix(1, 1) = "1", t As Boolean = grid.get_TextMatrix(2, 1) = "1"
        Return If(s = t, 3, If(s, 1, 2))
    End Function

    ''' <summary>
    ''' Reads only the first row of the parameter table and returns 0 when the table is empty.
    ''' Appending "" turns the field into text before Val, so a blank or non-numeric value also
    ''' gives 0.
    ''' </summary>
    Private Shared Function SalespersonShow(ByVal cn As ADODB.Connection) As Integer
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT parameter.* FROM parameter", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Return If(rs.EOF, 0, CInt(Val(rs.Fields("salespersonshow").Value & "")))
    End Function

    ' As SK_SalesmanBillWiseComReport_050408PARTY_main asks: type, salesmen and account group.
    Private Function Args_SK_SalesmanBillWiseComReport_050408PARTY_Original10102020(ByVal form As Extra1New) As Object()
        ' A cancelled date dialog ends here, before any connection is opened; cdt1 and cdt2 are
        ' read only after the dialog returns.
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        ' The dates go between # marks inside the SQL text, where a literal is read month first,
        ' hence MM/dd/yyyy.
        Dim d1 As String = Format(cdt1, "MM/dd/yyyy"), d2 As String = Format(cdt2, "MM/dd/yyyy")
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Dim show As Integer = SalespersonShow(cn)
        ' When show is 2, salesmen come from the detail lines, joined back to their bills for the
        ' invoice date; otherwise they come from the bill header. UNION merges the sale and
        ' transfer-out names without duplicates.
        Dim men As String = If(show = 2,
            "Select Distinct Party.Pname As Name From (Saledetail Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & d1 & "# And #" & d2 & "# UNION Select Distinct Party.Pname As Name From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & d1 & "# And #" & d2 & "# Order By Name",
            "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & d1 & "# And #" & d2 & "# UNION Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & d1 & "# And #" & d2 & "# Order By Name")
        ' Only account groups that occur in CoMMission.AcGroup are offered.
        Dim groups As String = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "", men, 0, "SELECT PARTY", "4000", "1", 1, cn, groups, 0, "SELECT GROUP,GROUP NO",
                        "3000,1000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type SalesMan Party Wise", "", "", False)
        Dim f = SK_FrmCusparty
        ' An empty salesman or group list counts like a reject; the type list is not checked,
        ' since SaleOrTout maps no tick to 3.
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid2.Rows = 1 OrElse f.MSHFlexGrid3.Rows = 1 Then Return Nothing
        ' The slots are positional: column 2 of the salesman list gives the names, and column 3 of
        ' the group list gives the numbers. The grids must be read before f is closed.
        Dim args() As Object = {form, ADOStrcnn, d1, d2, cdt1, cdt2, SaleOrTout(f.MSHFlexGrid1), Picked(f.MSHFlexGrid2, 2, True, True), Nothing, show, Picked(f.MSHFlexGrid3, 3, False, True), LoginOperator, Type.Missing, Type.Missing, Type.Missing}
        f.Close()
        Return args
    End Function

    ' As SK_SalesCoMMissionPartyWise_Main_g160318 asks: type, commission kind and group; then the names
    ' (with the TDS %) and the product level.
    Private Function Args_NK_SalesCoMMissionPartyWise_201114(ByVal form As Extra1New) As Object()
        If Sk_CallDateDialog(ADOStrcnn, 0) = DateButtonClick.CancelButton Then Return Nothing
        Dim d1 As String = Format(cdt1, "MM/dd/yyyy"), d2 As String = Format(cdt2, "MM/dd/yyyy")
        Dim cn As New ADODB.Connection
        cn.Open(ADOStrcnn)
        Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "", "|SL|SALESMAN COMMISSION, PARTY COMMISSION", 1, Nothing, "3000", "1", 2, cn,
                        "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname",
                        0, "SELECT GROUP,GROUP NO", "3000,1000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim f = SK_FrmCusparty
        ' Only the group list is checked here; the names are asked in the second dialog.
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid3.Rows = 1 Then Return Nothing
        Dim choice As Integer = SaleOrTout(f.MSHFlexGrid1)
        ' The kind is the column-2 text of the first ticked row, with row 1 winning when both are
        ' ticked, and "" when neither is. With only row 2 ticked it is that row's text.
        Dim kind As String = If(f.MSHFlexGrid2.get_TextMatrix(1, 1) = "1", f.MSHFlexGrid2.get_TextMatrix(1, 2), If(f.MSHFlexGrid2.get_TextMatrix(2, 1) = "1", f.MSHFlexGrid2.get_TextMatrix(2, 2), ""))
        Dim zone As String = Picked(f.MSHFlexGrid3, 3, False, True)
        Dim show As Integer = SalespersonShow(cn)
        ' The names of the chosen kind: by bill salesman (per line when salespersonshow is 2) or by party.
        Dim join As String = If(kind = "SALESMAN COMMISSION", If(show = 2, "({0}DETAIL Inner join Party On {0}DETAIL.Salespersonno = Party.Pcode)INNER JOIN {0} ON {0}.INVNO={0}DETAIL.INVNO", "{0} Inner join Party On {0}.Salespersonno = Party.Pcode"), "{0} Inner join Party On {0}.Pcode = Party.Pcode")
        ' Sale rows whose code evaluates to 0 are added in every case, without the date filter.
        Dim none As String = "Select Distinct Party.Pname As Name From " & String.Format(join, "Sale") & " Where Val(Sale.Pcode) = '0'"
        Dim onSale As String = "Select Distinct Party.Pname As Name From " & String.Format(join, "Sale") & " Where Sale.Invdate Between #" & d1 & "# And #" & d2 & "#"
        Dim onTout As String = "Select Distinct Party.Pname As Name From " & String.Format(join, "Transferout") & " Where Transferout.Invdate Between #" & d1 & "# And #" & d2 & "#"
        Dim parties As String = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode"
        Dim byParty As String = parties & " Where Val(Sale.Pcode) = '0' UNION " & parties & " Where Sale.Invdate Between #" & d1 & "# And #" & d2 & "#"
        Dim toutParty As String = "Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & d1 & "# And #" & d2 & "#"
        ' With choice 1 the list is none UNION onSale; with 2 it is none UNION onTout; with 3 it
        ' is none UNION onSale UNION onTout.
        Dim q1 As String = none & If(choice = 2, " UNION " & onTout, " UNION " & onSale & If(choice = 3, " UNION " & onTout, "")) & " Order By Name"
        ' The second list is always by the bill's Pcode. Choice 2 keeps the zero-code sale names
        ' and adds the transfer-out parties; choices 1 and 3 use byParty, and choice 3 also adds
        ' toutParty.
        Dim q2 As String = If(choice = 2, parties & " Where Val(Sale.Pcode) = '0' UNION " & toutParty, byParty & If(choice = 3, " UNION " & toutParty, "")) & " Order By Name"
        Sk_LoadCusparty(q1, 0, "SELECT TYPE", "3000", "1", 1, cn, 0, "TDS DEDUCTION %", "", q2, 0, Nothing, "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Both name lists must have rows; the checks read f, which was set before this second
        ' call.
        If f.cbCheckReject.Checked OrElse f.MSHFlexGrid1.Rows = 1 OrElse f.MSHFlexGrid2.Rows = 1 Then Return Nothing
        Dim names As String = Picked(f.MSHFlexGrid1, 2, True, True), partyNames As String = Picked(f.MSHFlexGrid2, 2, True, True)
        ' An empty or non-numeric TDS text gives 0.
        Dim tds As Double = Val(f.Text1.Text)
        Dim level As Object = Rpt.NK_CHECK_LEVEL_DIALOG(ADOStrcnn)
        Return New Object() {form, ADOStrcnn, d1, d2, cdt1, cdt2, choice, kind, names, partyNames, tds, 0, level, show, zone, LoginOperator, Type.Missing, Type.Missing, Type.Missing}
    End Function
End Class
