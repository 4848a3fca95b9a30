' Builds a per-product order-fulfilment report in the form's MSHFlexGrid from an ADODB database. A
' first query picks the product list, and each product gets its own grid column after seven fixed
' columns. headarray records each product's pno1 and its column index. A second query returns sale
' rows and pack rows, each linked back to an order. Each result row fills one grid row: the
' outgoing quantity goes into the matching product column and is added to LTOTAL for that column.
' The product query must run before the detail loop, because the loop relies on headarray and
' LTOTAL. The report ends with a highlighted TOTAL row, and a progress dialog from SK_ModGlobal
' spans the row loop.
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' When trans is 0, the product columns come straight from Product, filtered by group and
    ''' product code. Otherwise they come only from products found in sales or packs for the chosen
    ''' parties and dates. The lists P_TPROD1, P_TPROD7 and G_TPROD2 are pasted unchanged into SQL
    ''' IN(...) clauses, and p_Dt1 and p_Dt2 go between # delimiters. cdt1 and cdt2 are used only
    ''' for captions. When chkval is True, quantities are shown as cases (quantity divided by
    ''' noofcase). myform must expose MSHFlexGrid1 and Label3.
    ''' </summary>
    Public Sub MR_GPDetail_g26042018(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, p_Dt2 As String, cdt1 As Date, cdt2 As Date, P_TPROD1 As String, ByVal trans As Integer, G_TPROD1 As String, G_TPROD2 As String, P_TPROD7 As String, P_TPROD8 As String, P_TPROD9 As String, chkval As Boolean, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = 0)
        ' From here on a failing statement does not stop the routine. Errors are only reported by
        ' the explicit Err.Number checks after the connection opens and after the detail query.
        On Error Resume Next
        Dim sno, x, r, mno, n33, n34, n13, LPCODE, LPCODE1, LORDDT, LORDDT1, n11, n12 As Object
        Dim DBComCn As New ADODB.Connection
        DBComCn.Open(constring)
        ' If the connection cannot open, the message is shown and the routine returns before any
        ' grid work.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        sno = 0
        Dim LINDEX As Integer, INDEXARRAY As Integer, k As Integer
        Dim lprogcap As String
        Dim LNET As String
        Dim lprogress As Integer
        Dim LCNT As Integer
        Dim sno1 As Long
        Dim LSTRSELECT As String
        Dim StrSelect As String
        Dim LP_PCODE As String
        Dim n14 As String
        Dim PARTYEXPARR() As String
        Dim n13A() As String
        Dim pur As String

        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rsord As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim RS11 As New ADODB.Recordset
        Dim RS12 As New ADODB.Recordset
        Dim RS13 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs6A As New ADODB.Recordset
        Dim rs6B As New ADODB.Recordset
        Dim rs6C As New ADODB.Recordset
        Dim rs6D As New ADODB.Recordset
        Dim rs6E As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rsdistrict As New ADODB.Recordset
        Dim rs18 As New ADODB.Recordset
        Dim RS17A As New ADODB.Recordset
        Dim RS17B As New ADODB.Recordset
        Dim RS17C As New ADODB.Recordset
        Dim RS16 As New ADODB.Recordset
        Dim RS15 As New ADODB.Recordset
        Dim RS13A As New ADODB.Recordset

        Dim headarray(,) As Object
        Dim HEADER(8) As String
        Dim LTOTAL() As Double

        ' The seven fixed headers fill indices 0 to 6, so LINDEX ends at 6 and the first product
        ' column is 7.
        LINDEX = 0
        HEADER(LINDEX) = "INV DATE"
        LINDEX = LINDEX + 1
        HEADER(LINDEX) = "INV NO"
        LINDEX = LINDEX + 1
        HEADER(LINDEX) = "PARTY"
        LINDEX = LINDEX + 1
        HEADER(LINDEX) = "DISTRICT"
        LINDEX = LINDEX + 1
        HEADER(LINDEX) = "MRO NO"
        LINDEX = LINDEX + 1
        'MRO DATE
        HEADER(LINDEX) = "MRO DATE"
        LINDEX = LINDEX + 1
        HEADER(LINDEX) = "QTY"
        If trans = 0 Then

            StrSelect = "Select product.pname,Product.pno1,Product.noofcase from Product where Product.groupname IN(" & G_TPROD2 & ") and Product.PNO1 IN(" & P_TPROD7 & ") order by product.pname"
        Else


            ' The sale path links an order to its invoice in steps: orderin.sno is turned into
            ' text to match QUOTATION.ORDERNO, then quotation.invno is matched to sale.lrno. The
            ' product is joined through orderindetail, but the filter is on saledetail.PNO1.
            StrSelect = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
                         " left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and " & _
                         "sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            ' This is the pack version of the sale query, with pack and packdetail taking the
            ' place of sale and saledetail. Here product is joined through packdetail.pno1.
            LSTRSELECT = "Select distinct product.pname,Product.pno1,Product.noofcase from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
             " left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & P_TPROD1 & ") and " & _
             "pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            ' UNION (not UNION ALL) merges products that appear in both sales and packs into one
            ' column. The ORDER BY sorts the combined list by name.
            StrSelect = StrSelect & " union " & LSTRSELECT & " order by product.pname "

        End If
        rsord = Nothing
        rsord = New ADODB.Recordset

        ' A static cursor makes RecordCount hold the real row count, which sizes the arrays below.
        rsord.Open(StrSelect, DBComCn, CursorTypeEnum.adOpenStatic)

        ' headarray gets x+1 rows, because ReDim takes upper bounds. Slot 0 holds the grid column
        ' and slot 1 holds pno1. HEADER grows to LINDEX+1+x, so with 3 products it becomes
        ' HEADER(10) and columns 7, 8 and 9 get names.
        If rsord.RecordCount > 0 Then
            x = Val(rsord.RecordCount)
            ReDim headarray(x, 2)
            ReDim Preserve HEADER(LINDEX + 1 + x)
        Else
            ' With no products there are no columns to fill, so the routine stops here and closes
            ' what it opened.
            MsgBox("No Transaction Found!, Exiting")
            rsord.Close()
            DBComCn.Close()
            Exit Sub
        End If
        r = 0
        ' mno starts at 7 so the first product sets the column count to 8. n33 stays at the first
        ' product column while n34 counts ahead. With 3 products n34 reaches 10, and the decrement
        ' after the loop leaves 9, the last product column.
        mno = 7
        n33 = LINDEX + 1
        n34 = n33
        While Not rsord.EOF
            LINDEX = LINDEX + 1
            mno = mno + 1
            myform.MSHFlexGrid1.set_Cols(mno)
            HEADER(LINDEX) = rsord.Fields("pname").Value
            myform.MSHFlexGrid1.set_Colwidth(LINDEX, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(LINDEX, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(LINDEX, 7)
            headarray(r, 0) = LINDEX
            headarray(r, 1) = rsord.Fields("pno1").Value
            r = r + 1
            n34 = n34 + 1
            rsord.MoveNext()
        End While
        n34 = n34 - 1
        ' LTOTAL is indexed by grid column, so only the entries from n33 to n34 receive totals.
        ReDim LTOTAL(LINDEX)
        ' Two rows give the fixed header row plus the first data row at index 1, which is where
        ' INDEXARRAY starts.
        myform.MSHFlexGrid1.rows = 2
        ' LINDEX is re-read from the grid's column count, so the header loop writes every column
        ' from 0 to Cols-1.
        LINDEX = myform.MSHFlexGrid1.get_Cols
        For k = 0 To LINDEX - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, k, HEADER(k).ToString)
        Next

        ' The text columns (date, invoice, party, MRO number and date) get alignment 1. The QTY
        ' column 6 gets 7, the same value the product columns received.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_Colwidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.mshflexgrid1.fixedrows = 1
        With myform
            .Show()

            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Text = "GP DETAIL REPORT "
            myform.Label3.Text = "GP DETAIL REPORT FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            k = 1
            pur = "purchaserate"
            n14 = P_TPROD1
            PARTYEXPARR = Split(P_TPROD1, ",")
            n13A = Split(n13, ",")
            INDEXARRAY = 1
            LP_PCODE = P_TPROD1
            StrSelect = ""
            StrSelect = ""

            ' Type 1 rows come from sales. The grouping gives one row per order, party, product
            ' and invoice, with summed order and sale quantities. orderin.refno is aliased as sno
            ' and validdate as orddate, and these fill the MRO NO and MRO DATE columns.
            StrSelect = " Select 1 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(Saledetail.quantity) as outqty,sale.invno,sale.csno,sale.invdate " & _
                        " from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join sale on quotation.invno=sale.lrno) " & _
                        " left join saledetail on sale.invno=saledetail.invno)left join product on orderindetail.pno1=product.pno1)left join party on sale.pcode=party.pcode)left join district on party.partydistrict=district.districtno where saledetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & LP_PCODE & ") and " & _
                        "sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,orderindetail.pno1,Product.saleableno,product.pname,Product.noofcase ,sale.invno,sale.csno,sale.invdate "
            ''added orderin.validdate as orddate

            LSTRSELECT = " Select 2 as Type1,orderin.sno as sno2,orderin.date as orddate2,orderin.refno as sno,orderin.validdate as orddate,PARTY.PNAME AS PARTY,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase,sum(orderindetail.quantity) as ordqty,sum(packdetail.quantity+packdetail.freequantity+packdetail.repqty-packdetail.convqty) as outqty,pack.invno,pack.AUTOINC as csno,pack.invdate " & _
                         " from ((((((orderin left join orderindetail on orderin.sno=orderindetail.sno)left join quotation on cstr(orderin.sno)=QUOTATION.ORDERNO)left join pack on quotation.invno=pack.lrno) " & _
                         " left join packdetail on pack.invno=packdetail.invno)left join product on packdetail.pno1=product.pno1)left join party on pack.pcode=party.pcode)left join district on party.partydistrict=district.districtno where packdetail.PNO1 IN(" & P_TPROD7 & ") and PARTY.PCODE in(" & LP_PCODE & ") and " & _
                         "pack.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by orderin.sno,orderin.date,orderin.refno ,orderin.validdate,PARTY.PNAME ,PARTY.PCODE,PARTY.PARTYDISTRICT,district.districtname,packdetail.pno1,Product.saleableno,product.pname,Product.noofcase ,pack.invno,pack.AUTOINC,pack.invdate order by invdate,Type1,csno,orddate2,sno2"


            ' Type 2 rows come from packs. Their outqty is quantity plus freequantity plus repqty
            ' minus convqty, and pack.AUTOINC is aliased as csno so both halves share column
            ' names. UNION ALL keeps every row. The final ORDER BY sorts by invdate, then Type1,
            ' so a sale comes before a pack on the same day, then csno, order date and order sno.
            StrSelect = StrSelect & " union all " & LSTRSELECT

            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' Clearing Err first means only a failure of this Open can trigger the exit below. On
            ' failure the connection is closed before returning.
            Err.Clear()
            rs1.Open(StrSelect, DBComCn, CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If DBComCn.State = 1 Then DBComCn.Close()
                Exit Sub
            End If
            k = 0
            LPCODE = ""
            LPCODE1 = ""
            LORDDT = ""
            LORDDT1 = ""
            If rs1.RecordCount > 0 Then
                While rs1.EOF = False
                    ' The first record, at AbsolutePosition 1, opens the progress dialog. Each
                    ' later record polls pmsProcessStatus, and a True result closes everything and
                    ' returns, leaving the rows written so far in the grid.
                    LCNT = rs1.AbsolutePosition
                    sno1 = LCNT

                    lprogcap = "GP DETAIL REPORT From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(sno1) = 1 Then
                        lprogress = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", lprogcap)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(lprogress, "") Then
                            rs1.Close()
                            rsord.Close()
                            DBComCn.Close()
                            Exit Sub
                        End If
                    End If

                    LNET = "Gathering Information....."
                    k = 0
                    ' The invoice date is written only when it differs from the previous row's
                    ' date. For dates A, A, B, the date shows on the first and third rows only.
                    LPCODE = Format(CDate(rs1.Fields("invdate").Value), "dd/MM/yy")
                    If Not IsDBNull(rs1.Fields("invdate").Value) Then
                        If LPCODE <> LPCODE1 Then

                            .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, Format(rs1.Fields("invdate").Value, "dd/MM/yy"))
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, "")
                    End If
                    ' The current date is kept in LPCODE1 for comparison with the next record.
                    LPCODE1 = Format(CDate(rs1.Fields("invdate").Value), "dd/MM/yy")
                    k = k + 1
                    .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, rs1.Fields("invNO").Value) 'corresponding invoice no

                    k = k + 1
                    .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, rs1.Fields("PARTY").Value) 'party
                    k = k + 1
                    If Not IsDBNull(rs1.Fields("districtname").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, rs1.Fields("districtname").Value) 'district
                    End If
                    k = k + 1
                    .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, rs1.Fields("Sno").Value) 'mro no
                    k = k + 1
                    ' The MRO date is suppressed on repeated rows in the same way, using LORDDT1
                    ' as the previous value.
                    LORDDT = Format(CDate(rs1.Fields("ORDDATE").Value), "dd/MM/yy")
                    If LORDDT <> LORDDT1 Then
                        .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, Format(rs1.Fields("ORDDATE").Value, "dd/MM/yy"))
                    End If

                    LORDDT1 = Format(CDate(rs1.Fields("ORDDATE").Value), "dd/MM/yy")
                    k = k + 1

                    ' In case mode the order quantity is divided by noofcase, so 240 ordered with
                    ' noofcase 24 shows 10. A zero or missing noofcase writes 0 instead.
                    If chkval = True Then
                        If Val(rs1.Fields("noofcase").Value) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, (Val(rs1.Fields("ORDQTY").Value.ToString) / Val(rs1.Fields("noofcase").Value)))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, 0)
                        End If
                    Else
                        .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, k, rs1.Fields("ORDQTY").Value) 'ORD QTY

                    End If
                    k = k + 1
                    'SUPP-PACK
                    For n11 = 0 To UBound(headarray, 1)
                        n12 = 0
                        If headarray(n11, 1) = rs1.Fields("pno1").Value Then
                            n12 = headarray(n11, 0)
                            Exit For
                        End If
                    Next
                    ' Only product columns have an index above 6, so rows whose product has no
                    ' column get no quantity and add nothing to any total.
                    If n12 > 6 Then

                        If chkval = True Then
                            If Val(rs1.Fields("noofcase").Value) > 0 Then
                                ' The shown value and the total use the same division. For
                                ' example, outqty 36 with noofcase 12 displays 3.00 and adds 3 to
                                ' LTOTAL.
                                .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, n12, Format(Val(rs1.Fields("outQTY").Value) / Val(rs1.Fields("noofcase").Value), "########0.00"))
                                LTOTAL(n12) = LTOTAL(n12) + Val((Val(rs1.Fields("outQTY").Value) / Val(rs1.Fields("noofcase").Value)))
                            Else
                                ' When noofcase is zero, 0 is displayed and the column total is
                                ' left unchanged.
                                .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, n12, 0)

                            End If

                        Else
                            .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, n12, Format(rs1.Fields("outQTY").Value, "########0.00")) 'INV QTY

                            LTOTAL(n12) = LTOTAL(n12) + Val(rs1.Fields("outQTY").Value)
                        End If
                    End If
                    'END SUPP-PACK
                    INDEXARRAY = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    rs1.MoveNext()
                End While

            End If

            ' The TOTAL row goes one row past that empty row. With one record it lands at index 3,
            ' and row 2 stays blank as a gap.
            INDEXARRAY = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' cellbackcolor and cellFontBold act on the current cell, so row and col must be set
            ' first for each cell styled.
            .MSHFlexGrid1.row = INDEXARRAY
            .MSHFlexGrid1.col = 2
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, 2, "TOTAL")
            ' This walks the product columns from n33 to n34, styling each cell and writing its
            ' accumulated total.
            While n33 <= n34
                .MSHFlexGrid1.row = INDEXARRAY
                .MSHFlexGrid1.col = n33
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(INDEXARRAY, n33, Format(LTOTAL(n33), "########0.00"))
                n33 = n33 + 1
            End While

            ' Each recordset is closed only if its State is 1 (adStateOpen), and its reference is
            ' then cleared. Recordsets that were never opened are only released.
            If Not IsNothing(RS13A) Then
                If RS13A.State = 1 Then
                    RS13A.Close()
                End If
                RS13A = Nothing
            End If


            If Not IsNothing(RS13) Then
                If RS13.State = 1 Then
                    RS13.Close()
                End If
                RS13 = Nothing
            End If


            If Not IsNothing(RS12) Then
                If RS12.State = 1 Then
                    RS12.Close()
                End If
                RS12 = Nothing
            End If


            If Not IsNothing(RS11) Then
                If RS11.State = 1 Then
                    RS11.Close()
                End If
                RS11 = Nothing
            End If


            If Not IsNothing(rs10) Then
                If rs10.State = 1 Then
                    rs10.Close()
                End If
                rs10 = Nothing
            End If

            If Not IsNothing(rsord) Then
                If rsord.State = 1 Then
                    rsord.Close()
                End If
                rsord = Nothing
            End If


            If Not IsNothing(rs2) Then
                If rs2.State = 1 Then
                    rs2.Close()
                End If
                rs2 = Nothing
            End If


            If Not IsNothing(rs6) Then
                If rs6.State = 1 Then
                    rs6.Close()
                End If
                rs6 = Nothing
            End If


            If Not IsNothing(rs6A) Then
                If rs6A.State = 1 Then
                    rs6A.Close()
                End If
                rs6A = Nothing
            End If


            If Not IsNothing(rs6B) Then
                If rs6B.State = 1 Then
                    rs6B.Close()
                End If
                rs6B = Nothing
            End If


            If Not IsNothing(rs6C) Then
                If rs6C.State = 1 Then
                    rs6C.Close()
                End If
                rs6C = Nothing
            End If


            If Not IsNothing(rs6D) Then
                If rs6D.State = 1 Then
                    rs6D.Close()
                End If
                rs6D = Nothing
            End If


            If Not IsNothing(rs7) Then
                If rs7.State = 1 Then
                    rs7.Close()
                End If
                rs7 = Nothing
            End If


            If Not IsNothing(rs6E) Then
                If rs6E.State = 1 Then
                    rs6E.Close()
                End If
                rs6E = Nothing
            End If


            If Not IsNothing(RS15) Then
                If RS15.State = 1 Then
                    RS15.Close()
                End If
                RS15 = Nothing
            End If


            If Not IsNothing(RS16) Then
                If RS16.State = 1 Then
                    RS16.Close()
                End If
                RS16 = Nothing
            End If


            If Not IsNothing(rs8) Then
                If rs8.State = 1 Then
                    rs8.Close()
                End If
                rs8 = Nothing
            End If


            If Not IsNothing(RS17C) Then
                If RS17C.State = 1 Then
                    RS17C.Close()
                End If
                RS17C = Nothing
            End If


            If Not IsNothing(RS17B) Then
                If RS17B.State = 1 Then
                    RS17B.Close()
                End If
                RS17B = Nothing
            End If


            If Not IsNothing(RS17A) Then
                If RS17A.State = 1 Then
                    RS17A.Close()
                End If
                RS17A = Nothing
            End If


            If Not IsNothing(rs18) Then
                If rs18.State = 1 Then
                    rs18.Close()
                End If
                rs18 = Nothing
            End If

            If Not IsNothing(rsdistrict) Then
                If rsdistrict.State = 1 Then
                    rsdistrict.Close()
                End If
                rsdistrict = Nothing
            End If


            If Not IsNothing(rs5) Then
                If rs5.State = 1 Then
                    rs5.Close()
                End If
                rs5 = Nothing
            End If
        End With


        ' rs1 is closed after the With block, once the detail loop no longer reads from it.
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If


        ' One more blank row is added after the TOTAL row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' This closes the progress dialog opened for the first record, then the connection.
        SK_ModGlobal.pmsCloseProcess(lprogress)
        DBComCn.Close()
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rsord = Nothing
        rs10 = Nothing
        RS11 = Nothing
        RS12 = Nothing
        RS13 = Nothing
        rs6 = Nothing
        rs6A = Nothing
        rs6B = Nothing
        rs6C = Nothing
        rs6D = Nothing
        rs6E = Nothing
        rs7 = Nothing
        rs8 = Nothing
        rs5 = Nothing
        rsdistrict = Nothing
        rs18 = Nothing
        RS17A = Nothing
        RS17B = Nothing
        RS17C = Nothing
        RS16 = Nothing
        RS15 = Nothing
        RS13A = Nothing
        ' A garbage collection is forced after every recordset reference has been cleared.
        GC.Collect()
    End Sub

End Class
