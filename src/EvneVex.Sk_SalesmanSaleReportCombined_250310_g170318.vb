' Builds a multi-section delivery and collection report as text rows appended to a hierarchical
' flex grid, for the company orders listed in P_TCSno. P_RTYPE chooses the source: sale invoices
' (1), transfer-out invoices (2) or both joined with UNION (3). One recordset, Rs, is opened, read
' and closed for each section in turn: invoice listing, totals, collections, sales returns, given
' against sold, replacements, and optional sales detail. Ac is shared by every section as the
' index of the row just appended, and counters such as Kk1, Kk2 and ad carry over between
' sections. Only the first report query is checked for errors; later failures are passed over
' because of On Error Resume Next.
Partial Public Class EvneVex
    ''' <summary>
    ''' Opens its own connection from constring, so the passed con2 is replaced and only used inside
    ''' the call. P_TCSno is pasted directly into SQL IN (...) lists, so it must already be a valid
    ''' list such as 12,13. p_Dt1 and p_Dt2 limit only the collection, cash-bill and return-status
    ''' queries. Every other section is chosen through the order list. P_PSaledetail above zero adds
    ''' the sales detail section. No return value is assigned.
    ''' </summary>
    Public Function Sk_SalesmanSaleReportCombined_250310_g170318(ByVal constring As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_TCSno As Object, ByVal p_Dt1 As Date, ByVal p_Dt2 As Date, ByVal P_RTYPE As Object, ByVal con2 As ADODB.Connection, ByVal P_PSaledetail As Object)
        ' After this line, any runtime error skips the failing statement and execution goes on. A
        ' failed query therefore leaves Rs closed or stale rather than stopping the report, and
        ' only the check after the main query looks at Err.
        On Error Resume Next
        ' The connection is closed again at the end, and also on the early exit after a failed
        ' main query.
        con2 = New ADODB.Connection
        con2.Open(constring)
        ' Every local here is an untyped Object. That is why arithmetic below wraps values in Val:
        ' Val reads the leading numeric part of the text form, so a blank or non-numeric value
        ' counts as 0.
        Dim P_SaleReportWord, P_ToutReportWord
        Dim S1, S2, S3, Tsnos, Tkt, Trno, RLR, Txts, Txts1
        Dim ad, Kk1, Kk2, Tk, Tl, m1, m2, m3, m4, m5, m6, m7, m11, m8g, m12, m13
        Dim P_CashS, P_CashT, P_ChqS, P_ChqT, P_Cond1, P_Cond2, PQTRY, PQTRY1, PQTRY2
        Dim Utra1, Ac
        Dim tTval1, Tva, Txas, Tva2, Tva1, clr, GTQval, GTFval, CashPaid, Chqpaid, NetPaid
        Dim Tothadj, m8, m9, m10, Salesman, tSalesman, m8f, m8b, m10f
        Dim finv, rst1, c0, fqty1, Tpfx, D9, D7, e1, e2
        Dim Tqty, Tfree, Tweight, Tvalue, TSch, Tdisc, Amt, DisAmt, D8, Tda1, Tbase
        Dim ac1, ac2
        Dim tTotQ, BqCash, AqCash, Totagq, Bqcard, AqCard, P_Collectedby
        Dim Tdval, Beqty, Aeqty, TotCSch, Tval, ChqAmt, Tpmopval, adj, TMop
        Dim Cashcollction, ChqCollection, Tcq, Tm, d3, d4, d5, d6, Tamt
        Dim Tcq1, TBq1
        Dim D0, D1, D2, tEqty, tEdisc, Tretamt, itotal
        Dim iFqty, iFqty1, iFrpl, iBqty, iBqty1, iBrpl, iErpl, iErpl1, iTErpl, Tvalue1
        Dim F1, F2, TvalT, GQ, SQ
        ' Rs is the only recordset. Each section must close it before the next Open, or that Open
        ' fails and is skipped silently.
        Dim Rs As New ADODB.Recordset
        ' Reads the first Parameter row for the invoice-number prefixes. A non-null word W becomes
        ' the SQL literal 'W-', so a sale numbered 45 is shown as W-45. A Null word gives '' and
        ' the number is shown bare.
        Rs.Open("Select * From Parameter", con2, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rs!SaleReportWord.Value) = False Then
            P_SaleReportWord = "'" & Rs!SaleReportWord.Value & "-'"
        Else
            P_SaleReportWord = "''"
        End If

        If IsDBNull(Rs!ToutReportWord.Value) = False Then
            P_ToutReportWord = "'" & Rs!ToutReportWord.Value & "-'"
        Else
            P_ToutReportWord = "''"
        End If
        Rs.Close()
        ' S2 and S3 collect the first and last raw invoice numbers for the BILLS USED line. Tkt
        ' and Trno do the same for order numbers. Txts and Txts1 detect where one invoice's detail
        ' lines end and the next begin.
        S1 = ""
        S2 = ""
        S3 = ""
        Tsnos = ""
        Tkt = ""
        Trno = ""
        RLR = ""
        Txts = ""
        Txts1 = ""
        ad = 0
        Kk1 = 0
        Kk2 = 0
        Tk = 0
        Tl = 0
        m1 = 0
        m2 = 0
        m3 = 0
        m4 = 0
        m5 = 0
        m6 = 0
        m7 = 0
        m11 = 0
        m8g = 0
        m12 = 0
        m13 = 0
        ' These are correlated subqueries: they refer to the outer sale.invno or
        ' Transferout.invno, so they work only inside a query whose FROM has that table. Each sums
        ' type-15 adjustvalue amounts linked to money rows. The cash variants keep mop 'C' and the
        ' cheque variants keep every other mode. totype separates distribution (sale) from
        ' transfer-out adjustments.
        P_CashS = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop='C'"
        P_CashT = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop='C'"
        P_ChqS = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop <> 'C'"
        P_ChqT = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop <> 'C'"
        ' P_Cond1 counts the links from the outer invoice to a selected order of type SALE. A link
        ' counts when the invoice date falls within the order's fromdate to todate range, or
        ' equals the order's date. AND binds tighter than OR, which is why the invoice, Sno and
        ' Type tests are repeated in both branches. P_Cond2 is the same test for transfer-out
        ' invoices with type TOUT.
        P_Cond1 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
        P_Cond2 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

        Err.Clear()
        ' Each branch returns one row per invoice detail line. Rows are ordered by date, then
        ' length of the number, then the number itself, so that 9 sorts before 10 within a day.
        ' The Where clause keeps only invoices whose P_Cond count is above zero.
        If P_RTYPE = 1 Then
            Rs.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & P_SaleReportWord & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,Saledetail.freeQuantity+saledetail.repqty As Free, sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight As Weight,Sale.Paid As Paid,(" & P_CashS & ") As CashP,(" & P_ChqS & ") As ChqP,sale.invno As Invno1 " & " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno", con2, ADODB.CursorTypeEnum.adOpenStatic)
        ElseIf P_RTYPE = 2 Then
            Rs.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & P_ToutReportWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,Transferoutdetail.FreeQuantity+Transferoutdetail.repqty As Free, Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight As Weight,Transferout.Paid As Paid,(" & P_CashT & ") As CashP,(" & P_ChqT & ") As ChqP,Transferout.invno As Invno1 " & " FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno", con2, ADODB.CursorTypeEnum.adOpenStatic)
        ElseIf P_RTYPE = 3 Then
            ' For the combined report, Linv is added as a column because ORDER BY after a UNION
            ' can only use output column names. Type4 tags each row as sale ('1') or transfer-out
            ' ('2'), so rows from the two sources never merge.
            PQTRY = "SELECT '1' As Type4,party.pname As Salesman, district.districtname As HQR, " & P_SaleReportWord & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,Saledetail.freeQuantity+saledetail.repqty As Free, sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight As Weight,Sale.Paid As Paid,Len(Sale.Invno) As Linv,(" & P_CashS & ") As CashP,(" & P_ChqS & ") As ChqP,sale.invno As Invno1 " & " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0)"
            PQTRY1 = "SELECT '2' As Type4,party.pname As Salesman, district.districtname As HQR, " & P_ToutReportWord & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,Transferoutdetail.freeQuantity+transferoutdetail.repqty As Free, Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight As Weight,Transferout.Paid As Paid,Len(Transferout.Invno) As Linv,(" & P_CashT & ") As CashP,(" & P_ChqT & ") As ChqP,Transferout.invno As Invno1 " & " FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0)"
            Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " Order By Invdate,Linv,Invno", con2, ADODB.CursorTypeEnum.adOpenStatic)

        End If
        ' If P_RTYPE is not 1, 2 or 3, no query is opened and Err stays clear. Reading RecordCount
        ' then fails and that assignment is skipped, so Utra1 stays 0 and no section is written.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If con2.State = 1 Then con2.Close()
            Exit Function
        End If
        Utra1 = 0
        ' The static cursor gives a real RecordCount, so zero means the selected orders matched no
        ' invoice line. In that case every report section is skipped.
        Utra1 = Rs.RecordCount
        If Utra1 > 0 Then
            ' Rows are appended in the same way throughout: read Rows into Ac, then grow Rows by
            ' one, so Ac indexes the new last row. ROUTE NAME takes the district of the first
            ' record's party. DELIVERY MAN and VEHICLE NO are label-only rows, followed by one
            ' blank spacer row.
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "ROUTE NAME : ")
            P_Tgt.set_TextMatrix(Ac, 2, Rs!HQR.Value)
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "DELIVERY MAN : ")
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "VEHICLE NO : ")
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1

            Do While Rs.EOF = False
                ' Txts1 starts as "" and is updated after each record. The first record, and each
                ' later change of the prefixed invoice number, opens a new invoice row. The rows
                ' that follow for the same invoice only add to columns 9 and 10 of that row.
                Txts = Rs!Invno.Value
                ' S2 is set once, from the first record's unprefixed number, and later becomes the
                ' start of the BILLS USED range.
                If IsDBNull(S2) = False And S2 = "" Then
                    S2 = Rs!invno1.Value
                End If
                ' If the prefixed Invno is Null, this whole block is skipped. That record's
                ' product count and weight then go into whichever invoice row Ac last pointed to.
                If IsDBNull(Txts) = False And IsDBNull(Txts1) = False Then
                    If Txts <> Txts1 Then
                        Ac = P_Tgt.Rows
                        P_Tgt.Rows = Ac + 1
                        ' Invoice row layout: 0 number, 1 date as dd/MM/yy, 2 party, 3 first
                        ' address line, 4 city, 5 gross, 6 cash collected, 7 non-cash collected, 8
                        ' gross less paid, 9 product count, 10 weight.
                        P_Tgt.set_TextMatrix(Ac, 0, Rs!Invno.Value)
                        If IsDBNull(Rs!Invdate.Value) = False And IsDate(Rs!Invdate.Value) Then
                            P_Tgt.set_TextMatrix(Ac, 1, Format(Rs!Invdate.Value, "dd/MM/yy"))
                        End If
                        P_Tgt.set_TextMatrix(Ac, 2, Rs!Party.Value)
                        P_Tgt.set_TextMatrix(Ac, 3, Rs!Add1.Value)
                        If IsDBNull(Rs!City.Value) = False Then
                            P_Tgt.set_TextMatrix(Ac, 4, Rs!City.Value)
                        End If
                        ' The pattern "########0.00" always gives at least one integer digit and
                        ' exactly two decimals with no separators, so 1234.5 becomes 1234.50. A
                        ' Null cash or cheque sum from an unmatched subquery is shown as 0.00
                        ' instead.
                        P_Tgt.set_TextMatrix(Ac, 5, Format(Rs!Gross.Value, "########0.00"))
                        If IsDBNull(Rs!CashP.Value) = False Then
                            P_Tgt.set_TextMatrix(Ac, 6, Format(Rs!CashP.Value, "########0.00"))
                        Else
                            P_Tgt.set_TextMatrix(Ac, 6, "0.00")
                        End If
                        If IsDBNull(Rs!ChqP.Value) = False Then
                            P_Tgt.set_TextMatrix(Ac, 7, Format(Rs!ChqP.Value, "########0.00"))
                        Else
                            P_Tgt.set_TextMatrix(Ac, 7, "0.00")
                        End If
                        ' Header fields repeat on every detail line of an invoice. They are read
                        ' only on the invoice's first line, so each invoice adds to the totals
                        ' once. Each Null is replaced with 0 so that Val sums stay numeric.
                        If IsDBNull(Rs!total.Value) = False Then
                            tTval1 = Rs!total.Value
                        Else
                            tTval1 = 0
                        End If

                        If IsDBNull(Rs!Prodtax.Value) = False Then
                            Tva = Rs!Prodtax.Value
                        Else
                            Tva = 0
                        End If
                        If IsDBNull(Rs!Freight.Value) = False Then
                            Txas = Rs!Freight.Value
                        Else
                            Txas = 0
                        End If
                        If IsDBNull(Rs!OtherAdj.Value) = False Then
                            Tva2 = Rs!OtherAdj.Value
                        Else
                            Tva2 = 0
                        End If
                        If IsDBNull(Rs!CashDis.Value) = False Then
                            Tva1 = Rs!CashDis.Value
                        Else
                            Tva1 = 0
                        End If
                        If IsDBNull(Rs!Rnd.Value) = False Then
                            clr = Rs!Rnd.Value
                        Else
                            clr = 0
                        End If
                        If IsDBNull(Rs!Gross.Value) = False Then
                            GTQval = Rs!Gross.Value
                        Else
                            GTQval = 0
                        End If
                        If IsDBNull(Rs!Paid.Value) = False Then
                            GTFval = Rs!Paid.Value
                        Else
                            GTFval = 0
                        End If
                        If IsDBNull(Rs!CashP.Value) = False Then
                            CashPaid = Rs!CashP.Value
                        Else
                            CashPaid = 0
                        End If
                        If IsDBNull(Rs!ChqP.Value) = False Then
                            Chqpaid = Rs!ChqP.Value
                        Else
                            Chqpaid = 0
                        End If
                        ' The balance is gross minus paid. With gross 1500 and paid 1000, 500.00
                        ' goes into column 8 and into the running balance total.
                        NetPaid = Val(GTQval) - Val(GTFval)

                        P_Tgt.set_TextMatrix(Ac, 8, Format(Val(NetPaid), "########0.00"))
                        ' The running totals feed the summary rows written after the loop. m1 sums
                        ' invoice totals, m2 cash discount, m3 product tax, m4 freight (printed on
                        ' the SALES RETURN line), Tothadj other adjustments, m5 rounding, m6
                        ' gross, m8 cash, m9 cheque, and m10 the balance.
                        m1 = Val(m1) + Val(tTval1)
                        m2 = Val(m2) + Val(Tva1)
                        m3 = Val(m3) + Val(Tva)
                        m4 = Val(m4) + Val(Txas)
                        Tothadj = Val(Tothadj) + Val(Tva2)
                        m5 = Val(m5) + Val(clr)
                        m6 = Val(m6) + Val(GTQval)
                        m8 = Val(m8) + Val(CashPaid)
                        m9 = Val(m9) + Val(Chqpaid)
                        m10 = Val(m10) + Val(NetPaid)
                        m8g = Val(m8g) + (Val(GTQval) - Val(GTFval))
                        ' Clearing both product-name holders means the first detail line of every
                        ' invoice always counts as a new product in column 9.
                        Salesman = ""
                        tSalesman = ""
                        ' These count bills rather than amounts: an invoice with any cash, any
                        ' cheque or any balance due adds one to the matching counter. The NO OF
                        ' BILLS row shows the three counts.
                        If Val(CashPaid) > 0 Then
                            m8f = Val(m8f) + 1
                        End If
                        If Val(Chqpaid) > 0 Then
                            m8b = Val(m8b) + 1
                        End If
                        If Val(NetPaid) > 0 Then
                            m10f = Val(m10f) + 1
                        End If

                        ' This part groups consecutive invoice numbers into ranges in RLR. The
                        ' appended "1" keeps trailing zeros of the number from becoming leading
                        ' zeros after reversal, so Val still reads the whole final run of digits.
                        ' fqty1 holds a leading part of the number that is compared with the
                        ' previous one (Tpfx). rst1 holds the numeric tail with the added digit
                        ' removed.
                        finv = Rs!Invno1.Value & "1"
                        rst1 = StrReverse(finv)
                        rst1 = Val(rst1)
                        c0 = Len(rst1)
                        fqty1 = Left(finv, c0)
                        rst1 = StrReverse(rst1)
                        rst1 = Left(rst1, c0 - 1)
                        ' A new prefix saves the pending range D7 into RLR, unless this is the
                        ' first invoice (D9 = 0), and starts a new range. If the tail equals the
                        ' previous tail plus one (e1), D7 grows to "start To current". Any other
                        ' gap saves D7 and starts over from this number.
                        If fqty1 <> Tpfx Then
                            If D9 > 0 Then
                                If RLR = "" Then
                                    RLR = D7
                                Else
                                    RLR = RLR & "," & D7
                                End If
                            End If
                            D7 = Rs!Invno1.Value
                            e1 = rst1 + 1
                            e2 = Rs!Invno1.Value
                            D9 = D9 + 1
                        ElseIf Val(rst1) = Val(e1) Then
                            D7 = e2 & " To " & Rs!Invno1.Value
                            e1 = rst1 + 1
                        Else
                            If RLR = "" Then
                                RLR = D7
                            Else
                                RLR = RLR & "," & D7
                            End If
                            D7 = Rs!Invno1.Value
                            e1 = rst1 + 1
                            e2 = Rs!Invno1.Value
                        End If
                        Tpfx = fqty1
                        ' Kk1 counts distinct invoices and is shown in column 5 of NO OF BILLS.
                        ' Kk1 is reset and reused as a per-party counter in the returns section.
                        Kk1 = Kk1 + 1

                    End If
                End If
                Txts1 = Rs!Invno.Value
                ' Salesman and tSalesman hold product names here. Column 9 goes up only when a
                ' line's product differs from the line before it. So consecutive lines A, A, B add
                ' 2, but A, B, A add 3.
                If IsDBNull(Rs!Product.Value) = False Then
                    Salesman = Rs!Product.Value
                Else
                    Salesman = ""
                End If
                If IsDBNull(Rs!Qty.Value) = False Then
                    Tqty = Rs!Qty.Value
                Else
                    Tqty = 0
                End If
                If IsDBNull(Rs!free.Value) = False Then
                    Tfree = Rs!free.Value
                Else
                    Tfree = 0
                End If
                If IsDBNull(Rs!Weight.Value) = False Then
                    Tweight = Rs!Weight.Value
                Else
                    Tweight = 0
                End If
                If Salesman <> tSalesman Then
                    P_Tgt.set_TextMatrix(Ac, 9, Val(P_Tgt.get_TextMatrix(Ac, 9)) + 1)
                End If
                ' Weight is (qty + free) times the product's unit weight, and free already
                ' includes repqty from the query. For example, (10 + 2) × 0.5 = 6 is added to
                ' column 10, which is then reformatted to 6.00.
                Tvalue = ((Val(Tqty) + Val(Tfree)) * Val(Tweight))
                P_Tgt.set_TextMatrix(Ac, 10, Val(P_Tgt.get_TextMatrix(Ac, 10)) + Val(Tvalue))
                P_Tgt.set_TextMatrix(Ac, 10, Format(Val(P_Tgt.get_TextMatrix(Ac, 10)), "########0.00"))
                If IsDBNull(Rs!Product.Value) = False Then
                    tSalesman = Rs!Product.Value
                Else
                    tSalesman = ""
                End If
                ' The scheme text is read as "first+second" percentages. For "10+5" on an amount
                ' of 200, DisAmt is 20.00 and Tbase is 180, so D8 is 9.00. A scheme of "0+5" gives
                ' DisAmt 0 and D8 10.00. A blank scheme uses the line's own discount field as
                ' DisAmt and leaves D8 at 0.
                If IsDBNull(Rs!Scheme.Value) = False Then
                    TSch = Rs!Scheme.Value
                Else
                    TSch = ""
                End If
                If IsDBNull(Rs!Dis.Value) = False Then
                    Tdisc = Rs!Dis.Value
                Else
                    Tdisc = 0
                End If
                If IsDBNull(Rs!Amount.Value) = False Then
                    Amt = Rs!Amount.Value
                Else
                    Amt = 0
                End If
                DisAmt = 0
                D8 = 0
                If IsDBNull(TSch) = False Then
                    If LTrim(RTrim(TSch)) <> "" Then
                        Tda1 = Split(TSch, "+")
                        If Val(Tda1(0)) > 0 Then
                            DisAmt = Val(Amt) * Val(Tda1(0)) / 100

                        End If
                        ' DisAmt and D8 are kept as two-decimal text, so the totals add values
                        ' that are already rounded per line instead of unrounded products.
                        DisAmt = Format(Val(DisAmt), "########0.00")
                        If UBound(Tda1) >= 1 Then
                            If Val(Tda1(1)) > 0 Then
                                Tbase = Val(Amt) - Val(DisAmt)
                            End If
                            D8 = Val(Tbase) * Val(Tda1(1)) / 100

                            D8 = Format(Val(D8), "########0.00")
                        End If
                    Else
                        DisAmt = Tdisc
                    End If

                End If
                ' Tk and Tl sum the first and second scheme discounts over every detail line, not
                ' once per invoice. They are printed as DISCOUNT1 and DISCOUNT2.
                Tk = Val(Tk) + Val(DisAmt)
                Tl = Val(Tl) + Val(D8)
                ' S3 ends the loop holding the last non-null unprefixed invoice number, which
                ' closes the BILLS USED range.
                If IsDBNull(Rs!invno1.Value) = False Then
                    S3 = Rs!invno1.Value
                End If
                Rs.MoveNext()
            Loop
            Rs.Close()
            ' The range still pending when the loop ends is saved here, because that save
            ' otherwise happens only when a later invoice breaks the range.
            If D9 > 0 Then
                If RLR = "" Then
                    RLR = D7
                Else
                    RLR = RLR & "," & D7
                End If
            End If
            ' A blank row comes first, then TOTAL repeats the column 5 to 8 sums under the invoice
            ' columns. NO OF BILLS puts the invoice count and the three bill counters in the same
            ' columns.
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "TOTAL")
            P_Tgt.set_TextMatrix(Ac, 5, Format(Val(m6), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 6, Format(Val(m8), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 7, Format(Val(m9), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 8, Format(Val(m10), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "NO OF BILLS")
            P_Tgt.set_TextMatrix(Ac, 5, Val(Kk1))
            P_Tgt.set_TextMatrix(Ac, 6, Val(m8f))
            P_Tgt.set_TextMatrix(Ac, 7, Val(m8b))
            P_Tgt.set_TextMatrix(Ac, 8, Val(m10f))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            ' The summary lines put their values in column 2, below the party column. GROSS shows
            ' the same m6 sum as the TOTAL row.
            P_Tgt.set_TextMatrix(Ac, 0, "TOTAL AMOUNT")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m1), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "DISCOUNT1")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(Tk), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "DISCOUNT2")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(Tl), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "CASH DISCOUNT")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m2), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "TAX")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m3), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "SALES RETURN")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m4), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "OTHER ADJUSTMENT")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(Tothadj), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "ROUNDEDOFF")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m5), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "GROSS")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(m6), "########0.00"))
            ' This header labels the collection columns: 2 for type-1 (TODAYS), 4 for other types
            ' (PREVIOUS), 5 for both. Setting Row/Col and RowSel/ColSel selects the whole row, so
            ' formatting under FillStyle ac1 covers every column. FillStyle is then set to ac2.
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 2, "TODAYS")
            P_Tgt.set_TextMatrix(Ac, 4, "PREVIOUS")
            P_Tgt.set_TextMatrix(Ac, 5, "TOTAL")
            P_Tgt.FillStyle = ac1
            P_Tgt.Row = Ac
            P_Tgt.Col = 0
            P_Tgt.RowSel = Ac
            P_Tgt.ColSel = P_Tgt.Cols - 1
            P_Tgt.FillStyle = ac2


            tTotQ = 0
            BqCash = 0
            AqCash = 0
            Totagq = 0
            Bqcard = 0
            AqCard = 0
            ' P_Collectedby, when not empty, is pasted into an IN list of collector names and must
            ' already be quoted SQL text. The dates go into #...# literals through the default
            ' Date-to-string conversion.
            If P_Collectedby <> "" Then
                Rs.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where Party_1.Pname In (" & P_Collectedby & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, ADODB.CursorTypeEnum.adOpenStatic)
            Else
                Rs.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, ADODB.CursorTypeEnum.adOpenStatic)
            End If

            ' m1 is reused from here on for adjustment totals. The TOTAL AMOUNT line that used it
            ' has already been written.
            Utra1 = 0
            Utra1 = Rs.RecordCount
            Tdval = 0
            Beqty = 0
            BqCash = 0
            Bqcard = 0
            Aeqty = 0
            AqCash = 0
            AqCard = 0
            m1 = 0
            tTotQ = 0
            Totagq = 0
            TotCSch = 0
            If Utra1 > 0 Then
                Do While Rs.EOF = False
                    If IsDBNull(Rs!Total.Value) = False Then
                        Tval = Rs!Total.Value
                    Else
                        Tval = 0
                    End If
                    If IsDBNull(Rs!Gross.Value) = False Then
                        GTQval = Rs!Gross.Value
                    Else
                        GTQval = 0
                    End If
                    If IsDBNull(Rs!ChqAmt.Value) = False Then
                        ChqAmt = Rs!ChqAmt.Value
                    Else
                        ChqAmt = 0
                    End If
                    If IsDBNull(Rs!Dis.Value) = False Then
                        Tdval = Rs!Dis.Value
                    Else
                        Tdval = 0
                    End If
                    If IsDBNull(Rs!Mop.Value) = False Then
                        Tpmopval = Rs!Mop.Value
                    Else
                        Tpmopval = ""
                    End If
                    If IsDBNull(Rs!Adjdetail.Value) = False Then
                        adj = Rs!Adjdetail.Value
                    Else
                        adj = ""
                    End If
                    If IsDBNull(Rs!TMop.Value) = False Then
                        TMop = Rs!TMop.Value
                    Else
                        TMop = ""
                    End If
                    ' A blank TMOP means one payment mode. With total 1000, ChqAmt 600 and
                    ' discount 50, cash is 350 and cheque is 600. Without ChqAmt, Mop 'C' gives
                    ' all cash net of discount, and any other Mop gives all cheque. Tcq counts
                    ' non-cash parts and Tm counts every part.
                    If LTrim(RTrim(TMop)) = "" Then
                        If Val(ChqAmt) > 0 Then
                            Cashcollction = Val(Tval) - Val(ChqAmt) - Val(Tdval)
                            ChqCollection = Val(ChqAmt)
                            Tcq = Val(Tcq) + 1
                        Else
                            If Tpmopval = "C" Then
                                Cashcollction = Val(Tval) - Val(Tdval)
                                ChqCollection = 0
                            Else
                                Cashcollction = 0
                                ChqCollection = Val(Tval) - Val(Tdval)
                                Tcq = Val(Tcq) + 1
                            End If
                        End If
                        Tm = Tm + 1
                    Else
                        ' A non-blank TMOP is read as a comma list paired by position with
                        ' Adjdetail. Each Adjdetail item's amount is the text before "/". TMOP
                        ' "CASH,CHQ" with Adjdetail "300/x,700/y" gives cash 300 and cheque 700.
                        ' In this path the discount is not subtracted.
                        Cashcollction = 0
                        ChqCollection = 0
                        d5 = Split(adj, ",")
                        d6 = Split(TMop, ",")
                        For d4 = LBound(d6) To UBound(d6)
                            d3 = Split(d5(d4), "/")
                            Tamt = d3(0)
                            Select Case UCase(d6(d4))
                                Case "CASH"
                                    Cashcollction = Val(Cashcollction) + Val(Tamt)
                                Case Else
                                    ChqCollection = Val(ChqCollection) + Val(Tamt)
                                    Tcq = Val(Tcq) + 1
                            End Select
                            Tm = Tm + 1
                        Next d4
                    End If
                    ' Type 1 adjustments go into the TODAYS column; any other type goes into
                    ' PREVIOUS. tTotQ and Totagq keep the cash and cheque totals across both.
                    If Rs!Type.Value = 1 Then
                        Beqty = Val(Beqty) + Val(Tval)
                        BqCash = Val(BqCash) + Val(Cashcollction)
                        Bqcard = Val(Bqcard) + Val(ChqCollection)
                    Else
                        Aeqty = Val(Aeqty) + Val(Tval)
                        AqCash = Val(AqCash) + Val(Cashcollction)
                        AqCard = Val(AqCard) + Val(ChqCollection)
                    End If
                    m1 = Val(m1) + Val(Tval)
                    tTotQ = Val(tTotQ) + Val(Cashcollction)
                    Totagq = Val(Totagq) + Val(ChqCollection)
                    TotCSch = Val(TotCSch) + Val(Tdval)
                    Rs.MoveNext()
                Loop
            End If
            Rs.Close()
            Tcq1 = 0
            TBq1 = 0
            ' This query filters only on the date range and invoicetype 1, not on the selected
            ' orders. A Null sum or count, when no bill matches, leaves Tcq1 and TBq1 at 0.
            Rs.Open("SELECT Sum(Sale.Gross) As Gross,Count(Sale.Invno) As Nobills FROM Sale LEFT JOIN party ON Sale.Salespersonno = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Invoicetype = (1)", con2, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(Rs!Gross.Value) = False Then
                If Rs!Gross.Value > 0 Then
                    Tcq1 = Rs!Gross.Value
                Else
                    Tcq1 = 0
                End If
            End If
            If IsDBNull(Rs!Nobills.Value) = False Then
                If Rs!Nobills.Value > 0 Then
                    TBq1 = Rs!Nobills.Value
                Else
                    TBq1 = 0
                End If
            End If
            Rs.Close()
            ' The gross of type-1 bills is added to today's cash and to total cash. So 2000 of
            ' collected cash plus 5000 of such bills shows 7000 in both columns.
            Tm = Val(Tm) + Val(TBq1)
            m1 = Val(m1) + Val(Tcq1)
            tTotQ = Val(tTotQ) + Val(Tcq1)
            Beqty = Val(Beqty) + Val(Tcq1)
            BqCash = Val(BqCash) + Val(Tcq1)
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "COLLECTION CASH")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(BqCash), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 4, Format(Val(AqCash), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 5, Format(Val(tTotQ), "########0.00"))
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
            P_Tgt.set_TextMatrix(Ac, 0, "COLLECTION CH/DD")
            P_Tgt.set_TextMatrix(Ac, 2, Format(Val(Bqcard), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 4, Format(Val(AqCard), "########0.00"))
            P_Tgt.set_TextMatrix(Ac, 5, Format(Val(Totagq), "########0.00"))
            ' The same order-link subqueries are rebuilt with identical text before each later
            ' section.
            P_Cond1 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            P_Cond2 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
            If P_RTYPE = 1 Then
                ' Sales returns are matched through creditno to invoices linked to the selected
                ' orders. They are summed per party, product, MRP, weight, case size and CMRPRpl
                ' flag, with NetAmt = amount + tax − discount.
                Rs.Open("SELECT party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl Order By party_1.pname, product.pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 2 Then
                Rs.Open("SELECT party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl Order By party_1.pname, product.pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 3 Then
                PQTRY = "SELECT '1' As Type4,party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl"
                PQTRY1 = "SELECT '2' As Type4,party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl"
                Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " Order By Party,Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            Utra1 = 0
            Utra1 = Rs.RecordCount
            If Utra1 > 0 Then
                ' ad = 5 records that a product-table header has been written, so the sales-detail
                ' section later skips its own header. Kk1 counts rows for the current party and
                ' Kk2 counts all return rows.
                ad = 5
                Kk1 = 0
                Kk2 = 0
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NAME")
                P_Tgt.set_TextMatrix(Ac, 1, "MRP")
                P_Tgt.set_TextMatrix(Ac, 2, "QTY")
                P_Tgt.set_TextMatrix(Ac, 3, "FREE")
                P_Tgt.set_TextMatrix(Ac, 4, "RPL")
                P_Tgt.set_TextMatrix(Ac, 5, "TOTAL QTY")
                P_Tgt.set_TextMatrix(Ac, 6, "CASES")
                P_Tgt.set_TextMatrix(Ac, 7, "WEIGHT")
                P_Tgt.set_TextMatrix(Ac, 8, "NET AMT")
                P_Tgt.FillStyle = ac1
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.RowSel = Ac
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = ac2
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "SALES RETURN")
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Rs.EOF = False
                    ' When the party changes, a NO OF BILLS row with Kk1 is written before the
                    ' party's bold name row. A new row for that count is appended only when Kk1 >
                    ' 1. Otherwise the count goes into row Ac as it stands.
                    D1 = Rs!Party.Value
                    If D1 <> D2 Then
                        If Kk1 > 1 Then
                            Ac = P_Tgt.Rows
                        End If
                        P_Tgt.Rows = Ac + 1
                        P_Tgt.set_TextMatrix(Ac, 0, "NO OF BILLS")
                        P_Tgt.set_TextMatrix(Ac, 1, Val(Kk1))
                        If Kk1 > 1 Then
                            Ac = P_Tgt.Rows
                        End If
                        P_Tgt.Rows = Ac + 1
                        Ac = P_Tgt.Rows
                        P_Tgt.Rows = Ac + 1
                        P_Tgt.set_TextMatrix(Ac, 0, Rs!Party.Value)
                        P_Tgt.Row = Ac
                        P_Tgt.Col = 0
                        P_Tgt.CellFontBold = True
                        Kk1 = 0
                    End If
                    D2 = Rs!Party.Value

                    Ac = P_Tgt.Rows
                    P_Tgt.Rows = Ac + 1

                    ' Null case sizes and weights become 0. A case size of 0 shows CASES as 0, and
                    ' a weight of 0 shows WEIGHT as 0.
                    If IsDBNull(Rs!Ncases.Value) = False Then
                        D0 = Rs!NCases.Value
                    Else
                        D0 = 0
                    End If
                    If IsDBNull(Rs!Weight.Value) = False Then
                        Tweight = Rs!Weight.Value
                    Else
                        Tweight = 0
                    End If
                    P_Tgt.set_TextMatrix(Ac, 0, Rs!Product.Value)
                    P_Tgt.set_TextMatrix(Ac, 1, Format(Rs!Mrp.Value, "########0.00"))
                    ' Format with "########0.0###" rounds to at most four decimals, and Val then
                    ' drops trailing zeros: 3.0 is stored as 3 and 2.50 as 2.5. RPL is fixed at 0
                    ' for returns, so TOTAL QTY is qty plus free.
                    P_Tgt.set_TextMatrix(Ac, 2, Format(Rs!Qty.Value, "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 2, Val(P_Tgt.get_TextMatrix(Ac, 2)))
                    P_Tgt.set_TextMatrix(Ac, 3, Format(Rs!Free.Value, "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 3, Val(P_Tgt.get_TextMatrix(Ac, 3)))
                    P_Tgt.set_TextMatrix(Ac, 4, 0)
                    P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 2)) + Val(P_Tgt.get_TextMatrix(Ac, 3)) + Val(P_Tgt.get_TextMatrix(Ac, 4)))
                    P_Tgt.set_TextMatrix(Ac, 5, Format(Val(P_Tgt.get_TextMatrix(Ac, 5)), "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 5)))
                    ' CASES splits the total into whole cases and leftover units. With 25 units
                    ' and 12 per case it shows 2-1; with 24 units it shows just 2.
                    If Val(D0) > 0 And Val(P_Tgt.get_TextMatrix(Ac, 5)) > 0 Then
                        tEqty = Val(P_Tgt.get_TextMatrix(Ac, 5)) / Val(D0)
                        tEqty = Fix(Val(tEqty))
                        tEdisc = Val(P_Tgt.get_TextMatrix(Ac, 5)) Mod Val(D0)
                        tEdisc = Fix(Val(tEdisc))
                        If Val(tEdisc) > 0 Then
                            P_Tgt.set_TextMatrix(Ac, 6, Val(tEqty) & "-" & Val(tEdisc))
                        Else
                            P_Tgt.set_TextMatrix(Ac, 6, Val(tEqty))
                        End If
                    Else
                        P_Tgt.set_TextMatrix(Ac, 6, 0)
                    End If
                    ' WEIGHT is total quantity times unit weight, rounded to two decimals, with
                    ' trailing zeros then dropped by Val.
                    P_Tgt.set_TextMatrix(Ac, 7, Val(P_Tgt.get_TextMatrix(Ac, 5)) * Val(Tweight))
                    P_Tgt.set_TextMatrix(Ac, 7, Format(Val(P_Tgt.get_TextMatrix(Ac, 7)), "########0.00"))
                    P_Tgt.set_TextMatrix(Ac, 7, Val(P_Tgt.get_TextMatrix(Ac, 7)))
                    ' With the CMRPRpl flag "1", the return value is MRP times quantity from the
                    ' grid, for example 20 × 5 = 100. Otherwise it is the query's NetAmt. itotal
                    ' sums the values for the TOTAL row.
                    If Rs!CMRPRPL.Value & "" = "1" Then
                        Tretamt = Val(P_Tgt.get_TextMatrix(Ac, 1)) * Val(P_Tgt.get_TextMatrix(Ac, 2))
                    Else
                        Tretamt = Rs!NetAmt.Value
                    End If
                    P_Tgt.set_TextMatrix(Ac, 8, Format(Val(Tretamt), "########0.00"))
                    itotal = Val(itotal) + Val(Tretamt)
                    Kk1 = Kk1 + 1
                    Kk2 = Kk2 + 1
                    Rs.MoveNext()
                Loop
                Rs.Close()
                ' The item count row is appended only when more than one return row was written.
                ' Otherwise it uses row Ac as it stands.
                If Kk2 > 1 Then
                    Ac = P_Tgt.Rows
                End If
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "NO OF ITEMS")
                P_Tgt.set_TextMatrix(Ac, 1, Val(Kk2))
                iFqty = 0
                iFqty1 = 0
                iFrpl = 0
                iBqty = 0
                iBqty1 = 0
                iBrpl = 0
                iErpl = 0
                iErpl1 = 0
                iTErpl = 0
                ' These totals group returns by status over the date range only, not by order.
                ' CMRP 1 takes the MRP × quantity sum and anything else takes the net sum. Status
                ' F goes to the S: total, B to B:, and E to E:. Rows with any other status are
                ' ignored.
                If P_RTYPE = 1 Then
                    Rs.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By salesreturndetail.status,Sale.CMRPRpl", con2, ADODB.CursorTypeEnum.adOpenStatic)
                    Utra1 = 0
                    Utra1 = Rs.RecordCount
                    If Utra1 > 0 Then
                        Do While Rs.EOF = False
                            If IsDBNull(Rs!Amt1.Value) = False Then
                                Tvalue = Rs!Amt1.Value
                            Else
                                Tvalue = 0
                            End If
                            If IsDBNull(Rs!Amt2.Value) = False Then
                                Tvalue1 = Rs!Amt2.Value
                            Else
                                Tvalue1 = 0
                            End If
                            If Val(Rs!CMRP.Value & "") = 1 Then
                                Tqty = Val(Tvalue1)
                            Else
                                Tqty = Val(Tvalue)
                            End If
                            If Rs!Status.Value = "F" Then
                                iFqty = Val(iFqty) + Val(Tqty)
                            ElseIf Rs!Status.Value = "B" Then
                                iBqty = Val(iBqty) + Val(Tqty)
                            ElseIf Rs!Status.Value = "E" Then
                                iErpl = Val(iErpl) + Val(Tqty)
                            End If
                            Rs.MoveNext()
                        Loop
                    End If
                ElseIf P_RTYPE = 2 Then
                    Rs.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By toutreturndetail.status,Transferout.CMRPRpl", con2, ADODB.CursorTypeEnum.adOpenStatic)
                    Utra1 = 0
                    Utra1 = Rs.RecordCount
                    If Utra1 > 0 Then
                        Do While Rs.EOF = False
                            If IsDBNull(Rs!Amt1.Value) = False Then
                                Tvalue = Rs!Amt1.Value
                            Else
                                Tvalue = 0
                            End If
                            If IsDBNull(Rs!Amt2.Value) = False Then
                                Tvalue1 = Rs!Amt2.Value
                            Else
                                Tvalue1 = 0
                            End If
                            If Val(Rs!CMRP.Value & "") = 1 Then
                                Tqty = Val(Tvalue1)
                            Else
                                Tqty = Val(Tvalue)
                            End If
                            If Rs!Status.Value = "F" Then
                                iFqty = Val(iFqty) + Val(Tqty)
                            ElseIf Rs!Status.Value = "B" Then
                                iBqty = Val(iBqty) + Val(Tqty)
                            ElseIf Rs!Status.Value = "E" Then
                                iErpl = Val(iErpl) + Val(Tqty)
                            End If
                            Rs.MoveNext()
                        Loop
                    End If

                ElseIf P_RTYPE = 3 Then
                    ' For the combined report, sale and transfer-out totals are gathered into
                    ' separate variables. They are added together after the second query.
                    Rs.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By salesreturndetail.status,Sale.CMRPRpl", con2, ADODB.CursorTypeEnum.adOpenStatic)
                    Utra1 = 0
                    Utra1 = Rs.RecordCount
                    If Utra1 > 0 Then
                        Do While Rs.EOF = False
                            If IsDBNull(Rs!Amt1.Value) = False Then
                                Tvalue = Rs!Amt1.Value
                            Else
                                Tvalue = 0
                            End If
                            If IsDBNull(Rs!Amt2.Value) = False Then
                                Tvalue1 = Rs!Amt2.Value
                            Else
                                Tvalue1 = 0
                            End If
                            If Val(Rs!CMRP.Value & "") = 1 Then
                                Tqty = Val(Tvalue1)
                            Else
                                Tqty = Val(Tvalue)
                            End If
                            If Rs!Status.Value = "F" Then
                                iFqty1 = Val(iFqty1) + Val(Tqty)
                            ElseIf Rs!Status.Value = "B" Then
                                iBqty1 = Val(iBqty1) + Val(Tqty)
                            ElseIf Rs!Status.Value = "E" Then
                                iErpl1 = Val(iErpl1) + Val(Tqty)
                            End If
                            Rs.MoveNext()
                        Loop
                    End If
                    Rs.Close()

                    Rs.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By toutreturndetail.status,Transferout.CMRPRpl", con2, ADODB.CursorTypeEnum.adOpenStatic)
                    Utra1 = 0
                    Utra1 = Rs.RecordCount
                    If Utra1 > 0 Then
                        Do While Rs.EOF = False
                            If IsDBNull(Rs!Amt1.Value) = False Then
                                Tvalue = Rs!Amt1.Value
                            Else
                                Tvalue = 0
                            End If
                            If IsDBNull(Rs!Amt2.Value) = False Then
                                Tvalue1 = Rs!Amt2.Value
                            Else
                                Tvalue1 = 0
                            End If
                            If Val(Rs!CMRP.Value & "") = 1 Then
                                Tqty = Val(Tvalue1)
                            Else
                                Tqty = Val(Tvalue)
                            End If
                            If Rs!Status.Value = "F" Then
                                iFrpl = Val(iFrpl) + Val(Tqty)
                            ElseIf Rs!Status.Value = "B" Then
                                iBrpl = Val(iBrpl) + Val(Tqty)
                            ElseIf Rs!Status.Value = "E" Then
                                iTErpl = Val(iTErpl) + Val(Tqty)
                            End If
                            Rs.MoveNext()
                        Loop
                    End If
                    iFqty = Val(iFqty1) + Val(iFrpl)
                    iBqty = Val(iBqty1) + Val(iBrpl)
                    iErpl = Val(iErpl1) + Val(iTErpl)
                End If
                ' The status totals go in columns 4 to 6 with S:, B: and E: prefixes. The summed
                ' return value goes in column 8.
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "TOTAL")
                P_Tgt.set_TextMatrix(Ac, 4, "S:" & Format(Val(iFqty), "########0.00"))
                P_Tgt.set_TextMatrix(Ac, 5, "B:" & Format(Val(iBqty), "########0.00"))
                P_Tgt.set_TextMatrix(Ac, 6, "E:" & Format(Val(iErpl), "########0.00"))
                P_Tgt.set_TextMatrix(Ac, 8, Format(Val(itotal), "########0.00"))
            End If
            Rs.Close()
            ' Tkt takes the first and Trno the last order number returned. No ORDER BY is given,
            ' so these are the first and last rows in the order the database returns them.
            Rs.Open("Select Distinct companyorder.Sno As Sno  FROM companyorder INNER JOIN party ON Companyorder.salespersonno = party.pcode Where CompanyOrder.Sno In (" & P_TCSno & ")", con2, ADODB.CursorTypeEnum.adOpenDynamic)
            Do While Rs.EOF = False
                If Tkt = "" Then
                    Tkt = Rs!Sno.Value
                End If
                Trno = Rs!Sno.Value
                Rs.MoveNext()
            Loop
            Rs.Close()

            P_Cond1 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            P_Cond2 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

            ' Given quantities come from order details. Sold quantities come from linked sale or
            ' transfer-out lines (qty + free + repqty). The other figure in each row is the text
            ' '0', which Val reads as 0. Sorting by product brings each product's rows together so
            ' they sum into one grid row.
            PQTRY = "SELECT '1' As Type4,product.pname As Product , Sum(companyorderdetail.quantity+companyorderdetail.Free) AS Given,'0' As Sale FROM ((companyorder INNER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) INNER JOIN product ON companyorderdetail.pno1 = product.pno1) Where CompanyOrder.Sno In (" & P_TCSno & ") GROUP BY product.pname"
            PQTRY1 = "SELECT '2' As Type4,product.pname As Product, '0' As Given, Sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) AS Sale FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) GROUP BY product.pname"
            PQTRY2 = "SELECT '3' As Type4,product.pname As Product, '0' As Given, Sum(Transferoutdetail.quantity+Transferoutdetail.freequantity+Transferoutdetail.repqty) AS Sale FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) GROUP BY product.pname"
            Utra1 = 0
            If P_RTYPE = 1 Then
                Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " Order By Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 2 Then
                Rs.Open("" & PQTRY & " UNION " & PQTRY2 & " Order By Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 3 Then
                Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " UNION " & PQTRY2 & " Order By Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            Utra1 = 0
            Utra1 = Rs.RecordCount
            If Utra1 > 0 Then
                F1 = ""
                F2 = ""
                ' A single bill or order number is shown alone. Otherwise the range is shown as
                ' "first To last", such as 101 To 140.
                If S2 = S3 Then
                    S1 = S2
                Else
                    S1 = S2 & " To " & S3
                End If
                If Tkt = Trno Then
                    Tsnos = Tkt
                Else
                    Tsnos = Tkt & " To " & Trno
                End If

                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "BILLS USED:" & S1)
                P_Tgt.set_TextMatrix(Ac, 2, "SNO: " & Tsnos)
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NAME")
                P_Tgt.set_TextMatrix(Ac, 1, "GIVEN")
                P_Tgt.set_TextMatrix(Ac, 2, "SALE")
                P_Tgt.set_TextMatrix(Ac, 5, "UNDELIVERED")
                P_Tgt.FillStyle = ac1
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.RowSel = Ac
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = ac2
                Kk1 = 0
                Kk2 = 0
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NOT DELIVERED")
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Rs.EOF = False
                    ' Each new product gets a new row. Kk2 goes up only when the product before it
                    ' still had an undelivered balance (TvalT 0); the first product also counts,
                    ' because TvalT starts empty. After a product whose given and sold quantities
                    ' matched, the new row is pre-filled with zeros.
                    F1 = Rs!Product.Value
                    If F1 <> F2 Then
                        If Val(TvalT) = 0 Then
                            Ac = P_Tgt.Rows
                            P_Tgt.Rows = Ac + 1
                            P_Tgt.set_TextMatrix(Ac, 0, Rs!Product.Value)
                            Kk2 = Kk2 + 1
                        Else
                            Ac = P_Tgt.Rows
                            P_Tgt.Rows = Ac + 1
                            P_Tgt.set_TextMatrix(Ac, 0, Rs!Product.Value)
                            P_Tgt.set_TextMatrix(Ac, 1, 0)
                            P_Tgt.set_TextMatrix(Ac, 2, 0)
                            P_Tgt.set_TextMatrix(Ac, 5, 0)
                        End If
                    End If
                    F2 = Rs!Product.Value

                    ' Given and sold add into columns 1 and 2 across the product's rows.
                    ' UNDELIVERED is given minus sold, so 50 given and 45 sold shows 5. Equal
                    ' figures show 0 and set TvalT to 5.
                    GQ = Rs!Given.Value
                    SQ = Rs!Sale.Value
                    P_Tgt.set_TextMatrix(Ac, 1, Val(P_Tgt.get_TextMatrix(Ac, 1)) + Val(GQ))
                    P_Tgt.set_TextMatrix(Ac, 1, Format(Val(P_Tgt.get_TextMatrix(Ac, 1)), "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 1, Val(P_Tgt.get_TextMatrix(Ac, 1)))
                    P_Tgt.set_TextMatrix(Ac, 2, Val(P_Tgt.get_TextMatrix(Ac, 2)) + Val(SQ))
                    P_Tgt.set_TextMatrix(Ac, 2, Format(Val(P_Tgt.get_TextMatrix(Ac, 2)), "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 2, Val(P_Tgt.get_TextMatrix(Ac, 2)))
                    If Val(Val(P_Tgt.get_TextMatrix(Ac, 1))) = Val(Val(P_Tgt.get_TextMatrix(Ac, 2))) Then
                        P_Tgt.set_TextMatrix(Ac, 5, 0)
                        TvalT = 5
                    Else
                        P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 1)) - Val(P_Tgt.get_TextMatrix(Ac, 2)))
                        P_Tgt.set_TextMatrix(Ac, 5, Format(Val(P_Tgt.get_TextMatrix(Ac, 5)), "########0.0###"))
                        P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 5)))
                        TvalT = 0
                    End If
                    Rs.MoveNext()
                Loop
                ' The NO OF ITEMS row goes into a new row only when Kk2 > 1. Otherwise the count
                ' goes into row Ac as it stands.
                If Kk2 > 1 Then
                    Ac = P_Tgt.Rows
                End If
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "NO OF ITEMS")
                P_Tgt.set_TextMatrix(Ac, 1, Val(Kk2))
            Else
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NAME")
                P_Tgt.set_TextMatrix(Ac, 1, "GIVEN")
                P_Tgt.set_TextMatrix(Ac, 2, "SALE")
                P_Tgt.set_TextMatrix(Ac, 5, "UNDELIVERED")
                P_Tgt.FillStyle = ac1
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.RowSel = Ac
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = MSHierarchicalFlexGridLib.FillStyleSettings.flexFillSingle
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NOT DELIVERED")
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True

                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "NO LOAD CREATED")

            End If
            Rs.Close()

            P_Cond1 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            P_Cond2 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
            If P_RTYPE = 1 Then

                ' Only lines with a replacement quantity above zero are kept, grouped by product
                ' and MRP. The replacement quantity goes in the QTY column. Columns 3 and 4 stay
                ' empty, so TOTAL QTY equals it.
                Rs.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) And saledetail.repqty > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 2 Then
                Rs.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) And Transferoutdetail.repqty > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
            ElseIf P_RTYPE = 3 Then
                PQTRY = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) And saledetail.repqty > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
                PQTRY1 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) And Transferoutdetail.repqty > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"
                Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " Order By Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
            End If
            Utra1 = 0
            Utra1 = Rs.RecordCount
            If Utra1 > 0 Then
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NAME")
                P_Tgt.set_TextMatrix(Ac, 1, "MRP")
                P_Tgt.set_TextMatrix(Ac, 2, "QTY")
                P_Tgt.set_TextMatrix(Ac, 3, "FREE")
                P_Tgt.set_TextMatrix(Ac, 4, "RPL")
                P_Tgt.set_TextMatrix(Ac, 5, "TOTAL QTY")
                P_Tgt.set_TextMatrix(Ac, 6, "CASES")
                P_Tgt.set_TextMatrix(Ac, 7, "WEIGHT")
                P_Tgt.set_TextMatrix(Ac, 8, "NET AMT")
                P_Tgt.FillStyle = ac1
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.RowSel = Ac
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = ac2
                ' ad is set again, so the sales detail section will not repeat the table header.
                ad = 5
                Kk1 = 0
                Kk2 = 0
                Ac = P_Tgt.Rows
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "REPLACEMENT DETAIL")
                P_Tgt.Row = Ac
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Rs.EOF = False
                    Ac = P_Tgt.Rows
                    P_Tgt.Rows = Ac + 1
                    P_Tgt.set_TextMatrix(Ac, 0, Rs!Product.Value)
                    P_Tgt.set_TextMatrix(Ac, 1, Format(Rs!Mrp.Value, "########0.00"))
                    P_Tgt.set_TextMatrix(Ac, 2, Format(Rs!Rpl.Value, "########0.0###"))
                    P_Tgt.set_TextMatrix(Ac, 2, Val(P_Tgt.get_TextMatrix(Ac, 2)))
                    P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 2)) + Val(P_Tgt.get_TextMatrix(Ac, 3)) + Val(P_Tgt.get_TextMatrix(Ac, 4)))
                    Kk1 = Kk1 + 1
                    Kk2 = Kk2 + 1
                    Rs.MoveNext()
                Loop
                If Kk2 > 1 Then
                    Ac = P_Tgt.Rows
                End If
                P_Tgt.Rows = Ac + 1
                P_Tgt.set_TextMatrix(Ac, 0, "NO OF ITEMS")
                P_Tgt.set_TextMatrix(Ac, 1, Val(Kk2))
            End If
            Rs.Close()
            ' The optional sales detail has no replacement filter, so every linked line is summed
            ' per product and MRP. The header is added only when neither earlier product table
            ' wrote one (ad = 0).
            If Val(P_PSaledetail) > 0 Then
                P_Cond1 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
                P_Cond2 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
                If P_RTYPE = 1 Then

                    Rs.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
                ElseIf P_RTYPE = 2 Then
                    Rs.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, ADODB.CursorTypeEnum.adOpenStatic)
                ElseIf P_RTYPE = 3 Then
                    PQTRY = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & P_Cond1 & ")Is Not Null,(" & P_Cond1 & "),0) > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
                    PQTRY1 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & P_Cond2 & ")Is Not Null,(" & P_Cond2 & "),0) > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"
                    Rs.Open("" & PQTRY & " UNION " & PQTRY1 & " Order By Product", con2, ADODB.CursorTypeEnum.adOpenStatic)
                End If
                Utra1 = 0
                Utra1 = Rs.RecordCount
                If Utra1 > 0 Then
                    Ac = P_Tgt.Rows
                    P_Tgt.Rows = Ac + 1
                    If Val(ad) = 0 Then
                        Ac = P_Tgt.Rows
                        P_Tgt.Rows = Ac + 1
                        P_Tgt.set_TextMatrix(Ac, 0, "PRODUCT NAME")
                        P_Tgt.set_TextMatrix(Ac, 1, "MRP")
                        P_Tgt.set_TextMatrix(Ac, 2, "QTY")
                        P_Tgt.set_TextMatrix(Ac, 3, "FREE")
                        P_Tgt.set_TextMatrix(Ac, 4, "RPL")
                        P_Tgt.set_TextMatrix(Ac, 5, "TOTAL QTY")
                        P_Tgt.set_TextMatrix(Ac, 6, "CASES")
                        P_Tgt.set_TextMatrix(Ac, 7, "WEIGHT")
                        P_Tgt.set_TextMatrix(Ac, 8, "NET AMT")
                        P_Tgt.FillStyle = ac1
                        P_Tgt.Row = Ac
                        P_Tgt.Col = 0
                        P_Tgt.RowSel = Ac
                        P_Tgt.ColSel = P_Tgt.Cols - 1
                        P_Tgt.FillStyle = ac2
                    End If
                    Kk1 = 0
                    Kk2 = 0
                    Ac = P_Tgt.Rows
                    P_Tgt.Rows = Ac + 1
                    P_Tgt.set_TextMatrix(Ac, 0, "SALES DETAIL")
                    P_Tgt.Row = Ac
                    P_Tgt.Col = 0
                    P_Tgt.CellFontBold = True
                    Do While Rs.EOF = False

                        Ac = P_Tgt.Rows
                        P_Tgt.Rows = Ac + 1

                        If IsDBNull(Rs!Ncases.Value) = False Then
                            D0 = Rs!NCases.Value
                        Else
                            D0 = 0
                        End If
                        If IsDBNull(Rs!Weight.Value) = False Then
                            Tweight = Rs!Weight.Value
                        Else
                            Tweight = 0
                        End If
                        P_Tgt.set_TextMatrix(Ac, 0, Rs!Product.Value)
                        P_Tgt.set_TextMatrix(Ac, 1, Format(Rs!Mrp.Value, "########0.00"))
                        P_Tgt.set_TextMatrix(Ac, 2, Format(Rs!Qty.Value, "########0.0###"))
                        P_Tgt.set_TextMatrix(Ac, 2, Val(P_Tgt.get_TextMatrix(Ac, 2)))
                        P_Tgt.set_TextMatrix(Ac, 3, Format(Rs!Free.Value, "########0.0###"))
                        P_Tgt.set_TextMatrix(Ac, 3, Val(P_Tgt.get_TextMatrix(Ac, 3)))
                        P_Tgt.set_TextMatrix(Ac, 4, Format(Rs!Rpl.Value, "########0.0###"))
                        P_Tgt.set_TextMatrix(Ac, 4, Val(P_Tgt.get_TextMatrix(Ac, 4)))
                        ' TOTAL QTY adds qty, free and replacement. CASES and WEIGHT are computed
                        ' as in the returns table, and NET AMT is the summed line NetAmount.
                        P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 2)) + Val(P_Tgt.get_TextMatrix(Ac, 3)) + Val(P_Tgt.get_TextMatrix(Ac, 4)))
                        P_Tgt.set_TextMatrix(Ac, 5, Format(Val(P_Tgt.get_TextMatrix(Ac, 5)), "########0.0###"))
                        P_Tgt.set_TextMatrix(Ac, 5, Val(P_Tgt.get_TextMatrix(Ac, 5)))
                        If Val(D0) > 0 And Val(P_Tgt.get_TextMatrix(Ac, 5)) > 0 Then
                            tEqty = Val(P_Tgt.get_TextMatrix(Ac, 5)) / Val(D0)
                            tEqty = Fix(Val(tEqty))
                            tEdisc = Val(P_Tgt.get_TextMatrix(Ac, 5)) Mod Val(D0)
                            tEdisc = Fix(Val(tEdisc))
                            If Val(tEdisc) > 0 Then
                                P_Tgt.set_TextMatrix(Ac, 6, Val(tEqty) & "-" & Val(tEdisc))
                            Else
                                P_Tgt.set_TextMatrix(Ac, 6, Val(tEqty))
                            End If
                        Else
                            P_Tgt.set_TextMatrix(Ac, 6, 0)
                        End If
                        P_Tgt.set_TextMatrix(Ac, 7, Val(P_Tgt.get_TextMatrix(Ac, 5)) * Val(Tweight))
                        P_Tgt.set_TextMatrix(Ac, 7, Format(Val(P_Tgt.get_TextMatrix(Ac, 7)), "########0.00"))
                        P_Tgt.set_TextMatrix(Ac, 7, Val(P_Tgt.get_TextMatrix(Ac, 7)))
                        P_Tgt.set_TextMatrix(Ac, 8, Format(Rs!NetAmt.Value, "########0.00"))
                        Kk1 = Kk1 + 1
                        Kk2 = Kk2 + 1
                        Rs.MoveNext()
                    Loop
                    ' The item count row follows the same rule as the other sections: a new row
                    ' only when more than one item was written.
                    If Kk2 > 1 Then
                        Ac = P_Tgt.Rows
                    End If
                    P_Tgt.Rows = Ac + 1
                    P_Tgt.set_TextMatrix(Ac, 0, "NO OF ITEMS")
                    P_Tgt.set_TextMatrix(Ac, 1, Val(Kk2))
                End If
            End If
            ' A final blank row separates this report from anything added to the grid afterwards.
            Ac = P_Tgt.Rows
            P_Tgt.Rows = Ac + 1
        End If
        ' Closing an already closed recordset raises an error, which is skipped here. The
        ' connection is closed only while it is open (State 1).
        Rs.Close()
        If con2.State = 1 Then
            con2.Close()
        End If
    End Function
End Class
