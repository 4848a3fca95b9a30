' Builds a debit note register in the caller's grid, one block per supplier, from the rows chosen
' on the party selection form (SK_FrmCusparty). The selection grids and ticks on that form are
' first turned into supplier codes, product keys and a status filter. A query is then run for each
' supplier code over the shared connection, always reading debit notes and adding purchase returns
' and transfer-in returns when PurRet or tinret is set. The rows are grouped by status, with a
' subtotal per group, a company total per supplier and a grand total across all suppliers. The
' date range comes from cdt1 and cdt2, which are not set here and must hold the range before the
' call.
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311_G140318(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
        ' Any failing statement is skipped and the next one runs. A query that fails to open
        ' leaves rs1 closed, and the later State checks then skip that supplier's block instead of
        ' stopping the report.
        On Error Resume Next
        ' These are late-bound Objects: ch is a "something ticked" flag, i counts suppliers that
        ' returned rows, and j and cs1 later hold WHERE clauses for the transfer-in and
        ' purchase-return queries.
        Dim k, i, j, ch, cs1 As Object
        Dim rs As New ADODB.Connection
        rs.Open(constring)
        With myform
            ' Clears the target grid so rows from an earlier run never mix with this report.
            .mshflexgrid1.rows = 0
            .mshflexgrid1.set_cols(0)
            Dim PCodestr As String = ""
            Dim PCodestr1 As String = ""

            Dim PNameStr As String = ""
            Dim PNameStr1 As String = ""

            Dim PStatusstr As String = ""
            Dim PStatusstr1 As String = ""

            ch = 0

            ' Collects column 3 (the code) of every row whose column 1 is ticked (value 1). The
            ' codes are joined with ":" because they are split again later and queried one at a
            ' time. For example, ticked codes 12 and 40 give "12:40", which means two supplier
            ' blocks.
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 1) = 1 Then
                    If PCodestr = "" Then
                        PCodestr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    Else
                        PCodestr = PCodestr & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    End If
                    ch = 1
                End If
            Next

            ' If no row was ticked, every row is taken, so an empty selection means all suppliers.
            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If PCodestr = "" Then
                        PCodestr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    Else
                        PCodestr = PCodestr & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    End If
                Next
            End If

            ch = 0

            ' Names are quoted and comma-joined, e.g. 'ABC','XYZ', using the same ticked-or-all
            ' rule as the codes.
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 1) = 1 Then
                    If PNameStr = "" Then
                        PNameStr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"
                    Else
                        PNameStr = PNameStr & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"
                    End If
                    ch = 1
                End If
            Next

            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If PNameStr = "" Then
                        PNameStr = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"
                    Else
                        PNameStr = PNameStr & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 2) & "'"
                    End If
                Next
            End If

            ch = 0

            ' Column 3 of MSHFlexGrid2 holds the values matched against pno1 in the detail tables.
            ' They are comma-joined so the whole list fits into a single IN clause.
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                    If PCodestr1 = "" Then
                        PCodestr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        PCodestr1 = PCodestr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                    ch = 1
                End If
            Next

            ' Again, no ticks means every product row is included.
            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If PCodestr1 = "" Then
                        PCodestr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        PCodestr1 = PCodestr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                Next
            End If

            ch = 0

            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                    If PNameStr1 = "" Then
                        PNameStr1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    Else
                        PNameStr1 = PNameStr1 & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    End If
                    ch = 1
                End If
            Next

            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If PNameStr1 = "" Then
                        PNameStr1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    Else
                        PNameStr1 = PNameStr1 & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2) & "'"
                    End If
                Next
            End If

            ' Both lists stay empty only when no row supplied a non-empty code. The connection is
            ' closed here because Exit Sub skips the close at the end.
            If (PCodestr = "" And PCodestr1 = "") Then
                If rs.State = 1 Then rs.Close()
                Exit Sub
            End If

            ' Rows 1 to 3 of MSHFlexGrid3 are status ticks for F, B and E. Check1 selects P, which
            ' is handled separately below.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                PStatusstr = "F"
            Else
                PStatusstr = ""
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                PStatusstr1 = "B"
            Else
                PStatusstr1 = ""
            End If
            Dim PStatusstr2 As String = ""
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                PStatusstr2 = "E"
            Else
                PStatusstr2 = ""
            End If

            Dim PStatusstr3 As String = ""
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                PStatusstr3 = "P"
            Else
                PStatusstr3 = ""
            End If

            Dim PNostr As String = ""
            Dim PNostr1 As String = ""

            ch = 0

            ' Builds the same selection as PCodestr from MSHFlexGrid1 column 3, but joined with
            ' commas instead of colons.
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 1) = 1 Then
                    If PNostr = "" Then
                        PNostr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    Else
                        PNostr = PNostr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    End If
                    ch = 1
                End If
            Next

            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If PNostr = "" Then
                        PNostr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    Else
                        PNostr = PNostr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(k, 3)
                    End If
                Next
            End If

            ch = 0

            ' Same comma join over MSHFlexGrid2 column 3, built the same way as PCodestr1.
            For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                    If PNostr1 = "" Then
                        PNostr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        PNostr1 = PNostr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                    ch = 1
                End If
            Next

            If ch = 0 Then
                For k = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.rows - 1
                    If PNostr1 = "" Then
                        PNostr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        PNostr1 = PNostr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                Next
            End If
            ' A ticked P overrides the others, so the filter becomes 'P' alone. Otherwise the
            ' ticked F, B and E are quoted and comma-joined; F and E ticked gives 'F','E'. With
            ' nothing ticked the list stays empty, and the queries then exclude P instead.
            Dim PStatusstrall As String = ""
            If PStatusstr3 <> "" Then
                PStatusstrall = "'" & PStatusstr3 & "'"
            Else
                PStatusstrall = ""
                If PStatusstr <> "" Then
                    If PStatusstrall = "" Then
                        PStatusstrall = "'" & PStatusstr & "'"
                    Else
                        PStatusstrall = PStatusstrall & ",'" & PStatusstr & "'"
                    End If
                End If
                If PStatusstr1 <> "" Then
                    If PStatusstrall = "" Then
                        PStatusstrall = "'" & PStatusstr1 & "'"
                    Else
                        PStatusstrall = PStatusstrall & ",'" & PStatusstr1 & "'"
                    End If
                End If
                If PStatusstr2 <> "" Then
                    If PStatusstrall = "" Then
                        PStatusstrall = "'" & PStatusstr2 & "'"
                    Else
                        PStatusstrall = PStatusstrall & ",'" & PStatusstr2 & "'"
                    End If
                End If
            End If

            ' Sets up 15 columns. The text columns use alignment 1, and the quantity and money
            ' columns use alignment 7.
            With .MSHFlexGrid1
                .set_Cols(3 * 5)
                ' Row 0 is the header. Row 1 is left blank, and every report line is appended
                ' after it by growing Rows.
                .Rows = 2
                .set_TextMatrix(0, 0, "PRODUCT")
                .set_ColWidth(0, "3500")
                .set_ColAlignment(0, 1)
                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_TextMatrix(0, 2, "BATCHNO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_TextMatrix(0, 3, "NO")
                .set_ColWidth(3, "1800")
                .set_ColAlignment(3, 1)
                .set_TextMatrix(0, 4, "DATE")
                .set_ColWidth(4, "1100")
                .set_ColAlignment(4, 1)
                .set_TextMatrix(0, 5, "QTY")
                .set_ColWidth(5, "1000")
                .set_ColAlignment(5, 7)
                .set_TextMatrix(0, 6, "FREE")
                .set_ColWidth(6, "1000")
                .set_ColAlignment(6, 7)
                .set_TextMatrix(0, 7, "AMOUNT")
                .set_ColWidth(7, "1500")
                .set_ColAlignment(7, 7)
                .set_TextMatrix(0, 8, "MRP")
                .set_ColWidth(8, "1500")
                .set_ColAlignment(8, 7)
                .set_TextMatrix(0, 9, "RATE-1")
                .set_ColWidth(9, "1500")
                .set_ColAlignment(9, 7)
                .set_TextMatrix(0, 10, "RATE-2")
                .set_ColWidth(10, "1500")
                .set_ColAlignment(10, 7)
                .set_TextMatrix(0, 11, "TAX")
                .set_ColWidth(11, "1200")
                .set_ColAlignment(11, 7)
                .set_TextMatrix(0, 12, "AMT DIFF")
                .set_ColWidth(12, "1500")
                .set_ColAlignment(12, 7)
                .set_TextMatrix(0, 13, "INV NO")
                .set_ColWidth(13, "1800")
                .set_ColAlignment(13, 1)
                .set_TextMatrix(0, 14, "INV DATE")
                .set_ColWidth(14, "1300")
                .set_ColAlignment(14, 1)

                Dim str11 As String = ""
                Dim str As String
                ' Each supplier code becomes its own element, so each pass of the loop below
                ' queries one supplier.
                Dim pcodes() As String = Split(PCodestr, ":")
                Dim PNames() As String = Split(PNameStr, ":")
                Dim cm As Integer = 0
                ' Totals are kept at three levels. The group level is k1, k2, Descrs, descrs1 and
                ' descrs2, reset on each status change. The supplier level is ncopies, nfree,
                ' ncopies1, ncopies2 and nfree1, reset after each company total. The grand level
                ' is nscheme1, nfree2, ncopies3, ncopies4 and ncopies5, which are never reset.
                Dim ncopies As Long = 0
                Dim nfree As Long = 0
                Dim ncopies1 As Double = 0
                Dim nfree1 As Double = 0
                Dim ncopies2 As Double = 0
                Dim nscheme1, nfree2 As Long
                Dim ncopies3, ncopies4, ncopies5 As Double
                ' One query and one block of grid rows per supplier code.
                For cm = LBound(pcodes) To UBound(pcodes)
                    ' The three WHERE clauses share the same date range, supplier code, product
                    ' list and status rule. They differ only in which header and detail tables
                    ' they name.
                    If PStatusstrall <> "" Then
                        ' Dates are written as MM/dd/yyyy between # marks, the date literal form
                        ' this query text relies on. The single code pcodes(cm) is placed inside
                        ' IN (...).
                        str = " where debit.creditdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & pcodes(cm) & ") and debitdetail.pno1 in (" & PNostr1 & ") AND debitdetail.status in (" & PStatusstrall & ")"
                        cs1 = " where purchase.sdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & pcodes(cm) & ") and purreturndetail.pno1 in (" & PNostr1 & ") AND purreturndetail.status in (" & PStatusstrall & ")"
                        j = " where transferin.sdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & pcodes(cm) & ") and tinreturndetail.pno1 in (" & PNostr1 & ") AND tinreturndetail.status in (" & PStatusstrall & ")"
                    Else
                        str = " where debit.creditdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & pcodes(cm) & ") and debitdetail.pno1 in (" & PNostr1 & ") AND debitdetail.status <>'P'"
                        cs1 = " where purchase.sdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & pcodes(cm) & ") and purreturndetail.pno1 in (" & PNostr1 & ") AND purreturndetail.status <>'P'"
                        j = " where transferin.sdate between #" & VB.Format(cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & pcodes(cm) & ") and tinreturndetail.pno1 in (" & PNostr1 & ") AND tinreturndetail.status <>'P'"
                    End If

                    ' Debit note lines. InvNo gets a 'DBT-' prefix so rows stay tellable apart
                    ' after the union. Product is right-joined to the detail, so detail lines are
                    ' kept even without a matching product, and party is left-joined for the
                    ' supplier name.
                    str11 = "SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                    & " 'DBT-' + debitdetail.creditno AS InvNo, debit.creditdate AS InvDate, debitdetail.quantity, " _
                    & " debitdetail.status, debitdetail.mrp, debitdetail.rate1, debitdetail.rate2, debitdetail.taxamount, " _
                    & " debitdetail.amount, debitdetail.discount, debitdetail.discountper , debitdetail.quantityfree, debit.CreditNo as INo, debit.creditdate as IDate" _
                    & " FROM ((debit LEFT OUTER JOIN party ON debit.pcode = party.pcode) LEFT OUTER JOIN" _
                    & " (product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) ON " _
                    & " debit.creditno = debitdetail.creditno) " & str & ""

                    Dim str111 As String = ""
                    Dim str1111 As String = ""

                    ' Purchase returns are added only when PurRet is set. UNION ALL keeps rows that
                    ' are identical in every selected column.
                    If PurRet = True Then
                        str111 = " Union ALL SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                        & " 'PURRET-' + PurReturnDetail.creditno AS InvNo, Purchase.sdate AS InvDate, " _
                        & " PurReturnDetail.quantity, " _
                        & " PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2, PurReturnDetail.taxamount, " _
                        & " PurReturnDetail.amount, PurReturnDetail.discount, PurReturnDetail.discountper , PurReturnDetail.quantityfree, purchase.invno as INo, purchase.invdate as IDate " _
                        & " FROM ((Purchase LEFT OUTER JOIN party ON Purchase.pcode = party.pcode) LEFT OUTER JOIN" _
                        & " (product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) ON " _
                        & " Purchase.sno = PurReturnDetail.creditno) " & cs1 & ""
                    End If
                    ' Transfer-in return lines are added only when tinret is set. They are tagged
                    ' 'TINRET-' and carry the transfer-in's own invoice number and date as INo and
                    ' IDate.
                    If tinret = True Then
                        str1111 = "Union ALL SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                        & " 'TINRET-' + TinReturnDetail.creditno AS InvNo, TransferIn.sdate AS InvDate, " _
                        & " TinReturnDetail.quantity, " _
                        & " TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2, TinReturnDetail.taxamount, " _
                        & " TinReturnDetail.amount, TinReturnDetail.discount, TinReturnDetail.discountper , TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate" _
                        & " FROM ((TransferIn LEFT OUTER JOIN party ON TransferIn.pcode = party.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) ON  TransferIn.sno = TinReturnDetail.creditno) " & j & ""
                    End If

                    Dim str1 As String = ""
                    ' The union is wrapped as a derived table so a single ORDER BY covers all
                    ' three sources. Sorting by status first is required, because the loop below
                    ' opens a new group whenever status changes. Without it, the same heading
                    ' could appear several times.
                    str1 = "Select batchno, SuppName, pno, ProductName,InvNo,InvDate,quantity,status,mrp,rate1,rate2, taxamount,amount,discount,discountper,quantityfree, INo, Idate from (" & str11 & " " & str111 & " " & str1111 & ") order by status, InvNo, InvDate"

                    Dim rs1 As New ADODB.Recordset
                    If rs1.State = 1 Then rs1.Close()
                    ' A static cursor is used so that RecordCount holds the real row count, which
                    ' the check below and the company total line depend on.
                    rs1.Open(str1, rs, ADODB.CursorTypeEnum.adOpenStatic)

                    Dim nb As String
                    Dim np As String
                    Dim SN As Long
                    Dim k1 As Long = 0
                    Dim k2 As Long = 0
                    Dim Descrs As Double = 0
                    Dim descrs1 As Double = 0
                    Dim descrs2 As Double = 0


                    ' A supplier with no rows produces no lines at all and does not count toward
                    ' i.
                    If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
                        i = i + 1
                        .Rows = .Rows + 1
                        ' The supplier heading takes SuppName from the first row. All rows share
                        ' the one pcode, so they share the same party.
                        .set_TextMatrix(.Rows - 1, 0, rs1!SuppName)

                        .Row = .Rows - 1
                        .col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        ch = 0
                        str = ""
                        str1 = ""
                        SN = 0
                        nb = ""
                        np = ""
                        Dim m3 As String = ""
                        Dim no As String = ""
                        Dim idt As String = ""
                        Dim id As String = ""
                        Dim ino As String = ""
                        Do While Not rs1.EOF

                            ' A group break occurs on the first row (nb is still empty) or
                            ' whenever status differs from the previous row.
                            If nb = "" Or nb <> rs1!status Then
                                ' The previous group's subtotal is written only when it had more
                                ' than one line. A single-line group gets no total row. This
                                ' subtotal prints zeros as they are, unlike the final one after
                                ' the loop.
                                If SN > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & str1 & " : " & SN)
                                    .set_TextMatrix(.Rows - 1, 5, k1)
                                    .set_TextMatrix(.Rows - 1, 6, k2)
                                    .set_TextMatrix(.Rows - 1, 7, VB.Format(Descrs, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, VB.Format(descrs1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 12, VB.Format(descrs2, "#0.00"))
                                    .Row = .Rows - 1
                                    .col = 0
                                    .CellFontItalic = True
                                End If

                                ' Sets the group label. E, B, F and P map to EXPIRED, BREAKAGE,
                                ' PURCHASE RETURN and PRICE DIFF., and the label is reused in the
                                ' subtotal text.
                                nb = rs1!status
                                If nb = "E" Then str1 = "EXPIRED"
                                If nb = "B" Then str1 = "BREAKAGE"
                                If nb = "F" Then str1 = "PURCHASE RETURN"
                                If nb = "P" Then str1 = "PRICE DIFF."
                                ' Group counters restart here so the next subtotal covers only
                                ' this status.
                                SN = 0
                                k1 = 0
                                k2 = 0
                                Descrs = 0
                                descrs1 = 0
                                descrs2 = 0
                                no = ""

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, str1)
                                .Row = .Rows - 1
                                .col = 0
                                .CellFontBold = True
                                np = rs1!status
                            End If

                            ' One detail line per record. Quantity, free, amount, MRP, rates and
                            ' tax show blank when they are not above zero, but quantity, free,
                            ' amount and tax are still added to the totals.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rs1!ProductName)
                            .set_TextMatrix(.Rows - 1, 1, rs1!pno)
                            .set_TextMatrix(.Rows - 1, 2, rs1!batchno)
                            .set_TextMatrix(.Rows - 1, 3, rs1!invno)
                            no = rs1!invno
                            .set_TextMatrix(.Rows - 1, 4, VB.Format(rs1!invdate, "dd/MM/yy"))
                            ' no and idt keep the current invoice number and date, but the grid
                            ' cells are filled from rs1 directly.
                            idt = rs1!invdate
                            .set_TextMatrix(.Rows - 1, 5, IIf(rs1!Quantity > 0, rs1!Quantity, ""))
                            k1 = k1 + rs1!Quantity
                            ncopies = ncopies + rs1!Quantity
                            nscheme1 = nscheme1 + rs1!Quantity
                            .set_TextMatrix(.Rows - 1, 6, IIf(rs1!quantityfree > 0, rs1!quantityfree, ""))
                            k2 = k2 + rs1!quantityfree
                            nfree = nfree + rs1!quantityfree
                            nfree2 = nfree2 + rs1!quantityfree
                            .set_TextMatrix(.Rows - 1, 7, IIf(rs1!Amount > 0, VB.Format(rs1!Amount, "#0.00"), ""))
                            Descrs = Descrs + rs1!Amount
                            ncopies1 = ncopies1 + rs1!Amount
                            ncopies3 = ncopies3 + rs1!Amount
                            .set_TextMatrix(.Rows - 1, 8, IIf(rs1!MRP > 0, VB.Format(rs1!MRP, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 9, IIf(rs1!RATE1 > 0, VB.Format(rs1!RATE1, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 10, IIf(rs1!RATE2 > 0, VB.Format(rs1!RATE2, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, IIf(rs1!taxamount > 0, VB.Format(rs1!taxamount, "#0.00"), ""))
                            descrs1 = descrs1 + rs1!taxamount
                            ncopies2 = ncopies2 + rs1!taxamount
                            ncopies4 = ncopies4 + rs1!taxamount
                            ' AMT DIFF is (RATE1 - RATE2) × quantity and is computed only when
                            ' RATE2 is above zero. For example, RATE1 10, RATE2 8 and quantity 5
                            ' give 50 - 40 = 10.00. When RATE2 is 0, column 12 stays blank and
                            ' nothing is added.
                            If rs1!RATE2 > 0 Then
                                Dim amf As Double = 0
                                amf = (rs1!RATE1 * rs1!Quantity) - (rs1!RATE2 * rs1!Quantity)
                                .set_TextMatrix(.Rows - 1, 12, VB.Format(amf, "#0.00"))
                                descrs2 = descrs2 + amf
                                nfree1 = nfree1 + amf
                                ncopies5 = ncopies5 + amf
                            End If
                            ' Only return rows, identified by their 6-character prefix, show the
                            ' source invoice number and date in columns 13 and 14. Debit rows
                            ' leave those columns blank.
                            If Left(rs1!Invno, 6) = "PURRET" Or Left(rs1!Invno, 6) = "TINRET" Then
                                .set_TextMatrix(.Rows - 1, 13, rs1!INo)
                                .set_TextMatrix(.Rows - 1, 14, VB.Format(rs1!IDate, "dd/MM/yy"))
                            End If
                            SN = SN + 1
                            rs1.MoveNext()
                        Loop

                        ' Closes the last group after the loop, since the in-loop subtotal fires
                        ' only when a new group starts. Here, zero free, amount, tax and diff
                        ' totals are shown blank.
                        If SN > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & str1 & " : " & SN)
                            .set_TextMatrix(.Rows - 1, 5, k1)
                            .set_TextMatrix(.Rows - 1, 6, IIf(k2 > 0, k2, ""))
                            .set_TextMatrix(.Rows - 1, 7, IIf(Descrs > 0, VB.Format(Descrs, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, IIf(descrs1 > 0, VB.Format(descrs1, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 12, IIf(descrs2 > 0, VB.Format(descrs2, "#0.00"), ""))
                            .Row = .Rows - 1
                            .col = 0
                            .CellFontItalic = True
                            m3 = ""
                        End If

                        ' The company total counts every record for this supplier through
                        ' RecordCount, across all status groups.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & rs1.RecordCount)
                        .set_TextMatrix(.Rows - 1, 5, ncopies)
                        .set_TextMatrix(.Rows - 1, 6, nfree)
                        .set_TextMatrix(.Rows - 1, 7, VB.Format(ncopies1, "#0.00"))
                        .set_TextMatrix(.Rows - 1, 11, VB.Format(ncopies2, "#0.00"))
                        .set_TextMatrix(.Rows - 1, 12, IIf(nfree1 > 0, VB.Format(nfree1, "#0.00"), ""))

                        .Row = .Rows - 1
                        .col = 0
                        .CellFontBold = True
                        ' Supplier totals are cleared for the next code. The grand totals keep
                        ' accumulating.
                        ncopies = 0
                        nfree = 0
                        ncopies1 = 0
                        nfree1 = 0
                        ncopies2 = 0

                        .Row = .Rows - 1
                        .col = 0
                        .CellFontItalic = True

                        ' nb is cleared so the next supplier's first row starts a new group.
                        nb = ""

                    End If
                    ' The recordset is closed on every pass, whether or not it returned rows.
                    If rs1.State = 1 Then rs1.Close()

                Next

                ' After the For loop, cm is one past the last index, so this holds whenever pcodes
                ' had at least one element, even if no supplier returned rows.
                If cm > 0 Then
                    ' Three rows are added and the total is written to the middle one, leaving a
                    ' blank row on each side.
                    .Rows = .Rows + 3
                    ' i is the number of suppliers that produced a block, not the number of
                    ' records.
                    .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & i)
                    .set_TextMatrix(.Rows - 2, 5, nscheme1)
                    .set_TextMatrix(.Rows - 2, 6, nfree2)
                    .set_TextMatrix(.Rows - 2, 7, VB.Format(ncopies3, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 11, VB.Format(ncopies4, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 12, VB.Format(ncopies5, "#0.00"))
                    ' Only the label column and the totalled columns 5, 6, 7, 11 and 12 are
                    ' highlighted, one cell at a time through Row and col.
                    .Row = .Rows - 2
                    .col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                    .col = 5
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .col = 6
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .col = 7
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .col = 11
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .col = 12
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                End If

                ' Only the header row stays fixed. The current cell is set to row 2, the first
                ' line after the blank row 1.
                .FixedCols = 0
                .FixedRows = 1
                .col = 0
                .Row = 2
            End With
        End With

        ' The caption and label show the same cdt1 to cdt2 range used by the queries, in dd/MM/yy
        ' form.
        myform.text = "Company Wise / Supplier Wise Debit Note Register"
        myform.Label3.Text = "Supplier Wise Debit Note Register (Grouped By Invoice) From " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' Closes the connection opened at the start. The early exit above has its own close.
        If rs.State = 1 Then rs.Close()


    End Sub

End Class
