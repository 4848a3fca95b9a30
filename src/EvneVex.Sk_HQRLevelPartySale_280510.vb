' Builds an on-screen sales report grouped by headquarters (district), then product label, then
' party, from sale and transfer-out lines within a date range. The sub opens its own ADO
' connection and builds one UNION ALL query from up to three SELECT strings chosen by P_RTYPE. It
' then walks the sorted rows once. On that walk it writes a heading row whenever the district or
' label changes, keeps one running row per party, and writes label, district and grand subtotals
' at each break and after the last row. Four sets of Double accumulators (party, label, district,
' grand) are fed from every record and reset at different breaks, so the order of updates and
' resets decides every total shown. Finally it trims a spacer column, logs the run through
' WriteUserlog and closes the progress display and the connection.
Partial Public Class EvneVex

    ''' <summary>
    ''' P_TLabel and P_THQR are pasted straight into SQL IN lists, so each must already be a
    ''' comma-separated list of quoted names such as 'A','B'. p_Dt1 and p_Dt2 are placed between #
    ''' marks, so they must be date text the database accepts as a date literal. cdt1 and cdt2 are
    ''' used only in the captions.
    ''' </summary>
    Public Sub Sk_HQRLevelPartySale_280510(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TLabel As Object, ByVal P_THQR As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With this in force, a failed query or a bad field read is passed over and the next
        ' statement runs. A broken query therefore gives an empty or partial grid rather than an
        ' exception.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog

        ' The connection is local to this sub and is closed on both of its exit paths: the cancel
        ' exit inside the loop and the normal end.
        Dim adoConnection As New ADODB.Connection
        With adoConnection
            Call .Open(constring)
        End With

        Dim StrSql As String
        Dim StrSql2 As String
        Dim StrSql3 As String
        Dim strSale As String
        Dim strTras As String

        Dim selectText As String

        Dim hqr As String
        Dim hqr1 As String

        Dim bp1 As String
        Dim bp2 As String
        Dim bp3 As String
        Dim temp1 As String

        Dim retval As Integer
        Dim tmprec1 As Integer
        Dim pctr As Integer
        Dim jctr As Integer
        Dim jrctr As Integer
        Dim rowstr As Integer

        ' billSno and orderno hold the invoice number and product name of the current record.
        ' tmpBill and tmpPrDs wrap them in pipes before the seen lists are searched.
        Dim billSno As String
        Dim orderno As String
        Dim tmpBill As String
        Dim tmpPrDs As String

        ' These are per-party counts of distinct invoices (billctr) and distinct products
        ' (rowfltBillctr), shown in NO OF BILLS and NO OF PRODUCTS.
        Dim billctr As Double
        Dim rowfltBillctr As Double

        ' These are label subtotals. They are reset at each new label and at each new district,
        ' and they are printed as the TOTAL row.
        Dim rowflttotsales As Double
        Dim rowflttotdisc As Double
        Dim rowflttotSexpiry As Double
        Dim rowflttottax As Double
        Dim rowflttotnetamt As Double

        ' These are district subtotals. They are reset only when the district changes, and they
        ' are printed as the HQtr TOTAL row.
        Dim rowflttotsales1 As Double
        Dim rowflttotdisc1 As Double
        Dim rowflttotSexpiry1 As Double
        Dim rowflttottax1 As Double
        Dim rowflttotnetamt1 As Double

        ' These are grand totals. They are never reset and are printed once as GRAND TOTAL.
        Dim rowflttotsales2 As Double
        Dim rowflttotdisc2 As Double
        Dim rowflttotSexpiry2 As Double
        Dim rowflttottax2 As Double
        Dim rowflttotnetamt2 As Double

        ' These are per-party running sums written into the party's own row. They are reset
        ' whenever a new party row starts.
        Dim colflttotsales As Double
        Dim colflttottax As Double
        Dim colflttotnetamt As Double

        Dim tmpstr As String
        Dim StrVGVAL As String
        Dim StrVGVAL2 As String

        Dim tmpSamt As Double
        Dim tmpcoltax As Double
        Dim tmpcolnetamt As Double

        ' tmpDisc2 and tmpDisc3 are the first and second discount of one record. tmpDisc1 and
        ' SBillDisc1 sum them for the current party.
        Dim tmpDisc1 As Double
        Dim tmpDisc2 As Double
        Dim tmpDisc3 As Double
        Dim tmpSalesValueAfterDiscount1 As Double
        Dim sbilldisc As Double
        Dim sbilldiscamt As Double
        Dim SBillDisc1 As Double

        Dim NoofPrdsSLParty As Double
        Dim tmpTotPrds As Double
        Dim TotPrds As Double

        Dim ProdLevel4Sname As String
        Dim Proc As String
        Dim Proc1 As String
        Dim Proc2 As String

        ' This array holds the parts of the BtoP text after it is split on "+".
        Dim tmpscmb() As Object
        Dim result1 As New ADODB.Recordset

        ' LetterFormat 0 means interactive use: the form is shown and a cancellable progress
        ' display is used. Any other value hides the form and skips the progress checks.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' The heading label is made bold, keeping its current font name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "HQtr Wise Party Lebeled Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Lebel Wise HQtr Party (Special Report) ||"

        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' There are nine columns. Column 0 holds the district, label or party text. Column 1
            ' is a one-twip blank spacer that is removed at the end. Columns 2 to 6 hold amounts,
            ' and columns 7 and 8 the two counts. Widths are in twips; alignment 1 is left-centre
            ' and 7 is right-centre.
            .MSHFlexGrid1.set_Cols(9)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / LABEL / PARTY")
            .MSHFlexGrid1.set_ColWidth(0, 3200)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "")
            .MSHFlexGrid1.set_ColWidth(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "AMT")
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

            .MSHFlexGrid1.set_TextMatrix(0, 6, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "NO OF PRODUCTS")
            .MSHFlexGrid1.set_ColWidth(7, 1800)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "NO OF BILLS")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            ' This SELECT filters on party code 0 and product number 0, and it is always the first
            ' branch of the union. Its column list and aliases must therefore match StrSql2 and
            ' StrSql3 column for column. NetAmt is quantity times rate minus line discount, so
            ' quantity 10, rate 50 and discount 20 give 480.
            StrSql = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & strSale & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Pcode = (0)" + " And Saledetail.Pno1 = (0)"
            ' When no headquarters list is given, the district filter is dropped and every
            ' district is included. The label filter is always applied.
            If LTrim(RTrim(P_THQR)) <> "" Then
                StrSql2 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & strSale & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ")"
                ' The transfer-out query mirrors the sale query table for table and uses the same
                ' aliases. The loop below therefore reads both kinds of row through the same field
                ' names.
                StrSql3 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & strTras & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt  FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ")"
            Else
                StrSql2 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & strSale & " + sale.invno As invno, sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd, sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl, saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt  FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ProdLevel4.Sname In (" & P_TLabel & ")"
                StrSql3 = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & strTras & " + Transferout.invno As invno, Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd, Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP, ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl, Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt  FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ProdLevel4.Sname In (" & P_TLabel & ")"
            End If

            ' 1 adds sale lines, 2 adds transfer-out lines and 3 adds both. UNION ALL keeps
            ' duplicate rows, so two identical lines are both counted.
            If P_RTYPE = 1 Then
                selectText = StrSql & " UNION ALL " & StrSql2
            ElseIf P_RTYPE = 2 Then
                selectText = StrSql & " UNION ALL " & StrSql3
            ElseIf P_RTYPE = 3 Then
                selectText = StrSql & " UNION ALL " & StrSql2 & " UNION ALL " & StrSql3
            End If

            result1 = Nothing
            result1 = New ADODB.Recordset
            ' The break logic below depends on the sort by HQR, Label and Party, because each
            ' district, label and party must arrive as one unbroken run. A static cursor is used
            ' so that RecordCount gives a real count.
            result1.Open(selectText & " Order By HQR,Label,Party", adoConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' tmprec1 > 0 guards the whole loop. With no rows, the grid keeps only its header and
            ' one blank row.
            tmprec1 = result1.RecordCount
            temp1 = "HQtr Wise Party Lebeled Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' retval is the handle returned by pmsSetProcess and is passed back to
            ' pmsProcessStatus and pmsCloseProcess. When LetterFormat is not 0, retval stays 0.
            If LetterFormat = 0 Then
                retval = pmsSetProcess("Please Wait !!! Preparing Report.....", temp1)
            End If

            If tmprec1 > 0 Then
                Dim StrVG As String
                Dim tmprec2 As Long = result1.RecordCount

                While Not result1.EOF

                    ' A true result from pmsProcessStatus stops the report at once. The recordset,
                    ' connection and progress display are closed, and the grid keeps the rows
                    ' already written, without their subtotals.
                    If LetterFormat = 0 Then
                        If pmsProcessStatus(retval, "") Then
                            result1.Close()
                            adoConnection.Close()
                            pmsCloseProcess(retval)
                            Exit Sub
                        End If
                    End If

                    ' A null or empty district is shown as BLANK HQR, so such rows still group
                    ' together and trigger breaks like any named district.
                    If result1.Fields("Hqr").Value.ToString <> "" Then
                        hqr = result1.Fields("Hqr").Value
                    Else
                        hqr = "BLANK HQR"
                    End If

                    ' This is the district break. Before the new heading is written, the previous
                    ' district is closed off. First its last label gets a TOTAL row if that label
                    ' had more than one party, then the district gets an HQtr TOTAL row if it had
                    ' more than one label. hqr1 is empty on the first record, so the first
                    ' district always enters here with every counter at 0 and nothing is written.
                    If hqr <> hqr1 Then
                        If pctr > 1 Then
                            rowstr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rowstr + 1

                            .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "TOTAL : ")
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt), "########0.00"))

                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        If jctr > 1 Then
                            rowstr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rowstr + 1

                            .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "HQtr TOTAL : ")
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt1), "########0.00"))

                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        ' jctr is 0 only before the first district. A blank spacer row therefore
                        ' separates districts, but none comes before the first.
                        If jctr > 0 Then
                            rowstr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rowstr + 1
                        End If

                        ' Only column 0 of the district heading row is coloured yellow.
                        rowstr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rowstr + 1
                        .MSHFlexGrid1.set_TextMatrix(rowstr, 0, hqr)

                        .MSHFlexGrid1.Row = rowstr
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        ' Resetting Proc1 to empty forces the label break on the very next check,
                        ' and that break in turn resets Proc2. Each district therefore starts with
                        ' a fresh label heading and a new party row, even when the names repeat
                        ' those at the end of the previous district.
                        jctr = 0
                        jrctr = jrctr + 1
                        pctr = 0
                        ProdLevel4Sname = ""
                        Proc1 = ""
                        rowflttottax = 0
                        rowflttotnetamt = 0
                        rowflttotsales = 0
                        rowflttotdisc = 0
                        rowflttotSexpiry = 0
                        rowflttottax1 = 0
                        rowflttotnetamt1 = 0
                        rowflttotsales1 = 0
                        rowflttotdisc1 = 0
                        rowflttotSexpiry1 = 0
                    End If

                    hqr1 = hqr

                    ' This is the same blank substitution as for the district, used only for the
                    ' break comparison. The heading row below writes the raw Label field.
                    If result1.Fields("Label").Value.ToString <> "" Then
                        ProdLevel4Sname = result1.Fields("Label").Value
                    Else
                        ProdLevel4Sname = "BLANK LABEL"
                    End If

                    ' This is the label break. A TOTAL row for the previous label is written only
                    ' when that label had two or more parties (pctr > 1), because a single party's
                    ' row already shows the same figures.
                    If ProdLevel4Sname <> Proc1 Then

                        If pctr > 1 Then
                            rowstr = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rowstr + 1

                            .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "TOTAL : ")
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt), "########0.00"))

                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rowstr
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        ' The label heading row is bold and underlined, which sets it apart from
                        ' the yellow district rows and the plain party rows.
                        rowstr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rowstr + 1
                        .MSHFlexGrid1.set_TextMatrix(rowstr, 0, result1.Fields("Label").Value)

                        .MSHFlexGrid1.Row = rowstr
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellFontunderline = True

                        StrVGVAL2 = ""
                        tmpstr = ""
                        Proc = ""
                        Proc2 = ""
                        ' jctr counts the labels in the current district. It decides, at the next
                        ' district break and at the end, whether an HQtr TOTAL row is needed.
                        jctr = jctr + 1
                        pctr = 0
                        rowflttottax = 0
                        rowflttotnetamt = 0
                        rowflttotsales = 0
                        rowflttotdisc = 0
                        rowflttotSexpiry = 0
                    End If

                    Proc1 = ProdLevel4Sname
                    Proc = result1.Fields("Party").Value.ToString

                    ' This is the party break. A new grid row is added and rowstr is left pointing
                    ' at it. Every later record for the same party overwrites that row's cells
                    ' with the updated running totals, so the row always shows the sums so far.
                    If Proc <> Proc2 Then
                        rowstr = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rowstr + 1
                        .MSHFlexGrid1.set_TextMatrix(rowstr, 0, result1.Fields("Party").Value)

                        bp1 = ""
                        bp2 = ""
                        billctr = 0
                        rowfltBillctr = 0
                        tmpDisc1 = 0
                        SBillDisc1 = 0
                        NoofPrdsSLParty = 0
                        tmpTotPrds = 0
                        TotPrds = 0
                        colflttottax = 0
                        colflttotnetamt = 0
                        colflttotsales = 0
                        pctr = pctr + 1
                    End If

                    ' Proc2 keeps the party of the previous record so the next pass can detect a
                    ' change.
                    Proc2 = result1.Fields("Party").Value.ToString

                    ' Null fields become 0, so adding them to the totals never fails.
                    If result1.Fields("Amount").Value.ToString <> "" Then
                        tmpSamt = result1.Fields("Amount").Value
                    Else
                        tmpSamt = 0
                    End If

                    If result1.Fields("Tax").Value.ToString <> "" Then
                        tmpcoltax = result1.Fields("Tax").Value.ToString
                    Else
                        tmpcoltax = 0
                    End If

                    If result1.Fields("NetAmt").Value.ToString <> "" Then
                        tmpcolnetamt = result1.Fields("NetAmt").Value.ToString
                    Else
                        tmpcolnetamt = 0
                    End If

                    ' Each record's tax, net amount and amount are added to all four levels at
                    ' once: party, district (suffix 1), grand (suffix 2) and label (no suffix).
                    ' For example, two lines with amounts 100 and 250 for one party leave
                    ' colflttotsales at 350 and add 350 to each of the other three.
                    colflttottax = Val(colflttottax) + Val(tmpcoltax)
                    rowflttottax1 = Val(rowflttottax1) + Val(tmpcoltax)
                    rowflttottax2 = Val(rowflttottax2) + Val(tmpcoltax)
                    rowflttottax = Val(rowflttottax) + Val(tmpcoltax)

                    colflttotnetamt = Val(colflttotnetamt) + Val(tmpcolnetamt)
                    rowflttotnetamt1 = Val(rowflttotnetamt1) + Val(tmpcolnetamt)
                    rowflttotnetamt2 = Val(rowflttotnetamt2) + Val(tmpcolnetamt)
                    rowflttotnetamt = Val(rowflttotnetamt) + Val(tmpcolnetamt)

                    colflttotsales = Val(colflttotsales) + Val(tmpSamt)
                    rowflttotsales1 = Val(rowflttotsales1) + Val(tmpSamt)
                    rowflttotsales2 = Val(rowflttotsales2) + Val(tmpSamt)
                    rowflttotsales = Val(rowflttotsales) + Val(tmpSamt)

                    ' Only the party's own row is written here; the label, district and grand sums
                    ' are printed later at their breaks.
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(colflttotsales), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(colflttottax), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(colflttotnetamt), "########0.00"))

                    ' BtoP holds one or two discount percentages joined by "+", such as "10+5".
                    If result1.Fields("BtoP").Value.ToString <> "" Then
                        StrVGVAL = result1.Fields("BtoP").Value.ToString
                    Else
                        StrVGVAL = ""
                    End If

                    If result1.Fields("discount").Value.ToString <> "" Then
                        sbilldisc = result1.Fields("discount").Value
                    Else
                        sbilldisc = 0
                    End If

                    If result1.Fields("Amount").Value.ToString <> "" Then
                        sbilldiscamt = result1.Fields("Amount").Value
                    Else
                        sbilldiscamt = 0
                    End If

                    ' With BtoP "10+5" and an amount of 1000, the first discount is 1000 × 10 /
                    ' 100 = 100.00. The second is taken on the reduced value: (1000 − 100) × 5 /
                    ' 100 = 45.00. Passing each result through Format rounds it to two places.
                    tmpDisc2 = 0
                    tmpDisc3 = 0
                    If LTrim(RTrim(StrVGVAL)) <> "" Then
                        tmpscmb = Split(StrVGVAL, "+")
                        If Val(tmpscmb(0)) > 0 Then
                            tmpDisc2 = (Val(sbilldiscamt) * Val(tmpscmb(0))) / 100
                            tmpDisc2 = Format(Val(tmpDisc2), "########0.00")
                        End If

                        ' A single percentage such as "10" has no second part, so the second
                        ' discount stays 0.
                        If UBound(tmpscmb) >= 1 Then
                            If Val(tmpscmb(1)) > 0 Then
                                tmpSalesValueAfterDiscount1 = Val(sbilldiscamt) - Val(tmpDisc2)
                                tmpDisc3 = (Val(tmpSalesValueAfterDiscount1) * Val(tmpscmb(1))) / 100
                                tmpDisc3 = Format(Val(tmpDisc3), "########0.00")
                            End If
                        End If
                    Else
                        ' Without BtoP, the stored line discount is used as the first discount and
                        ' the second stays 0.
                        tmpDisc2 = sbilldisc
                    End If

                    ' The DISC1 totals (column 3) collect the first discount and the DISC2 totals
                    ' (column 4) collect the second, at all four levels.
                    tmpDisc1 = Val(tmpDisc1) + Val(tmpDisc2)
                    SBillDisc1 = Val(SBillDisc1) + Val(tmpDisc3)
                    rowflttotdisc1 = Val(rowflttotdisc1) + Val(tmpDisc2)
                    rowflttotSexpiry1 = Val(rowflttotSexpiry1) + Val(tmpDisc3)
                    rowflttotdisc2 = Val(rowflttotdisc2) + Val(tmpDisc2)
                    rowflttotSexpiry2 = Val(rowflttotSexpiry2) + Val(tmpDisc3)
                    rowflttotdisc = Val(rowflttotdisc) + Val(tmpDisc2)
                    rowflttotSexpiry = Val(rowflttotSexpiry) + Val(tmpDisc3)

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(tmpDisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(SBillDisc1), "########0.00"))

                    billSno = result1.Fields("Invno").Value

                    ' Invoice numbers are kept in bp1 wrapped in pipes, so a search for |1| never
                    ' matches inside |12|. Invoices 7, 7 and 12 for one party give a bill count of
                    ' 2. bp1 is reset at each new party, so the count is per party.
                    tmpBill = "|" & billSno & "|"
                    If InStr(bp1, tmpBill) = 0 Then
                        billctr = Val(billctr) + 1
                        If bp1 = "" Then
                            bp1 = tmpBill
                        Else
                            bp1 = bp1 & "," & tmpBill
                        End If
                    End If

                    ' Distinct products per party are counted the same way, using the product
                    ' name, to give NO OF PRODUCTS.
                    orderno = result1.Fields("Product").Value
                    tmpPrDs = "|" & orderno & "|"
                    If InStr(bp2, tmpPrDs) = 0 Then
                        rowfltBillctr = Val(rowfltBillctr) + 1
                        If bp2 = "" Then
                            bp2 = tmpPrDs
                        Else
                            bp2 = bp2 & "," & tmpPrDs
                        End If
                    End If

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 7, Val(rowfltBillctr))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 8, Val(billctr))

                    StrVG = bp3 & "-" & ProdLevel4Sname & "-" & Proc

                    result1.MoveNext()
                End While

                ' After the last record, the pending totals are written in the same order as at a
                ' district break: the label TOTAL if that label had more than one party, then the
                ' HQtr TOTAL if the district had more than one label.
                If pctr > 1 Then
                    rowstr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowstr + 1

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "TOTAL : ")
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt), "########0.00"))

                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                End If

                If jctr > 1 Then
                    rowstr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowstr + 1

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "HQtr TOTAL : ")
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt1), "########0.00"))

                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                End If

                ' A grand total is written only when more than one district appeared. The first
                ' added row is a blank spacer and the second holds the highlighted totals.
                If jrctr > 1 Then
                    rowstr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowstr + 1

                    rowstr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowstr + 1

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 2, Format(Val(rowflttotsales2), "########0.00"))
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 3, Format(Val(rowflttotdisc2), "########0.00"))
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 4, Format(Val(rowflttotSexpiry2), "########0.00"))
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 5, Format(Val(rowflttottax2), "########0.00"))
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(rowstr, 6, Format(Val(rowflttotnetamt2), "########0.00"))
                    .MSHFlexGrid1.Row = rowstr
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                End If
            End If

            ' This runs whether or not any rows were found, so the recordset is also released on
            ' the empty path.
            If Not IsNothing(result1) Then
                If result1.State = ADODB.ObjectStateEnum.adStateOpen Then
                    result1.Close()
                End If
                result1 = Nothing
            End If

            ' A trailing empty row is added. With FixedRows set to 1, only the header row stays
            ' fixed when scrolling.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' This moves NET AMT (column 6) to position 5, ahead of TAX. It comes after every
            ' value has been written by its original index.
            .MSHFlexGrid1.set_ColPosition(6, 5)
            ' The zero-width spacer column 1 is moved to the end and then cut off by reducing
            ' Cols, leaving eight columns. This must follow all writes, because the code above
            ' addresses cells by the original column indexes.
            .MSHFlexGrid1.set_ColPosition(1, .MSHFlexGrid1.get_Cols() - 1)
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)

            ' The log gets the form caption and at most the first 200 characters of the heading
            ' text.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

            ' pmsCloseProcess is called with retval even when no progress display was opened, in
            ' which case retval is 0.
            pmsCloseProcess(retval)
            If adoConnection.State = ADODB.ObjectStateEnum.adStateOpen Then
                adoConnection.Close()
            End If
        End With
        adoConnection.Close()
        result1 = Nothing
        GC.Collect()
    End Sub

End Class
