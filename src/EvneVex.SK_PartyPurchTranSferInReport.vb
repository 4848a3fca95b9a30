' Builds a supplier-wise bill detail report in the grid of a passed-in form, covering purchases,
' transfers-in or both, for headers whose Sdate falls in a date range. One parameterised SQL query
' joins header, detail, product and party tables and is read row by row. Each detail line gets its
' own grid row, while running sums are kept per invoice, keyed by Type and Sno, and for the whole
' report. When the key changes, the previous invoice is closed off with an INV TOTAL row or, for a
' one-line invoice, its header-level figures are written onto that line. A yellow GRAND TOTAL row
' follows when more than one invoice was shown, and a progress dialog opened on the first row lets
' the user cancel between rows.
Partial Public Class EvneVex

    ''' <summary>
    ''' Takes the form whose MSHFlexGrid1, Text and Label3 it uses late-bound, an ADO connection
    ''' string, and the range as Date values cdt1 and cdt2, which go both into the query and into
    ''' the progress title. P_RTYPE picks the query by matching "Purchase", "TransferIn" or "Both"
    ''' exactly.
    ''' </summary>
    Sub SK_PartyPurchTranSferInReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As String, ByVal LoginOperator As String)
        ' With this in force any failing statement is skipped and the next one runs, so a bad
        ' field read, a null assigned to a Double or a failing grid call does not stop the report;
        ' the target cell or variable just keeps what it had.
        On Error Resume Next
        Dim unsettled_obj As New clsPmsErrorLog
        ' i counts invoices started and decides whether a grand total row is drawn. ref_x holds
        ' the Type-Sno key of the invoice being built and starts as Nothing, which compares equal
        ' to an empty string; since every key contains "-", the first record counts as a new
        ' invoice.
        Dim i As Integer, j As Integer, k As Integer, ref_x As String
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        Dim rs As New ADODB.Recordset, rs1 As New ADODB.Recordset, rs2 As New ADODB.Recordset, rs3 As New ADODB.Recordset, rs4 As New ADODB.Recordset
        Dim vRowx As Integer, vmbrows As Integer, vQry As String, tmpaddr1x As String, tmpaddr2x As String
        Dim lngPcId As Integer, vmbRowx As Long, PROCESS_NAME As String, OPERATION_NAME As String
        ' tjv, amt, tdis and tNetamt are per-invoice sums of quantity, net line amount, tax and
        ' line total, reset at every invoice change.
        Dim tjv As Double, amt As Double, tdis As Double, tNetamt As Double
        ' Total_InvAmt counts the detail lines of the current invoice, not money. It chooses
        ' between an INV TOTAL row (two or more lines) and writing header figures onto the single
        ' line (one line).
        Dim Disc As Double, NetAmount As Double, roundedoff As Double, Total_InvAmt As Double, Amount As Double
        ' CDisc, Frt and Grs, with roundedoff, hold the invoice's header-level cash discount,
        ' freight, gross and rounding. They are read once per invoice and still hold the previous
        ' invoice's values when its closing figures are written.
        Dim CDisc As Double, Frt As Double, Grs As Double
        ' The lck values are report-wide sums for the grand total row: the ones here add header
        ' figures once per invoice, and those on the next line add per-line values on every
        ' record.
        Dim lckcd As Double, lckfr As Double, lckrd As Double, lckgr As Double
        Dim lckjv As Double, lckamt As Double, lcktdis As Double, lcktNetamt As Double
        Dim tmpType As String, tmpInvno As String, tmpDivQid As String, tMpPArtyAddrx As String
        With myform
            ' Dropping to one row clears any earlier report before the 17 columns for party,
            ' invoice, line and total figures are laid out.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(17)
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1100)
            .MSHFlexGrid1.set_ColWidth(5, 1100)
            .MSHFlexGrid1.set_ColWidth(6, 1100)
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColWidth(8, 1000)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColWidth(14, 1500)
            .MSHFlexGrid1.set_ColWidth(15, 1500)
            .MSHFlexGrid1.set_ColWidth(16, 1500)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "TIN NO")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "SNO")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "INVNO")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "S DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "INV DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "PRODUCT")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "P NO")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "QTY")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "TAX AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 12, "NET TOTAL")
            .MSHFlexGrid1.set_TextMatrix(0, 13, "CASH DISC")
            .MSHFlexGrid1.set_TextMatrix(0, 14, "FRIEIGHT")
            .MSHFlexGrid1.set_TextMatrix(0, 15, "ROUNDED OFF")
            .MSHFlexGrid1.set_TextMatrix(0, 16, "GROSS")

            ' Alignment 1 puts text columns 0 to 8 at left centre and 7 puts numeric columns 9 to
            ' 16 at right centre, for both body and fixed header cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
            .MSHFlexGrid1.set_ColAlignment(15, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(15, 7)
            .MSHFlexGrid1.set_ColAlignment(16, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(16, 7)
            ' All three queries return the same column aliases, so the loop below reads fields by
            ' name without knowing which tables they came from.
            If P_RTYPE = "Purchase" Then
                ' Implicit joins tie each line to its header by Sno, the header to its party by
                ' Pcode and the line to its product by Pno1, so a line with no matching party or
                ' product is left out. Sorting by Sdate, then by numeric Sno, keeps an invoice's
                ' lines next to each other, which the grouping in the loop relies on.
                vQry = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,Purchase.Sno As Sno ,Purchase.Type As Type, Purchase.Invno As Invno , " & _
                       "Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , " & _
                       "Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax , Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross " & _
                       "From Purchase,Purchasedetail,Product,Party " & _
                       "Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 " & _
                       "And " & _
                       "Purchase.Sdate between ? And ? " & _
                       "Order By Purchase.sdate , val(Purchase.sno)"
            ElseIf P_RTYPE = "TransferIn" Then
                ' Same shape as the purchase query but against the transferIn tables, so both
                ' report types share the loop below unchanged.
                vQry = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,transferIn.Sno As Sno , transferin.Type As Type,transferIn.Invno As Invno , " & _
                       "transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , " & _
                       "transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross " & _
                       "From transferIn,transferIndetail,Product,Party " & _
                       "Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 " & _
                       "And " & _
                       "transferIn.Sdate between ? And ? " & _
                       "Order By transferIn.sdate , val(transferIn.sno)"
            ElseIf P_RTYPE = "Both" Then

                Dim Purchase_Qry As String
                Dim Transfer_In_Qry As String
                ' Here Sno goes through val() inside the select itself, so the union's sorted
                ' column is numeric; each half has its own pair of date placeholders.
                Purchase_Qry = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(Purchase.Sno) As Sno , Purchase.Type As Type,Purchase.Invno As Invno , " & _
                      "Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product , Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , " & _
                      "Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax ,Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross " & _
                      "From Purchase,Purchasedetail,Product,Party " & _
                      "Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 " & _
                      "And " & _
                      "Purchase.Sdate between ? And ?"

                Transfer_In_Qry = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(transferIn.Sno) As Sno , transferin.Type As Type,transferIn.Invno As Invno , " & _
                      "transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product ,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , " & _
                      "transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross " & _
                      "From transferIn,transferIndetail,Product,Party " & _
                      "Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 " & _
                      "And " & _
                      "transferIn.Sdate between ? And ?"

                ' Both halves take Sno through val(), so this Order By sorts it as a number and
                ' "9" comes before "10". Union All keeps rows identical in every column, so two
                ' identical lines on one invoice both appear.
                vQry = Purchase_Qry & " Union All " & Transfer_In_Qry & " Order By sdate , sno"

            End If
            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = CN
            cmd.CommandText = vQry
            ' The ? placeholders are filled by position, not by name, so parameters must be
            ' appended in placeholder order; Dt1 and Dt2 fill the range in the first or only
            ' query.
            cmd.Parameters.Append(cmd.CreateParameter("Dt1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt1))
            cmd.Parameters.Append(cmd.CreateParameter("Dt2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt2))
            ' The union has four placeholders, so the same range is appended again for the
            ' transfer half; without these two, Both would have too few parameters.
            If P_RTYPE = "Both" Then
                cmd.Parameters.Append(cmd.CreateParameter("Dt3", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt1))
                cmd.Parameters.Append(cmd.CreateParameter("Dt4", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , cdt2))
            End If
            rs4 = Nothing
            rs4 = New ADODB.Recordset
            ' A static cursor is requested because ADO reports RecordCount as -1 on a forward-only
            ' cursor, and the next check needs the real count.
            rs4.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
            vmbrows = rs4.RecordCount
            ' With no matching rows nothing below runs except the closing steps, so the grid keeps
            ' its header row plus the blank row added at the end.
            If vmbrows > 0 Then
                tjv = 0
                amt = 0
                tdis = 0
                tNetamt = 0
                Total_InvAmt = 0
                k = 0
                Do While Not rs4.EOF
                    ' AbsolutePosition is 1 only for the first record, which is where the progress
                    ' dialog is created; every later record asks whether the user has cancelled.
                    vRowx = rs4.AbsolutePosition
                    vmbRowx = vRowx
                    PROCESS_NAME = "Supplier Wise Bill Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(vmbRowx) = 1 Then
                        lngPcId = pmsSetProcess("Please Wait !!! Preparing Report.....", PROCESS_NAME)
                    Else
                        ' On cancel the recordset and connection are closed and the sub returns at
                        ' once, leaving the rows built so far with no totals and no log entry.
                        If pmsProcessStatus(lngPcId, "") = True Then rs4.Close() : CN.Close() : Exit Sub
                    End If

                    OPERATION_NAME = "Gathering Information....."
                    tmpaddr1x = "" : tmpaddr2x = ""
                    ' Every record gets a fresh grid row first; Rows before growing equals the
                    ' index of the new row, which j keeps.
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    tmpType = rs4.Fields("Type").Value
                    tmpInvno = rs4.Fields("Sno").Value
                    ' The invoice key joins Type and Sno, e.g. Type A with Sno 12 gives A-12, so a
                    ' purchase and a transfer sharing an Sno stay apart.
                    tmpDivQid = tmpType & "-" & tmpInvno

                    ' A key that differs from the previous record's marks the first line of a new
                    ' invoice: the previous invoice is closed off first, then this row gets the
                    ' party and invoice columns.
                    If tmpDivQid <> ref_x Then
                        ' The previous invoice had two or more lines, so row j, just added for
                        ' this record, becomes its bold INV TOTAL row, and a further row is added
                        ' for this record. E.g. invoice A-5 with lines in rows 1 to 3 gets its
                        ' total in row 4, and A-6 starts in row 5. Each cell is made current
                        ' before cellfontbold is set, since that property acts on the current
                        ' cell.
                        If Val(Total_InvAmt) > 1 Then
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 2
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 2, "INV TOTAL : ")

                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 9
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 9, tjv)
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 10
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 10, Format(Val(amt), "########0.00"))
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 11
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 11, Format(Val(tdis), "########0.00"))
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 12
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 12, Format(Val(tNetamt), "########0.00"))


                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 13
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 13, Format(Val(CDisc), "########0.00"))
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 14
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 14, Format(Val(Frt), "########0.00"))
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 15
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 15, Format(Val(roundedoff), "########0.00"))
                            .MSHFlexGrid1.row = j
                            .MSHFlexGrid1.col = 16
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(j, 16, Format(Val(Grs), "########0.00"))
                            j = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = j + 1
                        Else
                            ' A one-line previous invoice gets no total row; its cash discount,
                            ' freight, rounding and gross go onto its only line at row j - 1.
                            ' Total_InvAmt is 0 only at the first record, where nothing needs
                            ' closing.
                            If Val(Total_InvAmt) > 0 Then
                                .MSHFlexGrid1.row = j - 1
                                .MSHFlexGrid1.col = 13
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(j - 1, 13, Format(Val(CDisc), "########0.00"))
                                .MSHFlexGrid1.row = j - 1
                                .MSHFlexGrid1.col = 14
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(j - 1, 14, Format(Val(Frt), "########0.00"))
                                .MSHFlexGrid1.row = j - 1
                                .MSHFlexGrid1.col = 15
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(j - 1, 15, Format(Val(roundedoff), "########0.00"))
                                .MSHFlexGrid1.row = j - 1
                                .MSHFlexGrid1.col = 16
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(j - 1, 16, Format(Val(Grs), "########0.00"))
                            End If
                        End If
                        ' Only the first line of each invoice carries party name, address, TIN,
                        ' key, invoice number and dates; later lines leave columns 0 to 6 empty.
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 0, rs4.Fields("Party").Value)
                        ' Null address parts are skipped, leaving the empty strings set above, so
                        ' the cell still gets the ", " separator: Address1 MAIN RD alone gives
                        ' "MAIN RD, ".
                        If IsDBNull(rs4.Fields("Add1").Value) = False Then : tmpaddr1x = rs4.Fields("Add1").Value : End If
                        If IsDBNull(rs4.Fields("Add2").Value) = False Then : tmpaddr2x = rs4.Fields("Add2").Value : End If
                        tMpPArtyAddrx = LTrim(RTrim(tmpaddr1x)) & ", " & LTrim(RTrim(tmpaddr2x))
                        .MSHFlexGrid1.set_TextMatrix(j, 1, tMpPArtyAddrx)
                        If IsDBNull(rs4.Fields("tinno").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(j, 2, rs4.Fields("tinno").Value)
                        End If

                        .MSHFlexGrid1.set_TextMatrix(j, 3, tmpDivQid)
                        .MSHFlexGrid1.set_TextMatrix(j, 4, rs4.Fields("Invno").Value)

                        .MSHFlexGrid1.set_TextMatrix(j, 5, Format(rs4.Fields("Sdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(j, 6, Format(rs4.Fields("Invdate").Value, "dd/MM/yy"))

                        ' Header-level figures are read once per invoice, on its first line, and
                        ' added to the grand-total sums here, so they are not multiplied by the
                        ' number of lines.
                        CDisc = rs4.Fields("Cdisc").Value
                        lckcd = Val(lckcd) + Val(CDisc)

                        Frt = rs4.Fields("Frieght").Value
                        lckfr = Val(lckfr) + Val(Frt)

                        roundedoff = rs4.Fields("Roundedoff").Value
                        lckrd = Val(lckrd) + Val(roundedoff)

                        Grs = rs4.Fields("Gross").Value
                        lckgr = Val(lckgr) + Val(Grs)


                        ' Per-invoice sums restart from zero for the new invoice, and i counts one
                        ' more invoice for the grand-total check.
                        tjv = 0 : amt = 0 : tdis = 0 : tNetamt = 0 : Total_InvAmt = 0 : i = Val(i) + 1
                    End If
                    ' The key is stored for every record so the next one can tell whether it
                    ' continues this invoice.
                    ref_x = tmpType & "-" & tmpInvno
                    .MSHFlexGrid1.set_TextMatrix(j, 7, rs4.Fields("Product").Value)

                    .MSHFlexGrid1.set_TextMatrix(j, 8, rs4.Fields("Pno").Value)

                    .MSHFlexGrid1.set_TextMatrix(j, 9, rs4.Fields("Qty").Value)

                    ' Sums read back the value just written to the grid rather than the field, so
                    ' they add what is displayed.
                    tjv = Val(tjv) + Val(.MSHFlexGrid1.get_TextMatrix(j, 9))
                    lckjv = Val(lckjv) + Val(.MSHFlexGrid1.get_TextMatrix(j, 9))

                    Amount = rs4.Fields("Amount").Value
                    Disc = rs4.Fields("discount").Value
                    ' The AMT column shows the line total less its discount, e.g. total 100 and
                    ' discount 10 give 90.00.
                    NetAmount = Val(Amount) - Val(Disc)
                    .MSHFlexGrid1.set_TextMatrix(j, 10, Format(Val(NetAmount), "########0.00"))

                    ' Summing the formatted cell rounds each line to two decimals before it is
                    ' added, so the invoice sum matches the shown lines.
                    amt = Val(amt) + Val(.MSHFlexGrid1.get_TextMatrix(j, 10))
                    lckamt = Val(lckamt) + Val(.MSHFlexGrid1.get_TextMatrix(j, 10))

                    ' Column 11 holds tax; tdis and lcktdis add it up despite their names.
                    .MSHFlexGrid1.set_TextMatrix(j, 11, Format(rs4.Fields("tax").Value, "########0.00"))
                    tdis = Val(tdis) + Val(.MSHFlexGrid1.get_TextMatrix(j, 11))
                    lcktdis = Val(lcktdis) + Val(.MSHFlexGrid1.get_TextMatrix(j, 11))

                    ' NET TOTAL is the net amount plus tax, both read back from the grid, then
                    ' reformatted to two decimals; continuing the example, 90.00 and tax 4.50 give
                    ' 94.50.
                    .MSHFlexGrid1.set_TextMatrix(j, 12, Val(.MSHFlexGrid1.get_TextMatrix(j, 10)) + Val(.MSHFlexGrid1.get_TextMatrix(j, 11)))
                    .MSHFlexGrid1.set_TextMatrix(j, 12, Format(Val(.MSHFlexGrid1.get_TextMatrix(j, 12)), "########0.00"))
                    tNetamt = Val(tNetamt) + Val(.MSHFlexGrid1.get_TextMatrix(j, 12))
                    lcktNetamt = Val(lcktNetamt) + Val(.MSHFlexGrid1.get_TextMatrix(j, 12))

                    ' Counts lines in the current invoice; the value decides, at the next key
                    ' change or after the loop, how the invoice is closed.
                    Total_InvAmt = Val(Total_InvAmt) + 1
                    rs4.MoveNext()
                Loop
                ' The last invoice is followed by no key change, so it is closed here with the
                ' same two cases as in the loop: a new INV TOTAL row for two or more lines, or
                ' else its header figures written onto its single line, which is still row j.
                If Val(Total_InvAmt) > 1 Then
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1

                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 2, "INV TOTAL : ")

                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 9
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 9, tjv)
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 10
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 10, Format(Val(amt), "########0.00"))

                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 11
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 11, Format(Val(tdis), "########0.00"))


                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 12
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 12, Format(Val(tNetamt), "########0.00"))

                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 13
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 13, Format(Val(CDisc), "########0.00"))
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 14
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 14, Format(Val(Frt), "########0.00"))
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 15
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 15, Format(Val(roundedoff), "########0.00"))
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 16
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 16, Format(Val(Grs), "########0.00"))
                Else
                    If Val(Total_InvAmt) > 0 Then
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 13
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 13, Format(Val(CDisc), "########0.00"))
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 14
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 14, Format(Val(Frt), "########0.00"))
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 15
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 15, Format(Val(roundedoff), "########0.00"))
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 16
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 16, Format(Val(Grs), "########0.00"))
                    End If
                End If
                ' A blank row separates the last invoice from the grand total.
                j = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = j + 1
            End If
            ' The recordset is closed only while still open (State 1 means open), then released.
            If IsNothing(rs4) = False Then
                If rs4.State = 1 Then : rs4.Close()
                End If
                rs4 = Nothing
            End If
            ' The grand total is drawn only when two or more invoices were shown; with one
            ' invoice, its figures already appear on its INV TOTAL row or single line. Each cell
            ' is made current before CellBackColor is set, since that property acts on the current
            ' cell.
            If Val(i) > 1 Then
                j = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = j + 1
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 2
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 2, "GRAND TOTAL : ")
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 9
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                ' Line-level grand sums come from the lck values built on every record;
                ' header-level ones come from those built once per invoice.
                .MSHFlexGrid1.set_TextMatrix(j, 9, lckjv)
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 10
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 10, Format(Val(lckamt), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 11
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 11, Format(Val(lcktdis), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 12
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 12, Format(Val(lcktNetamt), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 13
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 13, Format(Val(lckcd), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 14
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 14, Format(Val(lckfr), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 15
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 15, Format(Val(lckrd), "########0.00"))
                .MSHFlexGrid1.Row = j
                .MSHFlexGrid1.Col = 16
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 16, Format(Val(lckgr), "########0.00"))
            End If

            ' One more blank row ends the report, which leaves Rows at least 2, so FixedRows of 1
            ' keeps the header row frozen while the body scrolls.
            j = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = j + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            ' A user log entry is written with the form's caption and at most the first 200
            ' characters of Label3.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

            ' Closes the progress dialog on the normal path, using the id pmsSetProcess returned
            ' on the first record.
            Call pmsCloseProcess(lngPcId)
        End With
        ' The connection is closed and the recordset variables released before a forced garbage
        ' collection.
        CN.Close()
        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        GC.Collect()
    End Sub
End Class
