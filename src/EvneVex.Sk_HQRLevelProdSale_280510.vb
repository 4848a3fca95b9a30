' Builds an on-screen grid report of sales lines, stock-transfer lines or both for a date range,
' grouped by headquarters district, then product label, then product and MRP. The single method
' opens an ADO connection, runs a UNION ALL query chosen by P_RTYPE and walks the sorted recordset
' once. It writes a heading row when the district or label changes, and one accumulated row for
' each product and MRP pair. Running sums are kept at four levels (product row, label, district,
' grand) in local variables that are reset at each break. Pending total rows are written before
' each new heading and again after the last record. Discounts come either from a "d1+d2"
' percentage string on the detail line or from its stored discount amount.
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is reached through late binding, so it must expose Label3, MSHFlexGrid1, Text, Show
    ''' and Hide. p_Dt1 and p_Dt2 are placed verbatim between # delimiters in the SQL, while cdt1
    ''' and cdt2 only feed the captions. P_THQR and P_TLabel are spliced into In (...) lists, so
    ''' they must arrive as ready-made comma-separated, quoted lists.
    ''' </summary>
    Public Sub Sk_HQRLevelProdSale_280510(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TLabel As String, ByVal P_THQR As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Dim m_lquery As String
        Dim m_sp2, m_hqr, m_sp1, m_pname As String
        Dim m_lno, m_LabelCount, m_HqrCount, i, gcnt As Integer
        ' m_disc1, m_disc2, m_Nettax and m_totpamt sum one label; m_totdisc1, m_totdisc2,
        ' m_totcqty (tax) and m_tcval (amount) sum one district.
        Dim m_disc1, m_disc2, m_totdisc1, m_totdisc2, m_Nettax, m_totpamt, m_totcqty, m_tcval As Double
        Dim m_serialno, m_ProdMrp, m_mrp, m_product As String
        Dim m_cdisc1, m_cdisc2, m_toterpsaleqty, m_totFreeqty, m_totrepqty, m_Taxamount, m_toterpsaleval As Double
        ' m_gdisc1, m_gdisc2, m_gcval and m_gtval are grand sums over every record and are never
        ' reset; m_CRate holds the amount left after the first percentage discount.
        Dim m_gdisc1, m_gdisc2, m_gcval, m_gtval, m_CRate As Double
        Dim m_grossworth, m_FVal, m_repqty, m_tax, m_amt1 As Double
        Dim m_Discamt1, m_Discamt2, M_DiscPer1, M_DiscPer2 As Double
        Dim m_SalePrefix, m_TransferPrefix As String
        Dim m_MainQuery, m_MainQuery1, m_MainQuery2 As String
        Dim heading As String
        Dim TempQty As String
        Dim m_sbatchtoprint As String
        ' Holds the pieces of the batch-to-print discount string after splitting on "+".
        Dim Discarry() As Object
        Dim PMSDB As ADODB.Connection

        ' Any failing statement, such as a bad connection string, a malformed query or a missing
        ' form member, is skipped, and execution goes on with the next line, so no exception
        ' reaches the caller.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        ' The connection stays open for the whole run and is closed either in the cancel branch or
        ' at the very end.
        PMSDB = New ADODB.Connection
        PMSDB.Open(constring)
        Dim rs8 As New ADODB.Recordset

        ' LetterFormat 0 shows the form and a cancellable progress window; any other value builds
        ' the grid while the form is hidden and skips the progress window.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Label3's font is rebuilt from its own name and size, so only the style changes to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Label3.Text = "HQtr Level Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        myform.Text = "|| HQtr Level Wise Product (Special Report) ||"

        ' Every grid and label access below goes through the late-bound form, so member names must
        ' match the form's controls exactly.
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' Eight columns: description, MRP, quantity, DISC1, DISC2, TAX, AMT and NET AMT;
            ' alignment 1 is left-centre and 7 is right-centre, so text sits left and numbers
            ' right.
            .MSHFlexGrid1.set_Cols(8)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / LABEL / PRODUCT")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "MRP")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "QTY+FREE+RPL")
            .MSHFlexGrid1.set_ColWidth(2, 1600)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DISC1")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "DISC2")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "TAX")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            ' The grid now has 3 rows and i is 1; the first district break below reuses this i.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1

            ' This first UNION ALL branch has the same column list and joins as the sale query,
            ' but its WHERE only admits lines whose sale party code and product code are both 0.
            ' It is placed ahead of every combination built below.
            m_MainQuery = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & m_SalePrefix & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  " & _
                          "FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode " & _
                          "Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"

            ' LTrim and RTrim make an all-spaces P_THQR count as blank, and the district condition
            ' is then left out of both queries.
            If LTrim(RTrim(P_THQR)) <> "" Then
                ' Sale lines are joined to product, level label (ProdLevel4.Sname via
                ' LevelProducts), customer party, its district and the salesperson (party_1). The
                ' INNER JOIN to party_1 drops sales with no matching salesperson. The LEFT JOINs
                ' keep lines that lack a product, label or district, though the Sname In condition
                ' then excludes lines with no label.
                m_MainQuery1 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & m_SalePrefix & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  " & _
                               "FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode " & _
                               "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ")"
                ' Same shape and column order as the sale query, read from Transferout and
                ' Transferoutdetail, so the two can be stacked by UNION ALL.
                m_MainQuery2 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & m_TransferPrefix & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt  " & _
                               "FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode " & _
                               "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ")"
            Else
                ' Without a district list, every district that has a matching label is reported.
                m_MainQuery1 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & m_SalePrefix & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  " & _
                               "FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode " & _
                               "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ProdLevel4.Sname In (" & P_TLabel & ")"
                m_MainQuery2 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & m_TransferPrefix & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt  " & _
                               "FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode " & _
                               "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ProdLevel4.Sname In (" & P_TLabel & ")"
            End If

            ' P_RTYPE 1 reports sales, 2 reports transfers and 3 reports both; any other value
            ' builds no query.
            If P_RTYPE = 1 Then
                ' The two-argument If returns its first operand unless it is Nothing; a
                ' concatenation is never Nothing, so the joined text is always used.
                m_lquery = If(m_MainQuery & " UNION ALL " & m_MainQuery1, "")
            ElseIf P_RTYPE = 2 Then
                m_lquery = If(m_MainQuery & " UNION ALL " & m_MainQuery2, "")
            ElseIf P_RTYPE = 3 Then
                ' Because grouping keys ignore the source table, a sale and a transfer with equal
                ' district, label, product and MRP merge into one grid row.
                m_lquery = If(m_MainQuery & " UNION ALL " & m_MainQuery1 & " UNION ALL " & m_MainQuery2, "")
            End If

            rs8 = Nothing
            rs8 = New ADODB.Recordset
            ' Sorting the whole union by HQR, Label, Product and mrp makes the single-pass break
            ' logic below work, because each group arrives as one contiguous run. The static
            ' cursor lets RecordCount return the real number of rows.
            rs8.Open(m_lquery & " Order By HQR,Label,Product,mrp", PMSDB, ADODB.CursorTypeEnum.adOpenStatic)
            heading = "HQtr/Level Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The progress window is opened only for on-screen output; otherwise gcnt keeps its
            ' default of 0.
            If LetterFormat = 0 Then
                gcnt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", heading)
            End If
            Dim recs As Integer
            ' With zero rows the loop and all totals are skipped, and the grid holds only the
            ' header and blank rows.
            recs = rs8.RecordCount

            If recs > 0 Then
                Dim m_Ccount As Long
                m_Ccount = rs8.RecordCount
                ' Each record adds into exactly one grid row, the current product and MRP row held
                ' in i. Before that it may emit total rows and heading rows.
                While rs8.EOF = False
                    If LetterFormat = 0 Then
                        ' If the user cancels in the progress window, the recordset and connection
                        ' are closed and the method returns at once. The grid keeps whatever rows
                        ' were built so far.
                        If SK_ModGlobal.pmsProcessStatus(gcnt, "") = True Then
                            rs8.Close()
                            rs8 = Nothing
                            PMSDB.Close()
                            pmsCloseProcess(gcnt)
                            Exit Sub
                        End If
                    End If

                    ' A Null or empty district (DBNull.ToString gives "") is grouped under the
                    ' text "BLANK HQR".
                    If rs8.Fields("HQR").Value.ToString <> "" Then
                        m_hqr = rs8.Fields("HQR").Value
                    Else
                        m_hqr = "BLANK HQR"
                    End If
                    ' m_sp2 holds the previous record's district. It starts as Nothing, which VB
                    ' string comparison treats as "", so the first record always triggers this
                    ' break.
                    If m_hqr <> m_sp2 Then
                        'Label total
                        If m_lno > 1 Then
                            ' A district change also ends the current label, so the pending label
                            ' total is written here. m_lno > 1 means the label had at least two
                            ' product and MRP rows; a label with a single row gets no total line.
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_disc1), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_disc2), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_Nettax), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_totpamt), "########0.00"))
                            ' NET AMT is derived from the already formatted grid text as AMT minus
                            ' DISC1 minus DISC2. For example, 1000.00 - 100.00 - 45.00 = 855,
                            ' which the next steps reformat as 855.00.
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                        End If

                        'HQtr total
                        If m_LabelCount > 1 Then
                            ' A district total is written only when the district held two or more
                            ' labels. Its TAX cell is m_totcqty and its AMT cell is m_tcval, the
                            ' district-level sums.
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "HQtr TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_totdisc1), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_totdisc2), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_totcqty), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_tcval), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                        End If

                        ' On the first district m_LabelCount is 0 and i is still 1, so the next
                        ' line trims Rows to 2 and the heading reuses row 2, leaving row 1 blank.
                        ' For later districts i is taken from Rows, so the next line adds one
                        ' blank spacer row before the heading. For example, with 10 rows, row 10
                        ' stays blank and the heading goes on row 11.
                        If m_LabelCount > 0 Then
                            i = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = i + 1

                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        .MSHFlexGrid1.set_TextMatrix(i, 0, m_hqr)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        ' Yellow marks district headings; the grand total row below uses the same
                        ' colour.
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' All label and district sums are reset here. Setting m_lno to 0 stops the
                        ' label-break block below from writing the same label total a second time.
                        ' Clearing m_pname forces that block to open a new label heading under
                        ' this district.
                        m_LabelCount = 0
                        m_HqrCount = m_HqrCount + 1
                        m_lno = 0
                        m_sp1 = ""
                        m_pname = ""
                        m_Nettax = 0
                        m_totpamt = 0
                        m_disc1 = 0
                        m_disc2 = 0
                        m_totcqty = 0
                        m_tcval = 0
                        m_totdisc1 = 0
                        m_totdisc2 = 0
                    End If

                    ' Stored after the break so that the next record compares against this
                    ' district.
                    m_sp2 = m_hqr
                    ' An empty label is grouped under the key "BLANK LABEL".
                    If rs8.Fields("Label").Value <> "" Then
                        m_sp1 = rs8.Fields("Label").Value
                    Else
                        m_sp1 = "BLANK LABEL"
                    End If
                    ' m_pname holds the previous label key; a change closes the old label and
                    ' opens a new one.
                    If m_sp1 <> m_pname Then
                        'Label total
                        If m_lno > 1 Then
                            ' Same label total as in the district break; here it fires when the
                            ' label changes inside one district.
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_disc1), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_disc2), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_Nettax), "########0.00"))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_totpamt), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 7
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                        End If

                        ' Writes the label heading row in bold and underlined. Clearing m_serialno
                        ' and m_mrp below makes the first product under this label print its name
                        ' and start a fresh row, even if it matches the last product of the
                        ' previous label.
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        .MSHFlexGrid1.set_TextMatrix(i, 0, rs8.Fields("Label").Value)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellFontunderline = True
                        m_product = ""
                        m_serialno = ""
                        m_ProdMrp = ""
                        m_mrp = ""
                        m_lno = 0
                        ' m_LabelCount counts labels in the current district and decides whether a
                        ' district total is written.
                        m_LabelCount = m_LabelCount + 1
                        m_Nettax = 0
                        m_totpamt = 0
                        m_disc1 = 0
                        m_disc2 = 0
                    End If

                    ' m_pname now carries this record's label key for the next comparison.
                    m_pname = m_sp1
                    ' The row key is the product name joined to its MRP; for example, "ABC" and
                    ' 12.5 give "ABC12.5". Each distinct key gets its own grid row.
                    m_ProdMrp = rs8.Fields("Product").Value & rs8.Fields("Mrp").Value
                    ' A new key appends one row and points i at it. All cell writes for this
                    ' record, and for later records with the same key, go to row i.
                    If m_ProdMrp <> m_mrp Then
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        m_product = rs8.Fields("Product").Value
                        ' When only the MRP changed, the description cell is left blank, so
                        ' several MRPs of one product appear under a single name.
                        If m_product <> m_serialno Then
                            .MSHFlexGrid1.set_TextMatrix(i, 0, rs8.Fields("Product").Value)
                        End If
                        m_serialno = rs8.Fields("Product").Value
                        ' MRP is written once per row, from the first record of the group.
                        .MSHFlexGrid1.set_TextMatrix(i, 1, Format(Val(rs8.Fields("Mrp").Value), "########0.00"))
                        ' Row-level sums restart here, while label, district and grand sums carry
                        ' on.
                        m_cdisc1 = 0
                        m_cdisc2 = 0
                        m_toterpsaleqty = 0
                        m_totFreeqty = 0
                        m_totrepqty = 0
                        m_Taxamount = 0
                        m_toterpsaleval = 0
                        ' m_lno counts product and MRP rows in the current label.
                        m_lno = m_lno + 1
                    End If

                    ' Remembers the key so that the next record with the same product and MRP adds
                    ' into row i.
                    m_mrp = rs8.Fields("Product").Value & rs8.Fields("Mrp").Value

                    ' Null numeric fields read as "" through ToString and are treated as 0.
                    If rs8.Fields("Qty").Value.ToString <> "" Then
                        m_grossworth = rs8.Fields("Qty").Value
                    Else
                        m_grossworth = 0
                    End If

                    If rs8.Fields("Free").Value.ToString <> "" Then
                        m_FVal = rs8.Fields("Free").Value
                    Else
                        m_FVal = 0
                    End If

                    If rs8.Fields("Rpl").Value.ToString <> "" Then
                        m_repqty = rs8.Fields("Rpl").Value
                    Else
                        m_repqty = 0
                    End If

                    If rs8.Fields("Tax").Value.ToString <> "" Then
                        m_tax = rs8.Fields("Tax").Value
                    Else
                        m_tax = 0
                    End If

                    If rs8.Fields("Amount").Value.ToString <> "" Then
                        m_amt1 = rs8.Fields("Amount").Value
                    Else
                        m_amt1 = 0
                    End If

                    ' Quantities accumulate across all records that share the row key. Assigning
                    ' the Format result back to a Double rounds each running sum to two decimals.
                    m_toterpsaleqty = Val(m_toterpsaleqty) + Val(m_grossworth)
                    m_toterpsaleqty = Format(Val(m_toterpsaleqty), "########0.00")

                    m_totFreeqty = Val(m_totFreeqty) + Val(m_FVal)
                    m_totFreeqty = Format(Val(m_totFreeqty), "########0.00")

                    m_totrepqty = Val(m_totrepqty) + Val(m_repqty)
                    m_totrepqty = Format(Val(m_totrepqty), "########0.00")

                    ' Each line's tax is added at four levels: row (m_Taxamount), district
                    ' (m_totcqty), grand (m_gcval) and label (m_Nettax). The amount is added the
                    ' same way below.
                    m_Taxamount = Val(m_Taxamount) + Val(m_tax)
                    m_totcqty = Val(m_totcqty) + Val(m_tax)
                    m_gcval = Val(m_gcval) + Val(m_tax)
                    m_Nettax = Val(m_Nettax) + Val(m_tax)

                    ' The detail Amount becomes AMT in the grid and is the base that NET AMT is
                    ' derived from.
                    m_toterpsaleval = Val(m_toterpsaleval) + Val(m_amt1)
                    m_tcval = Val(m_tcval) + Val(m_amt1)
                    m_gtval = Val(m_gtval) + Val(m_amt1)
                    m_totpamt = Val(m_totpamt) + Val(m_amt1)

                    ' QTY+FREE+RPL shows only the parts in use. Quantity 10, free 2, replacement 0
                    ' gives "10+2"; 10, 0, 1 gives "10+0+1"; 10, 0, 0 gives "10".
                    If Val(m_totFreeqty) > 0 Or Val(m_totrepqty) > 0 Then
                        If Val(m_totrepqty) > 0 Then
                            TempQty = Val(m_toterpsaleqty) & "+" & Val(m_totFreeqty) & "+" & Val(m_totrepqty)
                        Else
                            TempQty = Val(m_toterpsaleqty) & "+" & Val(m_totFreeqty)
                        End If
                    Else
                        TempQty = Val(m_toterpsaleqty)
                    End If

                    ' Row cells are rewritten with the running sums on every record of the group,
                    ' so the group's last record leaves its totals in the row.
                    .MSHFlexGrid1.set_TextMatrix(i, 2, TempQty)
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_Taxamount), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_toterpsaleval), "########0.00"))

                    ' BtoP holds discount percentages as text such as "10+5"; when it is blank,
                    ' the stored discount amount is used as DISC1 instead.
                    If rs8.Fields("BtoP").Value.ToString <> "" Then
                        m_sbatchtoprint = rs8.Fields("BtoP").Value
                    Else
                        m_sbatchtoprint = ""
                    End If

                    If rs8.Fields("Discount").Value.ToString <> "" Then
                        m_Discamt1 = rs8.Fields("Discount").Value
                    Else
                        m_Discamt1 = 0
                    End If
                    ' m_Discamt2 is the line Amount, the base that the percentages apply to.
                    If rs8.Fields("Amount").Value.ToString <> "" Then
                        m_Discamt2 = rs8.Fields("Amount").Value
                    Else
                        m_Discamt2 = 0
                    End If
                    M_DiscPer1 = 0
                    M_DiscPer2 = 0
                    If LTrim(RTrim(m_sbatchtoprint)) <> "" Then
                        ' Index 0 is the first percentage; index 1, when present, is the second.
                        Discarry = Split(m_sbatchtoprint, "+")
                        If Val(Discarry(0)) > 0 Then
                            ' For example, Amount 1000 with "10+5" gives DISC1 = 1000 * 10 / 100 =
                            ' 100.
                            M_DiscPer1 = Val(m_Discamt2) * Val(Discarry(0)) / 100
                        End If
                        M_DiscPer1 = Format(Val(M_DiscPer1), "########0.00")
                        ' The second percentage is taken on the amount left after the first, so
                        ' the two compound. CRate = 1000 - 100 = 900 and DISC2 = 900 * 5 / 100 =
                        ' 45, a combined 145 rather than 150.
                        If UBound(Discarry) >= 1 Then
                            If Val(Discarry(1)) > 0 Then
                                m_CRate = Val(m_Discamt2) - Val(M_DiscPer1)
                            End If
                            M_DiscPer2 = Val(m_CRate) * Val(Discarry(1)) / 100
                            M_DiscPer2 = Format(Val(M_DiscPer2), "########0.00")
                        End If
                    Else
                        ' Without a percentage string, DISC1 is the detail discount amount and
                        ' DISC2 stays 0.
                        M_DiscPer1 = m_Discamt1
                    End If
                    ' Both discounts are summed at row, district, grand and label levels,
                    ' mirroring the tax and amount sums.
                    m_cdisc1 = Val(m_cdisc1) + Val(M_DiscPer1)
                    m_cdisc2 = Val(m_cdisc2) + Val(M_DiscPer2)
                    m_totdisc1 = Val(m_totdisc1) + Val(M_DiscPer1)
                    m_totdisc2 = Val(m_totdisc2) + Val(M_DiscPer2)
                    m_gdisc1 = Val(m_gdisc1) + Val(M_DiscPer1)
                    m_gdisc2 = Val(m_gdisc2) + Val(M_DiscPer2)
                    m_disc1 = Val(m_disc1) + Val(M_DiscPer1)
                    m_disc2 = Val(m_disc2) + Val(M_DiscPer2)

                    ' DISC1 and DISC2 are rewritten with the row's running sums. NET AMT is then
                    ' recomputed from the displayed AMT, DISC1 and DISC2 text and formatted to two
                    ' decimals.
                    .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_cdisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_cdisc2), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                    ' Moves to the next record; the loop ends at EOF.
                    rs8.MoveNext()
                End While

                'Label total
                If m_lno > 1 Then
                    ' After the last record the pending label total is written, using the same
                    ' m_lno > 1 rule as at a break.
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_disc1), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_disc2), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_Nettax), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_totpamt), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                End If

                'HQtr total
                If m_LabelCount > 1 Then
                    ' Next comes the last district's total, written only if that district had more
                    ' than one label.
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "HQtr TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_totdisc1), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_totdisc2), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_totcqty), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_tcval), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.Cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                End If

                'Grand total
                If m_HqrCount > 1 Then
                    ' A grand total row appears only when more than one district was reported. It
                    ' follows one blank row and uses the never-reset grand sums.
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "G TOTAL : ")
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 3, Format(Val(m_gdisc1), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(m_gdisc2), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' TAX here is m_gcval, the sum of every reported line's tax.
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(m_gcval), "########0.00"))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(m_gtval), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Val(.MSHFlexGrid1.get_TextMatrix(i, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(i, 4)))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 7)), "########0.00"))
                End If
            End If
            ' State 1 is adStateOpen, so the recordset is closed only if its open succeeded.
            If Not IsNothing(rs8) Then
                If rs8.State = 1 Then
                    rs8.Close()
                End If
                rs8 = Nothing
            End If

            ' Appends one trailing empty row after the report.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1
            ' Row 0 becomes the fixed header, and the current cell is set to row 1, column 0.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' Column moves use current indexes. Index 7 (NET AMT) moves to position 5, which
            ' leaves AMT at index 7. The next line moves AMT to position 3. The final order is
            ' description, MRP, QTY, AMT, DISC1, DISC2, NET AMT, TAX.
            .MSHFlexGrid1.set_ColPosition(7, 5)
            .MSHFlexGrid1.set_ColPosition(7, 3)

            ' The user log entry records the form caption and at most the first 200 characters of
            ' the report caption, for the operator passed in.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' The progress handle is closed on the normal path in both modes; gcnt is 0 when
            ' LetterFormat is not 0.
            pmsCloseProcess(gcnt)
        End With

        ' The connection is closed after the With block, so the cancel branch, which returns
        ' earlier, closes it on its own.
        PMSDB.Close()
        rs8 = Nothing
        ' Forces a garbage collection before returning.
        GC.Collect()
    End Sub

End Class
