' Builds a supplier-wise debit note register in a caller-supplied form's grid, using the party,
' product and status choices made on SK_FrmCusparty. Grid choices become delimited code lists. The
' report then runs one UNION ALL query per selected party over debit notes, adding purchase
' returns and transfer-in returns when asked. It walks the sorted rows to write a supplier
' heading, status headings, detail lines, status subtotals, a supplier total and finally a grand
' total. SqlDigitList reduces every code list that goes into a SQL IN clause to all-digit items.
' Totals are kept at status, supplier and report level, each reset at its own boundary, so rows
' must arrive ordered by status.
Partial Public Class EvneVex


   ''' <summary>
   ''' Fills myform.MSHFlexGrid1 with the register for the period cdt1 to cdt2. myform is late bound
   ''' and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. PurRet adds purchase-return lines
   ''' and tinret adds transfer-in return lines to the debit note lines. Each source is tagged in
   ''' InvNo with a prefix (DBT-, PURRET-, TINRET-), and that prefix later decides whether the
   ''' original invoice columns are filled.
   ''' </summary>
   Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
        ' Any statement that raises an error is skipped and execution continues with the next one.
        ' A failed query, a null field used in arithmetic or a missing grid cell therefore leaves
        ' the affected variable or cell as it was, and the report does not stop.
        On Error Resume Next
        Dim trow As Integer
        Dim strrep As New clsPmsErrorLog
        Dim cldb As New ADODB.Connection
        Dim rsinvg As ADODB.Recordset
        ' The connection stays open for every per-party query below. It is closed on both exits:
        ' the early return when nothing is selected, and the end of the routine.
        cldb.Open(constring)
        Dim I As Integer
        Dim j As Object
        Dim ss As String
        Dim sm, sp, st As String
        Dim totrecord As Double
        Dim k As Integer
        Dim p1 As String
        Dim p2 As String
        Dim p3 As String
        Dim p4 As String
        Dim p5 As String
        Dim p6 As String
        Dim p7 As Double
        Dim p8 As Double
        Dim pa As String
        Dim pb As String
        Dim pc As String
        Dim pj As Integer
        Dim pall As String
        Dim pall1 As String
        Dim pt As Double
        Dim tq As Double
        Dim tpq As Double
        Dim ta As Double
        Dim td, tpt As Double
        Dim typ, ttyp, invno, invdate As String
        Dim typall, cr, trin As String
        Dim tq1, ta1, ta2 As Double
        Dim t1 As String
        Dim cursupp() As String
        Dim curpro() As String
        Dim typename, ppw As String
        Dim typtot, typpq, typqf, typamt, typdiff As Double
        rsinvg = New ADODB.Recordset
        Dim typdiscount As Double

        ' trow is not assigned before this test, so it is 0 and the form is shown. The same test
        ' later decides whether the progress window opens.
        If trow = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Company Wise / Supplier Wise Debit Note Register"
        myform.Label3.Font = New Font(myform.Label3.font.name.ToString, myform.Label3.font.size, FontStyle.Bold)
        ' The heading shows the period as day/month/year, while the SQL filters below format the
        ' same dates month first.
        myform.Label3.Text = "Supplier Wise Debit Note Register (Grouped By Invoice) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            sm = "" : ss = "" : sp = "" : st = ""
            pt = 0
            ' A party row counts as selected when column 1 holds 1, and its column-3 value is
            ' appended with a colon separator. If no row is selected, the second loop takes every
            ' row, so an empty selection means all parties. The colon matters because pall1 is
            ' later split into one element per party.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If pall1 = "" Then
                        pall1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        pall1 = pall1 & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    pt = 1    'Search Party
                End If
            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If pall1 = "" Then
                        pall1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        pall1 = pall1 & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                Next

            End If
            pt = 0
            ' Same selection rule, this time collecting the column-2 values of the party grid as a
            ' quoted, comma-separated list.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If pall = "" Then
                        pall = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                    Else
                        pall = pall & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                    End If
                    pt = 1    'Search Party
                End If
            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If pall = "" Then
                        pall = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                    Else
                        pall = pall & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                    End If
                Next

            End If
            pt = 0
            ' The product grid follows the same rule: checked rows, or all rows when none is
            ' checked. Here pc gets the column-3 values unquoted.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                    If pc = "" Then
                        pc = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        pc = pc & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    pt = 1    'Search Party
                End If
            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If pc = "" Then
                        pc = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        pc = pc & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                Next
            End If
            pt = 0
            ' pb collects the product grid's column-2 values under the same rule, each wrapped in
            ' single quotes.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                    If pb = "" Then
                        pb = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2) & "'"
                    Else
                        pb = pb & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2) & "'"
                    End If
                    pt = 1    'Search Party
                End If
            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If pb = "" Then
                        pb = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2) & "'"
                    Else
                        pb = pb & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 2) & "'"
                    End If
                Next
            End If
            ' Returning here leaves the headings set but adds no rows. The connection is closed
            ' first because the close at the end of the routine is skipped.
            If pall1 = "" And pc = "" Then cldb.Close() : Exit Sub
            ' <---------------------------------------Pay Status -------------------------------->
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then

                ' Status code F comes from row 1 of MSHFlexGrid3, rows 2 and 3 give B and E, and
                ' Check1 gives P. These letters are matched against the status column of each
                ' detail table and later labelled PURCHASE RETURN, BREAKAGE, EXPIRED and PRICE
                ' DIFF.
                sm = "F"
            Else
                sm = ""
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then

                ss = "B"
            Else
                ss = ""
            End If
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then

                sp = "E"
            Else
                sp = ""
            End If
            If SK_FrmCusparty.Check1.Checked = True Then

                st = "P"
            Else
                st = ""
            End If
            ' <------------------------------------New Code---------------------------------->
            '------------------------------------------------------------
            p5 = "" : p6 = ""
            pt = 0
            ' p5 repeats the party-code collection of pall1, joined with commas instead of colons.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If p5 = "" Then
                        p5 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        p5 = p5 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    pt = 1    'Search Party
                End If

            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If p5 = "" Then
                        p5 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        p5 = p5 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                Next
            End If
            pt = 0
            ' p6 is the product list used in every query's pno1 filter. It is comma-joined and
            ' passed through SqlDigitList.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                    If p6 = "" Then
                        p6 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        p6 = p6 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    pt = 1    'Search Party
                End If
            Next
            If pt = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If p6 = "" Then
                        p6 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        p6 = p6 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                Next
            End If
            ' typall becomes the quoted list for the status IN clause. Price difference (P) is
            ' exclusive: when Check1 is on, typall is just 'P' and any F, B or E choice is
            ' ignored. Example: F and E ticked with Check1 off gives 'F','E'. With nothing chosen,
            ' typall stays empty and the queries fall back to every status except P.
            typall = ""
            If st <> "" Then
                typall = "'" & st & "'"
            Else
                typall = ""
                If sm <> "" Then
                    If typall = "" Then
                        typall = "'" & sm & "'"
                    Else
                        typall = typall & "," & "'" & sm & "'"
                    End If
                End If
                If ss <> "" Then
                    If typall = "" Then
                        typall = "'" & ss & "'"
                    Else
                        typall = typall & "," & "'" & ss & "'"
                    End If
                End If
                If sp <> "" Then
                    If typall = "" Then
                        typall = "'" & sp & "'"
                    Else
                        typall = typall & "," & "'" & sp & "'"
                    End If
                End If
            End If
            With .MSHFlexGrid1
                '----------------------------2
                .set_Cols(15)
                .Rows = 2
                .set_TextMatrix(0, 0, "PRODUCT NAME")
                .set_ColWidth(0, "3500")
                ' Text columns get alignment code 1 and the numeric columns 5 to 12 get code 7,
                ' applied to both the scrolling and the fixed cells.
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)
                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)
                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)
                .set_TextMatrix(0, 3, "NO")
                .set_ColWidth(3, "1500")
                .set_ColAlignment(3, 1)
                .set_ColAlignmentfixed(3, 1)
                .set_TextMatrix(0, 4, "DATE")
                .set_ColWidth(4, "1100")
                .set_ColAlignment(4, 1)
                .set_ColAlignmentfixed(4, 1)
                .set_TextMatrix(0, 5, "QTY")
                .set_ColWidth(5, "1000")
                .set_ColAlignment(5, 7)
                .set_ColAlignmentfixed(5, 7)
                .set_TextMatrix(0, 6, "FREE")
                .set_ColWidth(6, "1000")
                .set_ColAlignment(6, 7)
                .set_ColAlignmentfixed(6, 7)

                .set_TextMatrix(0, 7, "AMT")
                .set_ColWidth(7, "1500")
                .set_ColAlignment(7, 7)
                .set_ColAlignmentfixed(7, 7)
                .set_TextMatrix(0, 8, "MRP")
                .set_ColWidth(8, "1500")
                .set_ColAlignment(8, 7)
                .set_ColAlignmentfixed(8, 7)
                .set_TextMatrix(0, 9, "RATE-1")
                .set_ColWidth(9, "1500")
                .set_ColAlignment(9, 7)
                .set_ColAlignmentfixed(9, 7)
                .set_TextMatrix(0, 10, "RATE-2")
                .set_ColWidth(10, "1500")
                .set_ColAlignment(10, 7)
                .set_ColAlignmentfixed(10, 7)
                .set_TextMatrix(0, 11, "TAX")
                .set_ColWidth(11, "1200")
                .set_ColAlignment(11, 7)
                .set_ColAlignmentfixed(11, 7)
                .set_TextMatrix(0, 12, "AMT DIFF")
                .set_ColWidth(12, "1500")
                .set_ColAlignment(12, 7)
                .set_ColAlignmentfixed(12, 7)
                .set_TextMatrix(0, 13, "INV NO")
                .set_ColWidth(13, "1800")
                .set_ColAlignment(13, 1)
                .set_ColAlignmentfixed(13, 1)
                .set_TextMatrix(0, 14, "INV DATE")
                .set_ColWidth(14, "1300")
                .set_ColAlignment(14, 1)
                .set_ColAlignmentfixed(14, 1)
                p1 = ""
                ' curpro holds one party code per element. The report loops over it so that each
                ' party gets its own query and its own block of rows.
                curpro = Split(pall1, ":")
                cursupp = Split(pall, ":")
                ' Supplier-level totals (p7 quantity, p8 free, ta1 amount, td tax, ta rate
                ' difference) start at zero and are reset after each supplier's total row. The
                ' report-wide totals tq, tpq, tpt, tq1 and ta2 rely on their default of zero and
                ' are never reset.
                p7 = 0 : p8 = 0 : ta1 = 0 : ta = 0 : td = 0
                ' The progress window handle pj is closed by pmsCloseProcess once the grid is
                ' filled.
                If trow = 0 Then
                    ppw = "Product Wise / Supplier Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    pj = pmsSetProcess("Please Wait !!! Preparing Report.....", ppw)
                End If
                For I = LBound(curpro) To UBound(curpro)

                    ' Three WHERE clauses share the same period, party and product filters, one
                    ' per source table. Debit notes are filtered by creditdate, purchase returns
                    ' by the purchase sdate and transfer-in returns by the transfer sdate. Each
                    ' clause filters status on its own detail table.
                    If typall <> "" Then
                        ' Date literals use #MM/dd/yyyy# because the SQL date literal is read
                        ' month first, whatever the display format. SqlDigitList keeps only
                        ' all-digit items, so curpro(I) and p6 enter the IN lists as bare numbers.
                        p3 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & SqlDigitList(curpro(I)) & ") and debitdetail.pno1 in (" & SqlDigitList(p6) & ") AND debitdetail.status in (" & typall & ")"
                        cr = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & SqlDigitList(curpro(I)) & ") and purreturndetail.pno1 in (" & SqlDigitList(p6) & ") AND purreturndetail.status in (" & typall & ")"
                        trin = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & SqlDigitList(curpro(I)) & ") and tinreturndetail.pno1 in (" & SqlDigitList(p6) & ") AND tinreturndetail.status in (" & typall & ")"
                    Else
                        ' With no status chosen, every line except price differences is selected.
                        p3 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & SqlDigitList(curpro(I)) & ") and debitdetail.pno1 in (" & SqlDigitList(p6) & ") AND debitdetail.status <>'P'"
                        cr = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & SqlDigitList(curpro(I)) & ") and purreturndetail.pno1 in (" & SqlDigitList(p6) & ") AND purreturndetail.status <>'P'"
                        trin = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & SqlDigitList(curpro(I)) & ") and tinreturndetail.pno1 in (" & SqlDigitList(p6) & ") AND tinreturndetail.status <>'P'"

                    End If
                    ' Debit note lines: the right join with product keeps detail lines that have
                    ' no matching product, and party is left-joined so a missing party does not
                    ' drop the line. INo and IDate carry the debit note's own number and date.
                    p1 = "SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " & _
            " 'DBT-' + debitdetail.creditno AS InvNo, debit.creditdate AS InvDate, debitdetail.quantity, " & _
            " debitdetail.status, debitdetail.mrp, debitdetail.rate1, debitdetail.rate2, debitdetail.taxamount, " & _
            " debitdetail.amount, debitdetail.discount, debitdetail.discountper , debitdetail.quantityfree, debit.CreditNo as INo, debit.creditdate as IDate" & _
             " FROM ((debit LEFT OUTER JOIN party ON debit.pcode = party.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) ON " & _
            " debit.creditno = debitdetail.creditno) " & p3
                    ' pa and p2 are cleared first so that each party's query contains a union part
                    ' only when its flag is set.
                    pa = "" : p2 = ""
                    If PurRet = True Then
                        ' Purchase-return lines are linked to their purchase through Purchase.sno
                        ' = PurReturnDetail.creditno. INo and IDate take the purchase invoice
                        ' number and date, which later fill columns 13 and 14.
                        pa = " Union ALL SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " & _
                    " 'PURRET-' + PurReturnDetail.creditno AS InvNo, Purchase.sdate AS InvDate, " & _
                    " PurReturnDetail.quantity, " & _
                    " PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2," & _
                    " PurReturnDetail.taxamount, " & _
                    " PurReturnDetail.amount, PurReturnDetail.discount, PurReturnDetail.discountper ," & _
                    " PurReturnDetail.quantityfree, purchase.invno as INo, purchase.invdate as IDate " & _
                    " FROM ((Purchase LEFT OUTER JOIN party ON Purchase.pcode = party.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) ON " & _
                   " Purchase.sno = PurReturnDetail.creditno) " & cr
                    End If
                    If tinret = True Then
                        ' Transfer-in return lines are linked through TransferIn.sno =
                        ' TinReturnDetail.creditno. INo and IDate take the transfer's invoice
                        ' number and date. The leading space comes from the blank that joins the
                        ' parts in p4.
                        p2 = "Union ALL SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " & _
                        " 'TINRET-' + TinReturnDetail.creditno AS InvNo, TransferIn.sdate AS InvDate, " & _
                        " TinReturnDetail.quantity, " & _
                        " TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2," & _
                        " TinReturnDetail.taxamount, " & _
                        " TinReturnDetail.amount, TinReturnDetail.discount, TinReturnDetail.discountper ," & _
                        " TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate FROM ((TransferIn LEFT OUTER JOIN party ON TransferIn.pcode = party.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) ON " & _
                    " TransferIn.sno = TinReturnDetail.creditno) " & trin
                    End If

                    p4 = ""
                    ' Wrapping the union in an outer SELECT lets one ORDER BY cover all sources.
                    ' Sorting by status first is required: the row loop starts a new status group
                    ' whenever the status changes, so unsorted rows would split one status into
                    ' several groups.
                    p4 = "Select batchno, SuppName, pno, ProductName,InvNo,InvDate,quantity,status,mrp,rate1,rate2, taxamount,amount,discount,discountper,quantityfree, " & _
                       "INo, Idate from (" & p1 & " " & pa & " " & p2 & ") order by status, InvNo, InvDate"
                    ' The recordset variable is reused for each party, so the previous one is
                    ' closed and replaced before the next query.
                    If rsinvg.State = 1 Then rsinvg.Close()
                    rsinvg = Nothing
                    rsinvg = New ADODB.Recordset
                    ' A static cursor is used because RecordCount is read below, and with a static
                    ' cursor ADO reports the actual row count.
                    rsinvg.Open(p4, cldb, ADODB.CursorTypeEnum.adOpenStatic)
                    ' Status-group totals start from zero for each party.
                    typpq = 0 : typqf = 0 : typamt = 0 : typdiff = 0 : typtot = 0
                    ' Parties with no matching lines add nothing to the grid and are not counted
                    ' in k, the supplier count shown in the grand total.
                    If rsinvg.State = 1 AndAlso rsinvg.RecordCount > 0 Then
                        k = k + 1
                        .Rows = .Rows + 1
                        ' The supplier heading takes SuppName from the first row. Every row of
                        ' this query shares one party code.
                        .set_TextMatrix(.Rows - 1, 0, rsinvg("SuppName").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        ' An empty typ forces the first row to open a status group without writing
                        ' a subtotal, since totrecord is 0.
                        typename = "" : ttyp = "" : totrecord = 0 : typ = "" : invno = "" : invdate = "" : t1 = ""
                        Do While Not rsinvg.EOF
                            ' A new status group starts on the first row or when the status
                            ' changes. The previous group's subtotal is written first, still
                            ' labelled with the old ttyp because ttyp is only updated afterwards.
                            ' A group with a single line gets no subtotal row.
                            If typ = "" Or typ <> rsinvg("status").Value Then

                                If totrecord > 1 Then

                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & ttyp & " : " & totrecord)
                                    .set_TextMatrix(.Rows - 1, 5, typpq)
                                    .set_TextMatrix(.Rows - 1, 6, typqf)
                                    .set_TextMatrix(.Rows - 1, 7, Format(typamt, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, Format(typtot, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 12, Format(typdiff, "#0.00"))
                                    .Row = .Rows - 1
                                    .Col = 0
                                    .CellFontItalic = True
                                End If
                                ' Status letters map to headings. A letter other than E, B, F or P
                                ' keeps the previous ttyp text.
                                typename = rsinvg("Status").Value
                                If typename = "E" Then
                                    ttyp = "EXPIRED"
                                End If
                                If typename = "B" Then
                                    ttyp = "BREAKAGE"
                                End If
                                If typename = "F" Then
                                    ttyp = "PURCHASE RETURN"
                                End If
                                If typename = "P" Then
                                    ttyp = "PRICE DIFF."
                                End If
                                totrecord = 0
                                typpq = 0
                                typqf = 0
                                typamt = 0
                                typdiff = 0
                                typtot = 0
                                invno = ""
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, ttyp)
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                                typ = rsinvg("status").Value
                            End If
                            ' Each line adds its quantity, free quantity, amount and tax at three
                            ' levels at once: the status group (typ*), the supplier (p7, p8, ta1,
                            ' td) and the report (tq, tpq, tpt, tq1).
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsinvg("ProductName").Value)
                            .set_TextMatrix(.Rows - 1, 1, rsinvg("pno").Value)
                            .set_TextMatrix(.Rows - 1, 2, rsinvg("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, rsinvg("InvNo").Value)
                            invno = rsinvg("InvNo").Value
                            .set_TextMatrix(.Rows - 1, 4, Format(rsinvg("InvDate").Value, "dd/MM/yy"))

                            invdate = rsinvg("InvDate").Value
                            ' IIf evaluates both branches. Zero or negative values show as blank
                            ' cells but are still added to the totals.
                            .set_TextMatrix(.Rows - 1, 5, IIf(rsinvg("quantity").Value > 0, rsinvg("quantity").Value, ""))
                            typpq = typpq + rsinvg("quantity").Value
                            p7 = p7 + rsinvg("quantity").Value
                            tq = tq + rsinvg("quantity").Value
                            .set_TextMatrix(.Rows - 1, 6, IIf(rsinvg("quantityfree").Value > 0, rsinvg("quantityfree").Value, ""))
                            typqf = typqf + rsinvg("quantityfree").Value
                            p8 = p8 + rsinvg("quantityfree").Value
                            tpq = tpq + rsinvg("quantityfree").Value
                            .set_TextMatrix(.Rows - 1, 7, IIf(rsinvg("amount").Value > 0, Format(rsinvg("amount").Value, "#0.00"), ""))
                            typamt = typamt + rsinvg("amount").Value
                            ta1 = ta1 + rsinvg("amount").Value
                            tpt = tpt + rsinvg("amount").Value
                            .set_TextMatrix(.Rows - 1, 8, IIf(rsinvg("mrp").Value > 0, Format(rsinvg("mrp").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 9, IIf(rsinvg("rate1").Value > 0, Format(rsinvg("rate1").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 10, IIf(rsinvg("rate2").Value > 0, Format(rsinvg("rate2").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, IIf(rsinvg("taxamount").Value > 0, Format(rsinvg("taxamount").Value, "#0.00"), ""))
                            typtot = typtot + rsinvg("taxamount").Value
                            td = td + rsinvg("taxamount").Value
                            tq1 = tq1 + rsinvg("taxamount").Value
                            ' The rate difference is computed only when rate2 is positive, as
                            ' (rate1 × quantity) − (rate2 × quantity). Example: rate1 12.50, rate2
                            ' 11.00 and quantity 4 give 50.00 − 44.00 = 6.00. That value is shown
                            ' in column 12 and added to the group, supplier and report totals.
                            If rsinvg("rate2").Value > 0 Then
                                typdiscount = 0
                                typdiscount = (rsinvg("rate1").Value * rsinvg("quantity").Value) - (rsinvg("rate2").Value * rsinvg("quantity").Value)
                                .set_TextMatrix(.Rows - 1, 12, Format(typdiscount, "#0.00"))
                                typdiff = typdiff + typdiscount
                                ta = ta + typdiscount
                                ta2 = ta2 + typdiscount
                            End If
                            ' Only return lines get an original invoice. For them the first six
                            ' characters of InvNo are PURRET or TINRET, while DBT- lines leave
                            ' columns 13 and 14 blank.
                            If Left(rsinvg("Invno").Value, 6) = "PURRET" Or Left(rsinvg("Invno").Value, 6) = "TINRET" Then
                                .set_TextMatrix(.Rows - 1, 13, rsinvg("INo").Value)
                                .set_TextMatrix(.Rows - 1, 14, Format(rsinvg("IDate").Value, "dd/MM/yy"))
                            End If
                            ' totrecord counts the lines in the current status group and decides
                            ' whether a subtotal row is written.
                            totrecord = totrecord + 1
                            rsinvg.MoveNext()
                        Loop
                        ' After the last row, the final status group's subtotal is written under
                        ' the same more-than-one-line rule. Here a zero free quantity, amount or
                        ' rate difference shows as blank.
                        If totrecord > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & ttyp & " : " & totrecord)
                            .set_TextMatrix(.Rows - 1, 5, typpq)
                            .set_TextMatrix(.Rows - 1, 6, IIf(typqf > 0, CStr(typqf), ""))
                            .set_TextMatrix(.Rows - 1, 7, IIf(typamt > 0, Format(typamt, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, Format(typtot, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 12, IIf(typdiff > 0, Format(typdiff, "#0.00"), ""))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True
                            invno = ""
                        End If
                        .Rows = .Rows + 1
                        ' The supplier total counts every line returned for this party, across all
                        ' statuses and sources.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & rsinvg.RecordCount)
                        ' MyForm is the same object as myform, so these lines address the grid of
                        ' the enclosing With block. Each Cell property applies to the current Row
                        ' and Col, which is why both are set before every bold call.
                        MyForm.MSHFlexGrid1.Row = .Rows - 1

                        MyForm.MSHFlexGrid1.Col = 5
                        MyForm.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 5, p7)
                        MyForm.MSHFlexGrid1.Row = .Rows - 1

                        MyForm.MSHFlexGrid1.Col = 6
                        MyForm.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 6, p8)
                        MyForm.MSHFlexGrid1.Row = .Rows - 1

                        MyForm.MSHFlexGrid1.Col = 7
                        MyForm.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 7, Format(ta1, "#0.00"))
                        MyForm.MSHFlexGrid1.Row = .Rows - 1

                        MyForm.MSHFlexGrid1.Col = 11
                        MyForm.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 11, Format(td, "#0.00"))
                        MyForm.MSHFlexGrid1.Row = .Rows - 1

                        MyForm.MSHFlexGrid1.Col = 12
                        MyForm.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 12, IIf(ta > 0, Format(ta, "#0.00"), ""))
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontBold = True
                        ' Supplier totals are cleared and typ emptied so the next party starts
                        ' with a fresh status group.
                        p7 = 0 : p8 = 0 : ta1 = 0 : ta = 0 : td = 0
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        typ = ""
                    End If
                Next
                ' Closes the recordset left by the last party before the grand total is written.
                If IsNothing(rsinvg) <> True Then
                    If rsinvg.State = 1 Then
                        rsinvg.Close()
                    End If
                    rsinvg = Nothing
                End If

                If I > 0 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & k)

                    .set_TextMatrix(.Rows - 2, 5, tq)
                    .set_TextMatrix(.Rows - 2, 6, tpq)
                    .set_TextMatrix(.Rows - 2, 7, Format(tpt, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 11, Format(tq1, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 12, Format(ta2, "#0.00"))

                    .Row = .Rows - 2
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                    .Col = 5
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 6
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 7
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 11
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 12
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                End If
                ' Only row 0 is fixed, and the selection moves to row 2, the first data row.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
            End With

            ' The user log records the form title and at most the first 200 characters of the
            ' heading.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(pj)
        End With
        '======================================================================

        cldb.Close()
        rsinvg = Nothing
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' SqlDigitList trims each comma-separated item and keeps only those made entirely of digits.
    ''' Example: " 12, 3a, ,45" gives "12,45". Empty input, or input with no such item, returns "".
    ''' </summary>
    Private Function SqlDigitList(ByVal list As String) As String
        Dim part As String
        Dim item As String
        Dim result As String = ""
        ' Kept items are rejoined with commas, so an all-digit list comes back unchanged apart
        ' from trimmed spaces.
        For Each part In Split(list, ",")
            item = Trim(part)
            ' The pattern "*[!0-9]*" matches any text containing a non-digit, so its negation
            ' keeps digit-only items. The separate empty check is needed because an empty string
            ' does not match the pattern and would otherwise pass.
            If item <> "" AndAlso Not item Like "*[!0-9]*" Then
                If result = "" Then
                    result = item
                Else
                    result = result & "," & item
                End If
            End If
        Next
        Return result
    End Function
End Class
