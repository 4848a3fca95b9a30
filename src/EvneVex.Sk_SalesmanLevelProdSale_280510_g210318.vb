' Fills myform's MSHFlexGrid1 with a product sale report grouped by salesman, then product level 4
' label, then product and MRP, read from sale and/or transfer-out records. WHERE clauses are built
' from the SQL-ready lists passed in, and P_RTYPE chooses which UNION ALL query runs. One pass
' over the sorted rows writes a heading row whenever the salesman or label changes and one line
' per product/MRP pair. Quantities, tax, amount and two discounts are summed at four levels: line,
' label, salesman and grand total. On Error Resume Next is set, so any failing statement is
' skipped and the rest still runs.
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are month-first date text that goes inside Access-style #...# literals,
    ''' while cdt1 and cdt2 are used only for the title. P_TLabel, P_TSalesman and P_THQR are
    ''' comma-separated quoted lists that are pasted verbatim into In (...) clauses.
    ''' </summary>
    Public Sub Sk_SalesmanLevelProdSale_280510_g210318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TLabel As Object, ByVal P_TSalesman As Object, ByVal P_THQR As Object, ByVal P_TBSERIES As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") 'g210318

        Dim cnSaleOS As ADODB.Connection
        Dim Rs As ADODB.Recordset
        Dim R As Object
        Dim p As Object
        Dim Tq As Long
        Dim s_query, Strfirst, sm As Object
        Dim trow, crow, salesman As Object
        Dim label As Object
        Dim Tlabel As Object
        Dim tl, ta, td2, td1, Td, Tt As Object
        Dim r1, bstags, label_tot, Pname, P_name As Object
        Dim Disctotd1, Disctotd2, Tottax, Tottotal As Object
        Dim S_Lbl, Mark, sman_row As Object
        Dim rs_string As Object
        Dim conQty, conFQty, conRpl, conTax, conAmt As Object
        Dim p_str_1, p_str_2 As Object
        Dim conqty_tot, cnfqty_tot, cnrpl_tot, conamt_tot As Object
        Dim CnQv, Cntr As Object
        Dim condisc1, condisc2 As Object
        Dim CnConsValue_tot, CnSmValue_tot, CnvatValue, CnDiscount1, CnDiscount2 As Object
        Dim dCnsmValue_tot, dCNMVale_tot, dCnDiscount1, dCnDiscount2 As Object
        Dim s_krr, s_krr1 As Object
        Dim pq, xrr, i As Object
        Dim Tot_Salesman As Object
        Dim s_grandkrr As Object
        Dim Cncomm As Object
        On Error Resume Next
        cnSaleOS = New ADODB.Connection

        ' This method opens its own connection from constring and closes it at the end, so the
        ' caller does not need to keep a connection open.
        cnSaleOS.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        On Error Resume Next

        ' R is a late-bound alias for myform, so every grid call below goes through it.
        R = myform
        Rs = New ADODB.Recordset


        ' If bstags holds a comma-separated list of invoice prefixes, each prefix becomes its own
        ' clause and the clauses are joined with OR. Otherwise the single clause at the bottom is
        ' used.
        If LTrim(RTrim(bstags)) <> "" Then
            ' A blank district list means the district filter is dropped, so every district is
            ' allowed. Otherwise the district name must be in P_THQR.
            If LTrim(RTrim(P_THQR)) <> "" Then
                s_krr = Split(bstags, ",")
                For i = LBound(s_krr) To UBound(s_krr)
                    ' Each prefix becomes a Like pattern. For example, the prefix SB gives
                    ' Sale.Invno Like 'SB%'.
                    xrr = s_krr(i) & "%"
                    ' S_Lbl filters the Sale query and Mark filters the Transferout query. Both
                    ' use the same salesman, label, district and date conditions, and differ only
                    ' in the table they qualify.
                    pq = "Sale.Invno Like '" & xrr & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Tot_Salesman = "Transferout.Invno Like '" & xrr & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    If S_Lbl = "" Then
                        S_Lbl = pq
                    Else
                        S_Lbl = S_Lbl & " OR " & pq
                    End If
                    If Mark = "" Then
                        Mark = Tot_Salesman
                    Else
                        Mark = Mark & " OR " & Tot_Salesman
                    End If
                Next i
            Else
                s_krr = Split(bstags, ",")
                For i = LBound(s_krr) To UBound(s_krr)
                    xrr = s_krr(i) & "%"
                    pq = "Sale.Invno Like '" & xrr & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    Tot_Salesman = "Transferout.Invno Like '" & xrr & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    If S_Lbl = "" Then
                        S_Lbl = pq
                    Else
                        S_Lbl = S_Lbl & " OR " & pq
                    End If
                    If Mark = "" Then
                        Mark = Tot_Salesman
                    Else
                        Mark = Mark & " OR " & Tot_Salesman
                    End If
                Next i
            End If
        Else
            ' Without a prefix list there is one clause per query. The date range is inclusive at
            ' both ends because the clause uses Between.
            If LTrim(RTrim(P_THQR)) <> "" Then
                S_Lbl = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Mark = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Else
                S_Lbl = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Mark = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            End If
        End If
        ' Sets up an eight-column grid with a header in row 0. Rows = 2 leaves one empty row under
        ' the header before any data is added.
        R.MSHFlexGrid1.Clear()
        R.MSHFlexGrid1.Rows = 2
        R.MSHFlexGrid1.set_Cols(8)
        R.MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN/LABEL/PRODUC")
        R.MSHFlexGrid1.set_ColWidth(0, 3500)
        R.MSHFlexGrid1.set_ColAlignment(0, 1)
        R.MSHFlexGrid1.set_ColAlignment(0, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 1, "M.R.P")
        R.MSHFlexGrid1.set_ColWidth(1, 1500)
        R.MSHFlexGrid1.set_ColAlignment(1, 7)
        R.MSHFlexGrid1.set_ColAlignment(1, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 2, "QTY+FREE+RPL")
        R.MSHFlexGrid1.set_ColWidth(2, 1600)
        R.MSHFlexGrid1.set_ColAlignment(2, 7)
        R.MSHFlexGrid1.set_ColAlignment(2, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 3, "DISC1")
        R.MSHFlexGrid1.set_ColWidth(3, 1500)
        R.MSHFlexGrid1.set_ColAlignment(3, 7)
        R.MSHFlexGrid1.set_ColAlignment(3, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 4, "DISC2")
        R.MSHFlexGrid1.set_ColWidth(4, 1500)
        R.MSHFlexGrid1.set_ColAlignment(4, 7)
        R.MSHFlexGrid1.set_ColAlignment(4, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 5, "TAX")
        R.MSHFlexGrid1.set_ColWidth(5, 1500)
        R.MSHFlexGrid1.set_ColAlignment(5, 7)
        R.MSHFlexGrid1.set_ColAlignment(5, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
        R.MSHFlexGrid1.set_ColWidth(6, 1500)
        R.MSHFlexGrid1.set_ColAlignment(6, 7)
        R.MSHFlexGrid1.set_ColAlignment(6, 1)
        R.MSHFlexGrid1.set_TextMatrix(0, 7, "NET AMT")
        R.MSHFlexGrid1.set_ColWidth(7, 1500)
        R.MSHFlexGrid1.set_ColAlignment(7, 7)
        R.MSHFlexGrid1.set_ColAlignment(7, 1)
        s_query = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & sm & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt " & _
                 " FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"

        Strfirst = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & sm & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt " & _
                 " FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where " & S_Lbl & ""

        ' This is the transfer-out part. It mirrors the sale part column for column, so its rows
        ' can be UNIONed with it, and it is filtered by Mark.
        s_grandkrr = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & Cncomm & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt " & _
                 " FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode Where " & Mark & ""

        ' The caller's sale-type choice arrives as 1, 2 or 3. 1 gives sales only, 2 gives
        ' transfers out only, and 3 gives both, always after the s_query head.
        If P_RTYPE = 1 Then
            s_krr1 = "" & s_query & " UNION ALL " & Strfirst & ""
        ElseIf P_RTYPE = 2 Then
            s_krr1 = "" & s_query & " UNION ALL " & s_grandkrr & ""
        ElseIf P_RTYPE = 3 Then
            s_krr1 = "" & s_query & " UNION ALL " & Strfirst & " UNION ALL " & s_grandkrr & ""
        End If

        ' The sort order is required by the loop. The break logic compares each row only with the
        ' row before it, so without Salesman,Label,Product,mrp ordering the same salesman or
        ' product would appear in several scattered groups. A static cursor is used so RecordCount
        ' is known.
        Rs.Open("" & s_krr1 & " Order By Salesman,Label,Product,mrp", cnSaleOS, ADODB.CursorTypeEnum.adOpenStatic)

        p = Rs.RecordCount
        ' With no rows the loop and all total rows are skipped, and the grid keeps only its header
        ' layout.
        If p > 0 Then
            Tq = Rs.RecordCount
            While Not (Rs.EOF)
                r1 = Rs.AbsolutePosition

                ' A salesman name that fails this test is grouped under the heading BLANK
                ' SALESMAN.
                If Rs.Fields("Salesman").Value <> "" Then
                    salesman = Rs.Fields("Salesman").Value
                Else
                    salesman = "BLANK SALESMAN"
                End If

                ' This is a salesman break. The previous salesman's last label total and its
                ' salesman total are written first, then every per-salesman and per-label running
                ' total is reset.
                If (salesman <> sman_row) Then
                    ' crow counts product/MRP lines in the current label. A label TOTAL row is
                    ' written only when it has more than one line, because a single line already
                    ' shows its own figures.
                    If crow > 1 Then

                        trow = R.MSHFlexGrid1.Rows

                        R.MSHFlexGrid1.Rows = trow + 1
                        R.MSHFlexGrid1.set_TextMatrix(trow, 0, "TOTAL")
                        R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(Disctotd1), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(Disctotd2), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(Tottax), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(Tottotal), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))

                    End If
                    ' Tlabel counts labels under the current salesman. SALESMAN TOTAL appears only
                    ' when there are two or more labels.
                    If Tlabel > 1 Then
                        trow = R.MSHFlexGrid1.Rows


                        R.MSHFlexGrid1.Rows = trow + 1
                        R.MSHFlexGrid1.set_TextMatrix(trow, 0, "SALESMAN TOTAL")

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 0
                        R.MSHFlexGrid1.CellFontBold = True

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 3
                        R.MSHFlexGrid1.CellFontBold = True

                        ' The salesman total uses CnDiscount1/2 for the discounts, CnSmValue_tot
                        ' for tax and CnvatValue for amount. Net is then computed as AMT - DISC1 -
                        ' DISC2 from the cells just written.
                        R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(CnDiscount1), "########0.00"))

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 4
                        R.MSHFlexGrid1.CellFontBold = True
                        R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(CnDiscount2), "########0.00"))

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 5
                        R.MSHFlexGrid1.CellFontBold = True
                        R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(CnSmValue_tot), "########0.00"))

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 6
                        R.MSHFlexGrid1.CellFontBold = True
                        R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(CnvatValue), "########0.00"))

                        R.MSHFlexGrid1.Row = trow
                        R.MSHFlexGrid1.Col = 7
                        R.MSHFlexGrid1.CellFontBold = True

                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))

                    End If

                    ' After a previous salesman, this adds a blank spacer row. For the first
                    ' salesman trow is still unset and Tlabel is not > 0, so Rows becomes 1 and
                    ' the name goes into row 1, directly under the header.
                    If Tlabel > 0 Then
                        trow = R.MSHFlexGrid1.Rows
                    End If

                    R.MSHFlexGrid1.Rows = trow + 1

                    trow = R.MSHFlexGrid1.Rows
                    R.MSHFlexGrid1.Rows = trow + 1
                    R.MSHFlexGrid1.set_TextMatrix(trow, 0, salesman)

                    R.MSHFlexGrid1.Row = trow
                    R.MSHFlexGrid1.Col = 0
                    ' The salesman heading is marked by a yellow first cell.
                    R.MSHFlexGrid1.CellBackColor = Color.Yellow

                    Tlabel = 0
                    ' Cntr counts salesmen. It decides whether a GRAND TOTAL row is written at the
                    ' end.
                    Cntr = Cntr + 1
                    crow = 0
                    ' Clearing label_tot makes sure the first row of the new salesman always
                    ' triggers a label break, even when its label matches the last label of the
                    ' previous salesman.
                    label = ""
                    label_tot = ""
                    Tottax = 0
                    Tottotal = 0
                    Disctotd1 = 0
                    Disctotd2 = 0
                    CnSmValue_tot = 0
                    CnvatValue = 0
                    CnDiscount1 = 0
                    CnDiscount2 = 0

                End If
                ' The current salesman is remembered so the next row can detect a change.
                sman_row = salesman
                If Not IsDBNull(Rs.Fields("Label").Value) Then
                    label = Rs.Fields("Label").Value
                Else
                    label = "BLANK LABEL"
                End If
                ' This is a label break within the same salesman. The previous label's TOTAL is
                ' written if it had more than one product line, then a bold label heading row is
                ' added.
                If label <> label_tot Then
                    If crow > 1 Then

                        trow = R.MSHFlexGrid1.Rows


                        R.MSHFlexGrid1.Rows = trow + 1
                        R.MSHFlexGrid1.set_TextMatrix(trow, 0, "TOTAL")
                        R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(Disctotd1), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(Disctotd2), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(Tottax), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(Tottotal), "########0.00"))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                        R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))

                    End If

                    trow = R.MSHFlexGrid1.Rows

                    R.MSHFlexGrid1.Rows = trow + 1

                    R.MSHFlexGrid1.set_TextMatrix(trow, 0, Rs.Fields("Label").Value)
                    R.MSHFlexGrid1.Row = trow
                    R.MSHFlexGrid1.Col = 0
                    R.MSHFlexGrid1.CellFontBold = True

                    ' Clearing Pname and p_str_1 makes the first product under the new label start
                    ' a new line and show its name again.
                    P_name = ""
                    Pname = ""
                    p_str_2 = ""
                    p_str_1 = ""
                    crow = 0
                    ' Tottax, Tottotal and Disctotd1/2 are the per-label totals. They are reset
                    ' here, and again on a salesman break.
                    Tlabel = Tlabel + 1
                    Tottax = 0
                    Tottotal = 0
                    Disctotd1 = 0
                    Disctotd2 = 0

                End If

                label_tot = label
                'Check for New Product
                p_str_2 = Rs.Fields("Product").Value & Rs.Fields("Mrp").Value
                If p_str_2 <> p_str_1 Then
                    trow = R.MSHFlexGrid1.Rows

                    R.MSHFlexGrid1.Rows = trow + 1

                    P_name = Rs.Fields("Product").Value
                    ' The product name is written only when it differs from the line above. So for
                    ' a product sold at MRP 50 and MRP 60, the name appears once and the second
                    ' line shows only its MRP.
                    If P_name <> Pname Then

                        R.MSHFlexGrid1.set_TextMatrix(trow, 0, Rs.Fields("Product").Value)

                    End If
                    Pname = Rs.Fields("Product").Value
                    R.MSHFlexGrid1.set_TextMatrix(trow, 1, Format(Rs.Fields("Mrp").Value, "########0.00"))
                    ' These per-line totals restart for each new product/MRP line. Later records
                    ' with the same key keep adding to them and overwrite the same grid row
                    ' (trow).
                    condisc1 = 0
                    condisc2 = 0
                    conqty_tot = 0
                    cnfqty_tot = 0
                    cnrpl_tot = 0
                    conamt_tot = 0
                    CnConsValue_tot = 0
                    crow = crow + 1

                End If
                p_str_1 = Rs.Fields("Product").Value & Rs.Fields("Mrp").Value
                ' A null quantity, free quantity, replacement, tax or amount counts as 0, so a
                ' missing value does not break the sums.
                If Not IsDBNull(Rs.Fields("Qty").Value) Then
                    conQty = Rs.Fields("Qty").Value
                Else
                    conQty = 0
                End If


                If Not IsDBNull(Rs.Fields("Free").Value) Then
                    conFQty = Rs.Fields("Free").Value
                Else
                    conFQty = 0
                End If
                If Not IsDBNull(Rs.Fields("Rpl").Value) Then
                    conRpl = Rs.Fields("Rpl").Value
                Else
                    conRpl = 0
                End If


                If Not IsDBNull(Rs.Fields("Tax").Value) Then
                    conTax = Rs.Fields("Tax").Value
                Else
                    conTax = 0
                End If
                If Not IsDBNull(Rs.Fields("Amount").Value) Then
                    conAmt = Rs.Fields("Amount").Value
                Else
                    conAmt = 0
                End If


                ' Each quantity total is re-formatted to two decimals after each addition, so it
                ' carries rounded values into the next sum.
                conqty_tot = Val(conqty_tot) + Val(conQty)
                conqty_tot = Format(Val(conqty_tot), "########0.00")

                cnfqty_tot = Val(cnfqty_tot) + Val(conFQty)
                cnfqty_tot = Format(Val(cnfqty_tot), "########0.00")

                cnrpl_tot = Val(cnrpl_tot) + Val(conRpl)
                cnrpl_tot = Format(Val(cnrpl_tot), "########0.00")

                ' conamt_tot accumulates tax, not amount, and is shown in the TAX column (5). The
                ' same tax is also added to the salesman total (CnSmValue_tot), the grand total
                ' (dCnsmValue_tot) and the label total (Tottax).
                conamt_tot = Val(conamt_tot) + Val(conTax)

                CnSmValue_tot = Val(CnSmValue_tot) + Val(conTax)

                dCnsmValue_tot = Val(dCnsmValue_tot) + Val(conTax)

                Tottax = Val(Tottax) + Val(conTax)

                ' The detail Amount is added into four running totals, one for each level:
                ' CnConsValue_tot for the line (AMT column), CnvatValue for the salesman,
                ' dCNMVale_tot for the grand total and Tottotal for the label.
                CnConsValue_tot = Val(CnConsValue_tot) + Val(conAmt)

                CnvatValue = Val(CnvatValue) + Val(conAmt)

                dCNMVale_tot = Val(dCNMVale_tot) + Val(conAmt)

                Tottotal = Val(Tottotal) + Val(conAmt)

                ' Builds the quantity text. For example, qty 10, free 2, rpl 0 gives 10+2, and qty
                ' 10, free 0, rpl 3 gives 10+0+3. With no free or replacement quantity only the
                ' quantity is shown.
                If Val(cnfqty_tot) > 0 Or Val(cnrpl_tot) > 0 Then

                    If Val(cnrpl_tot) > 0 Then
                        CnQv = Val(conqty_tot) & "+" & Val(cnfqty_tot) & "+" & Val(cnrpl_tot)
                    Else
                        CnQv = Val(conqty_tot) & "+" & Val(cnfqty_tot)

                    End If
                Else
                    CnQv = Val(conqty_tot)

                End If

                ' The current line's row is rewritten on every record with the same key, so it
                ' always shows the running line totals.
                R.MSHFlexGrid1.set_TextMatrix(trow, 2, CnQv)

                R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(conamt_tot), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(CnConsValue_tot), "########0.00"))

                If Not IsDBNull(Rs.Fields("BtoP").Value) Then
                    tl = Rs.Fields("BtoP").Value
                Else
                    tl = ""
                End If
                If Not IsDBNull(Rs.Fields("Discount").Value) Then
                    ta = Rs.Fields("Discount").Value
                Else
                    ta = 0
                End If
                If Not IsDBNull(Rs.Fields("Amount").Value) Then
                    td2 = Rs.Fields("Amount").Value
                Else
                    td2 = 0
                End If
                td1 = 0
                Td = 0
                ' A non-blank batchtoprint is read as a cascade of percentages, first+second. For
                ' amount 1000 and 5+2, DISC1 = 1000*5/100 = 50.00 and DISC2 = (1000-50)*2/100 =
                ' 19.00. Net is then 1000-50-19 = 931.00.
                If LTrim(RTrim(tl)) <> "" Then
                    rs_string = Split(tl, "+")
                    If Val(rs_string(0)) > 0 Then
                        td1 = Val(td2) * Val(rs_string(0)) / 100
                        td1 = Format(Val(td1), "########0.00")

                    End If

                    ' With only one percentage, for example 5, the second discount stays 0.
                    If UBound(rs_string) >= 1 Then
                        If Val(rs_string(1)) > 0 Then

                            Tt = Val(td2) - Val(td1)

                            Td = Val(Tt) * Val(rs_string(1)) / 100
                            Td = Format(Val(Td), "########0.00")

                        End If
                    End If
                Else
                    ' When batchtoprint is blank, the stored detail discount is taken as DISC1 and
                    ' DISC2 stays 0.
                    td1 = ta

                End If
                ' The two discounts are added at all four levels: condisc for the line, CnDiscount
                ' for the salesman, dCnDiscount for the grand total and Disctotd for the label.
                condisc1 = Val(condisc1) + Val(td1)
                condisc2 = Val(condisc2) + Val(Td)
                CnDiscount1 = Val(CnDiscount1) + Val(td1)
                CnDiscount2 = Val(CnDiscount2) + Val(Td)
                dCnDiscount1 = Val(dCnDiscount1) + Val(td1)
                dCnDiscount2 = Val(dCnDiscount2) + Val(Td)
                Disctotd1 = Val(Disctotd1) + Val(td1)
                Disctotd2 = Val(Disctotd2) + Val(Td)
                R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(condisc1), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(condisc2), "########0.00"))
                ' Net for the line is computed from the formatted text already in columns 6, 3 and
                ' 4, so it works from two-decimal values.
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))
                Rs.MoveNext()

            End While

            ' No break follows the last record, so the final label's TOTAL is written here, under
            ' the same more-than-one-line rule as inside the loop.
            If crow > 1 Then

                trow = R.MSHFlexGrid1.Rows

                R.MSHFlexGrid1.Rows = trow + 1
                R.MSHFlexGrid1.set_TextMatrix(trow, 0, "TOTAL")
                R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(Disctotd1), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(Disctotd2), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(Tottax), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(Tottotal), "########0.00"))
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))
            End If
            ' The final salesman's SALESMAN TOTAL is written here, under the same
            ' more-than-one-label rule.
            If Tlabel > 1 Then

                trow = R.MSHFlexGrid1.Rows

                R.MSHFlexGrid1.Rows = trow + 1
                R.MSHFlexGrid1.set_TextMatrix(trow, 0, "SALESMAN TOTAL")

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 0
                R.MSHFlexGrid1.CellFontBold = True


                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 3
                R.MSHFlexGrid1.CellFontBold = True
                R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(CnDiscount1), "########0.00"))

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 4
                R.MSHFlexGrid1.CellFontBold = True
                R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(CnDiscount2), "########0.00"))

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 5
                R.MSHFlexGrid1.CellFontBold = True
                R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(CnSmValue_tot), "########0.00"))

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 6
                R.MSHFlexGrid1.CellFontBold = True
                R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(CnvatValue), "########0.00"))

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 7
                R.MSHFlexGrid1.CellFontBold = True
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))

            End If

            ' GRAND TOTAL is written only when more than one salesman was reported. It sits after
            ' a blank row and uses the dCn... totals, which are never reset during the loop.
            If Cntr > 1 Then
                trow = R.MSHFlexGrid1.Rows
                R.MSHFlexGrid1.Rows = trow + 1
                trow = R.MSHFlexGrid1.Rows
                R.MSHFlexGrid1.Rows = trow + 1
                R.MSHFlexGrid1.set_TextMatrix(trow, 0, "GRAND TOTAL")

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 0
                ' Yellow back colour is applied cell by cell by moving Row/Col, covering columns 0
                ' and 3 to 7 of the grand total row.
                R.MSHFlexGrid1.CellBackColor = Color.Yellow
                R.MSHFlexGrid1.set_TextMatrix(trow, 3, Format(Val(dCnDiscount1), "########0.00"))

                R.MSHFlexGrid1.set_TextMatrix(trow, 4, Format(Val(dCnDiscount2), "########0.00"))

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 3
                R.MSHFlexGrid1.CellBackColor = Color.Yellow

                R.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(Val(dCnsmValue_tot), "########0.00"))
                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 4
                R.MSHFlexGrid1.CellBackColor = Color.Yellow

                R.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(Val(dCNMVale_tot), "########0.00"))
                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 5
                R.MSHFlexGrid1.CellBackColor = Color.Yellow

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 6
                R.MSHFlexGrid1.CellBackColor = Color.Yellow

                R.MSHFlexGrid1.Row = trow
                R.MSHFlexGrid1.Col = 7
                R.MSHFlexGrid1.CellBackColor = Color.Yellow
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Val(R.MSHFlexGrid1.get_TextMatrix(trow, 6)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 3)) - Val(R.MSHFlexGrid1.get_TextMatrix(trow, 4)))
                R.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(Val(R.MSHFlexGrid1.get_TextMatrix(trow, 7)), "########0.00"))

            End If

        End If

        ' Adds one trailing empty row after the report.
        R.MSHFlexGrid1.Rows = R.MSHFlexGrid1.Rows + 1

        ' Freezes the header row and puts the current cell on the first data cell.
        R.MSHFlexGrid1.FixedRows = 1
        R.MSHFlexGrid1.Row = 1
        R.MSHFlexGrid1.Col = 0
        ' The columns are moved only after all cells are filled, so every write above uses the
        ' original column indexes 0 to 7.
        R.MSHFlexGrid1.set_ColPosition(7, 5)
        R.MSHFlexGrid1.set_ColPosition(7, 3)
        ' The title shows the dates as day-first short text, for example 31/03/24. The query
        ' itself used month-first text.
        R.Label3.Text = "Salesman/Level Wise Product Sale Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        R.Text = "Salesman/Level Wise Product Sale Report"
        R.Show()

        ' State 1 is adStateOpen, so the connection is closed only if it is still open.
        If cnSaleOS.State = 1 Then cnSaleOS.Close()
        R = Nothing


    End Sub
End Class
