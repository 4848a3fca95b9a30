' Builds a summary grid of sales, transfer-outs or both for chosen salesmen over a date range,
' with one row per salesman, date and district, and writes it into the MSHFlexGrid of the passed
' form. It first reads the distinct ledger party names from footerdetail to lay out one dynamic
' column per party. It then runs four queries on one ADO connection: detail amounts, header tax
' and gross, and footer credit and debit sums. It walks the detail rows in salesman order and
' looks up the other three recordsets through Filter. Salesman subtotals and a grand total are
' kept in running doubles and in the dtEntity and dtTotal arrays. The row loop relies on the ORDER
' BY of the detail query, because subtotals are written each time the salesman name changes.
Partial Public Class EvneVex
    Public Sub AS_PrepairReport_061211(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal SaleManCode As String, ByVal tblfrom As Long, ByVal loginoperator As String)
        ' With On Error Resume Next, a failing query or a missing field does not stop the method.
        ' Execution goes on with the next statement, so the grid can end up partly filled or
        ' empty.
        On Error Resume Next
        ' Normalises the comma-separated salesman codes once, because the same string is spliced
        ' into the IN list of every query built below.
        SaleManCode = ToSqlCodeInList(SaleManCode)
        Dim adminBlockLevel As Object
        Dim pmserrorlog As New clsPmsErrorLog
        Dim cnSmPost As New ADODB.Connection
        cnSmPost.Open(constring)
        Dim strTaxSql As String, ab As String, strSaleSql As String, strToutOutHql As String, strSaleOutHql As String, xbatchtoprint As String, xbatchtoprint1 As String, billsql As String, strSaleFhql As String, strToutFhql As String, mybtoprint As String, mybtoprint1 As String, billsql1 As String
        Dim TotalSaleAmt As Double, Dis1AmtTotal As Double, Dis2AmtTotal As Double, TaxAmtTotal As Double, CashDiscTotal As Double, ROffTotal As Double, GrossAmtTotal As Double, ODisTotal As Double
        Dim SaleAmtTotal As Double, SaleDis1AmtTotal As Double, SaleDis2AmtTotal As Double, SaleTaxAmtTotal As Double, SaleCashDiscTotal As Double, SaleROffTotal As Double, SaleGrossAmtTotal As Double, SaleODisTotal As Double
        Dim SMTotal As Long, EntityCnt As Long, GrandTotal As Long
        Dim dblTax As Double, dblGrossBill As Double
        Dim strSMName As String, RawstrSaleTout As String, GrandRawstr As String, strSaleHqlCr As String, strToutHqlCr As String, strSaleHqlDr As String, strToutHqlDr As String, strHqlCr As String, strHqlDr As String
        Dim pro As Long, cnt As Long
        Dim I As Integer, myNo As Integer, oSm_curr As Integer
        Dim lngEntity As Long
        Dim tempstr As String = ""
        Dim rsSMView As New ADODB.Recordset
        Dim rsEntityView As New ADODB.Recordset
        Dim rsSMHalf As New ADODB.Recordset
        Dim rsEntity As New ADODB.Recordset
        Dim rsSMHql As New ADODB.Recordset
        Dim rsEntityHql As New ADODB.Recordset
        Dim rsHqlDr As New ADODB.Recordset
        Dim rsHqlCr As New ADODB.Recordset

        If adminBlockLevel = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds Label3's font with the same name and size but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)

        tempstr = "SalesMan-Date-HQtr Sale Summary"

        myform.Label3.Text = tempstr

        ' This caption is later passed to WriteUserlog as the log title.
        myform.Text = "|| SM-DATE-HQtr Sale Summary (Special Report) ||"
        If tblfrom = 1 Then
            tempstr += " [Sale] "
        ElseIf tblfrom = 2 Then
            tempstr += " [Tout]"
        Else
            tempstr += " [Sale / Tout] "
        End If

        tempstr = tempstr & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            With .MSHFlexGrid1
                Dim mrsp2 As New ADODB.Recordset
                Dim dtSM() As Object
                Dim dtEntity() As Object
                Dim dtTotal() As Object
                ' Each distinct footer ledger party becomes one amount column. Ordering by pname
                ' fixes the column order, and column index lngEntity + 8 is later matched back to
                ' a party by reading the header text.
                Dim strSql As String = "select distinct party.pname,party.pcode from footerdetail left outer join party on footerdetail.pcode=party.pcode order by party.pname"

                mrsp2 = Nothing
                mrsp2 = New ADODB.Recordset
                ' A static cursor is used so that RecordCount returns the real row count. EntCnt
                ' depends on that count.
                mrsp2.Open(strSql, cnSmPost, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Dim dblAmt As Double
                Dim EntCnt As Long = mrsp2.RecordCount

                ' ReDim with EntCnt gives EntCnt + 1 slots, indexes 0 to EntCnt. The loops below
                ' only use 0 to EntCnt - 1, one slot per party column.
                ReDim dtSM(EntCnt)
                ReDim dtEntity(EntCnt)
                ReDim dtTotal(EntCnt)

                ' There are eight fixed columns (0 to 7), then the party columns, then R OFF and
                ' GROSS AMT. With 3 parties this gives 13 columns: parties in 8 to 10, R OFF in 11
                ' and GROSS in 12.
                .set_Cols(8 + EntCnt + 2)

                ' Setting Rows to 0 clears any earlier report before the single header row is
                ' added.
                .Rows = 0
                .Rows = .Rows + 1

                .set_TextMatrix(.Rows - 1, 0, "DATE / SALESMAN")
                .set_ColWidth(0, 2000)
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)

                .set_TextMatrix(.Rows - 1, 1, "HQtr NAME")
                .set_ColWidth(1, 1500)
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)

                .set_TextMatrix(.Rows - 1, 2, "SALE AMT")
                .set_ColWidth(2, 1500)
                .set_ColAlignment(2, 7)
                .set_ColAlignmentFixed(2, 7)

                .set_TextMatrix(.Rows - 1, 3, "DISC1 AMT")
                .set_ColWidth(3, 1300)
                .set_ColAlignment(3, 7)
                .set_ColAlignmentFixed(3, 7)

                .set_TextMatrix(.Rows - 1, 4, "DISC2 AMT")
                .set_ColWidth(4, 1300)
                .set_ColAlignment(4, 7)
                .set_ColAlignmentFixed(4, 7)

                .set_TextMatrix(.Rows - 1, 5, "OTHER DISC")
                .set_ColWidth(5, 1300)
                .set_ColAlignment(5, 7)
                .set_ColAlignmentFixed(5, 7)

                .set_TextMatrix(.Rows - 1, 6, "TAX")
                .set_ColWidth(6, 1100)
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)

                .set_TextMatrix(.Rows - 1, 7, "CASH DISC")
                .set_ColWidth(7, 1300)
                .set_ColAlignment(7, 7)
                .set_ColAlignmentFixed(7, 7)

                ' Party columns start right after the eight fixed columns.
                Dim cnt2 As Integer = 8

                '' Hql Entity Header Cols
                While Not mrsp2.EOF

                    .set_TextMatrix(.Rows - 1, cnt2, mrsp2.Fields("pname").Value)
                    .set_ColWidth(cnt2, 1600)
                    .set_ColAlignment(cnt2, 7)
                    .set_ColAlignmentFixed(cnt2, 7)

                    cnt2 = cnt2 + 1
                    mrsp2.MoveNext()
                End While

                If IsNothing(mrsp2) = False Then
                    If mrsp2.State = 1 Then mrsp2.Close()
                    mrsp2 = Nothing
                End If

                ' R OFF and GROSS AMT are placed relative to get_Cols, so they always follow the
                ' last party column, however many parties there are.
                .set_TextMatrix(.Rows - 1, .get_Cols() - 2, "R OFF")
                .set_ColWidth(.get_Cols() - 2, 900)
                .set_ColAlignment(.get_Cols() - 2, 7)
                .set_ColAlignmentFixed(.get_Cols() - 2, 7)

                .set_TextMatrix(.Rows - 1, .get_Cols() - 1, "GROSS AMT")
                .set_ColWidth(.get_Cols() - 1, 1500)
                .set_ColAlignment(.get_Cols() - 1, 7)
                .set_ColAlignmentFixed(.get_Cols() - 1, 7)

                .Rows = .Rows + 1

                billsql = ""
                strToutFhql = ""
                xbatchtoprint = ""
                billsql1 = ""
                mybtoprint = ""
                mybtoprint1 = ""

                ' Normalises the discount pattern to the form "a+b". If batchtoprint is null or
                ' has no '+', the pattern is built from discountper plus "+0", so only the first
                ' discount applies.
                xbatchtoprint = ", iif(instr(saledetail.batchtoprint, '+') = 0 OR saledetail.batchtoprint IS NULL, trim(str(saledetail.discountper)) + '+0', saledetail.batchtoprint) AS xBatchToPrint "
                xbatchtoprint1 = ", iif(instr(transferoutdetail.batchtoprint, '+') = 0 OR transferoutdetail.batchtoprint IS NULL, trim(str(transferoutdetail.discountper)) + '+0', transferoutdetail.batchtoprint) AS xBatchToPrint "

                ' Splits the pattern at '+' into LeftSide and RightSide and chains the two
                ' discounts. For "5+2" and SaleAmt 1000, Dis1Amt is 1000*5/100 = 50 and Dis2Amt is
                ' (1000-50)*2/100 = 19. For "5+0", Dis2Amt is 0.
                mybtoprint = xbatchtoprint & ", mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"
                mybtoprint1 = xbatchtoprint1 & ", mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"

                ' Returns one row per invoice and discount pattern. SaleAmt is the sum of
                ' quantity*rate, and ODis is discountrs + disfornet. The district comes from the
                ' invoice party and shows 'BLANK' when missing. The right joins keep invoices
                ' whose party or district does not resolve.
                strSaleOutHql = "SELECT SalesMan.pname AS SMName, sale.invdate, sale.invno, IIF(district.districtname IS NULL,'BLANK',district.districtname) AS districtname, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis, sale.prodwisetax as tax, sale.cashdiscount, sale.roundedoff, sale.gross " & mybtoprint & " FROM ((district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON party.pcode = sale.pcode) LEFT JOIN party AS SalesMan ON sale.salespersonno = SalesMan.pcode where sale.salespersonno in (" & SaleManCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SalesMan.pname, sale.invdate, sale.invno, district.districtname, sale.cashdiscount, sale.roundedoff, sale.gross, saledetail.batchtoprint, saledetail.discountper,sale.prodwisetax"

                ' Same shape as the sale query but over transferout and transferoutdetail, so the
                ' two can be joined with union all.
                strToutOutHql = "SELECT SalesMan.pname AS SMName, transferout.invdate, transferout.invno, IIF(district.districtname IS NULL,'BLANK',district.districtname) AS districtname, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS SaleAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis, transferout.prodwisetax as tax, transferout.cashdiscount, transferout.roundedoff, transferout.gross " & mybtoprint1 & " FROM ((district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON party.pcode = transferout.pcode) LEFT JOIN party AS SalesMan ON transferout.salespersonno = SalesMan.pcode where transferout.salespersonno in (" & SaleManCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SalesMan.pname, transferout.invdate, transferout.invno, district.districtname, transferout.cashdiscount, transferout.roundedoff, transferout.gross, transferoutdetail.batchtoprint, transferoutdetail.discountper,transferout.prodwisetax"

                ' Tax and gross are summed from the invoice header table per salesman, date and
                ' district. Each invoice row contributes once here, whatever its detail lines. The
                ' grid's TAX and GROSS AMT columns come from this query.
                strSaleFhql = "Select SalesMan.pname AS SMName, sale.invdate, IIF(district.districtname IS NULL,'BLANK',district.districtname) AS districtname, sum(sale.gross) as grossAmt, sum(sale.prodwisetax) as tax  from ((sale left join party SalesMan on salesman.pcode=sale.salespersonno)  left join party on party.pcode=sale.pcode)  left join district on district.districtno = party.partydistrict where sale.salespersonno in (" & SaleManCode & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by SalesMan.pname,sale.invdate,district.districtname"

                strToutFhql = "Select SalesMan.pname AS SMName, transferout.invdate, IIF(district.districtname IS NULL,'BLANK',district.districtname) AS districtname, sum(transferout.gross) as grossAmt, sum(transferout.prodwisetax) as tax  from ((transferout left join party SalesMan on salesman.pcode=transferout.salespersonno)  left join party on party.pcode=transferout.pcode)  left join district on district.districtno = party.partydistrict where transferout.salespersonno in (" & SaleManCode & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# group by SalesMan.pname,transferout.invdate,district.districtname"

                '   Option 1 is for Sale.. Option 2 Transferout... Option 3 All In one..!!

                If tblfrom = 1 Then
                    ab = "'SALE'"
                    ' Collapses the per-invoice rows to one row per salesman, date and district.
                    ' The ORDER BY on smname comes first, and the row loop depends on it to detect
                    ' salesman breaks. A null salesman name becomes 'BLANK' so it still groups and
                    ' compares.
                    strSaleSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(cashdiscount) as cashdiscount,sum(roundedoff) as roundedoff,sum(gross) as gross,sum(SaleAmt) as SaleAmt,sum(odis) as odis,sum(Tax) as Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt from (" & strSaleOutHql & ") group by smname,invdate,districtname order by smname,invdate,districtname "
                    ' Produces tax and gross with the same salesman, date and district keys as
                    ' strSaleSql, so each detail row can find its match through Filter.
                    strTaxSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(grossAmt) as grossAmt,sum(tax) as tax from (" & strSaleFhql & ") group by smname,invdate,districtname"
                    tempstr += " [Sale] "
                ElseIf tblfrom = 2 Then
                    strSaleSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(cashdiscount) as cashdiscount,sum(roundedoff) as roundedoff,sum(gross) as gross,sum(SaleAmt) as SaleAmt,sum(odis) as odis,Sum(Tax) as Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt from (" & strToutOutHql & ") group by smname,invdate,districtname order by smname,invdate,districtname "
                    strTaxSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(grossAmt) as grossAmt,sum(tax) as tax from (" & strToutFhql & ") group by smname,invdate,districtname"
                    ab = "'TOUT'"
                    tempstr += " [Tout]"
                Else
                    ''Sale And Tout Optional ... !!!
                    strSaleSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(cashdiscount) as cashdiscount,sum(roundedoff) as roundedoff,sum(gross) as gross,sum(SaleAmt) as SaleAmt,sum(odis) as odis,Sum(Tax) as Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt from (" & strSaleOutHql & " union all " & strToutOutHql & ") group by smname,invdate,districtname order by smname,invdate,districtname "
                    ' With union all, a sale and a transfer-out that share salesman, date and
                    ' district are summed into one row by the outer GROUP BY.
                    strTaxSql = "Select IIF(smname IS NULL,'BLANK',smname) as smname,invdate,districtname,sum(grossAmt) as grossAmt,sum(tax) as tax from (" & strSaleFhql & " union all " & strToutFhql & ") group by smname,invdate,districtname"
                    ab = "'SALE','TOUT'"
                    tempstr += " [Sale / Tout] "
                End If

                tempstr = tempstr & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                ' Sums positive footer credit amounts of type 'SALE' per salesman, ledger party
                ' (pname), district and invoice date. Footer rows link to invoices through mno =
                ' invno. The district is taken from the invoice party, not the ledger party, so it
                ' matches the district keys of the detail query.
                strSaleHqlCr = "SELECT SM.pname AS smname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS districtname, Sum(Footerdetail.cramount) AS Amt, party.pname,SALE.INVDATE FROM ((((Footerdetail INNER JOIN sale ON Footerdetail.mno = sale.invno) LEFT JOIN party ON Footerdetail.pcode = party.pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN party AS SaleParty ON sale.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE Footerdetail.type In ('SALE') AND Footerdetail.cramount>0 AND sale.invdate Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "# AND sale.salespersonno In  (" & SaleManCode & ") GROUP BY SM.pname, party.pname, district.districtname,SALE.INVDATE"

                ' Same as the credit query but sums the positive debit amounts.
                strSaleHqlDr = "SELECT SM.pname AS smname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS districtname, Sum(Footerdetail.dramount) AS Amt, party.pname,SALE.INVDATE FROM ((((Footerdetail INNER JOIN sale ON Footerdetail.mno = sale.invno) LEFT JOIN party ON Footerdetail.pcode = party.pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN party AS SaleParty ON sale.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE Footerdetail.type In ('SALE') AND Footerdetail.dramount>0 AND sale.invdate Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "# AND sale.salespersonno In  (" & SaleManCode & ") GROUP BY SM.pname, party.pname, district.districtname,SALE.INVDATE"

                strToutHqlCr = "SELECT SM.pname AS smname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS districtname, Sum(Footerdetail.cramount) AS Amt, party.pname,TRANSFEROUT.INVDATE FROM ((((Footerdetail INNER JOIN transferout ON Footerdetail.mno = transferout.invno) LEFT JOIN party ON Footerdetail.pcode = party.pcode) LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode) LEFT JOIN party AS SaleParty ON transferout.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE Footerdetail.type In ('TOUT') AND Footerdetail.cramount>0 AND transferout.invdate Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "# AND transferout.salespersonno In  (" & SaleManCode & ") GROUP BY SM.pname, party.pname, district.districtname,TRANSFEROUT.INVDATE"

                strToutHqlDr = "SELECT SM.pname AS smname, IIf(district.districtname Is Null,'BLANK',district.districtname) AS districtname, Sum(Footerdetail.dramount) AS Amt, party.pname,TRANSFEROUT.INVDATE FROM ((((Footerdetail INNER JOIN transferout ON Footerdetail.mno = transferout.invno) LEFT JOIN party ON Footerdetail.pcode = party.pcode) LEFT JOIN party AS SM ON transferout.salespersonno = SM.pcode) LEFT JOIN party AS SaleParty ON transferout.pcode = SaleParty.pcode) LEFT JOIN district ON SaleParty.partydistrict = district.districtno WHERE Footerdetail.type In ('TOUT') AND Footerdetail.dramount>0 AND transferout.invdate Between #" & Format(cdt1, "MM/dd/yyyy") & "# And #" & Format(cdt2, "MM/dd/yyyy") & "# AND transferout.salespersonno In  (" & SaleManCode & ") GROUP BY SM.pname, party.pname, district.districtname,TRANSFEROUT.INVDATE"

                If tblfrom = 1 Then
                    ' Re-aggregates by salesman, district, party and date. The union branch needs
                    ' this so that sale and transfer-out amounts for the same key merge into one
                    ' row.
                    strHqlCr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strSaleHqlCr & ") group by smname,districtname,pname,INVDATE"
                    strHqlDr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strSaleHqlDr & ") group by smname,districtname,pname,INVDATE"
                ElseIf tblfrom = 2 Then
                    strHqlCr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strToutHqlCr & ") group by smname,districtname,pname,INVDATE"
                    strHqlDr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strToutHqlDr & ") group by smname,districtname,pname,INVDATE"
                Else
                    strHqlCr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strSaleHqlCr & " union all " & strToutHqlCr & ") group by smname,districtname,pname,INVDATE"
                    strHqlDr = "Select smname,districtname,pname,sum(Amt) as Amt,INVDATE from(" & strSaleHqlDr & " union all " & strToutHqlDr & ") group by smname,districtname,pname,INVDATE"
                End If

                rsSMHql = Nothing
                rsSMHql = New ADODB.Recordset
                ' Main driver recordset; its rows become the body rows of the grid.
                rsSMHql.Open(strSaleSql, cnSmPost, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                rsEntityHql = Nothing
                rsEntityHql = New ADODB.Recordset
                ' Lookup recordset for tax and gross, searched through Filter for each driver row,
                ' so it needs a static cursor.
                rsEntityHql.Open(strTaxSql, cnSmPost, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                rsHqlDr = Nothing
                rsHqlDr = New ADODB.Recordset
                ' rsHqlDr is opened with the credit query (strHqlCr). Its Amt is read as dblAmt1
                ' further down.
                rsHqlDr.Open(strHqlCr, cnSmPost, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                rsHqlCr = Nothing
                rsHqlCr = New ADODB.Recordset
                ' rsHqlCr is opened with the debit query (strHqlDr). Its Amt is read as dblAmt2,
                ' so each party cell shows the credit sum minus the debit sum.
                rsHqlCr.Open(strHqlDr, cnSmPost, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' The first eight totals are per salesman and are reset at each salesman break.
                ' The Sale-prefixed ones run over the whole report and feed the grand total row.
                TotalSaleAmt = 0
                Dis1AmtTotal = 0
                Dis2AmtTotal = 0
                TaxAmtTotal = 0
                CashDiscTotal = 0
                ROffTotal = 0
                GrossAmtTotal = 0
                ODisTotal = 0
                SaleAmtTotal = 0
                SaleDis1AmtTotal = 0
                SaleDis2AmtTotal = 0
                SaleTaxAmtTotal = 0
                SaleCashDiscTotal = 0
                SaleROffTotal = 0
                SaleGrossAmtTotal = 0
                SaleODisTotal = 0

                SMTotal = 0
                EntityCnt = 0
                GrandTotal = 0

                strSMName = ""

                cnt = rsSMHql.RecordCount
                ' State 1 is the open state. If the query failed to open under On Error Resume
                ' Next, the loop is skipped and only the headers remain.
                While rsSMHql.State = 1 AndAlso Not rsSMHql.EOF
                    GrandTotal = GrandTotal + 1
                    myNo = rsSMHql.AbsolutePosition
                    pro = myNo
                    RawstrSaleTout = "SM-DATE-HQ SALE SUMMARY FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' On the first row, the progress window is created and its handle is kept in
                    ' oSm_curr. On later rows, when pmsProcessStatus returns True, every recordset
                    ' and the connection are closed and the method leaves with the grid as filled
                    ' so far.
                    If Val(pro) = 1 Then
                        oSm_curr = pmsSetProcess("Please Wait !!! Preparing Report.....", RawstrSaleTout)
                    Else
                        If pmsProcessStatus(oSm_curr, "") Then
                            rsSMHql.Close()
                            rsEntityHql.Close()
                            rsHqlDr.Close()
                            rsHqlCr.Close()
                            cnSmPost.Close()
                            Exit Sub
                        End If
                    End If
                    GrandRawstr = "Gathering Information....."

                    Dim strFilter As String
                    Dim flgIsEntityExists As Boolean

                    ' Relies on the ORDER BY smname. A change in name marks the end of one
                    ' salesman's block and the start of the next one.
                    If strSMName = "" Or strSMName <> rsSMHql.Fields("smname").Value Then

                        If strSMName <> "" Then
                            ' The subtotal of the previous salesman is written only when that
                            ' salesman had more than one row. A single-row salesman gets no SM
                            ' TOTAL line.
                            If EntityCnt > 1 Then
                                .Rows = .Rows + 1

                                .set_TextMatrix(.Rows - 1, 0, "SM TOTAL : " & EntityCnt)

                                .set_TextMatrix(.Rows - 1, 2, Format(TotalSaleAmt, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 3, Format(Dis1AmtTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 4, Format(Dis2AmtTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 5, Format(ODisTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 6, Format(TaxAmtTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 7, Format(CashDiscTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, .get_Cols() - 2, Format(ROffTotal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(GrossAmtTotal, "#0.00"))

                                I = 0
                                ' Party subtotals come from dtEntity. Slots that were never
                                ' summed, or that hold DBNull, show as 0.00.
                                For I = 0 To EntCnt - 1
                                    If IsDBNull(dtEntity(I)) = True Then
                                        dblAmt = 0
                                    Else
                                        dblAmt = Val(dtEntity(I))
                                    End If

                                    .set_TextMatrix(.Rows - 1, I + 8, Format(dblAmt, "#0.00"))
                                Next I

                                I = 0
                                .Row = .Rows - 1

                                ' Cells are visited one by one because CellFontBold only affects
                                ' the current Row and Col.
                                For I = 0 To .get_Cols() - 1
                                    .Col = I
                                    .CellFontBold = True
                                Next I
                            End If
                        End If

                        ' Opens a salesman header row with the name in column 0, highlighted
                        ' yellow and bold. The per-salesman counters restart from zero.
                        .Rows = .Rows + 1

                        .set_TextMatrix(.Rows - 1, 0, rsSMHql.Fields("smname").Value)
                        strSMName = rsSMHql.Fields("smname").Value

                        SMTotal = SMTotal + 1
                        EntityCnt = 0

                        TotalSaleAmt = 0
                        Dis1AmtTotal = 0
                        Dis2AmtTotal = 0
                        TaxAmtTotal = 0
                        CashDiscTotal = 0
                        ROffTotal = 0
                        GrossAmtTotal = 0
                        ODisTotal = 0

                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        ' ReDim throws away the previous salesman's party sums, so dtEntity always
                        ' holds the current salesman's values only.
                        ReDim dtEntity(EntCnt)
                    End If

                    .Rows = .Rows + 1
                    ' Each driver row fills one grid row with date, district and the amounts from
                    ' the detail query.
                    .set_TextMatrix(.Rows - 1, 0, Format(rsSMHql.Fields("invdate").Value, "dd/MM/yy"))

                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rsSMHql.Fields("districtname").Value) = True, "", rsSMHql.Fields("districtname").Value))

                    .set_TextMatrix(.Rows - 1, 2, Format(rsSMHql.Fields("saleamt").Value, "#0.00"))
                    ' Each value is rounded to two decimals with Format before it is added, so the
                    ' totals equal the sum of the displayed cells. The value goes into both the
                    ' salesman total and the grand total.
                    TotalSaleAmt = TotalSaleAmt + Val(Format(rsSMHql.Fields("saleamt").Value, "#0.00"))
                    SaleAmtTotal = SaleAmtTotal + Val(Format(rsSMHql.Fields("saleamt").Value, "#0.00"))

                    .set_TextMatrix(.Rows - 1, 3, Format(rsSMHql.Fields("dis1amt").Value, "#0.00"))
                    Dis1AmtTotal = Dis1AmtTotal + Val(Format(rsSMHql.Fields("dis1amt").Value, "#0.00"))
                    SaleDis1AmtTotal = SaleDis1AmtTotal + Val(Format(rsSMHql.Fields("dis1amt").Value, "#0.00"))

                    .set_TextMatrix(.Rows - 1, 4, Format(rsSMHql.Fields("dis2amt").Value, "#0.00"))
                    Dis2AmtTotal = Dis2AmtTotal + Val(Format(rsSMHql.Fields("dis2amt").Value, "#0.00"))
                    SaleDis2AmtTotal = SaleDis2AmtTotal + Val(Format(rsSMHql.Fields("dis2amt").Value, "#0.00"))

                    .set_TextMatrix(.Rows - 1, 5, Format(rsSMHql.Fields("odis").Value, "#0.00"))
                    ODisTotal = ODisTotal + Val(Format(rsSMHql.Fields("odis").Value, "#0.00"))
                    SaleODisTotal = SaleODisTotal + Val(Format(rsSMHql.Fields("odis").Value, "#0.00"))

                    .set_TextMatrix(.Rows - 1, 7, Format(rsSMHql.Fields("cashdiscount").Value, "#0.00"))
                    CashDiscTotal = CashDiscTotal + Val(Format(rsSMHql.Fields("cashdiscount").Value, "#0.00"))
                    SaleCashDiscTotal = SaleCashDiscTotal + Val(Format(rsSMHql.Fields("cashdiscount").Value, "#0.00"))

                    .set_TextMatrix(.Rows - 1, .get_Cols() - 2, Format(rsSMHql.Fields("roundedoff").Value, "#0.00"))
                    ROffTotal = ROffTotal + Val(Format(rsSMHql.Fields("roundedoff").Value, "#0.00"))
                    SaleROffTotal = SaleROffTotal + Val(Format(rsSMHql.Fields("roundedoff").Value, "#0.00"))

                    dblTax = 0
                    dblGrossBill = 0

                    ' The filter keys are smname, invdate and districtname, the same keys
                    ' strTaxSql groups on. Embedded single quotes are doubled so that names with
                    ' apostrophes don't break the Filter syntax.
                    strFilter = " smname='" & Replace(rsSMHql.Fields("smname").Value & "", "'", "''") & "' and invdate=#" & rsSMHql.Fields("invdate").Value & "# and districtname='" & Replace(rsSMHql.Fields("districtname").Value & "", "'", "''") & "'"
                    rsEntityHql.Filter = strFilter
                    ' rsEntity points to the same filtered recordset object, so reading it sees
                    ' the active filter.
                    rsEntity = rsEntityHql

                    ' When no header row matches, tax and gross stay at 0 for this grid row.
                    If rsEntity.RecordCount > 0 Then
                        dblTax = rsEntity.Fields("tax").Value
                        dblGrossBill = rsEntity.Fields("grossAmt").Value
                    End If

                    ' The filter is cleared so the next row's filter is applied to the whole
                    ' recordset, not to this subset.
                    rsEntityHql.Filter = ""

                    .set_TextMatrix(.Rows - 1, 6, Format(dblTax, "#0.00"))
                    TaxAmtTotal = TaxAmtTotal + Val(Format(dblTax, "#0.00"))
                    SaleTaxAmtTotal = SaleTaxAmtTotal + Val(Format(dblTax, "#0.00"))

                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(dblGrossBill, "#0.00"))
                    GrossAmtTotal = GrossAmtTotal + Val(Format(dblGrossBill, "#0.00"))
                    SaleGrossAmtTotal = SaleGrossAmtTotal + Val(Format(dblGrossBill, "#0.00"))

                    EntityCnt = EntityCnt + 1

                    flgIsEntityExists = False

                    ' This first filters on salesman, district and date only, to see whether any
                    ' footer amount exists for the row before the per-party lookups run.
                    rsHqlDr.Filter = " smname='" & Replace(rsSMHql.Fields("smname").Value & "", "'", "''") & "' and districtname='" & Replace(rsSMHql.Fields("districtname").Value & "", "'", "''") & "' AND invdate=#" & rsSMHql.Fields("invdate").Value & "#"

                    rsHqlCr.Filter = " smname='" & Replace(rsSMHql.Fields("smname").Value & "", "'", "''") & "' and districtname='" & Replace(rsSMHql.Fields("districtname").Value & "", "'", "''") & "' AND invdate=#" & rsSMHql.Fields("invdate").Value & "#"

                    rsSMHalf = rsHqlDr

                    ' A match in either the credit or the debit recordset is enough to fill the
                    ' party columns. Both filters are cleared before the per-party loop sets its
                    ' own.
                    If rsHqlDr.RecordCount > 0 Then
                        flgIsEntityExists = True

                        rsHqlDr.Filter = ""
                        rsHqlCr.Filter = ""
                    Else
                        If rsHqlCr.RecordCount > 0 Then
                            flgIsEntityExists = True

                            rsHqlDr.Filter = ""
                            rsHqlCr.Filter = ""
                        Else
                        End If
                    End If

                    If flgIsEntityExists = True Then

                        ' For each party column, the party name is read back from header row 0 and
                        ' added to the filter. Amounts therefore land in the column whose header
                        ' text matches the footer pname.
                        For lngEntity = 0 To EntCnt - 1

                            rsHqlDr.Filter = " smname='" & Replace(rsSMHql.Fields("smname").Value & "", "'", "''") & "' and districtname='" & Replace(rsSMHql.Fields("districtname").Value & "", "'", "''") & "' and pname='" & Replace(Trim(.get_TextMatrix(0, lngEntity + 8)), "'", "''") & "' AND invdate=#" & rsSMHql.Fields("invdate").Value & "#"

                            rsHqlCr.Filter = " smname='" & Replace(rsSMHql.Fields("smname").Value & "", "'", "''") & "' and districtname='" & Replace(rsSMHql.Fields("districtname").Value & "", "'", "''") & "' and pname='" & Replace(Trim(.get_TextMatrix(0, lngEntity + 8)), "'", "''") & "' AND invdate=#" & rsSMHql.Fields("invdate").Value & "#"

                            rsSMView = rsHqlDr
                            rsEntityView = rsHqlCr

                            Dim dblAmt1 As Double = 0
                            Dim dblAmt2 As Double = 0
                            Dim dr As Double = 0

                            If rsSMView.RecordCount > 0 Then
                                dblAmt1 = rsSMView.Fields("amt").Value
                            End If

                            If rsEntityView.RecordCount > 0 Then
                                dblAmt2 = rsEntityView.Fields("amt").Value
                            End If

                            ' A difference of exactly zero leaves the cell blank. It is still
                            ' added to the sums below, where it changes nothing.
                            dr = dblAmt1 - dblAmt2

                            If dr = 0 Then
                            Else
                                .set_TextMatrix(.Rows - 1, lngEntity + 8, Format(dr, "#0.00"))
                            End If

                            ' Adds the cell value into both the salesman party subtotal and the
                            ' grand party total. The slots start empty after ReDim, and Val turns
                            ' each sum back into a number.
                            dtEntity(lngEntity) = Val(dtEntity(lngEntity) + dr)
                            dtTotal(lngEntity) = Val(dtTotal(lngEntity) + dr)

                            ' Both filters are cleared after each column so that the next column's
                            ' filter, and the next driver row, start from the full recordsets.
                            rsHqlDr.Filter = ""
                            rsHqlCr.Filter = ""
                        Next

                    End If

                    rsSMHql.MoveNext()

                End While

                ' After the loop, the last salesman's subtotal is written here, because no later
                ' name change happens to trigger it. The same more-than-one-row rule applies.
                If EntityCnt > 1 Then

                    .Rows = .Rows + 1

                    .set_TextMatrix(.Rows - 1, 0, "SM TOTAL : " & EntityCnt)

                    .set_TextMatrix(.Rows - 1, 2, Format(TotalSaleAmt, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 3, Format(Dis1AmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 4, Format(Dis2AmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 5, Format(ODisTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 6, Format(TaxAmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 7, Format(CashDiscTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, .get_Cols() - 2, Format(ROffTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 1, .get_Cols() - 1, Format(GrossAmtTotal, "#0.00"))

                    I = 0
                    For I = 0 To EntCnt - 1
                        dblAmt = 0
                        If IsDBNull(dtEntity(I)) = True Then
                            dblAmt = 0
                        Else
                            dblAmt = Val(dtEntity(I))
                        End If

                        .set_TextMatrix(.Rows - 1, I + 8, Format(dblAmt, "#0.00"))
                    Next I

                    I = 0
                    .Row = .Rows - 1

                    For I = 0 To .get_Cols() - 1
                        .Col = I
                        .CellFontBold = True
                    Next I

                End If

                ' The grand total appears only when more than one salesman was listed. Three rows
                ' are added and the totals go in the middle one, which leaves a blank row before
                ' it and after it.
                If SMTotal > 1 Then

                    .Rows = .Rows + 3

                    .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & SMTotal)

                    .set_TextMatrix(.Rows - 2, 2, Format(SaleAmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 3, Format(SaleDis1AmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 4, Format(SaleDis2AmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 5, Format(SaleODisTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 6, Format(SaleTaxAmtTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 7, Format(SaleCashDiscTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 2, Format(SaleROffTotal, "#0.00"))
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 1, Format(SaleGrossAmtTotal, "#0.00"))

                    I = 0
                    ' Grand party totals come from dtTotal, which is never reset inside the loop.
                    For I = 0 To EntCnt - 1
                        dblAmt = 0
                        If IsDBNull(dtTotal(I)) = True Then
                            dblAmt = 0
                        Else
                            dblAmt = Val(dtTotal(I))
                        End If

                        .set_TextMatrix(.Rows - 2, I + 8, Format(dblAmt, "#0.00"))
                    Next I

                    I = 0
                    .Row = .Rows - 2

                    For I = 0 To .get_Cols() - 1
                        .Col = I
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                    Next I

                End If

                ' Freezes the header row. The current cell is then set to the first salesman's row
                ' (row 2).
                .FixedRows = 1
                .Col = 1
                .Row = 2
            End With

            ' Each lookup recordset is closed only if it is open, then released.
            If IsNothing(rsEntityHql) = False Then
                If rsEntityHql.State = 1 Then rsEntityHql.Close()
                rsEntityHql = Nothing
            End If

            If IsNothing(rsHqlDr) = False Then
                If rsHqlDr.State = 1 Then rsHqlDr.Close()
                rsHqlDr = Nothing
            End If

            If IsNothing(rsHqlCr) = False Then
                If rsHqlCr.State = 1 Then rsHqlCr.Close()
                rsHqlCr = Nothing
            End If

            If IsNothing(rsSMHql) = False Then
                If rsSMHql.State = 1 Then rsSMHql.Close()
                rsSMHql = Nothing
            End If

            ' Logs the report using the form caption and at most the first 200 characters of
            ' Label3's text, then closes the progress window opened on the first row.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)
            pmsCloseProcess(oSm_curr)
        End With

        ' The connection is closed after all recordsets have been released. The local references
        ' are then cleared before GC.Collect runs.
        cnSmPost.Close()
        rsSMView = Nothing
        rsEntityView = Nothing
        rsSMHalf = Nothing
        rsEntity = Nothing
        rsSMHql = Nothing
        rsEntityHql = Nothing
        rsHqlDr = Nothing
        rsHqlCr = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Turns a comma-separated code list into SQL IN-list items. Numeric tokens stay bare, and
    ''' every other token is wrapped in single quotes with inner single quotes doubled. For example,
    ''' "12, 'A1', x'y" becomes "12,'A1','x''y'". A null or empty string is returned unchanged.
    ''' </summary>
    Private Shared Function ToSqlCodeInList(ByVal codes As String) As String
        If String.IsNullOrEmpty(codes) Then Return codes
        Dim items() As String = codes.Split(","c)
        For k As Integer = 0 To items.Length - 1
            Dim item As String = items(k).Trim()
            ' Matches an optional minus, digits and an optional decimal part, so "-3" and "4.50"
            ' stay unquoted. A token like "1e5" or "12a" gets quoted.
            If System.Text.RegularExpressions.Regex.IsMatch(item, "^-?[0-9]+(\.[0-9]+)?$") Then
                items(k) = item
            Else
                ' A token already wrapped in matching single or double quotes is unwrapped first,
                ' and its doubled inner quotes are collapsed. Without this it would be quoted
                ' twice, so "'A1'" would turn into "'''A1'''".
                If item.Length >= 2 AndAlso ((item.StartsWith("'") AndAlso item.EndsWith("'")) OrElse (item.StartsWith("""") AndAlso item.EndsWith(""""))) Then
                    Dim q As String = item.Substring(0, 1)
                    item = item.Substring(1, item.Length - 2).Replace(q & q, q)
                End If
                items(k) = "'" & item.Replace("'", "''") & "'"
            End If
        Next
        ' The items are joined with plain commas, so any spaces from the input are gone. The
        ' result is inserted as is between the parentheses of each IN clause.
        Return String.Join(",", items)
    End Function

End Class
