' Builds a company-wise statement of returned and broken stock in the flex grid of the given form.
' For each product of the chosen companies it shows an opening balance, the period's credits split
' into BR and EX, breakage, debits and the closing balance. Each company gets a subtotal row, and
' a grand total row comes last. Period figures come from thirteen grouped-by-product recordsets
' that are opened once and narrowed to the current product with a Filter on each pass. Opening
' figures come from seven per-product queries that are reopened and closed on every pass. Products
' arrive in company-name order, and a company block ends when the next product's company name
' differs.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. p_Dt1 and
    ''' p_Dt2 are pasted between # delimiters to bound the period. cdt1 and cdt2 label the report,
    ''' and cdt1 is also the opening cutoff. P_TCOM is pasted verbatim into an IN list, so it must
    ''' already be SQL list text. letterformat decides whether the form is shown while it fills.
    ''' </summary>
    Public Sub StockReconciliationAllBreakageComp(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, any statement that raises an error is skipped and execution carries on
        ' with the next one, so a failed query or missing field leaves the affected values at
        ' their previous contents instead of stopping the report.
        On Error Resume Next
        Dim pks As New clsPmsErrorLog
        Dim sSQL As String
        Dim i As Integer
        Dim cnt As Integer
        Dim LCnt As Integer
        Dim cnt1 As Integer
        Dim v1, v2 As String
        'product row values
        Dim OpQty As Double
        Dim OpAmt As Double
        Dim ClAmt As Double
        ' ValB1/ValB2 hold the BR credit quantity and amount of the current product, and
        ' ValE1/ValE2 the EX ones; later in the pass ValB1 and ValE1 are reused for the BR and EX
        ' debit amounts.
        Dim ValB1, ValB2 As Double
        Dim ValE1, ValE2 As Double
        'company totals
        Dim GCrAmt As Double
        ' Each company accumulator is written into the company's subtotal row at the company
        ' break, added into its grand counterpart and then reset to zero.
        Dim GTotQty As Double
        Dim GTotAmt As Double
        Dim GDbQtyB As Double
        Dim GDbQtyE As Double
        Dim GDbAmt As Double
        Dim GDbQty As Double
        Dim GDbTotAmt As Double
        Dim GClQty As Double
        'grand totals
        Dim TOpQty As Double
        ' Grand accumulators only ever grow; they are written once, into the final GRAND row.
        Dim TOpAmt As Double
        Dim TCrQtyB As Double
        Dim TCrQtyE As Double
        Dim TCrAmt As Double
        Dim TBrkQty As Double
        Dim TBrkAmt As Double
        Dim TTotQty As Double
        Dim TTotAmt As Double
        Dim TDbQtyB As Double
        Dim TDbQtyE As Double
        Dim TDbAmt As Double
        Dim TDbQty As Double
        Dim TDbTotAmt As Object
        Dim TClQty As Double
        Dim TClAmt As Double
        Dim db As New ADODB.Connection
        ' The connection serves every query in the method and is closed at the end only if it
        ' reports itself open.
        db.Open(constring)
        Dim sDate, tDate As Date
        Dim pno1 As Long
        Dim ClQty As Double
        Dim TotQty As Double = 0
        Dim DbQty As Double = 0
        ' Doubles declared without an initializer also start at zero in VB, so these explicitly
        ' zeroed company totals start the same as the ones declared above.
        Dim GOpAmt As Double = 0
        Dim GCrQtyB As Double = 0
        Dim GCrQtyE As Double = 0
        Dim rst1 As New ADODB.Recordset
        Dim rst2 As New ADODB.Recordset
        Dim rst3 As New ADODB.Recordset
        Dim rst4 As New ADODB.Recordset
        Dim rst5 As New ADODB.Recordset
        Dim rst6 As New ADODB.Recordset
        Dim rst7 As New ADODB.Recordset
        Dim RstRepB As New ADODB.Recordset
        Dim RstRepE As New ADODB.Recordset
        Dim RstSrB As New ADODB.Recordset
        Dim RstCrE As New ADODB.Recordset
        Dim GBrkQty As Double = 0
        Dim GBrkAmt As Double = 0
        Dim TotAmt As Double = 0
        Dim DbAmt As Double = 0
        Dim GClAmt As Double = 0
        Dim GOpQty As Double = 0
        Dim RstCrB As New ADODB.Recordset
        Dim RstDebit As New ADODB.Recordset
        Dim RstBrk As New ADODB.Recordset
        ' Only slots 1 to 19 are filled, one per grid column header.
        Dim arrg(50) As String
        Dim rstt5 As New ADODB.Recordset

        ' Ordering by company name first keeps each company's products in one contiguous run,
        ' which the company-break test near the end of the loop depends on; the break compares
        ' names, so codes sharing a name fall into one block.
        sSQL = "select product.*,PARTY.PNAME AS COMPAN from product LEFT JOIN PARTY ON PARTY.PCODE=PRODUCT.COMPANY where company IN (" & P_TCOM & ") order by PARTY.PNAME, pno1"
        ' A static cursor gives a real RecordCount and allows MoveFirst, both used below.
        rstt5.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' MoveFirst raises an error on an empty recordset, hence the RecordCount guard here and on
        ' every later MoveFirst.
        If rstt5.RecordCount > 0 Then rstt5.MoveFirst()

        sDate = cdt1
        tDate = cdt2

        ' cnt advances after every header except the last, so it ends at 19 and doubles as the
        ' column count.
        cnt = 1

        arrg(cnt) = "No."
        cnt = cnt + 1
        arrg(cnt) = "Name"
        cnt = cnt + 1
        arrg(cnt) = "Packing"
        cnt = cnt + 1
        arrg(cnt) = "Op. Qty"
        cnt = cnt + 1
        arrg(cnt) = "Op. Amt"
        cnt = cnt + 1
        arrg(cnt) = "Cr.Qty(BR)"
        cnt = cnt + 1
        arrg(cnt) = "Cr.Qty(EX)"
        cnt = cnt + 1
        arrg(cnt) = "Credit Amt"
        cnt = cnt + 1
        arrg(cnt) = "G.EX/BR Qty"
        cnt = cnt + 1
        arrg(cnt) = "G.EX/BR Amt"
        cnt = cnt + 1
        arrg(cnt) = "Total Qty"
        cnt = cnt + 1
        arrg(cnt) = "Total Amt"
        cnt = cnt + 1

        arrg(cnt) = "Deb.Qty(BR)"
        cnt = cnt + 1
        arrg(cnt) = "Deb.Qty(EX)"
        cnt = cnt + 1
        arrg(cnt) = "Debit Amt."
        cnt = cnt + 1
        arrg(cnt) = "Total Qty" : cnt = cnt + 1
        arrg(cnt) = "Total Amt" : cnt = cnt + 1
        arrg(cnt) = "Closing Qty" : cnt = cnt + 1

        arrg(cnt) = "Closing Amt"

        ' Row 0 holds headers and row 1 the first company heading; the third row is spare, and
        ' every later write adds a row before advancing i, so the row being written always exists.
        myform.MSHFlexGrid1.Rows = 3
        ' 19 columns, indexed 0 to 18.
        myform.MSHFlexGrid1.set_Cols(cnt)
        ' The number and name columns stay fixed while the numeric columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2
        ' Header text slot i goes to grid column i-1.
        For i = 1 To cnt
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, arrg(i))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 900)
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
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColWidth(15, 1500)
        myform.MSHFlexGrid1.set_ColWidth(16, 1500)
        myform.MSHFlexGrid1.set_ColWidth(17, 1500)
        myform.MSHFlexGrid1.set_ColWidth(18, 1500)

        ' Alignment 1 is left-centre for the three text columns and 7 is right-centre for all
        ' numeric columns.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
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
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignment(17, 7)
        myform.MSHFlexGrid1.set_ColAlignment(18, 7)

        If rstt5.RecordCount > 0 Then rstt5.MoveFirst()
        ' Rebuilds the label's font with the same name and size, only made bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Return & Stock Statement Report Company Wise"
        ' A single & on a WinForms label marks a mnemonic, so && is needed to display one
        ' ampersand.
        myform.Label3.Text = "Sales Return && Stock Statement Report Company Wise From " & Format(sDate, "dd/MM/yyyy") & " To " & Format(tDate, "dd/MM/yyyy")
        ' i is the grid row being written.
        i = 1

        Dim RstSrE As New ADODB.Recordset
        Dim RstPackB As New ADODB.Recordset
        Dim RstToutB As New ADODB.Recordset
        Dim RstToutE As New ADODB.Recordset
        Dim RstPackE As New ADODB.Recordset
        Dim RstDebit1 As New ADODB.Recordset

        ' Period credit, status B: per product, paid plus free quantity and the amount, for credit
        ' notes dated between p_Dt1 and p_Dt2 inclusive. B queries alias their columns m4ss1/m4ss2
        ' and E queries m404ss1/m404ss2, and the loop reads them by those exact names.
        sSQL = "select pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail WHERE creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        RstCrB.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m404ss1,sum(amount) as m404ss2 from creditdetail where creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        RstCrE.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Same shape for replacement-in documents, keyed by the replacein header date.
        sSQL = "select pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        RstRepB.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m404ss1,sum(amount) as m404ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        RstRepE.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Sales-return lines are linked through their creditno to sale.invno, with the date taken
        ' from the sale.
        sSQL = "select pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        RstSrB.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m404ss1,sum(amount) as m404ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        RstSrE.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Only pack headers with convert=false count; the matching opening query applies the same
        ' restriction, so opening and period cover the same documents.
        sSQL = "select pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false) and (status = 'B') group by pno1 order by pno1"
        RstPackB.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m404ss1,sum(amount) as m404ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false) and (status = 'E') group by pno1 order by pno1"
        RstPackE.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Transfer-out returns, linked through transferout.invno and dated by its invdate.
        sSQL = "select pno1,sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        RstToutB.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m404ss1,sum(amount) as m404ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        RstToutE.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Debits are split by status like credits, B aliased m13ss1/m13ss2 and E aliased
        ' m4013ss1/m4013ss2; they reduce the closing balance.
        sSQL = "select pno1,sum(quantity+quantityfree) as m13ss1,sum(amount) as m13ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status='B') group by pno1 order by pno1"
        RstDebit.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        sSQL = "select pno1,sum(quantity+quantityfree) as m4013ss1,sum(amount) as m4013ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status='E') group by pno1 order by pno1"
        RstDebit1.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Breakage has no status split, and free units raise the quantity but not the value:
        ' quantity 10, freequantity 2 and rate 5 give 12 and 50.
        sSQL = "select pno1,sum(quantity+freequantity) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) group by pno1 order by pno1"
        RstBrk.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If RstCrB.RecordCount > 0 Then RstCrB.MoveFirst()
        If RstCrE.RecordCount > 0 Then RstCrE.MoveFirst()
        If RstRepB.RecordCount > 0 Then RstRepB.MoveFirst()
        If RstRepE.RecordCount > 0 Then RstRepE.MoveFirst()
        If RstSrB.RecordCount > 0 Then RstSrB.MoveFirst()
        If RstSrE.RecordCount > 0 Then RstSrE.MoveFirst()
        If RstPackB.RecordCount > 0 Then RstPackB.MoveFirst()
        If RstPackE.RecordCount > 0 Then RstPackE.MoveFirst()
        If RstToutB.RecordCount > 0 Then RstToutB.MoveFirst()
        If RstToutE.RecordCount > 0 Then RstToutE.MoveFirst()

        If RstDebit.RecordCount > 0 Then RstDebit.MoveFirst()
        If RstDebit1.RecordCount > 0 Then RstDebit1.MoveFirst()
        If RstBrk.RecordCount > 0 Then RstBrk.MoveFirst()
        If rstt5.RecordCount > 0 Then rstt5.MoveFirst()

        ' With letterformat 0 the form appears while it fills; any other value keeps it hidden,
        ' but the grid is filled the same way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ClAmt = 0
        ' The first company heading comes from the first product's company name. CellBackColor
        ' colours the cell at Row/Col, so both are set before it.
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, rstt5.Fields("COMPAN").Value)
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1

        ' One pass per product, writing one grid row and, at a company change, a subtotal row plus
        ' the next company's heading.
        Do Until rstt5.EOF
            ' Per-product figures start from zero on each pass.
            ClQty = 0
            TotQty = 0
            DbQty = 0
            TotAmt = 0
            DbAmt = 0
            ClAmt = 0
            OpAmt = 0
            OpQty = 0
            pno1 = rstt5.Fields("pno1").Value
            ' Filter narrows each period recordset to this product and moves to the first matching
            ' record. Each is grouped by pno1, so the view has one row or none, and EOF means no
            ' such movement in the period. A new filter is set on every pass, so the MoveNext
            ' calls below do not disturb the next product.
            For Each RstF As ADODB.Recordset In {RstCrB, RstRepB, RstSrB, RstPackB, RstToutB, RstCrE, RstRepE, RstSrE, RstPackE, RstToutE, RstBrk, RstDebit, RstDebit1}
                RstF.Filter = "pno1 = " & LTrim(Str(pno1))
            Next
            ' Str puts a leading space before non-negative numbers.
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, Str(rstt5.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, rstt5.Fields("pname").Value)
            ' Packing shows as pack1 X pack2, trimmed of the spaces Str adds.
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, LTrim(RTrim(Str(rstt5.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(rstt5.Fields("pack2").Value))))

            'TO FIND OLD & OPENING CREDIT
            sSQL = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            ' Opening covers documents dated strictly before cdt1, status B and E together. The
            ' cutoff is cut from cdt1's text by Mid: characters 4-5, 1-2 and 7-10 turn dd/MM/yyyy
            ' text into MM-dd-yyyy, so it assumes cdt1 renders as dd/MM/yyyy.
            rst1.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'cr return
            sSQL = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            rst2.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'salereturn
            sSQL = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            rst3.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'packreturn
            sSQL = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            ' The convert=false restriction mirrors the period pack queries.
            rst4.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'transferreturn
            sSQL = "select sum(quantity+quantityfree) as m4ss1,sum(amount) as m4ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            rst5.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            'DEBIT OLD & OPENING DEBIT
            sSQL = "select sum(quantity+quantityfree) as m13ss1,sum(amount) as m13ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & ""
            ' Earlier debits are subtracted from the opening figures below.
            rst6.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            'breakage
            sSQL = "select sum(quantity+freequantity) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#) and pno1 = " & LTrim(Str(pno1)) & ""
            ' Earlier breakage is added to the opening, valued at quantity times rate as in the
            ' period query.
            rst7.Open(sSQL, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' SUM over no rows gives NULL, so each source is skipped when the product has no
            ' earlier rows. Opening quantity is credit + replacement + sales return + pack +
            ' transfer + breakage minus debit.
            If Not IsDBNull(rst1.Fields("m4ss1").Value) Then OpQty = OpQty + rst1.Fields("m4ss1").Value
            If Not IsDBNull(rst2.Fields("m4ss1").Value) Then OpQty = OpQty + rst2.Fields("m4ss1").Value
            If Not IsDBNull(rst3.Fields("m4ss1").Value) Then OpQty = OpQty + rst3.Fields("m4ss1").Value
            If Not IsDBNull(rst4.Fields("m4ss1").Value) Then OpQty = OpQty + rst4.Fields("m4ss1").Value
            If Not IsDBNull(rst5.Fields("m4ss1").Value) Then OpQty = OpQty + rst5.Fields("m4ss1").Value
            If Not IsDBNull(rst7.Fields("m15ss1").Value) Then OpQty = OpQty + rst7.Fields("m15ss1").Value

            If Not IsDBNull(rst6.Fields("m13ss1").Value) Then OpQty = OpQty - rst6.Fields("m13ss1").Value

            ' Opening amount uses the same sources and signs; the order of the additions does not
            ' change the result.
            If Not IsDBNull(rst1.Fields("m4ss2").Value) Then OpAmt = OpAmt + rst1.Fields("m4ss2").Value
            If Not IsDBNull(rst2.Fields("m4ss2").Value) Then OpAmt = OpAmt + rst2.Fields("m4ss2").Value
            If Not IsDBNull(rst3.Fields("m4ss2").Value) Then OpAmt = OpAmt + rst3.Fields("m4ss2").Value

            If Not IsDBNull(rst6.Fields("m13ss2").Value) Then OpAmt = OpAmt - rst6.Fields("m13ss2").Value

            If Not IsDBNull(rst4.Fields("m4ss2").Value) Then OpAmt = OpAmt + rst4.Fields("m4ss2").Value
            If Not IsDBNull(rst5.Fields("m4ss2").Value) Then OpAmt = OpAmt + rst5.Fields("m4ss2").Value

            If Not IsDBNull(rst7.Fields("m15ss3").Value) Then OpAmt = OpAmt + rst7.Fields("m15ss3").Value
            ' Closing quantity and amount start from the opening balance and are moved by the
            ' period figures below.
            ClQty = ClQty + OpQty
            GOpQty = GOpQty + OpQty
            ' Whole quantities are shown as they are and fractional ones with one decimal: 8 shows
            ' as 8, 7.5 as 7.5. The same rule is used for the other quantity cells.
            If OpQty = Int(OpQty) Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, OpQty)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(OpQty, "########0.0"))
            End If
            ' Amounts are always shown with two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(OpAmt, "########0.00"))
            GOpAmt = GOpAmt + OpAmt
            ClAmt = ClAmt + OpAmt

            'credit (BR)
            ValB1 = 0
            ValB2 = 0
            ' Each of the five BR sources contributes at most one filtered row, added when
            ' present. Quantities collect in ValB1 and amounts in ValB2.
            If Not RstCrB.EOF And RstCrB.Fields("pno1").Value = pno1 Then
                ValB1 = ValB1 + RstCrB.Fields("m4ss1").Value
                ValB2 = ValB2 + RstCrB.Fields("m4ss2").Value
                RstCrB.MoveNext()
            End If

            If Not RstRepB.EOF And RstRepB.Fields("pno1").Value = pno1 Then
                ValB1 = ValB1 + RstRepB.Fields("m4ss1").Value
                ValB2 = ValB2 + RstRepB.Fields("m4ss2").Value
                RstRepB.MoveNext()
            End If

            If Not RstSrB.EOF And RstSrB.Fields("pno1").Value = pno1 Then
                ValB1 = ValB1 + RstSrB.Fields("m4ss1").Value
                ValB2 = ValB2 + RstSrB.Fields("m4ss2").Value
                RstSrB.MoveNext()
            End If

            If Not RstPackB.EOF And RstPackB.Fields("pno1").Value = pno1 Then
                ValB1 = ValB1 + RstPackB.Fields("m4ss1").Value
                ValB2 = ValB2 + RstPackB.Fields("m4ss2").Value
                RstPackB.MoveNext()
            End If

            If Not RstToutB.EOF And RstToutB.Fields("pno1").Value = pno1 Then
                ValB1 = ValB1 + RstToutB.Fields("m4ss1").Value
                ValB2 = ValB2 + RstToutB.Fields("m4ss2").Value
                RstToutB.MoveNext()
            End If

            ' Only a positive BR quantity moves the closing, period total and company figures;
            ' zero or below shows 0. Its amount is still handled in the credit amount test below.
            If ValB1 > 0 Then
                If ValB1 = Int(ValB1) Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, ValB1)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(ValB1, "########0.0"))
                End If
                ClQty = ClQty + ValB1
                TotQty = TotQty + ValB1
                GCrQtyB = GCrQtyB + ValB1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, "0")
            End If

            'credit (EX)
            ValE1 = 0
            ValE2 = 0
            ' The EX side repeats the BR logic over the E recordsets and their m404ss aliases.
            If Not RstCrE.EOF And RstCrE.Fields("pno1").Value = pno1 Then
                ValE1 = ValE1 + RstCrE.Fields("m404ss1").Value
                ValE2 = ValE2 + RstCrE.Fields("m404ss2").Value
                RstCrE.MoveNext()
            End If

            If Not RstRepE.EOF And RstRepE.Fields("pno1").Value = pno1 Then
                ValE1 = ValE1 + RstRepE.Fields("m404ss1").Value
                ValE2 = ValE2 + RstRepE.Fields("m404ss2").Value
                RstRepE.MoveNext()
            End If

            If Not RstSrE.EOF And RstSrE.Fields("pno1").Value = pno1 Then
                ValE1 = ValE1 + RstSrE.Fields("m404ss1").Value
                ValE2 = ValE2 + RstSrE.Fields("m404ss2").Value
                RstSrE.MoveNext()
            End If

            If Not RstPackE.EOF And RstPackE.Fields("pno1").Value = pno1 Then
                ValE1 = ValE1 + RstPackE.Fields("m404ss1").Value
                ValE2 = ValE2 + RstPackE.Fields("m404ss2").Value
                RstPackE.MoveNext()
            End If

            If Not RstToutE.EOF And RstToutE.Fields("pno1").Value = pno1 Then
                ValE1 = ValE1 + RstToutE.Fields("m404ss1").Value
                ValE2 = ValE2 + RstToutE.Fields("m404ss2").Value
                RstToutE.MoveNext()
            End If

            ' Same posting rule as BR: a non-positive EX quantity shows 0 and leaves the quantity
            ' totals alone.
            If ValE1 > 0 Then
                If ValE1 = Int(ValE1) Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, ValE1)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(ValE1, "########0.0"))
                End If
                ClQty = ClQty + ValE1
                TotQty = TotQty + ValE1
                GCrQtyE = GCrQtyE + ValE1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 6, "0")
            End If

            ' Credit amount is BR plus EX, posted when either part is positive. With ValB2 = 120
            ' and ValE2 = 30 the cell shows 150.00, and 150 joins the row total, company credit,
            ' company total and closing amount.
            If ValB2 > 0 Or ValE2 > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(ValB2 + ValE2, "########0.00"))
                TotAmt = TotAmt + ValB2 + ValE2
                GCrAmt = GCrAmt + ValB2 + ValE2
                GTotAmt = GTotAmt + ValB2 + ValE2
                ClAmt = ClAmt + ValB2 + ValE2
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, "0.00")
            End If

            'breakage
            ValB1 = 0
            ValE1 = 0
            ' Breakage has at most one filtered row per product. Its quantity goes to column 8 and
            ' its value to column 9.
            If RstBrk.EOF = False Then
                If RstBrk.Fields("pno1").Value = pno1 Then
                    ' Only a positive breakage quantity is shown and added to closing, period
                    ' total and company breakage; otherwise the cell shows 0.
                    If RstBrk.Fields("m15ss1").Value > 0 Then
                        If Int(RstBrk.Fields("m15ss1").Value) <> RstBrk.Fields("m15ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(RstBrk.Fields("m15ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 8, RstBrk.Fields("m15ss1").Value)
                        End If

                        ClQty = ClQty + RstBrk.Fields("m15ss1").Value
                        TotQty = TotQty + RstBrk.Fields("m15ss1").Value
                        GBrkQty = GBrkQty + RstBrk.Fields("m15ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
                    End If

                    ValB1 = RstBrk.Fields("m15ss1").Value
                    ' A positive breakage value joins the period, company and closing amounts;
                    ' fractional values get two decimals, whole ones are shown as they are.
                    If RstBrk.Fields("m15ss3").Value > 0 Then
                        If Int(RstBrk.Fields("m15ss3").Value) <> RstBrk.Fields("m15ss3").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(RstBrk.Fields("m15ss3").Value, "########0.00"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 9, RstBrk.Fields("m15ss3").Value)
                        End If

                        TotAmt = TotAmt + RstBrk.Fields("m15ss3").Value
                        GBrkAmt = GBrkAmt + RstBrk.Fields("m15ss3").Value
                        GTotAmt = GTotAmt + RstBrk.Fields("m15ss3").Value
                        ClAmt = ClAmt + RstBrk.Fields("m15ss3").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 9, "0")
                    End If
                    ValE1 = RstBrk.Fields("m15ss3").Value
                    RstBrk.MoveNext()
                Else
                    ' Products with no breakage in the period get zeros in both breakage columns.
                    myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(i, 9, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
                myform.MSHFlexGrid1.set_TextMatrix(i, 9, "0")
            End If

            ' Period inflow totals: BR credit + EX credit + breakage for quantity, credit +
            ' breakage for amount; the opening balance is not part of them.
            myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(TotQty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(TotAmt, "########0.00"))

            'debit
            ValB1 = 0
            ValE1 = 0
            ' Debit BR: a positive quantity goes to column 12 and is subtracted from closing. The
            ' amount lands in ValB1 whatever the quantity's sign.
            If RstDebit.EOF = False Then
                If RstDebit.Fields("pno1").Value = pno1 Then
                    If RstDebit.Fields("m13ss1").Value > 0 Then
                        If Int(RstDebit.Fields("m13ss1").Value) <> RstDebit.Fields("m13ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(RstDebit.Fields("m13ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 12, RstDebit.Fields("m13ss1").Value)
                        End If

                        ClQty = ClQty - RstDebit.Fields("m13ss1").Value
                        DbQty = DbQty + RstDebit.Fields("m13ss1").Value
                        GDbQtyB = GDbQtyB + RstDebit.Fields("m13ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
                    End If
                    ValB1 = RstDebit.Fields("m13ss2").Value
                    RstDebit.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
            End If

            ' Debit EX mirrors debit BR over the m4013ss aliases, putting its amount in ValE1.
            If RstDebit1.EOF = False Then
                If RstDebit1.Fields("pno1").Value = pno1 Then
                    If RstDebit1.Fields("m4013ss1").Value > 0 Then
                        If Int(RstDebit1.Fields("m4013ss1").Value) <> RstDebit1.Fields("m4013ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(RstDebit1.Fields("m4013ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 13, RstDebit1.Fields("m4013ss1").Value)
                        End If

                        ClQty = ClQty - RstDebit1.Fields("m4013ss1").Value
                        DbQty = DbQty + RstDebit1.Fields("m4013ss1").Value
                        GDbQtyE = GDbQtyE + RstDebit1.Fields("m4013ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
                    End If
                    ValE1 = RstDebit1.Fields("m4013ss2").Value
                    RstDebit1.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
            End If

            ' Debit amount is BR plus EX, posted when either is positive, and subtracted from the
            ' closing amount.
            If ValB1 > 0 Or ValE1 > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(ValB1 + ValE1, "########0.00"))
                GDbAmt = GDbAmt + ValB1 + ValE1
                DbAmt = DbAmt + ValB1 + ValE1
                ClAmt = ClAmt - ValB1 - ValE1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, "0.00")
            End If
            ' The debit-side Total Qty and Total Amt columns show this product's summed debits.
            myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(DbQty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(DbAmt, "########0.00"))
            ' These company totals are updated once per product here; company total amount was
            ' already added piece by piece in the credit and breakage steps.
            GDbQty = GDbQty + DbQty
            GTotQty = GTotQty + TotQty
            GDbTotAmt = GDbTotAmt + DbAmt
            ' Example: opening 10, credit BR 4, credit EX 2, breakage 3, debit BR 5, debit EX 1
            ' give Total Qty 9, debit total 6 and closing 10 + 9 - 6 = 13.
            myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(ClQty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(i, 18, Format(ClAmt, "########0.00"))
            GClQty = GClQty + ClQty
            GClAmt = GClAmt + ClAmt
            ' Adds the spare row for the next write before i moves on.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1

            ' LCnt counts the products in the current company block for its subtotal label.
            LCnt = LCnt + 1
            ' The seven opening recordsets are reopened on the next pass, and ADO refuses to open
            ' a Recordset that is already open, so each is closed here.
            rst1.Close()
            rst2.Close()
            rst3.Close()
            rst4.Close()
            rst5.Close()
            rst6.Close()
            rst7.Close()

            ' Company break test: this product's company name against the next one's; at the end
            ' v2 is an empty string, so a non-empty last name closes the final block.
            v1 = rstt5.Fields("COMPAN").Value

            rstt5.MoveNext()

            If rstt5.EOF Then
                v2 = ""
            Else
                v2 = rstt5.Fields("COMPAN").Value
            End If

            If v1 <> v2 Then
                ' The subtotal label carries the block's product count, which is also added to
                ' cnt1 for the grand label before LCnt restarts.
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, "Total-" & Val(LCnt))
                cnt1 = cnt1 + LCnt
                LCnt = 0

                ' Each company figure is written, added to its grand total, then zeroed, in that
                ' order; zeroing first would drop the company from the grand totals.
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(GOpQty, "########0.0"))
                TOpQty = TOpQty + GOpQty
                GOpQty = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(GOpAmt, "########0.00"))
                TOpAmt = TOpAmt + GOpAmt
                GOpAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(GCrQtyB, "########0.0"))
                TCrQtyB = TCrQtyB + GCrQtyB
                GCrQtyB = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(GCrQtyE, "########0.0"))
                TCrQtyE = TCrQtyE + GCrQtyE
                GCrQtyE = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(GCrAmt, "########0.00"))
                TCrAmt = TCrAmt + GCrAmt
                GCrAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(GBrkQty, "########0.0"))
                TBrkQty = TBrkQty + GBrkQty
                GBrkQty = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(GBrkAmt, "########0.00"))
                TBrkAmt = TBrkAmt + GBrkAmt
                GBrkAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(GTotQty, "########0.0"))
                TTotQty = TTotQty + GTotQty
                GTotQty = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(GTotAmt, "########0.00"))
                TTotAmt = TTotAmt + GTotAmt
                GTotAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(GDbQtyB, "########0.0"))
                TDbQtyB = TDbQtyB + GDbQtyB
                GDbQtyB = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(GDbQtyE, "########0.0"))
                TDbQtyE = TDbQtyE + GDbQtyE
                GDbQtyE = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(GDbAmt, "########0.00"))
                TDbAmt = TDbAmt + GDbAmt
                GDbAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(GDbQty, "########0.0"))
                TDbQty = TDbQty + GDbQty
                GDbQty = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(GDbTotAmt, "########0.00"))
                TDbTotAmt = TDbTotAmt + GDbTotAmt
                GDbTotAmt = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(GClQty, "########0.0"))
                TClQty = TClQty + GClQty
                GClQty = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, 18, Format(GClAmt, "########0.00"))
                TClAmt = TClAmt + GClAmt
                GClAmt = 0
                ' After the subtotal row, a new row holds the next company's yellow heading, taken
                ' from the product that is now current.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1

                myform.MSHFlexGrid1.set_TextMatrix(i, 1, rstt5.Fields("COMPAN").Value)
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
            End If
        Loop

        ' Before this step the grid always has one row more than i needs, so skipping a row leaves
        ' a blank line and puts the GRAND row on the grid's last row.
        i = i + 1
        ' cnt1 holds the product count summed over all companies.
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "GRAND-" & Val(cnt1))

        ' Grand figures are written from the accumulators that were fed at each company break.
        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(TOpQty, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(TOpAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(TCrQtyB, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(TCrQtyE, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(TCrAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(TBrkQty, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(TBrkAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(TTotQty, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(TTotAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(TDbQtyB, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(TDbQtyE, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(TDbAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(TDbQty, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(TDbTotAmt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(TClQty, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(i, 18, Format(TClAmt, "########0.00"))

        ' Logs the form title and at most the first 200 characters of the report heading against
        ' the operator.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' State 1 is ADO's open state, so Close is called only on a connection that actually
        ' opened.
        If db.State = 1 Then db.Close()

    End Sub

End Class
