' Fills the caller's MSHFlexGrid with a party-wise bill detail report of sale invoices,
' transfer-out invoices or both, for a date range, read over an ADO connection. One joined query
' returns one row per invoice detail line. The loop writes each line to its own grid row and
' starts a new invoice whenever the Type-Invno key changes. Before the new invoice's party and
' header columns are filled, the previous invoice is closed, either with a bold INV TOTAL row or,
' for a one-line invoice, by writing its invoice-level figures onto that line. Running sums per
' invoice and for the whole report feed a yellow GRAND TOTAL row when more than one invoice was
' read, and a user log entry is written at the end.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	
	
    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Text and Label3. p_Dt1 and p_Dt2 are pasted into the SQL
    ''' text, while cdt1 and cdt2 only feed the progress caption. P_RTYPE chooses the query and
    ''' LoginOperator goes to the user log.
    ''' </summary>
    Public Sub SK_PartySaleTranSferOutReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sl As Object, ByVal P_RTYPE As String, ByVal LoginOperator As String)
        ' Under Resume Next a statement that throws is skipped and execution carries on. A
        ' variable that statement would have set keeps its earlier value.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        ' The connection is opened from constring and closed either on the early exit when the
        ' progress check returns True or after the report is complete.
        Dim myConn As New ADODB.Connection   '--- DEFINE OBJECT VARIABLE ----
        myConn.Open((constring))

        ' rowcnt1 holds the record count, rowcnt2 the index of the grid row being written, rowcnt3
        ' the number of invoices seen, and hStatus the progress handle returned on the first
        ' record.
        Dim rowcnt1 As Integer
        Dim rowcnt2 As Integer
        Dim rowcnt3 As Integer
        Dim hStatus As Integer
        Dim j As Integer
        Dim LcTmp As Long
        '--- Dim Variables -----
        Dim SQLString1 As String
        Dim SQLString2 As String
        Dim Sql As String
        Dim dd As String
        Dim P As String
        Dim TYPE_NO As String
        Dim BSTNO As Object
        ' R_BillNo holds the Type-Invno key of the previous record and is compared with each new
        ' record's key to detect an invoice change.
        Dim R_BillNo As String
        Dim R_InvNo As String
        Dim R_Type As String
        Dim R_Add1 As String
        Dim R_Add2 As String
        Dim R_Add3 As String
        Dim R_Qty As Double
        Dim R_Rate As Double
        Dim R_GrsAmt As Double
        Dim R_Disc As Double
        Dim R_NetAmt As Double
        ' R_Cash, R_Freight, R_Roff and R_Gross hold the invoice-level figures of the current
        ' invoice until that invoice's closing row has been written.
        Dim R_Cash As Double
        Dim R_Freight As Double
        Dim R_Roff As Double
        Dim R_Gross As Double
        ' The Inv_ sums cover only the current invoice and are reset at every invoice change.
        ' Inv_Rows counts its detail lines and decides how the invoice is closed.
        Dim Inv_Qty As Double
        Dim Inv_Amt As Double
        Dim Inv_Tax As Double
        Dim Inv_Net As Double
        Dim Inv_Rows As Double
        ' The Tot_ sums run over the whole report. The line-level totals grow per detail line,
        ' while cash, freight, rounded-off and gross grow once per invoice.
        Dim Tot_Qty As Double
        Dim Tot_Amt As Double
        Dim Tot_Tax As Double
        Dim Tot_Net As Double
        Dim Tot_Cash As Double
        Dim Tot_Freight As Double
        Dim Tot_Roff As Double
        Dim Tot_Gross As Double

        ' rs is the only recordset the loop reads from.
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        '-----------

        myform.MSHFlexGrid1.Rows = 1
        ' The grid has 15 columns, 0 to 14, and every index written below falls in that range.
        myform.MSHFlexGrid1.set_Cols(15)
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1800)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 3000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1000)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS")
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "TIN NO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "INVNO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "INVDATE")
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PRODUCT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "PNO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "TAX AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "NET TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(0, 11, "CASH DISC")
        myform.MSHFlexGrid1.set_TextMatrix(0, 12, "FRIEGHT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 13, "ROUNDED OFF)")
        myform.MSHFlexGrid1.set_TextMatrix(0, 14, "GROSS")

        ' Columns 0 to 6 hold text and share one alignment code for both body and fixed cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)

        ' Columns 7 to 14 hold the numeric figures and share a second alignment code.
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(14, 7)

        ' All branches alias the same column names, so the loop reads identical field names
        ' whatever the mode. Ordering by date then invoice number keeps the lines of one invoice
        ' next to each other, which the key-change grouping below relies on. Any other P_RTYPE
        ' value leaves Sql unset.
        If P_RTYPE = "Sale" Then
            ' The comma joins with Where conditions keep only detail lines that have a matching
            ' header, party and product. The date strings are placed between # delimiters, so they
            ' must be in a form the provider reads as date literals.
            Sql = "Select Party.pname As Party , Party.Address1 As Add1," & _
                  "Party.Address2 As Add2,Party.bstno As tinno , Sale.Invno As Invno," & _
                  "Sale.Type As Type ,Sale.Invdate As Invdate,Product.Pname As Product," & _
                  "Product.Pno1 As Pno,Saledetail.Quantity As Qty,Saledetail.rate As Rate , Saledetail.discount As discount," & _
                  " Saledetail.Tax As Tax , Sale.Cashdiscount As Cdisc ," & _
                  " Sale.Frieght As Frieght ," & _
                  " Sale.Roundedoff As Roundedoff , Sale.Gross As Gross From Sale,Saledetail,Product,Party" & _
                  " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And" & _
                  " Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Sale.Invdate, sale.invno"
        ElseIf P_RTYPE = "Transferout" Then
            ' This query is the same as the sale query with Transferout and Transferoutdetail in
            ' place of Sale and Saledetail.
            Sql = "Select Party.pname As Party , Party.Address1 As Add1," & _
                 "Party.Address2 As Add2,Party.bstno As tinno, Transferout.Invno As Invno ," & _
                  "Transferout.Type As Type,Transferout.Invdate As Invdate,Product.Pname As Product," & _
                  "Product.Pno1 As Pno,Transferoutdetail.Quantity As Qty,Transferoutdetail.rate As Rate ," & _
                  " Transferoutdetail.discount As discount," & _
                 " Transferoutdetail.Tax As Tax , Transferout.Cashdiscount As Cdisc ," & _
                 " Transferout.Frieght As Frieght ," & _
                 " Transferout.Roundedoff As Roundedoff , Transferout.Gross As Gross From Transferout,Transferoutdetail,Product,Party" & _
                 " Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And" & _
                 " Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Transferout.Invdate, Transferout.Invno"
        ElseIf P_RTYPE = "Both" Then
            ' The two selects list the same columns in the same order, so UNION ALL lines them up
            ' by position.
            SQLString1 = "Select Party.pname As Party , Party.Address1 As Add1," & _
                "Party.Address2 As Add2,Party.bstno As tinno , Sale.Invno As Invno ," & _
                "Sale.Type As Type ,Sale.Invdate As Invdate,Product.Pname As Product," & _
                "Product.Pno1 As Pno,Saledetail.Quantity As Qty,Saledetail.rate As Rate , " & _
                "Saledetail.discount As discount," & _
                " Saledetail.Tax As Tax ,Sale.Cashdiscount As Cdisc ," & _
                " Sale.Frieght As Frieght ," & _
                " Sale.Roundedoff As Roundedoff , Sale.Gross As Gross From Sale,Saledetail,Product,Party" & _
                " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And" & _
                " Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            SQLString2 = "Select Party.pname As Party , Party.Address1 As Add1," & _
                "Party.Address2 As Add2,Party.bstno As tinno, Transferout.Invno As Invno ," & _
                "Transferout.Type As Type ,Transferout.Invdate As Invdate,Product.Pname As Product," & _
                "Product.Pno1 As Pno,Transferoutdetail.Quantity As Qty,Transferoutdetail.rate As Rate ," & _
                " Transferoutdetail.discount As discount," & _
                " Transferoutdetail.Tax As Tax ," & _
                "Transferout.Cashdiscount As Cdisc ," & _
                " Transferout.Frieght As Frieght ," & _
                " Transferout.Roundedoff As Roundedoff , Transferout.Gross As Gross From Transferout,Transferoutdetail,Product,Party" & _
                " Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And" & _
                " Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            ' UNION applies the ORDER BY to the combined rows by alias name. UNION ALL keeps
            ' duplicate rows, so two identical detail lines of one invoice both show in "Both"
            ' mode.
            Sql = SQLString1 & " Union All " & SQLString2 & " Order By Invdate, invno"
        End If
        ' A fresh recordset object is created before Open.
        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor is needed so that RecordCount and AbsolutePosition return real values.
        ' The loop uses them for the empty check and the first-record test.
        rs.Open(Sql, myConn, ADODB.CursorTypeEnum.adOpenStatic)
        rowcnt1 = rs.RecordCount
        ' With no rows, the loop and the invoice-closing blocks are skipped. rowcnt3 then stays 0,
        ' so no grand total is added.
        If rowcnt1 > 0 Then
            Inv_Qty = 0
            Inv_Amt = 0
            Inv_Tax = 0
            Inv_Net = 0
            Inv_Rows = 0
            Do While Not rs.EOF
                ' AbsolutePosition is 1 only on the first record, which is the one that opens the
                ' progress display.
                j = rs.AbsolutePosition
                LcTmp = j
                dd = "Party Wise Bill Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The progress display is opened once with the caption built above, and its handle
                ' is kept in hStatus for the later polls and the final close.
                If Val(LcTmp) = 1 Then
                    hStatus = pmsSetProcess("Please Wait !!! Preparing Report.....", dd)
                Else
                    ' A True result ends the run at once. The recordset and connection are closed,
                    ' and the remaining rows, the totals and the user log entry are skipped.
                    If pmsProcessStatus(hStatus, "") Then
                        rs.Close()
                        myConn.Close()
                        Exit Sub
                    End If
                End If
                P = "Gathering Information....."
                ' Every record adds one grid row, and rowcnt2 is the index of that new row. For
                ' example, with only the header present Rows is 1, so rowcnt2 becomes 1 and Rows
                ' becomes 2.
                rowcnt2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rowcnt2 + 1
                ' A null Invno or Type keeps the value from the previous record. Because the key
                ' joins Type and Invno, a sale and a transfer sharing a number still count as
                ' separate invoices.
                If Not (IsDBNull(rs.Fields("Invno").Value)) Then R_InvNo = rs.Fields("Invno").Value
                If Not (IsDBNull(rs.Fields("Type").Value)) Then R_Type = rs.Fields("Type").Value
                TYPE_NO = R_Type & "-" & R_InvNo
                ' On the first record R_BillNo has never been set, and the key always contains
                ' "-", so the first record always starts an invoice while Inv_Rows is still 0.
                If TYPE_NO <> R_BillNo Then
                    ' When the previous invoice had more than one line, the row just added becomes
                    ' its INV TOTAL row. Each cell is selected through row and col before
                    ' cellfontbold, because the bold setting applies to the selected cell.
                    If Val(Inv_Rows) > 1 Then
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 2, "INV TOTAL : ")
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 7, Inv_Qty)
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 8, Format(Val(Inv_Amt), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 9
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 9, Format(Val(Inv_Tax), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 10, Format(Val(Inv_Net), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 11
                        myform.MSHFlexGrid1.cellfontbold = True
                        ' R_Cash through R_Gross still hold the previous invoice's figures here,
                        ' since they are reloaded only after this block. Moving that reload above
                        ' this point would print the new invoice's figures on the old total row.
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 11, Format(Val(R_Cash), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 12
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 12, Format(Val(R_Freight), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 13
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 13, Format(Val(R_Roff), "########0.00"))
                        myform.MSHFlexGrid1.row = rowcnt2
                        myform.MSHFlexGrid1.col = 14
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 14, Format(Val(R_Gross), "########0.00"))
                        ' A second row is added for the new invoice's first line, because the row
                        ' added earlier now holds the total.
                        rowcnt2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rowcnt2 + 1
                    Else
                        ' A one-line previous invoice gets no total row. Its invoice-level figures
                        ' go onto its only line, rowcnt2 - 1, the row just above the one added for
                        ' this record.
                        If Val(Inv_Rows) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2 - 1, 11, Format(Val(R_Cash), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2 - 1, 12, Format(Val(R_Freight), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2 - 1, 13, Format(Val(R_Roff), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2 - 1, 14, Format(Val(R_Gross), "########0.00"))
                        End If
                    End If
                    ' The party, address, TIN, invoice number and date appear only on an invoice's
                    ' first line. Later lines of the same invoice leave columns 0 to 4 blank.
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 0, rs.Fields("Party").Value)
                    ' A null address part is shown as empty. For example, " Main St
                    ' " and "Area " join as "Main St, Area".
                    If Not (IsDBNull(rs.Fields("Add1").Value)) Then R_Add1 = rs.Fields("Add1").Value Else R_Add1 = ""
                    ' If both address parts are null, the address cell shows ", ".
                    If Not (IsDBNull(rs.Fields("Add2").Value)) Then R_Add2 = rs.Fields("Add2").Value Else R_Add2 = ""
                    R_Add3 = LTrim(RTrim(R_Add1)) & ", " & LTrim(RTrim(R_Add2))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 1, R_Add3)
                    If Not (IsDBNull(rs.Fields("tinno").Value)) Then
                    End If
                    ' The TIN column is filled only when the party has a value, otherwise the cell
                    ' stays empty.
                    BSTNO = rs.Fields("tinno").Value
                    If Not (IsDBNull(BSTNO)) Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 2, rs.Fields("tinno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 2, rs.Fields("tinno").Value)
                    End If
                    ' Column 3 shows the same Type-Invno key that is used for grouping.
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 3, R_Type & "-" & R_InvNo)
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 4, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                    ' The query repeats the header figures on every detail row. Reading them only
                    ' here, once per invoice, adds them to the grand totals once per invoice and
                    ' not once per line.
                    R_Cash = rs.Fields("Cdisc").Value
                    Tot_Cash = Val(Tot_Cash) + Val(R_Cash)
                    R_Freight = rs.Fields("Frieght").Value
                    Tot_Freight = Val(Tot_Freight) + Val(R_Freight)
                    R_Roff = rs.Fields("Roundedoff").Value
                    Tot_Roff = Val(Tot_Roff) + Val(R_Roff)
                    R_Gross = rs.Fields("Gross").Value
                    Tot_Gross = Val(Tot_Gross) + Val(R_Gross)

                    ' The per-invoice sums are cleared only after the previous invoice's closing
                    ' row has used them.
                    Inv_Qty = 0
                    Inv_Amt = 0
                    Inv_Tax = 0
                    Inv_Net = 0
                    Inv_Rows = 0

                    ' rowcnt3 starts at 0 and counts invoices. The grand-total check below reads
                    ' it.
                    rowcnt3 = Val(rowcnt3) + 1
                End If
                ' R_BillNo is refreshed on every record, so the next record is compared with this
                ' one's key.
                If Not (IsDBNull(rs.Fields("Invno").Value)) Then R_InvNo = rs.Fields("Invno").Value
                If Not (IsDBNull(rs.Fields("Type").Value)) Then R_Type = rs.Fields("Type").Value
                R_BillNo = R_Type & "-" & R_InvNo
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 5, rs.Fields("Product").Value)
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 6, rs.Fields("Pno").Value)
                ' Quantity is written to the grid first, then read back with Val to feed the
                ' invoice and report sums.
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 7, rs.Fields("Qty").Value)
                Inv_Qty = Val(Inv_Qty) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 7))
                Tot_Qty = Val(Tot_Qty) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 7))
                R_Qty = rs.Fields("Qty").Value
                R_Rate = rs.Fields("Rate").Value
                ' Line amount is quantity times rate minus the discount amount. For example, qty
                ' 10 at rate 25.50 with discount 5 gives 255 - 5 = 250, shown as "250.00".
                R_GrsAmt = Val(R_Qty) * Val(R_Rate)
                R_Disc = rs.Fields("discount").Value
                R_NetAmt = Val(R_GrsAmt) - Val(R_Disc)
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 8, Format(Val(R_NetAmt), "########0.00"))
                ' The sums are taken from the cell text. The format has no grouping separator, so
                ' Val reads the whole value, for example "1234.50" becomes 1234.5, and the sums
                ' match the two-decimal figures on screen.
                Inv_Amt = Val(Inv_Amt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 8))
                Tot_Amt = Val(Tot_Amt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 8))
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 9, Format(rs.Fields("tax").Value, "########0.00"))
                Inv_Tax = Val(Inv_Tax) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 9))
                Tot_Tax = Val(Tot_Tax) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 9))
                ' Net is the shown amount plus the shown tax, for example 250.00 + 31.25 = 281.25,
                ' then reformatted to two decimals.
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 8)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 9)))
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 10)), "########0.00"))
                Inv_Net = Val(Inv_Net) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 10))
                Tot_Net = Val(Tot_Net) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt2, 10))
                ' Inv_Rows counts the lines of the current invoice and decides between a total row
                ' and inline figures when the invoice closes.
                Inv_Rows = Val(Inv_Rows) + 1

                rs.MoveNext()
            Loop
            ' The last invoice has no following key change to close it, so it is closed here using
            ' the same two cases as inside the loop.
            If Val(Inv_Rows) > 1 Then
                ' A new row is added for the total here, because no record after the last one
                ' added a row for it.
                rowcnt2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rowcnt2 + 1
                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 2, "INV TOTAL : ")

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 7, Inv_Qty)

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 8, Format(Val(Inv_Amt), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 9, Format(Val(Inv_Tax), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 10, Format(Val(Inv_Net), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 11
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 11, Format(Val(R_Cash), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 12
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 12, Format(Val(R_Freight), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 13
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 13, Format(Val(R_Roff), "########0.00"))

                myform.MSHFlexGrid1.row = rowcnt2
                myform.MSHFlexGrid1.col = 14
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 14, Format(Val(R_Gross), "########0.00"))
            Else
                ' With a single line, rowcnt2 is still that invoice's only row, so its figures are
                ' written there in bold.
                If Val(Inv_Rows) > 0 Then
                    myform.MSHFlexGrid1.row = rowcnt2
                    myform.MSHFlexGrid1.col = 11
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 11, Format(Val(R_Cash), "########0.00"))

                    myform.MSHFlexGrid1.row = rowcnt2
                    myform.MSHFlexGrid1.col = 12
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 12, Format(Val(R_Freight), "########0.00"))
                    myform.MSHFlexGrid1.row = rowcnt2
                    myform.MSHFlexGrid1.col = 13
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 13, Format(Val(R_Roff), "########0.00"))
                    myform.MSHFlexGrid1.row = rowcnt2
                    myform.MSHFlexGrid1.col = 14
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 14, Format(Val(R_Gross), "########0.00"))
                End If
            End If
            ' A blank row separates the detail lines from the grand total.
            rowcnt2 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcnt2 + 1
        End If
        ' The recordset is closed only if it is still open, for example after the loop finished
        ' normally.
        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If

        ' The grand total appears only when more than one invoice was read. With exactly one
        ' invoice its own closing row already shows the same figures.
        If Val(rowcnt3) > 1 Then
            rowcnt2 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcnt2 + 1
            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 2
            ' Each total cell is selected through Row and Col before CellBackColor, so that only
            ' that cell is coloured yellow.
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 2, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 7, Tot_Qty)

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 8, Format(Val(Tot_Amt), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 9, Format(Val(Tot_Tax), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 10, Format(Val(Tot_Net), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 11
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 11, Format(Val(Tot_Cash), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 12
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 12, Format(Val(Tot_Freight), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 13, Format(Val(Tot_Roff), "########0.00"))

            myform.MSHFlexGrid1.Row = rowcnt2
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt2, 14, Format(Val(Tot_Gross), "########0.00"))

        End If
        ' A trailing blank row is added after the report.
        rowcnt2 = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rowcnt2 + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            ' FixedRows = 1 keeps row 0, the column headings, as the fixed heading row.
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        ' The progress display opened on the first record is closed with its handle. When no rows
        ' were read, hStatus was never set and is still 0.
        pmsCloseProcess(hStatus)

        ' The log entry records the form caption and at most the first 200 characters of Label3's
        ' text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' myform is passed ByVal, so this clears only the local reference and leaves the caller's
        ' form untouched.
        myform = Nothing
        ' The connection is closed here when the run completes.
        myConn.Close()
        ' The recordset variables are released, and then a collection is forced so the ADO objects
        ' are freed.
        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        GC.Collect()
    End Sub

End Class
