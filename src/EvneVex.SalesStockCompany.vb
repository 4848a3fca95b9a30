' Builds a company-wise comparison of opening stock, purchases, sales and closing stock over a
' period, and writes it into the flex grid of the form passed in. It first works out the company
' totals. Opening and closing stock values are the sum, over the company's products, of a
' ReturnOpeningStock quantity times the purchase rate on the product's last stock row. Purchase
' and sales amounts come from detail tables whose header date falls in the period. QTYPE picks the
' sources: 1 uses sale and purchase, 2 uses transfer-out and transfer-in, and 3 uses both. It then
' writes one row per product, with quantities, values and each value's share of the matching
' company total, so the totals must exist before the row loop runs.
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced between # delimiters inside the SQL, so they must already be in
    ''' a date form the provider accepts there. cdt1 and cdt2 set the stock dates and the label.
    ''' cCode goes through Str, so it must be numeric.
    ''' </summary>
    Public Sub SalesStockCompany(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal QTYPE As Integer, ByVal cCode As Object, ByVal Loginoperator As String)

        ' A failing statement is skipped and the next one runs. For example, a field read on an
        ' empty recordset leaves the target variable holding its earlier value instead of stopping
        ' the report.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Any # is removed so the values can be wrapped in single # delimiters in the queries
        ' below.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim s, o, tm1 As Double
        Dim n, i, i1, nn As Integer
        Dim mPno1 As String
        Dim pStkVal As Double
        Dim rsPdt As New ADODB.Recordset
        Dim rsSalex As New ADODB.Recordset
        Dim RsStk As New ADODB.Recordset
        Dim cnSal As New ADODB.Recordset
        Dim rsTrFrOut As New ADODB.Recordset
        Dim rsPurx As New ADODB.Recordset
        Dim rsTrFrInw As New ADODB.Recordset
        Dim RSx As New ADODB.Recordset
        Dim rsSr As New ADODB.Recordset
        Dim pno1, dc, sl, sc, ss, sta, sta1, opCh, clCh As Double
        Dim pHndle As Long
        Dim pTitle As String
        Dim pCaption As String
        Dim FrmNo As Integer
        Dim spSr, spSl As Double
        Dim gg As Double
        mPno1 = ""
        nn = 0
        n = 0
        Dim tOst(13)
        Dim scr(13)
        i1 = 1
        Do While i1 <= 7
            scr(i1) = 0
            i1 = i1 + 1
        Loop
        ' Seven rows cover row 0 for the header, rows 1 to 4 for the summary, blank row 5 and row
        ' 6 for the first product. Each product then adds one row, so one unwritten row always
        ' stays ready.
        myform.MSHFlexGrid1.Rows = 7
        myform.MSHFlexGrid1.set_Cols(13)
        myform.MSHFlexGrid1.fixedrows = 1
        ' Column layout: 0 is the product name, 1 to 3 are opening quantity, value and %, 4 to 6
        ' are purchases, 7 to 9 are sales, and 10 to 12 are closing stock. Alignment 1 is used for
        ' the name and 7 for every numeric column.
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OP QTY")
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP STOCK VALUE")
        myform.MSHFlexGrid1.set_ColWidth(2, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "OP STOCK %")
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "PURCHASE QTY")
        myform.MSHFlexGrid1.set_ColWidth(4, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PURCHASE AMT")
        myform.MSHFlexGrid1.set_ColWidth(5, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "PURCHASE %")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "SALES QTY")
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "SALES AMT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "SALES %")
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "CL STOCK QTY")
        myform.MSHFlexGrid1.set_ColWidth(10, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 11, "CL STOCK AMT")
        myform.MSHFlexGrid1.set_ColWidth(11, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 12, "CL STOCK %")
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "|| Comparative Analysis Company Wise SOPC ||"
        ' The same label text is written to the user log at the end, cut to 200 characters.
        myform.Label3.Text = "Company Wise" & " SOPC Comparative Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")


        Dim s1x As Double
        Dim s2x, s3x As Double
        Dim totValuex As Double
        totValuex = 0
        s2x = 0
        nn = 1
        rsPdt = Nothing
        rsPdt = New ADODB.Recordset
        ' Holds all products of the company and drives both total loops. The per-product rows use
        ' a separate recordset with the same query.
        rsPdt.Open("select * from product where product.company=" & LTrim(RTrim(Str(cCode))), cn, ADODB.CursorTypeEnum.adOpenStatic)
        If QTYPE = 1 Or QTYPE = 3 Then
            rsSalex = Nothing
            rsSalex = New ADODB.Recordset
            ' The company sales total is each line's quantity times rate minus discount. It counts
            ' only lines for this company's products on invoices dated within the period, and
            ' Between includes both ends.
            rsSalex.Open("select sum((quantity*rate)-discount) as sss201 from saledetail where (pno1 in " & "(select product.pno1 from product where company=" & LTrim(RTrim(Str(cCode))) & ") and ((invno in (select sale.invno from sale where invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        If QTYPE = 2 Or QTYPE = 3 Then
            ' The transfer-out amount uses the same formula as sales, and is only fetched when
            ' transfers are included.
            rsTrFrOut.Open("select sum((quantity*rate)-discount) as sss201 from transferoutdetail where (pno1 in " & "(select product.pno1 from product where company=" & LTrim(RTrim(Str(cCode))) & ") and ((invno in (select transferout.invno from transferout where invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        If QTYPE = 1 Or QTYPE = 3 Then
            ' The purchase amount is qtybilled times purchaserate minus discountamount, on
            ' purchases whose sdate is in the period.
            rsPurx.Open("select sum((qtybilled*purchaserate)-discountamount) as sss201 from purchasedetail where (pno1 in" & "(select product.pno1 from product where company=" & LTrim(RTrim(Str(cCode))) & ") and (sno in (select purchase.sno from purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#)))", cn, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        If QTYPE = 2 Or QTYPE = 3 Then
            ' Transfer-in uses the same purchase formula, read from the transfer-in tables.
            rsTrFrInw.Open("select sum((qtybilled*purchaserate)-discountamount) as sss201 from transferindetail where (pno1 in" & "(select product.pno1 from product where company=" & LTrim(RTrim(Str(cCode))) & ") and ((sno in (select transferin.sno from transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        Dim stOpVal, stClVal As Double
        stOpVal = 0
        stClVal = 0
        ' MoveFirst runs only when rows exist. With no products the loop is skipped and stOpVal
        ' stays 0.
        If rsPdt.RecordCount > 0 Then
            rsPdt.MoveFirst()
        End If
        ' Opening value total. Stock rows are ordered by pno2 ascending and MoveLast then picks
        ' the row with the highest pno2, whose purchase rate values the quantity. For example, 40
        ' units at 12.5 add 500.00.
        Do While Not rsPdt.EOF
            mPno1 = rsPdt.Fields("pno1").Value
            ' The previous product's recordset is closed before a fresh one is opened for this
            ' product.
            If RSx.State = 1 Then RSx.Close()
            RSx = Nothing : RSx = New ADODB.Recordset
            RSx.Open("select * from stock WHERE pno1=" & LTrim(RTrim(Str(mPno1))) & " order by stock.pno2 asc", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If RSx.RecordCount > 0 Then
                RSx.MoveLast()
            End If
            tm1 = 0
            pStkVal = 0
            ' Stock is taken as at the day before the period starts, so opening stock excludes the
            ' period's own movements.
            tm1 = ReturnOpeningStock(rsPdt.Fields("pno1").Value, cdt1.AddDays(-1), constring, "", "")
            If Not IsDBNull(RSx.Fields("purchaserate").Value) Then

                ' Format rounds each product's value to two decimals before it is added, so the
                ' total is a sum of rounded figures.
                pStkVal = Format(Val(tm1 * RSx.Fields("purchaserate").Value), "########0.00")

            End If
            stOpVal = Val(stOpVal) + Val(pStkVal)
            rsPdt.MoveNext()
        Loop
        ' The second pass repeats the valuation for closing stock on the same product list.
        If rsPdt.RecordCount > 0 Then
            rsPdt.MoveFirst()
        End If
        Do While Not rsPdt.EOF

            mPno1 = rsPdt.Fields("pno1").Value
            If RSx.State = 1 Then RSx.Close()
            RSx = Nothing : RSx = New ADODB.Recordset
            RSx.Open("select * from stock WHERE pno1=" & LTrim(RTrim(Str(mPno1))) & " order by stock.pno2 asc", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If RSx.RecordCount > 0 Then
                RSx.MoveLast()
            End If
            tm1 = 0
            pStkVal = 0
            ' Closing quantity is taken as at the day after the period ends, so every movement
            ' inside the period is counted.
            tm1 = ReturnOpeningStock(rsPdt.Fields("pno1").Value, cdt2.AddDays(1), constring, "", "")

            If Not IsDBNull(RSx.Fields("purchaserate").Value) Then

                pStkVal = Format(Val(tm1 * RSx.Fields("purchaserate").Value), "########0.00")

            End If
            stClVal = Val(stClVal) + Val(pStkVal)
            rsPdt.MoveNext()
        Loop
        ' o becomes the company sales total and s the company purchase total. These are the
        ' denominators for the sales and purchase % columns.
        o = 0
        If QTYPE = 1 Or QTYPE = 3 Then
            If Not IsDBNull(rsSalex.Fields("sss201").Value) Then
                o = Format(rsSalex.Fields("sss201").Value, "########0.00")
            End If
        End If
        If QTYPE = 2 Or QTYPE = 3 Then
            If Not IsDBNull(rsTrFrOut.Fields("sss201").Value) Then
                ' With QTYPE 3 both sources add up. For example, 1000.00 of sales and 250.00 of
                ' transfer-out give o = 1250.
                o = Val(o) + Format(rsTrFrOut.Fields("sss201").Value, "########0.00")
            End If
        End If
        s = 0
        If QTYPE = 1 Or QTYPE = 3 Then
            If Not IsDBNull(rsPurx.Fields("sss201").Value) Then
                s = Format(rsPurx.Fields("sss201").Value, "########0.00")
            End If
        End If
        If QTYPE = 2 Or QTYPE = 3 Then
            If Not IsDBNull(rsTrFrInw.Fields("sss201").Value) Then
                s = Val(s) + Format(rsTrFrInw.Fields("sss201").Value, "########0.00")
            End If
        End If

        ' The summary lines fill rows 1 to 4, with the label in column 0 and the amount in column
        ' 1. row and col are set first because cell colour and bold apply to the current cell.
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellBACKCOLOR = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 0, "Opening Stock AMT : ")
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellBACKCOLOR = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 1, Format(Val(stOpVal), "########0.00"))
        nn = nn + 1
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(nn, 0, "Total Purchase During Period : ")
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(nn, 1, Format(Val(s), "########0.00"))
        nn = nn + 1
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(nn, 0, "Total Sales During Period : ")
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellfontbold = True
        myform.MSHFlexGrid1.set_TextMatrix(nn, 1, Format(Val(o), "########0.00"))
        nn = nn + 1
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellBACKCOLOR = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 0, "Closing Stock AMT : ")
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellBACKCOLOR = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 1, Format(Val(stClVal), "########0.00"))
        ss = 0
        sc = 0
        s1x = 0
        s3x = 0

        ' Leaves row 5 blank, so the first product lands on row 6.
        nn = nn + 2


        rsSr = Nothing
        rsSr = New ADODB.Recordset

        rsSr.Open("select * from product where product.company=" & LTrim(RTrim(Str(cCode))), cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rsSr.RecordCount > 0 Then
            rsSr.MoveFirst()
        End If
        Do While Not rsSr.EOF

            ' AbsolutePosition starts at 1. The first product opens the progress window and keeps
            ' its number in FrmNo. Each later product polls pmsProcessStatus, and when that
            ' returns True the connection is closed and the method leaves at once.
            i = rsSr.AbsolutePosition

            pHndle = i
            pTitle = "Comparative" & " Analysis, Company Wise" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(pHndle) = 1 Then
                FrmNo = pmsSetProcess("Please Wait !!! Preparing Report.....", pTitle)
            Else
                If pmsProcessStatus(FrmNo, "") = True Then
                    cn.Close()
                    Exit Sub
                End If
            End If


            pCaption = "Gathering Information....."

            ' The product name goes in column 0 of the current row.
            myform.MSHFlexGrid1.set_TextMatrix(nn, 0, rsSr.Fields("pname").Value)
            spSl = 0
            spSr = 0
            mPno1 = rsSr.Fields("pno1").Value
            If RSx.State = 1 Then RSx.Close()
            RSx = Nothing
            RSx = New Recordset
            RSx.Open("select * from stock WHERE pno1=" & LTrim(RTrim(Str(mPno1))) & " order by pno2 asc", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If RSx.RecordCount > 0 Then
                RSx.MoveLast()
            End If
            tm1 = 0
            pStkVal = 0
            ' The row's opening value is computed as in the opening total loop, so its share is
            ' measured against a like total.
            tm1 = ReturnOpeningStock(mPno1, cdt1.AddDays(-1), constring, "", "")


            ' The RecordCount check gives a product with no stock rows a value of 0, while its
            ' quantity is still shown.
            If RSx.RecordCount > 0 And Not IsDBNull(RSx.Fields("purchaserate").Value) Then
                pStkVal = Format((tm1 * RSx.Fields("purchaserate").Value), "########0.00")

            End If

            spSl = spSl + Val(pStkVal)
            spSr = spSr + tm1
            ' Quantities are shown without decimals and values with two.
            myform.MSHFlexGrid1.set_TextMatrix(nn, 1, Format(Val(spSr), "########0"))

            myform.MSHFlexGrid1.set_TextMatrix(nn, 2, Format(Val(spSl), "########0.00"))

            s1x = Val(s1x) + Val(spSl)
            gg = 0
            ' Both checks must be non-zero before dividing, and otherwise the share stays 0. For
            ' example, 500 out of an opening total of 2000 gives 25.00.
            If spSl <> 0 And stOpVal <> 0 Then
                gg = (Val(spSl / stOpVal)) * 100
            End If
            myform.MSHFlexGrid1.set_TextMatrix(nn, 3, Format(Val(gg), "########0.00"))


            pno1 = rsSr.Fields("pno1").Value
            If rsPurx.State = 1 Then rsPurx.Close()
            rsPurx = Nothing
            rsPurx = New ADODB.Recordset
            ' Per-product purchases: sss211 is the amount and qsss211 is billed plus free plus
            ' replacement quantity, so the quantity column counts more than the amount pays for.
            rsPurx.Open("select sum((qtybilled*purchaserate)-discountamount) as sss211,sum(qtybilled+qtyfree+qtyrepl) as qsss211 from purchasedetail where ((pno1 =" & LTrim(RTrim(Str(pno1))) & ") and ((sno in (select purchase.sno " _
             & "from purchase where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If rsTrFrInw.State = 1 Then rsTrFrInw.Close()
            rsTrFrInw = Nothing
            rsTrFrInw = New ADODB.Recordset
            ' Transfer-in is queried every time, but it is only read below when QTYPE is 2 or 3.
            rsTrFrInw.Open("select sum((qtybilled*purchaserate)-discountamount) as sss211,sum(qtybilled+qtyfree+qtyrepl) as qsss211 from transferindetail where ((pno1 =" & LTrim(RTrim(Str(pno1))) & ") and ((sno in (select transferin.sno " _
            & "from transferin where sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' opCh collects the purchase quantity from the sources that QTYPE selects, adding them
            ' for 3.
            opCh = 0
            If QTYPE = 1 Or QTYPE = 3 Then
                If Not IsDBNull(rsPurx.Fields("qsss211").Value) Then
                    opCh = rsPurx.Fields("qsss211").Value
                End If

            End If

            If QTYPE = 2 Or QTYPE = 3 Then
                If Not IsDBNull(rsTrFrInw.Fields("qsss211").Value) Then
                    opCh = Val(opCh) + rsTrFrInw.Fields("qsss211").Value
                End If

            End If
            ' dc collects the purchase amount in the same way.
            dc = 0
            If QTYPE = 1 Or QTYPE = 3 Then
                If Not IsDBNull(rsPurx.Fields("sss211").Value) Then
                    dc = rsPurx.Fields("sss211").Value
                End If

            End If
            If QTYPE = 2 Or QTYPE = 3 Then
                If Not IsDBNull(rsTrFrInw.Fields("sss211").Value) Then
                    dc = Val(dc) + rsTrFrInw.Fields("sss211").Value
                End If

            End If


            If Not IsDBNull(opCh) Then

                myform.MSHFlexGrid1.set_TextMatrix(nn, 4, Format(IIf(IsDBNull(opCh), 0, Val(opCh)), "########0.00"))

            End If
            If Not IsDBNull(dc) Then

                myform.MSHFlexGrid1.set_TextMatrix(nn, 5, Format(IIf(IsDBNull(dc), 0, Val(dc)), "########0.00"))

            End If
            ' sc is the running purchase amount for the TOTAL row, column 5.
            sc = Val(sc) + Val(dc)


            gg = 0
            ' Each product's purchase amount is shown as a share of s, the company purchase total.
            If dc <> 0 And s <> 0 Then
                gg = (Val(dc / s)) * 100
            End If
            myform.MSHFlexGrid1.set_TextMatrix(nn, 6, Format(Val(gg), "########0.00"))

            pno1 = rsSr.Fields("pno1").Value
            If RsStk.State = 1 Then RsStk.Close()
            RsStk = Nothing
            RsStk = New ADODB.Recordset
            ' Per-product sales: the amount uses quantity times rate minus discount. The quantity
            ' adds freequantity and repqty to quantity.
            RsStk.Open("select sum((quantity*rate)-discount) as sss211,sum(quantity+freequantity+repqty) as qsss211 from saledetail where ((pno1 =" & LTrim(RTrim(Str(pno1))) & ") and ((invno in (select sale.invno from sale where invdate " _
            & "Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If cnSal.State = 1 Then cnSal.Close()
            cnSal = Nothing
            cnSal = New ADODB.Recordset

            ' The transfer-out figures are fetched for each product in the same shape as sales.
            cnSal.Open("select sum((quantity*rate)-discount) as sss211,sum(quantity+freequantity+repqty) as qsss211 from transferoutdetail where ((pno1 =" & LTrim(RTrim(Str(pno1))) & ") and ((invno in (select transferout.invno from transferout where invdate " _
          & "Between #" & p_Dt1 & "# And #" & p_Dt2 & "#))))", cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' clCh collects the sales quantity from the sources that QTYPE selects.
            clCh = 0
            If QTYPE = 1 Or QTYPE = 3 Then
                If Not IsDBNull(RsStk.Fields("qsss211").Value) Then
                    clCh = RsStk.Fields("qsss211").Value
                End If

            End If
            If QTYPE = 2 Or QTYPE = 3 Then
                If Not IsDBNull(cnSal.Fields("qsss211").Value) Then
                    clCh = Val(clCh) + cnSal.Fields("qsss211").Value
                End If

            End If

            ' sl collects the sales amount, adding transfer-out when QTYPE is 3.
            sl = 0
            If QTYPE = 1 Or QTYPE = 3 Then
                If Not IsDBNull(RsStk.Fields("sss211").Value) Then
                    sl = RsStk.Fields("sss211").Value
                End If

            End If
            If QTYPE = 2 Or QTYPE = 3 Then
                If Not IsDBNull(cnSal.Fields("sss211").Value) Then
                    sl = Val(sl) + cnSal.Fields("sss211").Value
                End If

            End If

            myform.MSHFlexGrid1.set_TextMatrix(nn, 7, Format(Val(clCh), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(nn, 8, Format(Val(sl), "########0.00"))

            ' ss is the running sales amount for the TOTAL row, column 8.
            ss = ss + sl

            gg = 0
            ' For example, sl = 300 with o = 1200 gives 25.00.
            If sl <> 0 And o <> 0 Then
                gg = Val(sl) / Val(o) * 100
            End If
            myform.MSHFlexGrid1.set_TextMatrix(nn, 9, Format(Val(gg), "########0.00"))

            sta = 0
            sta1 = 0
            mPno1 = rsSr.Fields("pno1").Value
            If RSx.State = 1 Then RSx.Close()
            RSx = Nothing

            RSx = New Recordset
            RSx.Open("select * from stock WHERE pno1=" & LTrim(RTrim(Str(mPno1))) & " order by pno2 asc", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If RSx.RecordCount > 0 Then
                RSx.MoveLast()
            End If
            tm1 = 0
            pStkVal = 0
            ' The closing quantity for this product uses the day after the period, matching the
            ' closing total loop.
            tm1 = ReturnOpeningStock(mPno1, cdt2.AddDays(1), constring, "", "")


            If RSx.RecordCount > 0 And Not IsDBNull(RSx.Fields("purchaserate").Value) Then
                pStkVal = Format(Val(tm1 * RSx.Fields("purchaserate").Value), "########0.00")

            End If


            sta = Val(sta) + Val(pStkVal)
            sta1 = Val(sta1) + Val(tm1)
            myform.MSHFlexGrid1.set_TextMatrix(nn, 10, Format(Val(sta1), "########0"))

            myform.MSHFlexGrid1.set_TextMatrix(nn, 11, Format(Val(sta), "########0.00"))

            ' s3x is the running closing value for the TOTAL row, column 11.
            s3x = s3x + sta


            gg = 0
            ' The closing share of stClVal is guarded against a zero total in the same way as the
            ' other shares.
            If sta <> 0 And stClVal <> 0 Then
                gg = Val(sta) / Val(stClVal) * 100
            End If
            myform.MSHFlexGrid1.set_TextMatrix(nn, 12, Format(Val(gg), "########0.00"))
            ' Adds the row the next product will use, keeping one spare row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            nn = nn + 1

            rsSr.MoveNext()

        Loop
        ' Skips one blank row before TOTAL. With three products, rows 6 to 8 are written, nn
        ' becomes 10 and TOTAL lands on row 10.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        nn = nn + 1
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        ' Totals are written only in the value columns 2, 5, 8 and 11, with none for quantities or
        ' percentages.
        myform.MSHFlexGrid1.set_TextMatrix(nn, 0, "TOTAL : ")
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 2, Format(Val(s1x), "########0.00"))
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 5, Format(Val(sc), "########0.00"))
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 8, Format(Val(ss), "########0.00"))
        myform.MSHFlexGrid1.row = nn
        myform.MSHFlexGrid1.col = 11
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(nn, 11, Format(Val(s3x), "########0.00"))


        ' Leaves one empty row after the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        nn = nn + 1
        ' The form is shown only after every row is filled.
        myform.Show()

        ' A State of 1 means the recordset is open, so only open recordsets are closed before
        ' their references are dropped.
        If Not IsNothing(cnSal) Then
            If cnSal.State = 1 Then
                cnSal.Close()
            End If
            cnSal = Nothing
        End If
        If Not IsNothing(RsStk) Then
            If RsStk.State = 1 Then
                RsStk.Close()
            End If
            RsStk = Nothing
        End If

        If Not IsNothing(rsSalex) Then
            If rsSalex.State = 1 Then
                rsSalex.Close()
            End If
            rsSalex = Nothing
        End If

        If Not IsNothing(rsPdt) Then
            If rsPdt.State = 1 Then
                rsPdt.Close()
            End If
            rsPdt = Nothing
        End If

        If Not IsNothing(RSx) Then
            If RSx.State = 1 Then
                RSx.Close()
            End If
            RSx = Nothing
        End If

        If Not IsNothing(rsSr) Then
            If rsSr.State = 1 Then
                rsSr.Close()
            End If
            rsSr = Nothing
        End If

        ' Closes the progress window opened for the first product. With no products FrmNo keeps
        ' its default of 0.
        Call pmsCloseProcess(FrmNo)

        ' Logs the form title and the first 200 characters of the period label under the login
        ' operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)


        ' The shared connection is closed only after the recordsets that used it.
        cn.Close()
        rsSr = Nothing
        RSx = Nothing
        rsSalex = Nothing
        cnSal = Nothing
        rsTrFrOut = Nothing
        RsStk = Nothing
        rsPdt = Nothing
        rsTrFrInw = Nothing
        rsPurx = Nothing
        ' Asks the runtime to collect the recordset objects whose references were just dropped.
        GC.Collect()
    End Sub
End Class
