Partial Public Class EvneVex
    ''' <summary>
    ''' This fills myform.MSHFlexGrid1 with a stock statement for godown ggg from cdt1 to cdt2:
    ''' one row per product in the chosen groups, then a totals row. PRate to MRPRate choose the
    ''' rate for the opening and closing amounts. opclamtwf switches those amounts to billed
    ''' quantities.
    ''' </summary>
    Public Sub StockRecGodownGroup_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal loginoperator As String, ByVal ggg As Object, ByVal opclamtwf As Object, ByVal PRate As Object, ByVal SRate As Object, ByVal TRate As Object, ByVal IRate As Object, ByVal NRate As Object, ByVal MRPRate As Object)
        ' All of these are Object and none is set to zero before use, so each starts as Nothing,
        ' which late-bound addition treats as zero. m4ss1 and m12ss1 collect the received and
        ' issued amounts of every reported product for the totals row, and the others each gather
        ' the amount from one or more movement sources.
        Dim t18ss4, m4ss1, m9ss3, m22ss2, m21ss3, m19ss2, m20ss2, m23ss4, m12ss1, m11ss11, m24ss4 As Object
        ' With this in force a failing statement is skipped and the next one runs, so a query
        ' or field read that fails does not stop the report; the affected variable just keeps
        ' the value it already had.
        On Error Resume Next
        ' These are zeroed just below. Apart from the totals-row figures, each gathers the amount
        ' from one movement source over all products, for example tamt1 for purchases, m8ss4 for
        ' transfers in and m10ss4 for sales.
        Dim t2ss1, tamt1, m8ss4, m4ss2, m9ss11, m10ss4, m12ss4, m13ss2, m14ss3, m15ss3, m16ss3, m11ss1, m11ss2, m11ss3, m12ss7, a250, m11ss4 As Object
        Dim abin8 As Object
        ' These are per-row working values, all late-bound. invno counts sources with activity,
        ' invno1 is the opening quantity, mile is the quantity valued for the opening amount,
        ' bilsaleprate is that amount, clqty and crate are the closing quantity valued and its
        ' rate, and fullbox and rembox hold the box split.
        Dim tamt2, clamt, invno, invno1, pack1, mile, bilsaleprate, pratx, clqty, crate, pnoin2, rembox, fullbox As Object
        Dim cnn As New ADODB.Connection
        ' This one connection serves every query below and is closed only after the form is
        ' shown.
        cnn.Open(constring)
        ' Setting rows and columns to 0 clears whatever the grid showed from an earlier run before
        ' the new layout is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' pno1 is Long, so the product number from each record is converted on assignment.
        ' Wrapping Str(pno1) in LTrim and RTrim then gives the bare digits that are pasted into
        ' the SQL.
        Dim pno1 As Long
        Dim ppno As Integer
        ' In VB all three are Double. t10ss1 is the running closing quantity, t10ss2 the received
        ' quantity and t10ss3 the issued quantity of the current product. Double keeps fractions
        ' such as 2.5 through the sums.
        Dim t10ss1, t10ss2, t10ss3 As Double
        t10ss2 = 0
        t10ss3 = 0
        ' t2ss1 gathers the opening amount of every reported product for column 4 of the totals
        ' row and is never reset inside the product loop. m11ss1 and m11ss2, by contrast, are
        ' zeroed again for each product.
        t2ss1 = 0
        tamt1 = 0
        m8ss4 = 0
        m4ss2 = 0
        m9ss11 = 0
        m10ss4 = 0
        m12ss4 = 0
        m13ss2 = 0
        m14ss3 = 0
        m15ss3 = 0
        m16ss3 = 0
        ' m11ss1 and m11ss2 are the current row's received and issued amounts, shown in columns 6
        ' and 8.
        m11ss1 = 0
        m11ss2 = 0
        m11ss3 = 0
        ' m12ss7 gathers the displayed closing amounts for column 10 of the totals row.
        m12ss7 = 0
        a250 = 0
        m11ss4 = 0
        ' Each movement source has its own recordset, so all of a product's queries can stay open
        ' together and be read one after another. tRs_ walks the product list, tRs2 holds the
        ' stock rows and tRs12 the unit row.
        Dim tRs_ As New ADODB.Recordset
        Dim tRs12 As New ADODB.Recordset
        Dim tRs2 As New ADODB.Recordset
        Dim tRs3 As New ADODB.Recordset
        Dim tRs6 As New ADODB.Recordset
        Dim tRs11 As New ADODB.Recordset
        Dim tRs17 As New ADODB.Recordset
        Dim tRs20 As New ADODB.Recordset
        Dim tRs4 As New ADODB.Recordset
        Dim tRs5 As New ADODB.Recordset
        Dim tRs8 As New ADODB.Recordset
        Dim tRs18 As New ADODB.Recordset
        Dim tRs9 As New ADODB.Recordset
        Dim tRs28 As New ADODB.Recordset
        Dim tRs19 As New ADODB.Recordset
        Dim tRs21 As New ADODB.Recordset
        Dim tRs22 As New ADODB.Recordset
        Dim tRs23 As New ADODB.Recordset
        Dim tRs24 As New ADODB.Recordset
        Dim tRs25 As New ADODB.Recordset
        Dim tRs26 As New ADODB.Recordset
        Dim tRs10 As New ADODB.Recordset
        Dim tRs32 As New ADODB.Recordset
        ' Captions are stored from index 1, so index 0 of this 51-slot array stays empty.
        abin8 = New Object(50) {}

        ' This counts every product in the table, not only those in the chosen groups.
        tRs_.Open("select count(*) as ppno from product", cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ppno = tRs_.Fields("ppno").Value
        ' State 1 means open. Closing tRs_ lets the same object be reopened for the product list
        ' on the next line.
        If tRs_.State = 1 Then tRs_.Close()

        ' Only products whose group appears in temp.dstring are reported, in pno1 order.
        tRs_.Open("select product.* from product where groupname in (select temp.dstring from temp) order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
        ' When no product matches, the recordset is empty: MoveFirst is skipped and EOF is already
        ' true. The loop then does not run, and only a totals row labelled Total-0 is written, on
        ' row 2.
        If tRs_.RecordCount > 0 Then
            tRs_.MoveFirst()
        End If
        Dim ip As Integer
        Dim intI As Integer
        Dim pp1 As Integer
        Dim gname As String

        ' Each caption sets the meaning of a column index used when rows are filled: 3 and 4
        ' opening quantity and amount, 5 and 6 received, 7 and 8 issued, 9 and 10 closing, 11 box
        ' split, and 12 to 14 MRP, sale and purchase rates. Adding or removing a caption shifts
        ' every later index.
        pp1 = 1
        abin8(pp1) = "No."
        pp1 = pp1 + 1
        abin8(pp1) = "Name"
        pp1 = pp1 + 1
        abin8(pp1) = "Packing"
        pp1 = pp1 + 1
        abin8(pp1) = "Op. Qty."
        pp1 = pp1 + 1
        abin8(pp1) = "Op. Amt."
        pp1 = pp1 + 1
        abin8(pp1) = "Rec. Qty"
        pp1 = pp1 + 1
        abin8(pp1) = "Rec. Amt."
        pp1 = pp1 + 1
        abin8(pp1) = "Issue Qty"
        pp1 = pp1 + 1
        abin8(pp1) = "Issue. Amt."
        pp1 = pp1 + 1
        abin8(pp1) = "Closing.Qty"
        pp1 = pp1 + 1
        abin8(pp1) = "Closing.Amt."
        pp1 = pp1 + 1
        abin8(pp1) = "C.Qty(Box)"
        pp1 = pp1 + 1
        abin8(pp1) = "MRP"
        pp1 = pp1 + 1
        abin8(pp1) = "S. Rate"
        pp1 = pp1 + 1
        abin8(pp1) = "P. Rate"
        ' Row 0 holds the captions, and product rows start at 1.
        myform.MSHFlexGrid1.Rows = 5

        ' pp1 is 15 here, so the grid has columns 0 to 14 and caption abin8(n) goes to column
        ' n - 1.
        myform.MSHFlexGrid1.set_Cols(pp1)
        ' The number and name columns stay in place when the grid scrolls sideways.
        myform.MSHFlexGrid1.FixedCols = 2
        For intI = 1 To pp1
            myform.MSHFlexGrid1.set_TextMatrix(0, intI - 1, abin8(intI))
        Next
        ' Widths are in twips; column 14 keeps the default width.
        myform.MSHFlexGrid1.set_ColWidth(0, 900)
        ' The name column is given 3000 twips, twice the 1500 used for each numeric column.
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        ' In the flex grid alignment constants, 1 is left-centre and 7 is right-centre.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        '
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        ' Packing text such as 10X15 is left-aligned like the number column. Column 1 gets only a
        ' fixed-cell alignment, which fits because it is one of the two fixed columns.
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)

        ' Columns 3 to 13 (quantities, amounts, box split, MRP and sale rate) are right-aligned so
        ' the figures line up. Column 14 gets no alignment call here.
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)

        ' ip is the grid row that the next reported product is written to. It moves only when a
        ' product gets a row, so skipped products leave no gaps.
        ip = 1
        '
        tamt2 = 0
        ' clamt is zeroed again for each product inside the loop, so this only sets its value
        ' before the first product.
        clamt = 0
        ' Single quotes in the godown name are doubled so the name stays one string literal in
        ' the SQL built below.
        gname = Replace(ggg & "", "'", "''")

        ' Each pass handles one product from the group-filtered list and always ends with
        ' MoveNext, whether or not the product was written to the grid.
        Do While tRs_.EOF = False

            ' The product number read here is the one pasted into every movement query in this
            ' pass.
            pno1 = tRs_.Fields("pno1").Value
            ' An ADO recordset must be closed before it is opened again, so any recordset left
            ' open from the previous product is closed here.
            If (tRs3.State = 1) Then tRs3.Close()
            If (tRs28.State = 1) Then tRs28.Close()
            If (tRs10.State = 1) Then tRs10.Close()
            If (tRs6.State = 1) Then tRs6.Close()
            If (tRs9.State = 1) Then tRs9.Close()
            If (tRs32.State = 1) Then tRs32.Close()
            If (tRs11.State = 1) Then tRs11.Close()
            If (tRs28.State = 1) Then tRs28.Close()
            If (tRs17.State = 1) Then tRs17.Close()
            If (tRs19.State = 1) Then tRs19.Close()
            If (tRs20.State = 1) Then tRs20.Close()
            If (tRs21.State = 1) Then tRs21.Close()
            If (tRs4.State = 1) Then tRs4.Close()
            If (tRs22.State = 1) Then tRs22.Close()
            If (tRs5.State = 1) Then tRs5.Close()
            If (tRs23.State = 1) Then tRs23.Close()
            If (tRs8.State = 1) Then tRs8.Close()
            If (tRs24.State = 1) Then tRs24.Close()
            If (tRs18.State = 1) Then tRs18.Close()
            If (tRs25.State = 1) Then tRs25.Close()
            If (tRs9.State = 1) Then tRs9.Close()
            If (tRs26.State = 1) Then tRs26.Close()
            ' The date literals depend on cdt1 and cdt2 turning into dd/MM/yyyy text with
            ' two-digit day and month. Characters 4-5 become the month, 1-2 the day and 7-10
            ' the year, giving an Access #mm-dd-yyyy# literal, so 05/03/2018 becomes
            ' #03-05-2018#, read as 5 March. Every movement query below builds its dates this
            ' way, filters on this godown and product, and groups by pno1, so each returns
            ' zero or one row.
            tRs3.Open("select pno1,sum(qtybilled) as m1ss1,iif(isnull(sum(qtyfree)),0,sum(qtyfree)) as m1ss2,iif(isnull(sum(qtyrepl)),0,sum(qtyrepl)) as m1ss3,sum(qtybilled*purchaserate) as m1ss4 from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Transfers in count only when their header is flagged postinginreport.
            tRs11.Open("select pno1,sum(qtybilled) as m8ss1,iif(isnull(sum(qtyfree)),0,sum(qtyfree)) as m8ss2,iif(isnull(sum(qtyrepl)),0,sum(qtyrepl)) as m8ss3,sum(qtybilled*purchaserate) as m8ss4 from transferindetail where sno in (select transferin.sno from transferin where (sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and  postinginreport=true) and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Credit-note lines count when their header date is in range and the detail row's own
            ' status is 'F'. The value summed is the stored amount column, not quantity times
            ' rate. The free quantity becomes 0 when its sum is null.
            tRs6.Open("select pno1,sum(quantity) as m4ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m4ss3,sum(amount) as m4ss2 from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and status='F') and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Surplus lines have no replacement column, so only quantity and free quantity come
            ' back, and their value is quantity times rate.
            tRs17.Open("select pno1,sum(quantity) as m9ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m9ss2,sum(quantity*rate) as m9ss3 from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            '
            tRs20.Open("select pno1,sum(quantity) as m10ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m10ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m10ss3,sum(quantity*rate) as m10ss4 from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Transfers out return billed, free and replacement quantities separately. All three
            ' are later subtracted from stock together.
            tRs4.Open("select pno1,sum(quantity) as m11ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m11ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m11ss3,sum(quantity*rate) as m11ss4 from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            '
            tRs5.Open("select pno1,sum(quantity) as m12ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m12ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m12ss3,sum(quantity*rate) as m12ss4 from sampledetail where invno in (select sample.invno from sample where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            '
            tRs8.Open("select pno1,sum(quantity) as m13ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m13ss3,sum(amount) as m13ss2 from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and status='F') and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The shortage quantity already includes the free quantity in its sum.
            tRs18.Open("select pno1,sum(quantity+freequantity) as m14ss1,sum(quantity*rate) as m14ss3 from shortagedetail where invno in (select shortage.invno from shortage where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Breakage lines give quantity, free quantity and quantity times rate. They are
            ' treated as an issue further down.
            tRs9.Open("select pno1,sum(quantity) as m15ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m15ss2,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            '
            tRs28.Open("select pno1,sum(quantity) as m16ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m16ss2,sum(quantity*rate) as m16ss3 from holddetail where invno in (select hold.invno from hold where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' For challans only qtybilled minus convqty is counted, valued at the purchase rate. A
            ' sum of zero or less is ignored when the row is read.
            tRs19.Open("select pno1,sum(qtybilled-convqty) as m18ss2,sum((qtybilled-convqty)*purchaserate) as m18ss4 from challandetail where sno in (select challan.sno from challan where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Sales returns are picked by the invoice date of the sale they reference, not by
            ' a date of their own, and only when status is 'F'.
            tRs21.Open("select pno1,sum(quantity) as m19ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m19ss3,sum(amount) as m19ss2 from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and status='F') and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Transfer-out returns likewise follow the date of the transfer-out they
            ' reference.
            tRs22.Open("select pno1,sum(quantity) as m20ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m20ss3,sum(amount) as m20ss2 from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and status='F') and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ") group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Release lines are later treated as receipts, adding quantity plus free quantity and
            ' a value of quantity times rate.
            tRs23.Open("select pno1,sum(quantity) as m21ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m21ss2,sum(quantity*rate) as m21ss3 from releasedetail where invno in (select release.invno from release where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Replacement-in lines, like credit notes, need status 'F' on the detail row and bring
            ' a stored amount rather than a computed one.
            tRs24.Open("select pno1,sum(quantity) as m22ss1,iif(isnull(sum(quantityfree)),0,sum(quantityfree)) as m22ss3,sum(amount) as m22ss2 from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and status='F') and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Packing entries count only where the pack header has convert=false.
            tRs25.Open("select pno1,sum(quantity) as m23ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m23ss2,iif(isnull(sum(repqty)),0,sum(repqty)) as m23ss3,sum(quantity*rate) as m23ss4 from packdetail where invno in (select pack.invno from pack where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and convert=false) and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            If (tRs26.State = 1) Then tRs26.Close()
            ' Replacement-out lines are later treated as an issue, valued at quantity times rate.
            tRs26.Open("select pno1,sum(quantity) as m24ss1,iif(isnull(sum(freequantity)),0,sum(freequantity)) as m24ss2,sum(quantity*rate) as m24ss4 from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#)" & " and (godownname='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The stocktransfer table is read twice: rows leaving this godown (fromgno) count
            ' as issues, and rows arriving (togno, next query) count as receipts.
            tRs10.Open("select pno1,sum(quantity) as mm1 from stocktransfer where (sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and fromgno='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' This query differs from the outgoing-transfer one only in matching togno instead of
            ' fromgno. Neither returns an amount, so stock transfers change quantities only.
            tRs32.Open("select pno1,sum(quantity) as mm1 from stocktransfer where (sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and togno='" & gname & "') and (pno1=" & LTrim(RTrim(pno1)) & ")" & " group by pno1" & " order by pno1", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            '
            If (tRs3.RecordCount > 0) Then tRs3.MoveFirst()
            If (tRs11.RecordCount > 0) Then tRs11.MoveFirst()
            If (tRs6.RecordCount > 0) Then tRs6.MoveFirst()
            If (tRs17.RecordCount > 0) Then tRs17.MoveFirst()
            If (tRs20.RecordCount > 0) Then tRs20.MoveFirst()
            If (tRs4.RecordCount > 0) Then tRs4.MoveFirst()
            If (tRs5.RecordCount > 0) Then tRs5.MoveFirst()
            If (tRs8.RecordCount > 0) Then tRs8.MoveFirst()
            If (tRs18.RecordCount > 0) Then tRs18.MoveFirst()
            If (tRs9.RecordCount > 0) Then tRs9.MoveFirst()
            If (tRs28.RecordCount > 0) Then tRs28.MoveFirst()
            If (tRs19.RecordCount > 0) Then tRs19.MoveFirst()
            If (tRs21.RecordCount > 0) Then tRs21.MoveFirst()
            If (tRs22.RecordCount > 0) Then tRs22.MoveFirst()
            If (tRs23.RecordCount > 0) Then tRs23.MoveFirst()
            If (tRs24.RecordCount > 0) Then tRs24.MoveFirst()
            If (tRs25.RecordCount > 0) Then tRs25.MoveFirst()
            If (tRs26.RecordCount > 0) Then tRs26.MoveFirst()
            If (tRs10.RecordCount > 0) Then tRs10.MoveFirst()
            If (tRs32.RecordCount > 0) Then tRs32.MoveFirst()
            ' Per-product counters are reset here. t2ss1, m4ss1, m12ss1 and m12ss7 are not
            ' reset, because they carry the grand totals for the last row.
            t10ss1 = 0
            t10ss2 = 0
            t10ss3 = 0
            ' These two are the row-level received and issued amounts, so they must start at zero
            ' for each product, unlike the grand totals.
            m11ss1 = 0
            m11ss2 = 0
            clamt = 0
            pno1 = tRs_.Fields("pno1").Value
            ' invno counts how many movement sources have a row for this product. Together
            ' with a positive opening quantity it decides whether the product gets a grid row
            ' at all.
            invno = 0
            ' Every source is tested for EOF before its field is read, because an empty recordset
            ' has no current row to read from.
            If Not tRs3.EOF Then
                If tRs3.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            ' Stock-transfer rows count here too, so a product that only moved between godowns
            ' still gets a row.
            If Not tRs10.EOF Then
                If tRs10.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs32.EOF Then
                If tRs32.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs11.EOF Then
                If tRs11.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs6.EOF Then
                If tRs6.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs17.EOF Then
                If tRs17.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs20.EOF Then
                If tRs20.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs4.EOF Then
                If tRs4.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs5.EOF Then
                If tRs5.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs8.EOF Then
                If tRs8.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs18.EOF Then
                If tRs18.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs9.EOF Then
                If tRs9.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs28.EOF Then
                If tRs28.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs19.EOF Then
                If tRs19.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs21.EOF Then
                If tRs21.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs22.EOF Then
                If tRs22.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs23.EOF Then
                If tRs23.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs24.EOF Then
                If tRs24.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs25.EOF Then
                If tRs25.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            If Not tRs26.EOF Then
                If tRs26.Fields("pno1").Value = pno1 Then invno = invno + 1
            End If
            '
            invno1 = 0
            ' Only a positive opening quantity counts as activity; zero or negative does not.
            invno1 = ReturnOpeningStockGodown_g08022018(constring, tRs_.Fields("pno1").Value, cdt1, ggg)
            If invno1 > 0 Then
                invno = invno + 1
            End If
            ' Products with no positive opening and no movement in the period are left out,
            ' and ip does not advance for them.
            If invno > 0 Then
                '
                myform.MSHFlexGrid1.set_TextMatrix(ip, 0, Str(tRs_.Fields("pno1").Value))
                '
                myform.MSHFlexGrid1.set_TextMatrix(ip, 1, tRs_.Fields("pname").Value)
                '
                pack1 = ""
                ' The packing text joins pack1 and pack2 with "X" and then appends the unit's
                ' subhead1, so 10 and 15 give "10X15" followed by the unit text. A zero or
                ' missing part is left out.
                If Val(tRs_.Fields("pack1").Value) > 0 Then pack1 = LTrim(RTrim(Str(tRs_.Fields("pack1").Value))) & "X"
                ' pack2 is appended with no separator of its own. So pack1 10 with pack2 0 gives
                ' "10X", and pack1 0 with pack2 15 gives just "15", before the unit text.
                If Val(tRs_.Fields("pack2").Value) > 0 Then pack1 = pack1 + LTrim(RTrim(Str(tRs_.Fields("pack2").Value)))
                '
                If (tRs12.State = 1) Then tRs12.Close()
                ' When no unit row matches, the packing text gets no unit suffix.
                tRs12.Open("select * from unit where unit.unitno=" & tRs_.Fields("unit").Value, cnn, ADODB.CursorTypeEnum.adOpenStatic)
                If (tRs12.RecordCount > 0) Then
                    pack1 = pack1 + tRs12.Fields("subhead1").Value
                End If
                '
                myform.MSHFlexGrid1.set_TextMatrix(ip, 2, pack1)
                '
                If (tRs2.State = 1) Then tRs2.Close()
                ' The stock rows for this product, sorted by pno2, supply every rate used for the
                ' opening amount, the closing amount and the rate columns.
                tRs2.Open("select stock.* from stock WHERE pno1=" & LTrim(RTrim(Str(pno1))) & " order by pno2 asc", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                '
                If (tRs2.State = 1) Then tRs2.Close()
                tRs2.Open("select stock.* from stock WHERE pno1=" & LTrim(RTrim(Str(pno1))) & " order by pno2 asc", cnn, ADODB.CursorTypeEnum.adOpenStatic)
                ' Rates are read from the stock row with the highest pno2 for this product,
                ' because of the ascending sort and MoveLast.
                If tRs2.RecordCount > 0 Then tRs2.MoveLast()
                '
                mile = 0
                ' With opclamtwf set, the opening amount uses the quantity from
                ' ReturnOpeningStockBilledGodown_g08022018. Otherwise it uses the full opening
                ' quantity shown in column 3.
                If opclamtwf = True Then
                    mile = ReturnOpeningStockBilledGodown_g08022018(constring, tRs_.Fields("pno1").Value, cdt1, ggg)
                Else
                    mile = invno1
                End If
                '
                bilsaleprate = 0
                ' The first flag found True picks the rate, in the order purchase, sale, trade,
                ' inst, net, MRP. For example, with SRate and MRPRate both True, a salerate of 8
                ' and mile of 40, the opening amount is 320.
                If PRate = True Then
                    ' A null rate in the chosen column gives an opening amount of 0 instead of
                    ' falling through to another rate.
                    If IsDBNull(tRs2.Fields("purchaserate").Value) = False Then
                        bilsaleprate = tRs2.Fields("purchaserate").Value * mile
                    Else
                        bilsaleprate = 0
                    End If
                Else
                    If SRate = True Then
                        If IsDBNull(tRs2.Fields("salerate").Value) = False Then
                            bilsaleprate = tRs2.Fields("salerate").Value * mile
                        Else
                            bilsaleprate = 0
                        End If
                    Else
                        If TRate = True Then
                            If IsDBNull(tRs2.Fields("traderate").Value) = False Then
                                bilsaleprate = tRs2.Fields("traderate").Value * mile
                            Else
                                bilsaleprate = 0
                            End If
                        Else
                            If IRate = True Then
                                If IsDBNull(tRs2.Fields("instrate").Value) = False Then
                                    bilsaleprate = tRs2.Fields("instrate").Value * mile
                                Else
                                    bilsaleprate = 0
                                End If
                            Else
                                If NRate = True Then
                                    If IsDBNull(tRs2.Fields("netrate").Value) = False Then
                                        bilsaleprate = tRs2.Fields("netrate").Value * mile
                                    Else
                                        bilsaleprate = 0
                                    End If
                                Else
                                    If MRPRate = True Then
                                        If IsDBNull(tRs2.Fields("mrp").Value) = False Then
                                            bilsaleprate = tRs2.Fields("mrp").Value * mile
                                        Else
                                            bilsaleprate = 0
                                        End If
                                    Else
                                        ' With no flag set, the purchase rate is used, just as
                                        ' when PRate is True.
                                        If IsDBNull(tRs2.Fields("purchaserate").Value) = False Then
                                            bilsaleprate = tRs2.Fields("purchaserate").Value * mile
                                        Else
                                            bilsaleprate = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                '
                t10ss1 = t10ss1 + invno1
                ' The line above starts the closing quantity t10ss1 from the opening quantity.
                ' a250 here and t2ss1 below both gather the opening amount.
                a250 = a250 + bilsaleprate

                ' Fractional quantities are shown with one decimal place and whole ones as
                ' plain numbers, so 2.5 shows as 2.5 and 3 as 3. Columns 5, 7 and 9 follow the
                ' same rule.
                If Int(invno1) <> invno1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 3, Format(invno1, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 3, invno1)
                End If
                ' The opening amount always shows two decimals, so 500 appears as 500.00.
                myform.MSHFlexGrid1.set_TextMatrix(ip, 4, Format(bilsaleprate, "########0.00"))
                t2ss1 = t2ss1 + bilsaleprate
                ' clamt starts from the full opening quantity invno1 times the chosen rate, even
                ' when opclamtwf made column 4 use the billed quantity. Receipt values are then
                ' added to it and issue values taken from it.
                If PRate = True Then
                    If IsDBNull(tRs2.Fields("purchaserate").Value) = False Then
                        clamt = clamt + (tRs2.Fields("purchaserate").Value * invno1)
                    Else
                        ' A null rate resets clamt to 0 here instead of adding nothing.
                        clamt = 0
                    End If
                Else
                    If SRate = True Then
                        If IsDBNull(tRs2.Fields("salerate").Value) = False Then
                            clamt = clamt + (tRs2.Fields("salerate").Value * invno1)
                        Else
                            clamt = 0
                        End If
                    Else
                        If TRate = True Then
                            If IsDBNull(tRs2.Fields("traderate").Value) = False Then
                                clamt = clamt + (tRs2.Fields("traderate").Value * invno1)
                            Else
                                clamt = 0
                            End If
                        Else
                            If IRate = True Then
                                If IsDBNull(tRs2.Fields("instrate").Value) = False Then
                                    clamt = clamt + (tRs2.Fields("instrate").Value * invno1)
                                Else
                                    clamt = 0
                                End If
                            Else
                                If NRate = True Then
                                    If IsDBNull(tRs2.Fields("netrate").Value) = False Then
                                        clamt = clamt + (tRs2.Fields("netrate").Value * invno1)
                                    Else
                                        clamt = 0
                                    End If
                                Else
                                    If MRPRate = True Then
                                        If IsDBNull(tRs2.Fields("mrp").Value) = False Then
                                            clamt = clamt + (tRs2.Fields("mrp").Value * invno1)
                                        Else
                                            clamt = 0
                                        End If
                                    Else
                                        If IsDBNull(tRs2.Fields("purchaserate").Value) = False Then
                                            clamt = clamt + (tRs2.Fields("purchaserate").Value * invno1)
                                        Else
                                            clamt = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                mile = 0
                ' mile is fetched again as the billed opening stock at this godown, whatever
                ' opclamtwf is set to.
                mile = ReturnOpeningStockBilledGodown_g08022018(constring, tRs_.Fields("pno1").Value, cdt1, ggg)
                pratx = 0
                ' When the product has no stock row there is no current row, so this read fails
                ' and, under On Error Resume Next, pratx stays 0.
                pratx = tRs2.Fields("purchaserate").Value
                '-----------------opening over--------------------------------------------------------
                If Not tRs19.EOF Then
                    If tRs19.Fields("pno1").Value = pno1 Then
                        ' Quantity and value are tested separately, so a positive quantity with a
                        ' zero value still adds stock but no amount.
                        If tRs19.Fields("m18ss2").Value > 0 Then
                            t10ss1 = t10ss1 + tRs19.Fields("m18ss2").Value
                            t10ss2 = t10ss2 + tRs19.Fields("m18ss2").Value
                        End If
                        If tRs19.Fields("m18ss4").Value > 0 Then
                            ' The challan value also goes into t18ss4, besides the row's received
                            ' amount and the received total used for column 6 of the totals row.
                            t18ss4 = t18ss4 + tRs19.Fields("m18ss4").Value
                            m11ss1 = m11ss1 + tRs19.Fields("m18ss4").Value
                            m4ss1 = m4ss1 + tRs19.Fields("m18ss4").Value
                            m9ss3 = m9ss3 + tRs19.Fields("m18ss4").Value
                            clamt = clamt + tRs19.Fields("m18ss4").Value
                        End If
                        ' Each query returns at most one row, so MoveNext leaves the recordset at
                        ' EOF. It is reopened for the next product in any case.
                        tRs19.MoveNext()
                    End If
                End If
                If Not tRs3.EOF Then
                    If tRs3.Fields("pno1").Value = pno1 Then
                        ' The purchase quantity is billed plus free plus replacement, so 100
                        ' billed, 10 free and 2 replacement add 112 to both the closing and
                        ' received quantities.
                        If tRs3.Fields("m1ss1").Value + tRs3.Fields("m1ss2").Value + tRs3.Fields("m1ss3").Value > 0 Then
                            t10ss1 = t10ss1 + tRs3.Fields("m1ss3").Value + tRs3.Fields("m1ss1").Value + tRs3.Fields("m1ss2").Value
                            t10ss2 = t10ss2 + tRs3.Fields("m1ss3").Value + tRs3.Fields("m1ss1").Value + tRs3.Fields("m1ss2").Value
                        End If
                        If tRs3.Fields("m1ss4").Value > 0 Then
                            ' The purchase value is billed quantity times purchase rate, which
                            ' leaves out free and replacement units. So 100 billed at 5 adds 500,
                            ' even though 112 units are received.
                            tamt1 = tamt1 + tRs3.Fields("m1ss4").Value
                            m11ss1 = m11ss1 + tRs3.Fields("m1ss4").Value
                            m4ss1 = m4ss1 + tRs3.Fields("m1ss4").Value
                            m9ss3 = m9ss3 + tRs3.Fields("m1ss4").Value
                            clamt = clamt + tRs3.Fields("m1ss4").Value
                        End If
                        tRs3.MoveNext()
                    End If
                End If
                If Not tRs32.EOF Then
                    If tRs32.Fields("pno1").Value = pno1 Then
                        ' Incoming stock transfers raise the received and closing quantities but
                        ' add nothing to any amount, because the query returns no value.
                        If tRs32.Fields("mm1").Value > 0 Then
                            t10ss1 = t10ss1 + tRs32.Fields("mm1").Value
                            t10ss2 = t10ss2 + tRs32.Fields("mm1").Value
                        End If
                        tRs32.MoveNext()
                    End If
                End If
                If Not tRs11.EOF Then
                    If tRs11.Fields("pno1").Value = pno1 Then
                        ' Transfers in count billed, free and replacement quantities together, the
                        ' same way purchases do.
                        If tRs11.Fields("m8ss1").Value + tRs11.Fields("m8ss2").Value + tRs11.Fields("m8ss3").Value > 0 Then
                            t10ss1 = t10ss1 + tRs11.Fields("m8ss3").Value + tRs11.Fields("m8ss1").Value + tRs11.Fields("m8ss2").Value
                            t10ss2 = t10ss2 + tRs11.Fields("m8ss3").Value + tRs11.Fields("m8ss1").Value + tRs11.Fields("m8ss2").Value
                        End If
                        ' The transfer-in value, billed quantity times purchase rate, is kept in
                        ' m8ss4 besides the row and grand received amounts.
                        If tRs11.Fields("m8ss4").Value > 0 Then
                            m8ss4 = m8ss4 + tRs11.Fields("m8ss4").Value
                            m9ss3 = m9ss3 + tRs11.Fields("m8ss4").Value
                            m11ss1 = m11ss1 + tRs11.Fields("m8ss4").Value
                            m4ss1 = m4ss1 + tRs11.Fields("m8ss4").Value
                            clamt = clamt + tRs11.Fields("m8ss4").Value
                        End If
                        tRs11.MoveNext()
                    End If
                End If
                If Not tRs24.EOF Then
                    If tRs24.Fields("pno1").Value = pno1 Then
                        ' Replacement-in adds quantity plus free quantity. This source has no
                        ' separate replacement column.
                        If tRs24.Fields("m22ss1").Value + tRs24.Fields("m22ss3").Value > 0 Then
                            t10ss1 = t10ss1 + tRs24.Fields("m22ss1").Value + tRs24.Fields("m22ss3").Value
                            t10ss2 = t10ss2 + tRs24.Fields("m22ss1").Value + tRs24.Fields("m22ss3").Value
                        End If
                        ' The replacement-in value is the stored amount and is gathered in m22ss2
                        ' as well.
                        If tRs24.Fields("m22ss2").Value > 0 Then
                            m22ss2 = m22ss2 + tRs24.Fields("m22ss2").Value
                            m11ss1 = m11ss1 + tRs24.Fields("m22ss2").Value
                            m9ss3 = m9ss3 + tRs24.Fields("m22ss2").Value
                            m4ss1 = m4ss1 + tRs24.Fields("m22ss2").Value
                            clamt = clamt + tRs24.Fields("m22ss2").Value
                        End If
                        tRs24.MoveNext()
                    End If
                End If
                If Not tRs23.EOF Then
                    If tRs23.Fields("pno1").Value = pno1 Then
                        ' Release adds quantity plus free quantity, and its value goes to m21ss3
                        ' as well as the received amounts.
                        If tRs23.Fields("m21ss1").Value + tRs23.Fields("m21ss2").Value > 0 Then
                            t10ss1 = t10ss1 + tRs23.Fields("m21ss1").Value + tRs23.Fields("m21ss2").Value
                            t10ss2 = t10ss2 + tRs23.Fields("m21ss1").Value + tRs23.Fields("m21ss2").Value
                        End If
                        If tRs23.Fields("m21ss3").Value > 0 Then
                            m21ss3 = m21ss3 + tRs23.Fields("m21ss3").Value
                            m11ss1 = m11ss1 + tRs23.Fields("m21ss3").Value
                            m9ss3 = m9ss3 + tRs23.Fields("m21ss3").Value
                            m4ss1 = m4ss1 + tRs23.Fields("m21ss3").Value
                            clamt = clamt + tRs23.Fields("m21ss3").Value
                        End If
                        tRs23.MoveNext()
                    End If
                End If
                If Not tRs6.EOF Then
                    If tRs6.Fields("pno1").Value = pno1 Then
                        ' Credit notes add quantity plus free quantity to stock. Their stored
                        ' amount is also kept in m4ss2.
                        If tRs6.Fields("m4ss3").Value + tRs6.Fields("m4ss1").Value > 0 Then
                            t10ss1 = t10ss1 + tRs6.Fields("m4ss3").Value + tRs6.Fields("m4ss1").Value
                            t10ss2 = t10ss2 + tRs6.Fields("m4ss3").Value + tRs6.Fields("m4ss1").Value
                        End If
                        If tRs6.Fields("m4ss2").Value > 0 Then
                            m11ss1 = m11ss1 + tRs6.Fields("m4ss2").Value
                            m4ss2 = m4ss2 + tRs6.Fields("m4ss2").Value
                            m9ss3 = m9ss3 + tRs6.Fields("m4ss2").Value
                            m4ss1 = m4ss1 + tRs6.Fields("m4ss2").Value
                            clamt = clamt + tRs6.Fields("m4ss2").Value
                        End If
                        tRs6.MoveNext()
                    End If
                End If
                If Not tRs21.EOF Then
                    If tRs21.Fields("pno1").Value = pno1 Then
                        ' Sales returns add quantity plus free quantity, and their stored amount
                        ' is also kept in m19ss2.
                        If tRs21.Fields("m19ss1").Value + tRs21.Fields("m19ss3").Value > 0 Then
                            t10ss1 = t10ss1 + tRs21.Fields("m19ss1").Value + tRs21.Fields("m19ss3").Value
                            t10ss2 = t10ss2 + tRs21.Fields("m19ss1").Value + tRs21.Fields("m19ss3").Value
                        End If
                        If tRs21.Fields("m19ss2").Value > 0 Then
                            m11ss1 = m11ss1 + tRs21.Fields("m19ss2").Value
                            m19ss2 = m19ss2 + tRs21.Fields("m19ss2").Value
                            m9ss3 = m9ss3 + tRs21.Fields("m19ss2").Value
                            m4ss1 = m4ss1 + tRs21.Fields("m19ss2").Value
                            clamt = clamt + tRs21.Fields("m19ss2").Value
                        End If
                        tRs21.MoveNext()
                    End If
                End If
                If Not tRs22.EOF Then
                    If tRs22.Fields("pno1").Value = pno1 Then
                        ' Transfer-out returns add quantity plus free quantity, and their stored
                        ' amount is also kept in m20ss2.
                        If tRs22.Fields("m20ss1").Value + tRs22.Fields("m20ss3").Value > 0 Then
                            t10ss1 = t10ss1 + tRs22.Fields("m20ss1").Value + tRs22.Fields("m20ss3").Value
                            t10ss2 = t10ss2 + tRs22.Fields("m20ss1").Value + tRs22.Fields("m20ss3").Value
                        End If
                        If tRs22.Fields("m20ss2").Value > 0 Then
                            m11ss1 = m11ss1 + tRs22.Fields("m20ss2").Value
                            m20ss2 = m20ss2 + tRs22.Fields("m20ss2").Value
                            m9ss3 = m9ss3 + tRs22.Fields("m20ss2").Value
                            m4ss1 = m4ss1 + tRs22.Fields("m20ss2").Value
                            clamt = clamt + tRs22.Fields("m20ss2").Value
                        End If
                        tRs22.MoveNext()
                    End If
                End If
                If Not tRs17.EOF Then
                    If tRs17.Fields("pno1").Value = pno1 Then
                        ' Surplus quantities are added when either the quantity or the free
                        ' quantity is positive, so the other part may be zero or negative in
                        ' the sum.
                        If tRs17.Fields("m9ss1").Value > 0 Or tRs17.Fields("m9ss2").Value > 0 Then
                            t10ss1 = t10ss1 + tRs17.Fields("m9ss1").Value + tRs17.Fields("m9ss2").Value
                            t10ss2 = t10ss2 + tRs17.Fields("m9ss1").Value + tRs17.Fields("m9ss2").Value
                        Else
                        End If
                        ' The surplus value, quantity times rate, is gathered in m9ss11 besides
                        ' the row and grand received amounts.
                        If tRs17.Fields("m9ss3").Value > 0 Then
                            m9ss11 = m9ss11 + tRs17.Fields("m9ss3").Value
                            m11ss1 = m11ss1 + tRs17.Fields("m9ss3").Value
                            m9ss3 = m9ss3 + tRs17.Fields("m9ss3").Value
                            m4ss1 = m4ss1 + tRs17.Fields("m9ss3").Value
                            clamt = clamt + tRs17.Fields("m9ss3").Value
                        End If
                        tRs17.MoveNext()
                    End If
                End If

                If Int(t10ss2) <> t10ss2 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 5, Format(t10ss2, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 5, t10ss2)
                End If
                ' Received and issued amounts are the values stored on the documents
                ' themselves. Only the opening and closing amounts use the rate chosen by the
                ' flags.
                myform.MSHFlexGrid1.set_TextMatrix(ip, 6, Format(m11ss1, "########0.00"))
                ' Issue sources follow. Each subtracts its quantity from t10ss1 and adds it to
                ' the issued quantity t10ss3. It adds its value to the row's issued amount
                ' m11ss2 and to the grand total m12ss1, again only when the sum is above zero.
                If Not tRs25.EOF Then
                    If tRs25.Fields("pno1").Value = pno1 Then
                        ' Packing subtracts billed, free and replacement quantities together from
                        ' the closing quantity.
                        If tRs25.Fields("m23ss1").Value + tRs25.Fields("m23ss2").Value + tRs25.Fields("m23ss3").Value > 0 Then
                            ' For example, with an opening of 40 and 25 received, a packing of 10
                            ' leaves 55 in t10ss1 and sets the issued quantity to 10.
                            t10ss1 = t10ss1 - (tRs25.Fields("m23ss1").Value + tRs25.Fields("m23ss2").Value + tRs25.Fields("m23ss3").Value)
                            t10ss3 = t10ss3 + tRs25.Fields("m23ss1").Value + tRs25.Fields("m23ss2").Value + tRs25.Fields("m23ss3").Value
                        End If
                        If tRs25.Fields("m23ss4").Value > 0 Then
                            m23ss4 = m23ss4 + tRs25.Fields("m23ss4").Value
                            m12ss1 = m12ss1 + tRs25.Fields("m23ss4").Value
                            m11ss2 = m11ss2 + tRs25.Fields("m23ss4").Value
                            clamt = clamt - tRs25.Fields("m23ss4").Value
                        End If
                        tRs25.MoveNext()
                    End If
                End If
                If Not tRs20.EOF Then
                    If tRs20.Fields("pno1").Value = pno1 Then
                        ' Sales subtract quantity, free quantity and replacement quantity
                        ' together.
                        If tRs20.Fields("m10ss3").Value + tRs20.Fields("m10ss1").Value + tRs20.Fields("m10ss2").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs20.Fields("m10ss3").Value + tRs20.Fields("m10ss1").Value + tRs20.Fields("m10ss2").Value)
                            t10ss3 = t10ss3 + tRs20.Fields("m10ss3").Value + tRs20.Fields("m10ss1").Value + tRs20.Fields("m10ss2").Value
                        End If
                        ' The sales value is quantity times rate, kept in m10ss4 as well as in the
                        ' row and grand issued amounts.
                        If tRs20.Fields("m10ss4").Value > 0 Then
                            m10ss4 = m10ss4 + tRs20.Fields("m10ss4").Value
                            m12ss1 = m12ss1 + tRs20.Fields("m10ss4").Value
                            m11ss2 = m11ss2 + tRs20.Fields("m10ss4").Value
                            clamt = clamt - tRs20.Fields("m10ss4").Value
                        End If
                        tRs20.MoveNext()
                    End If
                End If
                If Not tRs10.EOF Then
                    If tRs10.Fields("pno1").Value = pno1 Then
                        ' Outgoing stock transfers reduce the closing quantity and raise the
                        ' issued quantity but add no value, because the query returns none.
                        If tRs10.Fields("mm1").Value > 0 Then
                            t10ss1 = t10ss1 - tRs10.Fields("mm1").Value
                            t10ss3 = t10ss3 + tRs10.Fields("mm1").Value
                        End If
                        tRs10.MoveNext()
                    End If
                End If
                If Not tRs4.EOF Then
                    If tRs4.Fields("pno1").Value = pno1 Then
                        ' Transfers out subtract billed, free and replacement quantities. Their
                        ' value is also gathered in m11ss11.
                        If tRs4.Fields("m11ss3").Value + tRs4.Fields("m11ss2").Value + tRs4.Fields("m11ss1").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs4.Fields("m11ss3").Value + tRs4.Fields("m11ss2").Value + tRs4.Fields("m11ss1").Value)
                            t10ss3 = t10ss3 + tRs4.Fields("m11ss3").Value + tRs4.Fields("m11ss2").Value + tRs4.Fields("m11ss1").Value
                        End If
                        If tRs4.Fields("m11ss4").Value > 0 Then
                            m11ss11 = m11ss11 + tRs4.Fields("m11ss4").Value
                            m12ss1 = m12ss1 + tRs4.Fields("m11ss4").Value
                            m11ss2 = m11ss2 + tRs4.Fields("m11ss4").Value
                            clamt = clamt - tRs4.Fields("m11ss4").Value
                        End If
                        tRs4.MoveNext()
                    End If
                End If
                '
                If Not tRs26.EOF Then
                    If tRs26.Fields("pno1").Value = pno1 Then
                        ' Replacement-out subtracts quantity plus free quantity.
                        If tRs26.Fields("m24ss1").Value + tRs26.Fields("m24ss2").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs26.Fields("m24ss1").Value + tRs26.Fields("m24ss2").Value)
                            t10ss3 = t10ss3 + tRs26.Fields("m24ss1").Value + tRs26.Fields("m24ss2").Value
                        End If
                        If tRs26.Fields("m24ss4").Value > 0 Then
                            ' The replacement-out value goes into m24ss4 and also into m11ss11,
                            ' next to the transfer-out values.
                            m24ss4 = m24ss4 + tRs26.Fields("m24ss4").Value
                            m11ss11 = m11ss11 + tRs26.Fields("m24ss4").Value
                            m12ss1 = m12ss1 + tRs26.Fields("m24ss4").Value
                            m11ss2 = m11ss2 + tRs26.Fields("m24ss4").Value
                            clamt = clamt - tRs26.Fields("m24ss4").Value
                        End If
                        tRs26.MoveNext()
                    End If
                End If
                If Not tRs5.EOF Then
                    If tRs5.Fields("pno1").Value = pno1 Then
                        ' Samples subtract quantity, free quantity and replacement quantity
                        ' together, valued at quantity times rate.
                        If tRs5.Fields("m12ss3").Value + tRs5.Fields("m12ss1").Value + tRs5.Fields("m12ss2").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs5.Fields("m12ss3").Value + tRs5.Fields("m12ss1").Value + tRs5.Fields("m12ss2").Value)
                            t10ss3 = t10ss3 + tRs5.Fields("m12ss3").Value + tRs5.Fields("m12ss1").Value + tRs5.Fields("m12ss2").Value
                        End If
                        If tRs5.Fields("m12ss4").Value > 0 Then
                            m12ss4 = m12ss4 + tRs5.Fields("m12ss4").Value
                            m12ss1 = m12ss1 + tRs5.Fields("m12ss4").Value
                            m11ss2 = m11ss2 + tRs5.Fields("m12ss4").Value
                            clamt = clamt - tRs5.Fields("m12ss4").Value
                        End If
                        tRs5.MoveNext()
                    End If
                End If
                If Not tRs8.EOF Then
                    If tRs8.Fields("pno1").Value = pno1 Then
                        ' Debit notes subtract quantity plus free quantity, and their stored
                        ' amount goes to the issued amounts.
                        If tRs8.Fields("m13ss3").Value + tRs8.Fields("m13ss1").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs8.Fields("m13ss3").Value + tRs8.Fields("m13ss1").Value)
                            t10ss3 = t10ss3 + tRs8.Fields("m13ss3").Value + tRs8.Fields("m13ss1").Value
                        End If
                        If tRs8.Fields("m13ss2").Value > 0 Then
                            m13ss2 = m13ss2 + tRs8.Fields("m13ss2").Value
                            m12ss1 = m12ss1 + tRs8.Fields("m13ss2").Value
                            m11ss2 = m11ss2 + tRs8.Fields("m13ss2").Value
                            clamt = clamt - tRs8.Fields("m13ss2").Value
                        End If
                        tRs8.MoveNext()
                    End If
                End If
                If Not tRs18.EOF Then
                    If tRs18.Fields("pno1").Value = pno1 Then
                        ' Because the free quantity is already inside m14ss1, one test and one
                        ' subtraction cover both parts.
                        If tRs18.Fields("m14ss1").Value > 0 Then
                            t10ss1 = t10ss1 - tRs18.Fields("m14ss1").Value
                            t10ss3 = t10ss3 + tRs18.Fields("m14ss1").Value
                        End If
                        If tRs18.Fields("m14ss3").Value > 0 Then
                            m14ss3 = m14ss3 + tRs18.Fields("m14ss3").Value
                            m12ss1 = m12ss1 + tRs18.Fields("m14ss3").Value
                            m11ss2 = m11ss2 + tRs18.Fields("m14ss3").Value
                            clamt = clamt - tRs18.Fields("m14ss3").Value
                        End If
                        tRs18.MoveNext()
                    End If
                End If
                If Not tRs9.EOF Then
                    If tRs9.Fields("pno1").Value = pno1 Then
                        ' Breakage subtracts quantity plus free quantity, valued at quantity times
                        ' rate.
                        If tRs9.Fields("m15ss1").Value + tRs9.Fields("m15ss2").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs9.Fields("m15ss1").Value + tRs9.Fields("m15ss2").Value)
                            t10ss3 = t10ss3 + tRs9.Fields("m15ss1").Value + tRs9.Fields("m15ss2").Value
                        End If
                        If tRs9.Fields("m15ss3").Value > 0 Then
                            m15ss3 = m15ss3 + tRs9.Fields("m15ss3").Value
                            m12ss1 = m12ss1 + tRs9.Fields("m15ss3").Value
                            m11ss2 = m11ss2 + tRs9.Fields("m15ss3").Value
                            clamt = clamt - tRs9.Fields("m15ss3").Value
                        End If
                        tRs9.MoveNext()
                    End If
                End If
                If Not tRs28.EOF Then
                    If tRs28.Fields("pno1").Value = pno1 Then
                        ' Hold entries subtract quantity plus free quantity like the other issues.
                        If tRs28.Fields("m16ss1").Value + tRs28.Fields("m16ss2").Value > 0 Then
                            t10ss1 = t10ss1 - (tRs28.Fields("m16ss1").Value + tRs28.Fields("m16ss2").Value)
                            t10ss3 = t10ss3 + tRs28.Fields("m16ss1").Value + tRs28.Fields("m16ss2").Value
                        End If
                        If tRs28.Fields("m16ss3").Value > 0 Then
                            m16ss3 = m16ss3 + tRs28.Fields("m16ss3").Value
                            m12ss1 = m12ss1 + tRs28.Fields("m16ss3").Value
                            m11ss2 = m11ss2 + tRs28.Fields("m16ss3").Value
                            ' Unlike the other issue sources, a hold value sets clamt to the
                            ' running closing quantity times the product record's purchaserate,
                            ' with null counted as 0. This replaces the amount built up so far.
                            clamt = t10ss1 * IIf(IsDBNull(tRs_.Fields("purchaserate").Value) = False, tRs_.Fields("purchaserate").Value, 0)
                        End If
                        tRs28.MoveNext()
                    End If
                End If

                If Int(t10ss3) <> t10ss3 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 7, Format(t10ss3, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 7, t10ss3)
                End If
                ' m11ss2 gets no share from outgoing stock transfers, because they carry no value.
                myform.MSHFlexGrid1.set_TextMatrix(ip, 8, Format(m11ss2, "########0.00"))
                ' Column 9 is opening plus receipts minus issues, so an opening of 40,
                ' receipts of 25 and issues of 30 give 35. It can be negative.
                If Int(t10ss1) <> t10ss1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 9, Format(t10ss1, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 9, t10ss1)
                End If

                '-----------------closing-----------------------------------------------------------
                clqty = 0
                ' clqty is the billed stock on the day after cdt2, so it is taken at the close
                ' of the period, and this call gets no godown argument. With opclamtwf set it
                ' only caps the quantity valued: a computed closing of 35 against 30 from the
                ' call values 30 units. Otherwise the computed closing is valued in full.
                clqty = ReturnOpeningStockBilled_g08022018(constring, tRs_.Fields("pno1").Value, cdt2.AddDays(1))
                If opclamtwf = True Then
                    If t10ss1 < clqty Then clqty = t10ss1
                Else
                    ' Without opclamtwf the computed closing quantity is valued even when it is
                    ' negative, so -5 units at a rate of 10 show -50.00.
                    clqty = t10ss1
                End If
                ' The closing amount uses the same rate order as the opening amount, and a
                ' null rate counts as 0.
                If PRate = True Then
                    crate = 0
                    ' crate falls back to 0 when the field is null, so a null rate shows 0.00 in
                    ' column 10 and adds 0 to the total.
                    crate = IIf(IsDBNull(tRs2.Fields("purchaserate").Value) = False, tRs2.Fields("purchaserate").Value, 0)
                    ' clamt takes the closing value as well, on top of the opening and movement
                    ' amounts it already holds.
                    clamt = clamt + crate * clqty
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                    ' The total adds the two-decimal text rather than the raw product, so the
                    ' totals row equals the sum of the displayed amounts: 3 × 3.333 is shown
                    ' as 10.00 and adds 10.
                    m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                Else
                    If SRate = True Then
                        crate = 0
                        crate = IIf(IsDBNull(tRs2.Fields("salerate").Value) = False, tRs2.Fields("salerate").Value, 0)
                        clamt = clamt + crate * clqty
                        myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                        m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                    Else
                        If TRate = True Then
                            crate = 0
                            crate = IIf(IsDBNull(tRs2.Fields("traderate").Value) = False, tRs2.Fields("traderate").Value, 0)
                            clamt = clamt + crate * clqty
                            myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                            m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                        Else
                            If IRate = True Then
                                crate = 0
                                crate = IIf(IsDBNull(tRs2.Fields("instrate").Value) = False, tRs2.Fields("instrate").Value, 0)
                                clamt = clamt + crate * clqty
                                myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                                m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                            Else
                                If NRate = True Then
                                    crate = 0
                                    crate = IIf(IsDBNull(tRs2.Fields("netrate").Value) = False, tRs2.Fields("netrate").Value, 0)
                                    clamt = clamt + crate * clqty
                                    myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                                    m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                                Else
                                    If MRPRate = True Then
                                        crate = 0
                                        crate = IIf(IsDBNull(tRs2.Fields("mrp").Value) = False, tRs2.Fields("mrp").Value, 0)
                                        clamt = clamt + crate * clqty
                                        myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                                        m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                                    Else
                                        ' With no flag set, the closing amount falls back to the
                                        ' purchase rate, the same rule the opening amount follows.
                                        crate = 0
                                        crate = IIf(IsDBNull(tRs2.Fields("purchaserate").Value) = False, tRs2.Fields("purchaserate").Value, 0)
                                        clamt = clamt + crate * clqty
                                        myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(clqty * crate, "########0.00"))
                                        m12ss7 = m12ss7 + Format(clqty * crate, "########0.00")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Column 11 splits the computed closing quantity t10ss1, not clqty, into full
                ' boxes and loose units, using noofcase as the units per box. A null or
                ' non-positive noofcase shows "0".
                pnoin2 = 0
                If Not IsDBNull(tRs_.Fields("noofcase").Value) Then
                    pnoin2 = tRs_.Fields("noofcase").Value
                End If
                If pnoin2 > 0 Then
                    rembox = 0
                    fullbox = 0
                    ' With 35 units and 12 per box this gives "2-11". With -35 it gives
                    ' "(-2)-(-11)", since Fix and Mod both keep the sign.
                    rembox = t10ss1 Mod pnoin2
                    ' Mod keeps fractions, so a closing quantity of 35.5 with 12 per box gives 2
                    ' full boxes and 11.5 loose units.
                    fullbox = Fix(t10ss1 / pnoin2)
                    If fullbox >= 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(ip, 11, fullbox & "-" & rembox)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(ip, 11, "(" & fullbox & ")" & "-" & "(" & rembox & ")")
                    End If
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 11, "0")
                End If
                '
                If tRs2.RecordCount > 0 Then
                    ' The stock recordset is moved to its last row again before the display rates
                    ' are read, so MRP and both rates come from the same highest-pno2 row used for
                    ' valuation.
                    tRs2.MoveLast()

                    ' MRP is shown with two decimals. The sale and purchase rates are passed
                    ' through DecimalUpto24Num22, with the connection string, and shown as it
                    ' returns them.
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 12, Format(tRs2.Fields("mrp").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 13, DecimalUpto24Num22(constring, tRs2.Fields("salerate").Value))
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 14, DecimalUpto24Num22(constring, tRs2.Fields("purchaserate").Value))
                Else
                    ' A product with no stock row shows 0.00 for MRP and both rates.
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 12, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 13, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(ip, 14, "0.00")
                End If
                ip = ip + 1
                ' The grid starts with 5 rows and grows by one per product row, so spare rows
                ' always remain below the last product.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            ' MoveNext runs for skipped and written products alike, so each product in the list is
            ' visited once.
            tRs_.MoveNext()
        Loop

        ' One row is skipped so that a blank row separates the products from the totals row.
        ip = ip + 1
        ' This extra row makes room for the totals row. With N products the grid has 5 + N rows
        ' before this and 6 + N after, while the totals sit on row N + 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' CellBackColor applies to the current cell, so Row and Col are set first. Column 1 is
        ' where the Total label goes.
        myform.MSHFlexGrid1.Row = ip
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' This highlights the amount columns 4, 6, 8 and 10 of the totals row, in addition to
        ' column 1 above.
        For intI = 4 To 10 Step 2
            myform.MSHFlexGrid1.Row = ip
            myform.MSHFlexGrid1.Col = intI
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        Next
        ' ip - 2 is the number of product rows: after 3 products ip is 4, the totals row is 5
        ' and the label reads "Total-3".
        myform.MSHFlexGrid1.set_TextMatrix(ip, 1, "Total-" & LTrim(RTrim(Str(ip - 2))))
        ' The totals row fills only the label and amount columns, and the quantity columns stay
        ' blank.
        myform.MSHFlexGrid1.set_TextMatrix(ip, 4, Format(t2ss1, "########0.00"))
        ' m4ss1 sums every receipt value that went into column 6 across products. Each row shows
        ' its own amount as two-decimal text, so this total can differ from the column's sum only
        ' by that rounding.
        myform.MSHFlexGrid1.set_TextMatrix(ip, 6, Format(m4ss1, "########0.00"))
        ' m12ss1 does the same for the issue values shown in column 8.
        myform.MSHFlexGrid1.set_TextMatrix(ip, 8, Format(m12ss1, "########0.00"))
        ' m12ss7 was built from the rounded closing text, so this total equals the sum of column
        ' 10 as displayed.
        myform.MSHFlexGrid1.set_TextMatrix(ip, 10, Format(m12ss7, "########0.00"))

        ' The form is shown only after every product row and the totals have been written.
        myform.Show()
        ' State 1 is adStateOpen. The check keeps Close from being called on a connection that
        ' never opened.
        If cnn.State = 1 Then cnn.Close()
    End Sub
End Class
