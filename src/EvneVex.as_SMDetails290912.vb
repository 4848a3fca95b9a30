' Runs a series of Access SQL aggregate queries over one ADODB connection to total, for one
' salesperson and one month label, the invoices raised and the collections received for a set of
' product groups, and returns the figures packed into a "::"-delimited string. The work falls into
' four passes in order: an invoice count, collections against invoices dated in the month,
' collections against older invoices plus opening balances and loose receipts, and collections
' this salesperson took on other salespersons' documents. Later passes overwrite the query strings
' selectSale, selectSaleToOtherParty, selectSale1 and findMn, so each pass must finish reading its
' results before the next one builds. forWhat, WhatSecond and Tbl pick the filters and tables in
' every pass, and OtherGroup picks the output layout and the accumulators that feed it.
Imports ADODB
Imports PmsProduction
Imports System.Globalization

Partial Public Class EvneVex

    ''' <summary>
    ''' FirstValue is matched against salespersonno columns. SecondValue is matched against
    ''' party.partydistrict when WhatSecond is "HQTR" and against a party code when it is "PARTY".
    ''' mName is compared with Format(date,'MMM yy'), so it must use that same form. p_Dt1 and p_Dt2
    ''' are placed between # marks and must be text Jet reads as dates. groupName goes straight into
    ''' IN (...), so it must already be a comma-separated list of quoted SQL literals. Tbl chooses
    ''' sales, transfers or both.
    ''' </summary>
    Private Function as_SMDetails290912(ByVal forWhat As String, ByVal WhatSecond As String, ByVal FirstValue As Long, ByVal SecondValue As Long, ByVal Tbl As String, ByVal mName As String, ByVal groupName As String, ByVal constring As String, Optional ByVal OtherGroup As Boolean = False, Optional ByVal backCallDatePeriod As Boolean = False, Optional ByVal backCallDate As DateTime = Nothing, Optional ByVal groupToExclude As String = "", Optional ByVal p_Dt1 As String = "", Optional ByVal p_Dt2 As String = "") As String
        ' With On Error Resume Next, any statement that raises is skipped and the next line runs.
        ' For example, if a query fails to open, the RecordCount check after it fails as well. The
        ' accumulators then keep whatever they held before, often zero, and a result string is
        ' still built and returned at the end.
        On Error Resume Next
        Dim pError As New clsPmsErrorLog

        ' This one connection is used by every query in all four passes. It is closed only at the
        ' very end, and only if it is still open.
        Dim DCn As New ADODB.Connection
        DCn.Open(constring)
        Dim tMonth As Integer
        Dim tyear As Integer
        Dim findMn As String
        findMn = ""

        Dim mRsss As New ADODB.Recordset

        ' The first three characters of mName choose the month number, so "Mar..." gives 3. If no
        ' prefix matches, tMonth stays at its default of 0 and that value is passed to DateSerial
        ' unchanged.
        If Microsoft.VisualBasic.Left(mName, 3) = "Jan" Then
            tMonth = 1
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Feb" Then
            tMonth = 2
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Mar" Then
            tMonth = 3
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Apr" Then
            tMonth = 4
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "May" Then
            tMonth = 5
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Jun" Then
            tMonth = 6
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Jul" Then
            tMonth = 7
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Aug" Then
            tMonth = 8
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Sep" Then
            tMonth = 9
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Oct" Then
            tMonth = 10
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Nov" Then
            tMonth = 11
        ElseIf Microsoft.VisualBasic.Left(mName, 3) = "Dec" Then
            tMonth = 12
        End If

        ' Val reads the leading digits of the last two characters and returns 0 when there are
        ' none. The resulting two-digit number goes to DateSerial as the year.
        tyear = CInt(Val(Microsoft.VisualBasic.Right(mName, 2)))

        Dim Dt As String
        Dim fDt As String
        ' Dt and fDt both start as the first day of the month named by mName. They are formatted
        ' as MM/dd/yyyy with the invariant culture because Jet reads #...# literals in
        ' month/day/year order; fixed formatting keeps the literal's meaning the same on machines
        ' with other locales. Later queries use Dt as an exclusive upper bound (invdate < Dt) for
        ' "older" invoices and fDt as an inclusive lower bound (invdate >= fDt) for current ones,
        ' so the two sets meet at the same day.
        Dt = DateSerial(tyear, tMonth, 1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
        fDt = Dt

        ' When backCallDatePeriod is set, both boundaries move to backCallDate, so the
        ' older/current split falls there instead of at the start of the month. The mName month
        ' filters are not affected. backCallDate is read only in this branch, so its Nothing
        ' default never reaches a query.
        If backCallDatePeriod = True Then
            Dt = backCallDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
            fDt = Dt
        End If

        ' The function result starts empty and is replaced by trmSale just before the function
        ' returns.
        as_SMDetails290912 = ""
        Dim trmSale As String
        Dim selectSale, selectSale1 As String
        Dim selectSaleToOtherParty As String = ""
        Dim selectSaleToOtherDist As String = ""

        trmSale = ""
        Dim rsTrm As New ADODB.Recordset

        ' billCount holds the pass-one count of distinct invoices. Only the OtherGroup = False
        ' layout reports it.
        Dim billCount As Long = 0
        ' SaleAmount holds the pass-two collected amount including tax. SaleAmount2, declared
        ' later, holds the tax part alone.
        Dim SaleAmount As Double = 0
        ' collEc counts receipts. Pass three sets it from a distinct receipt list, and pass four
        ' adds its receipt rows on top.
        Dim collEc As Long = 0
        ' The two reversal totals hold the pass-three amount and tax, then have the pass-four
        ' figures added. Together they form the last "amt//tax" segment of the default layout.
        Dim SoReportSaleAmountReversal As Double = 0
        Dim SoReportTaxSaleAmountReversal As Double = 0
        Dim SQLstr As String
        ' salesBill and the two SoReport amounts are the OtherGroup = True accumulators. Pass two
        ' seeds them, pass three adds invoice and opening-balance figures, and pass four adds in
        ' both modes.
        Dim salesBill As Long = 0
        Dim SoReportSaleAmount As Double = 0
        Dim SoReportTaxSaleAmount As Double = 0
        Dim collEcFromWs As String = ""
        Dim chGroup1 As String


        ' Both branches pass groupName through unchanged as the product-group IN list. Only
        ' chGroup1 differs between them.
        If OtherGroup = True Then
            collEcFromWs = groupName
            chGroup1 = groupName
        Else
            collEcFromWs = groupName
            ' Outside OtherGroup mode an empty-string literal is appended, so the opening-balance
            ' filter built from chGroup1 also matches rows whose prodgroup is ''. For example,
            ' "'A','B'" becomes "'A','B',''".
            chGroup1 = groupName & ",''"
        End If

        ' Pass one lists distinct invoice numbers whose invoice date lies in p_Dt1..p_Dt2 and
        ' whose 'MMM yy' label equals mName, for salesperson FirstValue and the product groups.
        ' DISTINCT means an invoice with several lines in the groups counts once. FIRST applies no
        ' party filter, and the LEFT OUTER JOIN keeps invoices that have no party row.
        If forWhat = "FIRST" Then

            selectSale = "SELECT DISTINCT sale.invno " & _
 " FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE " & _
 " sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and  sale.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
 " and format(sale.invdate,'MMM yy')='" & mName & "'"
' The transfer-out list has the same shape as the sales list. It is drawn from transferout and
' transferoutdetail instead of sale and saledetail.
selectSaleToOtherParty = _
  " SELECT DISTINCT transferout.invno " & _
 " FROM         (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE " & _
 " transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and  transferout.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
 " and format(transferout.invdate,'MMM yy')='" & mName & "'"

        ElseIf forWhat = "SECOND" Then
            ' HQTR adds a filter on party.partydistrict. Because that column comes from the
            ' outer-joined party table, invoices with no matching party row fail the comparison
            ' and drop out.
            If WhatSecond = "HQTR" Then
                selectSale = "SELECT DISTINCT sale.invno " & _
  " FROM         (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE " & _
  " sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and  sale.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
  " and party.partydistrict =" & SecondValue & " and format(sale.invdate,'MMM yy')='" & mName & "'"
                selectSaleToOtherParty = _
  " SELECT DISTINCT transferout.invno " & _
 " FROM         (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE " & _
 " transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and  transferout.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
  " and party.partydistrict =" & SecondValue & " and format(transferout.invdate,'MMM yy')='" & mName & "'"

            ElseIf WhatSecond = "PARTY" Then
                ' PARTY narrows both lists to the single party whose pcode equals SecondValue.
                selectSale = "SELECT DISTINCT sale.invno " & _
  " FROM         (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE " & _
  " sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and sale.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
  " and party.pcode =" & SecondValue & " and format(sale.invdate,'MMM yy')='" & mName & "'"

                selectSaleToOtherParty = _
  " SELECT DISTINCT transferout.invno " & _
 " FROM         (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE " & _
 " transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and transferout.salespersonno = " & FirstValue & " AND product.groupname IN (" & collEcFromWs & ")" & _
  " and party.pcode=" & SecondValue & " and format(transferout.invdate,'MMM yy')='" & mName & "'"
            End If


        End If


        ' Pass one runs only outside OtherGroup mode. In OtherGroup mode the bill figure comes
        ' from the receipt counts of the later passes instead.
        If OtherGroup = False Then

            Dim tm4 As String
            tm4 = ""
            ' Tbl chooses which list to count. Any value other than the two exact names unions
            ' both lists with UNION ALL, so an invoice number present in both sale and transferout
            ' counts once per table.
            If Tbl = "DISTRIBUTION" Then
                tm4 = selectSale
            ElseIf Tbl = "TRANSFEROUT" Then
                tm4 = selectSaleToOtherParty
            Else
                tm4 = selectSale & " UNION ALL " & selectSaleToOtherParty
            End If

            ' A static cursor is needed because its RecordCount gives the real number of rows,
            ' whereas a forward-only cursor reports -1. Here the row count itself is the
            ' distinct-invoice count, so the query needs no aggregate.
            rsTrm.Open(tm4, DCn, CursorTypeEnum.adOpenStatic)
            If rsTrm.RecordCount > 0 Then
                ' If the first row holds a null invoice number, billCount stays at 0.
                If IsDBNull(rsTrm.Fields(0).Value) Then
                Else
                    billCount = rsTrm.RecordCount
                End If
            End If
            rsTrm.Close()

        End If


        ' Pass two totals collections against invoices dated on or after fDt. Each qualifying row
        ' links a receipt (adjustvalue.fromno = [money].mno) to an invoice (adjustvalue.tono =
        ' invno) through a type-15 adjustment whose totype names the target table. The receipt's
        ' moneydetail must be 'CR', its date must lie in p_Dt1..p_Dt2 within month mName, both
        ' receipt and invoice must belong to FirstValue, and the invoice line must be in the
        ' groups.
        If forWhat = "FIRST" Then

            ' Each result row is one invoice line under one adjustment. Values are rounded to two
            ' decimals through val(format(...,'0.00')), and the last column uses aliases from the
            ' same select list. Example: gross 1000, line amount 400, line tax 50, adjusted amount
            ' 500. PerOfSaleAmtItemWiseAmt = 40.00 and TaxPer = 5.00. TaxAmtOnCollAmount = 5 × 500
            ' / 100 = 25.00, and RealCollectedAmount = 500 × 40 / 100 = 200, so the collection is
            ' split across the line's share of the invoice.
            selectSale = "SELECT 'SALE' AS aType,adjustvalue.fromno as invno,adjustvalue.amount  AS CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, " & _
" val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, val(format(val(format(saledetail.tax / sale.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
 " (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " and sale.invdate >=#" & fDt & "# " & _
        "  and sale.salespersonno=" & FirstValue & " AND (product.groupname IN (" & collEcFromWs & "))"

            ' Transfer rows carry aType 'TOUT' and sales rows 'SALE'. When both sources are
            ' combined, the distinct receipt count keys on this column, so a receipt applied to
            ' both kinds stays in each.
            selectSaleToOtherParty = "SELECT 'TOUT' AS aType,adjustvalue.fromno as invno,adjustvalue.amount  AS CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " & _
" val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
 " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND " & _
         "transferout.invdate>=#" & fDt & "# and transferout.salespersonno=" & FirstValue & " AND (product.groupname IN (" & collEcFromWs & "))"

        ElseIf forWhat = "SECOND" Then
            ' HQTR adds the party.partydistrict filter to both sources. The receipt, date,
            ' adjustment and group conditions stay as in FIRST.
            If WhatSecond = "HQTR" Then
                selectSale = "SELECT 'SALE' AS aType,adjustvalue.fromno as invno,adjustvalue.amount  AS CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, " & _
" val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, val(format(val(format(saledetail.tax / sale.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
 " (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) " & _
" WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (moneydetail.acctype = 'CR') AND (adjustvalue.type = 15) AND (adjustvalue.totype = 'DISTRIBUTION') " & _
" AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND ([money].SalesPersonNo = " & FirstValue & ") AND " & _
" sale.invdate>=#" & fDt & "# AND (party.partydistrict = " & SecondValue & ") AND (sale.salespersonno = " & FirstValue & ") AND (product.groupname IN (" & collEcFromWs & "))"


                selectSaleToOtherParty = "SELECT 'TOUT' AS aType,adjustvalue.fromno as invno,adjustvalue.amount  AS CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " & _
" val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100   AS RealCollectedAmount FROM " & _
 " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) " & _
" WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (moneydetail.acctype = 'CR') AND (adjustvalue.type = 15) AND (adjustvalue.totype = 'TRANSFEROUT') " & _
" AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND ([money].SalesPersonNo = " & FirstValue & ") AND " & _
" transferout.invdate>=#" & fDt & "# AND (party.partydistrict = " & SecondValue & ") AND (transferout.salespersonno = " & FirstValue & ") AND (product.groupname IN (" & collEcFromWs & "))"

            ElseIf WhatSecond = "PARTY" Then
                ' PARTY filters on the invoice's own pcode column instead of party.pcode. Through
                ' the join these carry the same value for rows that have a party.
                selectSale = "SELECT 'SALE' AS aType,adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " &
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, " &
" val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, val(format(val(format(saledetail.tax / sale.gross * 100, " &
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " &
 " (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" &
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype='CR' AND" &
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " and sale.invdate>=#" & fDt & "# AND sale.pcode=" & SecondValue & "  and sale.salespersonno=" & FirstValue &
        " and product.groupname in (" & collEcFromWs & ")"


                selectSaleToOtherParty = "SELECT 'TOUT' AS aType,adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " &
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " &
" val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " &
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " &
 " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" &
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype='CR' AND" &
" adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " and transferout.invdate>=#" & fDt & "# AND transferout.pcode=" & SecondValue & "  and transferout.salespersonno=" & FirstValue &
        " and product.groupname in (" & collEcFromWs & ")"

            End If


        End If

        ' SQLstr is cleared before pass two reuses it.
        SQLstr = ""

        If Tbl = "DISTRIBUTION" Then
            ' The sum adds each row's collected share and tax share. Example: rows giving 200 + 25
            ' and 120 + 6 produce amt 351 and taxamt1 31.
            SQLstr = "select sum(RealCollectedAmount+TaxAmtOnCollAmount) as amt,sum(TaxAmtOnCollAmount) as taxamt1 from (" & selectSale & ")"
            ' The column aliased invno is adjustvalue.fromno, which is the receipt number. This
            ' count therefore counts distinct receipts, and one receipt settling three invoices
            ' counts once.
            selectSale1 = "SELECT count(invno) as cnt from (select DISTINCT invno from (" & selectSale & "))"
        ElseIf Tbl = "TRANSFEROUT" Then
            SQLstr = "select sum(RealCollectedAmount+TaxAmtOnCollAmount) as amt,sum(TaxAmtOnCollAmount) as taxamt1 from (" & selectSaleToOtherParty & ")"
            selectSale1 = "SELECT count(invno) as cnt from (select DISTINCT invno from (" & selectSaleToOtherParty & "))"
        Else
            SQLstr = "select sum(RealCollectedAmount+TaxAmtOnCollAmount) as amt,sum(TaxAmtOnCollAmount) as taxamt1 from (" & selectSale & " Union all " & selectSaleToOtherParty & ")"

            ' In the combined case, DISTINCT runs over receipt number and aType together. A
            ' receipt applied to both a sale and a transfer therefore counts twice.
            selectSale1 = "select count(invno) as cnt from (SELECT DISTINCT invno,atype from (" & selectSale & " union all " & selectSaleToOtherParty & "))"

        End If

        ' An aggregate without GROUP BY returns one row even when nothing matches, and its sums
        ' are then null. The IsDBNull check catches that case and leaves SaleAmount and
        ' SaleAmount2 at 0.
        rsTrm.Open(SQLstr, DCn, CursorTypeEnum.adOpenStatic)
        Dim SaleAmount2 As Double

        SaleAmount2 = 0
        If rsTrm.RecordCount > 0 Then
            If IsDBNull(rsTrm.Fields(0).Value) Then
            Else
                SaleAmount = rsTrm.Fields("Amt").Value
                SaleAmount2 = CDbl(rsTrm.Fields("taxamt1").Value)
            End If
        End If
        rsTrm.Close()


        ' Only in OtherGroup mode, the pass-two receipt count and totals seed salesBill and the
        ' SoReport amounts. Passes three and four add to these seeds rather than replacing them.
        If OtherGroup = True Then

            rsTrm.Open(selectSale1, DCn, CursorTypeEnum.adOpenStatic)
            If rsTrm.RecordCount > 0 Then
                ' This reads the receipt count built at selectSale1 for the chosen Tbl.
                salesBill = rsTrm.Fields("cnt").Value
            End If
            rsTrm.Close()
            SoReportSaleAmount = SaleAmount
            SoReportTaxSaleAmount = SaleAmount2
        End If


        Dim selectSale2 As String
        Dim selectSale3 As String
        Dim selectSale4 As String

        ' OpenAdjType is appended to every opening-balance query in passes three and four. In
        ' normal mode it also accepts a null prodgroup, and chGroup1 adds '', so opening balances
        ' tagged with no group count there but not in OtherGroup mode.
        Dim OpenAdjType As String
        If OtherGroup = True Then
            OpenAdjType = "  and  (openingbalance.prodgroup in (" & chGroup1 & "))"
        Else
            OpenAdjType = "  and  (openingbalance.prodgroup in (" & chGroup1 & ") or openingbalance.prodgroup is null) "
        End If
        ' In pass three for FIRST, each part returns the columns cnttt, amttt and taxamttt so the
        ' parts can be UNION ALLed and summed. The parts are: older sale invoices (invdate < Dt),
        ' older transfers, opening balances (selectSale2), receipts with no type-15 adjustment
        ' (selectSale3), and remainders of partly adjusted receipts (selectSale4). In parallel,
        ' findMn gathers the receipt numbers behind those rows so receipts can be counted once.
        If forWhat = "FIRST" Then
            ' The per-row arithmetic is the same as in pass two; only the date bound changes to
            ' invdate < Dt. The outer level adds tax to the collected share in Amttt and also
            ' reports the tax separately.
            selectSale = "SELECT COUNT(FROMNO) AS CNTtt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt, sum(TaxAmtOnCollAmount) as TaxAmttt from ( SELECT adjustvalue.fromno, adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, " & _
" val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, val(format(val(format(saledetail.tax / sale.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
 " (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [sale].[invdate]<#" & Dt & "# and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

            ' Sale receipts enter findMn only when Tbl is exactly "DISTRIBUTION" or
            ' "DISTRIBUTION,TRANSFEROUT". This list has no p_Dt1..p_Dt2 condition; the month label
            ' and Dt bound it instead.
            If Tbl = "DISTRIBUTION" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then
                findMn = _
                   " SELECT adjustvalue.fromno" & _
" FROM         (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) " & _
 " WHERE moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [sale].[invdate]<#" & Dt & "# and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

            End If


            ' The transfer version mirrors selectSale with transferout tables and invdate < Dt.
            selectSaleToOtherParty = "SELECT COUNT(FROMNO) AS CNTtt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt, sum(TaxAmtOnCollAmount) as TaxAmttt from ( SELECT adjustvalue.fromno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " & _
" val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " & _
"'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
 " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [transferout].[invdate]<#" & Dt & "# and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"


            ' Transfer receipts either start findMn or are appended to it with UNION ALL. This
            ' keeps the string from starting with a bare " union all ".
            If Tbl = "TRANSFEROUT" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then
                If findMn = "" Then
                    findMn = _
                       " SELECT adjustvalue.fromno " & _
 " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [transferout].[invdate]<#" & Dt & "# and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                Else
                    findMn = findMn & " union all " & _
                    "SELECT " & _
 " adjustvalue.fromno " & _
 " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
  " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [transferout].[invdate]<#" & Dt & "# and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                End If
            End If

            ' This part covers opening balances settled by FirstValue's receipts in the month.
            ' RealCollectedAmount is the adjusted amount itself. The tax share uses taxamount /
            ' dramount: for example, 40 / 800 gives 5.00, and on 300 collected that is 15.00.
            ' Amttt sums only the collected amount, without tax. The inner DISTINCT merges rows
            ' that are identical in every selected column.
            selectSale2 = "select count(cntt) as Cnttt, sum(RealCollectedAmount) as Amttt,SUM(TaxAmtOnCollAmount) AS TaxAmttt from ( SELECT distinct adjustvalue.fromno as cntt, " & _
" 0 AS CollAmt, 0 AS SaleAmtItmWiseAmt, 0 AS PerOfSaleAmtItemWiseAmt, taxamount AS tax, 0 AS TaxPer,  " & _
" val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" adjustvalue.amount   AS RealCollectedAmount " & _
" FROM (((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN openingbalance ON adjustvalue.tono = openingbalance.no1)" & _
" INNER JOIN moneydetail ON [money].mno = moneydetail.mno) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND " & _
" [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'  " & _
" and openingbalance.salespersoNno=" & FirstValue & OpenAdjType & ")"

            ' Receipts behind opening-balance settlements are always appended. This list is
            ' bounded by month label and salesperson only.
            findMn = findMn & " union all " & _
                " SELECT adjustvalue.fromno " & _
" FROM (((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN openingbalance ON adjustvalue.tono = openingbalance.no1)" & _
" INNER JOIN moneydetail ON [money].mno = moneydetail.mno) WHERE moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND" & _
" [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'" & _
" and openingbalance.salespersoNno=" & FirstValue & OpenAdjType


            ' This part covers receipts in the month that have no type-15 adjustment to
            ' 'Distribution', 'Transferout' or 'Opening'. Jet's text comparison ignores case, so
            ' these spellings also match the upper-case totype values used elsewhere. The inner
            ' join to party keeps only detail rows that have a party code, and the amount is the
            ' sum of their cramount.
            selectSale3 = "select sum(cntt) as Cnttt, sum(RealCollectedAmount) as Amttt, 0 as TaxAmttt  from ( SELECT     COUNT([money].mno) AS cntt, 0 AS CollAmt, 0 AS SaleAmtItmWiseAmt, " & _
" 0 AS PerOfSaleAmtItemWiseAmt, 0 AS tax, 0 AS TaxPer,  0 AS TaxAmtOnCollAmount, " & _
"SUM(moneydetail.cramount) AS RealCollectedAmount " & _
" FROM (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode)  WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (moneydetail.acctype = 'CR') AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND " & _
" [money].SalesPersonNo = " & FirstValue & " AND [money].mno NOT IN (SELECT fromno From adjustvalue WHERE type = 15 AND totype IN ('Distribution', " & _
"'Transferout', 'Opening')))"

            ' Receipt numbers for the unadjusted receipts are appended, with the same conditions
            ' as the amount query.
            findMn = findMn & " union all " & _
                " SELECT     [money].mno as fromno " & _
" FROM (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode)  WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (moneydetail.acctype = 'CR') AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND " & _
" [money].SalesPersonNo = " & FirstValue & " AND [money].mno NOT IN (SELECT fromno From adjustvalue WHERE type = 15 AND totype IN ('Distribution', " & _
"'Transferout', 'Opening'))"


            ' This part covers receipts that appear as fromno in some adjustvalue row, with
            ' padjustment > 0 and a positive remainder cramount − padjustment. For example,
            ' cramount 1000 and padjustment 700 leave 300. Rows are grouped by the remainder
            ' value, so each group yields that remainder once, and cntt holds the number of
            ' receipts sharing it.
            selectSale4 = "select sum(cntt) as Cnttt, sum(RealCollectedAmount) as Amttt, 0 as TaxAmttt  from (SELECT COUNT(m.mno) AS cntt, " & _
" 0 AS CollAmt, 0 AS SaleAmtItmWiseAmt, 0 AS PerOfSaleAmtItemWiseAmt, 0 AS tax, 0 AS TaxPer, 0 AS TaxAmtOnCollAmount, " & _
" iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0) As RealCollectedAmount FROM " & _
" (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode)  WHERE m.[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') AND m.SalesPersonNo = " & FirstValue & " " & _
" AND md.padjustment > 0 and (md.cramount - md.padjustment) > 0 " & _
" AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno)  group by iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0))"


            ' The receipt numbers for the remainders are appended to findMn without the
            ' p_Dt1..p_Dt2 condition.
            findMn = findMn & " union all " & _
            "select (m.mno) AS fromno FROM  (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode) WHERE (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') AND m.SalesPersonNo = " & FirstValue & " " & _
            " AND md.padjustment > 0 and (md.cramount - md.padjustment) > 0 AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno)"

        ElseIf forWhat = "SECOND" Then
            ' For HQTR, pass three uses the same five parts, each also filtered on
            ' party.partydistrict. In this branch selectSale3 is a flat aggregate and selectSale4
            ' returns one row per remainder group. The outer SUM at the combine step adds all of
            ' those rows.
            If WhatSecond = "HQTR" Then

                ' The older sale invoices are filtered by district, with the same per-line
                ' arithmetic as FIRST.
                selectSale = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
"from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [sale].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                If Tbl = "DISTRIBUTION" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then
                    ' findMn is reassigned here rather than appended, since this is the first list
                    ' of the pass in this branch.
                    findMn = _
                       " SELECT adjustvalue.fromno" & _
  " FROM         (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
 " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [sale].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                End If


                ' The older transfers are filtered by district.
                selectSaleToOtherParty = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
"from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [transferout].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                If Tbl = "TRANSFEROUT" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then


                    If findMn = "" Then
                        findMn = _
                           " SELECT adjustvalue.fromno" & _
  " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [transferout].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                    Else


                        findMn = findMn & " union all " & _
                         "SELECT adjustvalue.fromno" & _
  " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [transferout].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                    End If

                End If


                ' Here PerOfSaleAmtItemWiseAmt is dramount × 100 / dramount, which is 100.00.
                ' RealCollectedAmount therefore equals the adjusted amount: 300 collected gives
                ' 300. The outer-joined party's district filter drops opening balances that have
                ' no party row.
                selectSale2 = "select COUNT(invno) as cnttt,sum(RealCollectedAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
"from(SELECT adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, " & _
"openingbalance.dramount AS SaleAmt,  openingbalance.dramount AS ItmWiseAmt, " & _
" val(format(openingbalance.dramount * 100 / openingbalance.dramount, '0.00')) AS PerOfSaleAmtItemWiseAmt, " & _
" 0 AS tax, 0 AS TaxPer,val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno)" & _
" INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) " & _
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND " & _
 " [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'  " & _
" and openingbalance.salespersoNno=" & FirstValue & "  and party.partydistrIct =" & SecondValue & OpenAdjType & ")"

                findMn = findMn & " union all " & _
                " SELECT adjustvalue.fromno " & _
  " FROM ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno)" & _
  " INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) " & _
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'" & _
" and openingbalance.salespersoNno=" & FirstValue & "  and party.partydistrIct =" & SecondValue & OpenAdjType


                ' Unadjusted receipts are filtered by the district of the moneydetail party. The
                ' result is a single aggregate row.
                selectSale3 = " SELECT COUNT([money].mno) AS cnttt, SUM(moneydetail.cramount) AS Amttt, 0 AS TaxAmttt" & _
" FROM (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode)" & _
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (moneydetail.acctype = 'CR') AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND " & _
 " [money].SalesPersonNo = " & FirstValue & " AND party.partydistrict = " & SecondValue & _
" AND [money].mno NOT IN (SELECT fromno From adjustvalue WHERE type = 15 AND totype IN ('Distribution', " & _
"'Transferout', 'Opening'))"


                findMn = findMn & " union all " & _
                    " SELECT [money].mno AS fromno" & _
        " FROM  (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON  moneydetail.pcode = party.pcode)" & _
         " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
        " and (moneydetail.acctype = 'CR') AND  (Format([money].mdate,'MMM yy') = '" & mName & "') AND" & _
        " [money].SalesPersonNo = " & FirstValue & " AND party.partydistrict = " & SecondValue & " AND [money].mno NOT IN (SELECT fromno From adjustvalue" & _
        " WHERE type = 15 AND totype IN ('Distribution', 'Transferout', 'Opening'))"

                ' There is no outer SUM here, so each remainder group becomes its own row in the
                ' union. The final SUM adds their amounts and counts.
                selectSale4 = "SELECT count(m.mno) as cnttt,iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0) AS Amttt, 0 AS taxamttt" & _
" FROM  (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode) " & _
" WHERE m.[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') " & _
" AND (m.SalesPersonNo = " & FirstValue & ") and party.partydistrict =" & SecondValue & " AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno) " & _
" AND md.padjustment > 0 AND  (md.cramount - md.padjustment) > 0 group by iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0)"
                ' Receipt numbers for the remainders in the district are appended to findMn.
                findMn = findMn & " union all " & _
                        "SELECT m.mno as fromno" & _
" FROM   (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode) " & _
" WHERE m.[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') AND " & _
" (m.SalesPersonNo = " & FirstValue & ") and party.partydistrict =" & SecondValue & " AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno) " & _
" AND md.padjustment > 0 AND  (md.cramount - md.padjustment) > 0 "

            ElseIf WhatSecond = "PARTY" Then


                ' For PARTY, pass three uses party.pcode as the extra filter in every part, in
                ' place of the district.
                selectSale = "SELECT  count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt " & _
"FROM (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, " & _
"'0.00')) AS TaxPer,  val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
" adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno)" & _
" INNER JOIN product ON saledetail.pno1 = product.pno1) LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [sale].[invdate]<#" & Dt & "# AND PARTY.pcode=" & SecondValue & " and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                If Tbl = "DISTRIBUTION" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then
                    ' As in the other branches, sale receipts enter findMn only for the two exact
                    ' Tbl values that include DISTRIBUTION.
                    findMn = _
                       " SELECT adjustvalue.fromno" & _
                                   " FROM         (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
                        " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
                         " and moneydetail.acctype='CR' AND  adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & " AND [sale].[invdate]<#" & Dt & "# AND PARTY.pcode=" & SecondValue & " and sale.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"
                End If

                selectSaleToOtherParty = "SELECT count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt " & _
"FROM (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, " & _
"'0.00')) AS TaxPer,  val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
" adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON" & _
" transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode)" & _
" WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [transferout].[invdate]<#" & Dt & "# AND PARTY.pcode=" & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"
                If Tbl = "TRANSFEROUT" Or Tbl = "DISTRIBUTION,TRANSFEROUT" Then
                    If findMn = "" Then
                        findMn = _
                           " SELECT  adjustvalue.fromno " & _
                                           " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
                        " adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON" & _
                        " transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
                         " and moneydetail.acctype='CR' AND  adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & " AND [transferout].[invdate]<#" & Dt & "# AND PARTY.pcode=" & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"
                    Else
                        findMn = findMn & " union all " & _
                        " SELECT  adjustvalue.fromno " & _
                                       " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
                    " adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON" & _
                    " transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
                     " and moneydetail.acctype='CR' AND  adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & " AND [transferout].[invdate]<#" & Dt & "# AND PARTY.pcode=" & SecondValue & " and transferout.salespersonno=" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"
                    End If

                End If

                ' The PARTY openings apply DISTINCT in the inner select. RealCollectedAmount again
                ' equals the adjusted amount, because the share is 100.00.
                selectSale2 = "SELECT COUNT(invno) AS cnttt, SUM(RealCollectedAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt" &
"  FROM     (SELECT     distinct adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, openingbalance.dramount AS SaleAmt,  openingbalance.dramount AS ItmWiseAmt, " &
"val(format(openingbalance.dramount * 100 / openingbalance.dramount, '0.00')) " &
" AS PerOfSaleAmtItemWiseAmt, 0 AS tax, 0 AS TaxPer, val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " &
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " &
 " FROM  ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
" = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) " &
" LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
" and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND  [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'  " &
" and openingbalance.salespersoNno=" & FirstValue & " and party.pcode =" & SecondValue & OpenAdjType & ")"
                findMn = findMn & " union all " & _
                    " SELECT adjustvalue.fromno" &
  " FROM  ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
" = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING' " &
" and openingbalance.salespersoNno=" & FirstValue & " and party.pcode =" & SecondValue & OpenAdjType

                ' Unadjusted receipts for the one party are returned as a single aggregate row.
                selectSale3 = " SELECT    COUNT([money].mno) AS cnttt, SUM(moneydetail.cramount) AS Amttt, 0 AS TaxAmttt " &
" FROM (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode)" &
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and (moneydetail.acctype = 'CR') AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND " &
 " [money].SalesPersonNo = " & FirstValue & " AND party.pcode= " & SecondValue &
" AND [money].mno NOT IN (SELECT fromno From adjustvalue WHERE type = 15 AND totype IN ('Distribution', " &
"'Transferout', 'Opening'))"

                findMn = findMn & " union all " & _
                        " SELECT    [money].mno AS FROMNO" &
         " FROM (([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN party ON moneydetail.pcode = party.pcode)" &
         " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
         " and (moneydetail.acctype = 'CR') AND (Format([money].mdate,'MMM yy') = '" & mName & "') AND [money].SalesPersonNo = " & FirstValue & " AND party.pcode= " & SecondValue & " AND [money].mno NOT IN (SELECT fromno From adjustvalue " &
        " WHERE type = 15 AND totype IN ('Distribution', 'Transferout', 'Opening'))"


                ' Here the remainder groups are wrapped in an outer sum, as in FIRST, rather than
                ' left as separate rows as in HQTR.
                selectSale4 = "select sum(cntt) as cnttt,sum(RealCollectedAmount) as Amttt, 0 as TaxAmttt" &
" from(  SELECT   COUNT(m.mno) AS cntt, 0 AS CollAmt, 0 AS SaleAmtItmWiseAmt, 0 AS PerOfSaleAmtItemWiseAmt, 0 AS tax, 0 AS TaxPer, 0 AS TaxAmtOnCollAmount, " &
" iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0) As RealCollectedAmount" &
" FROM  (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode)" &
" WHERE m.[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
" and (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') " &
" AND (m.SalesPersonNo = " & FirstValue & ") and party.pcode=" & SecondValue & " " &
" AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno) " &
" AND md.padjustment > 0 and (md.cramount - md.padjustment) > 0" &
" group by iif((md.cramount - md.padjustment) > 0, (md.cramount - md.padjustment), 0)) "

                findMn = findMn & " union all " &
                " SELECT   m.mno AS FROMNO" &
" FROM  (([money] m INNER JOIN moneydetail md ON m.mno = md.mno) INNER JOIN party ON md.pcode = party.pcode)" &
" WHERE m.[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
" and (md.acctype = 'CR') AND (Format(m.mdate,'MMM yy') = '" & mName & "') AND (m.SalesPersonNo = " & FirstValue & ") and party.pcode=" & SecondValue & " AND m.mno in (SELECT  fromno From adjustvalue WHERE fromno = m.mno) AND md.padjustment > 0 and (md.cramount - md.padjustment) > 0 "

            End If
        End If


        ' The combine step unions the chosen invoice part or parts, openings, unadjusted receipts
        ' and remainders. "where amttt>0" drops parts whose amount is zero, negative or null, and
        ' iif turns an empty sum into 0. Example: parts giving 225, 300, null and 0 keep 225 and
        ' 300, so amt is 525.
        If Tbl = "DISTRIBUTION" Then
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale & " union all " &
                selectSale2 & " union all " & selectSale3 & " union all " & selectSale4 & ") where amttt>0"
            ' selectSale1 holds only invoices and openings. OtherGroup mode uses this narrower
            ' total, so unadjusted receipts and remainders stay out of salesBill and the SoReport
            ' amounts.
            selectSale1 = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale & " union all " &
               selectSale2 & ") where amttt>0"
        ElseIf Tbl = "TRANSFEROUT" Then
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSaleToOtherParty &
               " union all " & selectSale2 & " union all " & selectSale3 & " union all " & selectSale4 & ")  where amttt>0"
            selectSale1 = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSaleToOtherParty &
               " union all " & selectSale2 & ") where amttt>0"
        Else
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale &
           " Union all " & selectSaleToOtherParty & " union all " & selectSale2 & " union all " & selectSale3 & " union all " & selectSale4 & ")  where amttt>0"
            selectSale1 = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale &
           " union all " & selectSaleToOtherParty & " union all " & selectSale2 & ") where amttt>0"

        End If

        ' In normal mode the cnt column is ignored. The receipt count instead comes from running
        ' findMn, and the amount and tax become the first values of the reversal totals.
        If OtherGroup = False Then
            rsTrm.Open(SQLstr, DCn, CursorTypeEnum.adOpenStatic)
            If rsTrm.RecordCount > 0 Then
                If IsDBNull(rsTrm.Fields(0).Value) Then
                Else

                    mRsss = New ADODB.Recordset

                    ' Selecting DISTINCT fromno over findMn counts each receipt once. This holds
                    ' even when the receipt settles several invoice lines and also leaves a
                    ' remainder.
                    mRsss.Open(" select distinct fromno from ( " & findMn & ") ", DCn, CursorTypeEnum.adOpenStatic)
                    If mRsss.RecordCount > 0 Then
                        collEc = mRsss.RecordCount
                    End If
                    mRsss.Close()

                    ' The reversal totals are assigned rather than added here; pass four adds to
                    ' them later.
                    SoReportSaleAmountReversal = rsTrm.Fields("Amt").Value
                    SoReportTaxSaleAmountReversal = rsTrm.Fields("TaxAmt").Value

                End If
            End If
        Else

            ' In OtherGroup mode, the invoice and opening-balance count and totals are added to
            ' the values seeded in pass two.
            rsTrm.Open(selectSale1, DCn, CursorTypeEnum.adOpenStatic)
            If rsTrm.RecordCount > 0 Then
                If IsDBNull(rsTrm.Fields(0).Value) Then
                Else
                    salesBill = salesBill + rsTrm.Fields("cnt").Value
                    SoReportSaleAmount = SoReportSaleAmount + rsTrm.Fields("Amt").Value
                    SoReportTaxSaleAmount = SoReportTaxSaleAmount + rsTrm.Fields("TaxAmt").Value

                End If
            End If

        End If

        ' This closes whichever recordset the branch above opened.
        rsTrm.Close()
        ' Both strings are cleared so that the final receipt count sees only pass four's receipt
        ' lists.
        selectSale1 = ""
        findMn = ""

        ' Pass four covers receipts taken by FirstValue ([money].salespersonno) but applied to
        ' documents whose salespersonno differs. Sale and transfer invoices each get an older part
        ' (invdate < Dt) and a current part (invoice month equals mName), plus another
        ' salesperson's opening balances. findMn rows here pair the receipt number with its
        ' adjusted amount.
        If forWhat = "FIRST" Then

            selectSale = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
 "from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
 " val(format(saledetail.amount * 100 / sale.gross, '0.00')) " & _
 " AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
 " val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
 "  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
 " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
          " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
          " AND [sale].[invdate]<#" & Dt & "# and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

            ' DISTINCT here works on the pair (fromno, CollAmt), so one receipt adjusted with two
            ' different amounts gives two rows. The later UNION ALL also keeps repeats across
            ' parts, so the final count counts rows, not unique receipts.
            findMn = "SELECT distinct adjustvalue.fromno,adjustvalue.amount as CollAmt " & _
                    " FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
                    " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
                    " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                    " and moneydetail.acctype='CR' AND" & _
         " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
         " AND [sale].[invdate]<#" & Dt & "# and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

            ' This current-month part is bounded by the invoice's month label alone. backCallDate
            ' therefore does not move it, whereas selectSale above is bounded by Dt.
            selectSale1 = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt" & _
" from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND format([sale].[invdate],'MMM yy')='" & mName & "' and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

            ' Receipts behind current-month sale invoices of other salespersons are appended to
            ' findMn.
            findMn = findMn & " union all " & _
            " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt " & _
            " FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
            " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
            " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
            " and moneydetail.acctype='CR' AND" & _
            " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
            " AND format([sale].[invdate],'MMM yy')='" & mName & "' and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"


            ' The older transfers of other salespersons use the same arithmetic and are bounded by
            ' Dt.
            selectSaleToOtherParty = "SELECT COUNT(FROMNO) AS CNttT,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt, sum(TaxAmtOnCollAmount) as TaxAmttt from ( SELECT adjustvalue.fromno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
 " val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " & _
 " val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " & _
 "'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
  " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and moneydetail.acctype='CR' AND" & _
         " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
         " AND [transferout].[invdate]<#" & Dt & "# and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"


            findMn = findMn & " union all " & _
            "SELECT distinct adjustvalue.fromno,adjustvalue.amount as CollAmt " & _
  " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND [transferout].[invdate]<#" & Dt & "# and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

            ' Transfers of other salespersons dated in mName's month are added; like selectSale1,
            ' this part follows the month label.
            selectSaleToOtherDist = "SELECT COUNT(FROMNO) AS CNTtt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt, sum(TaxAmtOnCollAmount) as TaxAmttt from ( SELECT adjustvalue.fromno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt," & _
 " val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, " & _
 " val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, val(format(val(format(transferoutdetail.tax / transferout.gross * 100, " & _
 "'0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM " & _
  " (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
        " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
        " AND format([transferout].[invdate],'MMM yy')='" & mName & "' and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

            findMn = findMn & " union all " & _
            "SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt" &
  " FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" &
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
         " AND format([transferout].[invdate],'MMM yy')='" & mName & "' and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

            ' This part covers other salespersons' opening balances settled by FirstValue's
            ' receipts in the month. The tax share uses the same taxamount / dramount rule as pass
            ' three.
            selectSale2 = "select count(cnt) as Cnttt, sum(RealCollectedAmount) as Amttt,SUM(TaxAmtOnCollAmount) AS TaxAmttt from ( SELECT adjustvalue.fromno as cnt, " & _
 " 0 AS CollAmt, 0 AS SaleAmtItmWiseAmt, 0 AS PerOfSaleAmtItemWiseAmt, taxamount AS tax, 0 AS TaxPer,  " & _
 " val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
 " FROM (((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN openingbalance ON adjustvalue.tono = openingbalance.no1)" & _
 " INNER JOIN moneydetail ON [money].mno = moneydetail.mno) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND " & _
 " [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'  " & _
 " and openingbalance.salespersonno<>" & FirstValue & OpenAdjType & ")"

            ' The opening-balance rows in findMn carry 0 as CollAmt and have no p_Dt1..p_Dt2
            ' condition.
            findMn = findMn & " union all " & _
                     " SELECT adjustvalue.fromno , 0 AS CollAmt FROM (((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN openingbalance" & _
                     " ON adjustvalue.tono = openingbalance.no1) INNER JOIN moneydetail ON [money].mno = moneydetail.mno)" & _
                     " WHERE moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND " & _
                     " [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING' " & _
                     " and openingbalance.salespersonno<>" & FirstValue & OpenAdjType
        ElseIf forWhat = "SECOND" Then
            ' For HQTR, pass four builds the same five parts, each filtered by
            ' party.partydistrict.
            If WhatSecond = "HQTR" Then
                selectSale = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
"from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
        " and moneydetail.acctype='CR' AND" &
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [sale].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"


                ' findMn starts fresh in this branch with the older sale receipts.
                findMn = " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt" &
  " FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
 " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" &
 " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype='CR' AND" &
 " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
 " AND [sale].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"


                selectSale1 = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
  "from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
       " and moneydetail.acctype='CR' AND" &
       " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
       " and format([sale].[invdate],'MMM yy')='" & mName & "'  And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & _
                " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
                 " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
                 " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                 " and moneydetail.acctype='CR' AND" & _
                 " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
                 " and format([sale].[invdate],'MMM yy')='" & mName & "'  And PARTY.partydistrict = " & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                selectSaleToOtherParty = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
  "from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
"  FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
          " AND [transferout].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & _
                " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [transferout].[invdate]<#" & Dt & "# And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"


                ' This part derives its month label from Dt: ParseExact reads Dt back as a date,
                ' and Format renders it as "MMM yy". When backCallDatePeriod is set, it therefore
                ' selects backCallDate's month rather than mName's.
                selectSaleToOtherDist = "select count(invno) as cnttt,sum(RealCollectedAmount+TaxAmtOnCollAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt " & _
  "from(SELECT adjustvalue.fromno as invno,adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
  " val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) " & _
  " AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) AS TaxPer, " & _
  " val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
  " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
  "  FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
  " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
  " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and moneydetail.acctype='CR' AND" & _
  " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
          " and format([transferout].[invdate],'MMM yy')='" & Format(Date.ParseExact(Dt, "MM/dd/yyyy", CultureInfo.InvariantCulture), "MMM yy") & "' " & _
         " And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & _
                 " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
  " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) " & _
  " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and moneydetail.acctype='CR' AND" & _
 " adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
          " and format([transferout].[invdate],'MMM yy')='" & Format(Date.ParseExact(Dt, "MM/dd/yyyy", CultureInfo.InvariantCulture), "MMM yy") & "' " & _
         " And PARTY.partydistrict = " & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                ' For HQTR openings of other salespersons, the share is 100.00, so
                ' RealCollectedAmount equals the adjusted amount.
                selectSale2 = "select COUNT(invno) as cnttt,sum(RealCollectedAmount) as Amttt,sum(TaxAmtOnCollAmount) as TaxAmttt" & _
"  from(SELECT adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, " & _
  "openingbalance.dramount AS SaleAmt,  openingbalance.dramount AS ItmWiseAmt, " & _
  " val(format(openingbalance.dramount * 100 / openingbalance.dramount, '0.00')) AS PerOfSaleAmtItemWiseAmt,  " & _
  "0 AS tax, 0 AS TaxPer,val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
  " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
 "  FROM ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno)" & _
  " INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) " & _
  "LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
  " and moneydetail.acctype = 'CR' AND" & _
  " Format([money].mdate,'MMM yy') = '" & mName & "' AND  " & _
 "[money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'   " & _
" and openingbalance.salespersonno<>" & FirstValue & "  and party.partydistrIct =" & SecondValue & OpenAdjType & ")"

                findMn = findMn & " union all " & _
                " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt " & _
 " FROM ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) " & _
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND  [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'  " & _
 " and openingbalance.salespersonno<>" & FirstValue & "  and party.partydistrIct =" & SecondValue & OpenAdjType


            ElseIf WhatSecond = "PARTY" Then


                ' For PARTY, pass four filters on sale.pcode and transferout.pcode rather than
                ' party.pcode.
                selectSale = "SELECT     count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt" & _
  " FROM         (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
 "val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, " & _
 "val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer,  val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
    " FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
" and moneydetail.acctype='CR' AND" &
        " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
        " AND [sale].[invdate]<#" & Dt & "# AND sale.pcode=" & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                ' findMn starts fresh in this branch with the older sale receipts.
                findMn = " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt " & _
 " FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" & _
 " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
 " and moneydetail.acctype='CR' AND" &
 " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
 " AND [sale].[invdate]<#" & Dt & "# AND sale.pcode=" & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"


                ' Current-month sale invoices are matched through their own month label against
                ' mName.
                selectSale1 = "SELECT count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) As TaxAmttt" & _
"  FROM (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, sale.gross AS SaleAmt, saledetail.amount AS ItmWiseAmt, " & _
" val(format(saledetail.amount * 100 / sale.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, saledetail.tax, val(format(saledetail.tax / sale.gross * 100, '0.00')) AS TaxPer, " & _
" val(format(val(format(saledetail.tax / sale.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
" FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
" = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
" and moneydetail.acctype='CR' AND" & _
" adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue & _
      " and format([sale].[invdate],'MMM yy')='" & mName & "' AND sale.pcode=" & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & _
                        " SELECT distinct adjustvalue.fromno ,adjustvalue.amount as CollAmt  FROM (((saledetail INNER JOIN (sale INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
          " = moneydetail.mno) ON sale.invno = adjustvalue.tono) ON saledetail.invno = sale.invno) INNER JOIN product ON saledetail.pno1 = product.pno1)" &
          " LEFT OUTER JOIN party ON sale.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
          " and moneydetail.acctype='CR' AND" &
          " adjustvalue.type=15 AND adjustvalue.totype='DISTRIBUTION' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
      " and format([sale].[invdate],'MMM yy')='" & mName & "' AND sale.pcode=" & SecondValue & " and sale.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                selectSaleToOtherParty = "SELECT count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt " & _
 "FROM (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
 " val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, " & _
 "'0.00')) AS TaxPer,  val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
  " adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON" & _
  " transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode)" & _
  " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
  " and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
          " AND [transferout].[invdate]<#" & Dt & "# AND transferout.pcode=" & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & _
                " SELECT distinct adjustvalue.fromno, adjustvalue.amount as CollAmt  FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" &
   " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" &
   " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" &
   " and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
          " AND [transferout].[invdate]<#" & Dt & "# AND transferout.pcode=" & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"


                ' Current-month transfers are matched against mName here, unlike the HQTR variant,
                ' which uses Dt's month.
                selectSaleToOtherDist = "SELECT count(invno) AS cnttt, SUM(RealCollectedAmount+TaxAmtOnCollAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt " &
"FROM (SELECT  adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, transferout.gross AS SaleAmt, transferoutdetail.amount AS ItmWiseAmt, " & _
" val(format(transferoutdetail.amount * 100 / transferout.gross, '0.00')) AS PerOfSaleAmtItemWiseAmt, transferoutdetail.tax, val(format(transferoutdetail.tax / transferout.gross * 100, " & _
"'0.00')) AS TaxPer,  val(format(val(format(transferoutdetail.tax / transferout.gross * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
" (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON" & _
 " adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON" & _
 " transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1) LEFT OUTER JOIN party ON transferout.pcode = party.pcode)" & _
 " WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
         " and format([transferout].[invdate],'MMM yy')='" & mName & "' AND transferout.pcode=" & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & "))"

                findMn = findMn & " union all " & "SELECT distinct adjustvalue.fromno, adjustvalue.amount as CollAmt  FROM (((transferoutdetail INNER JOIN (transferout INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON transferout.invno = adjustvalue.tono) ON transferoutdetail.invno = transferout.invno) INNER JOIN product ON transferoutdetail.pno1 = product.pno1)" & _
 " LEFT OUTER JOIN party ON transferout.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype='CR' AND adjustvalue.type=15 AND adjustvalue.totype='TRANSFEROUT' AND Format([money].[mdate],'MMM yy')='" & mName & "' AND money.salespersonno=" & FirstValue &
         " and format([transferout].[invdate],'MMM yy')='" & mName & "' AND transferout.pcode=" & SecondValue & " and transferout.salespersonno<>" & FirstValue & " and product.groupname in (" & collEcFromWs & ")"

                ' For PARTY openings of other salespersons, the share is 100.00 and the
                ' outer-joined party must match SecondValue.
                selectSale2 = "SELECT COUNT(invno) AS cnttt, SUM(RealCollectedAmount) AS Amttt, SUM(TaxAmtOnCollAmount) AS TaxAmttt" & _
" FROM     (SELECT     adjustvalue.fromno AS invno, adjustvalue.amount as CollAmt, openingbalance.dramount AS SaleAmt,  openingbalance.dramount AS ItmWiseAmt, " & _
"val(format(openingbalance.dramount * 100 / openingbalance.dramount, '0.00')) " & _
" AS PerOfSaleAmtItemWiseAmt, 0 AS tax, 0 AS TaxPer, val(format(val(format(openingbalance.taxamount / openingbalance.dramount * 100, '0.00')) * adjustvalue.amount / 100, '0.00')) AS TaxAmtOnCollAmount, " & _
 " (collAmt * Perofsaleamtitemwiseamt) / 100  AS RealCollectedAmount " & _
 "  FROM  ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
 " = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) WHERE [money].[mdate] between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
 " and moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND " & _
 " [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'   " & _
 " and openingbalance.salespersonno<>" & FirstValue & " and party.pcode =" & SecondValue & OpenAdjType & ")"
                ' This list omits the p_Dt1..p_Dt2 condition that the amount query above applies.
                findMn = findMn & " union all " & _
            " SELECT distinct adjustvalue.fromno, adjustvalue.amount as CollAmt FROM  ((openingbalance INNER JOIN ((adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno) INNER JOIN moneydetail ON [money].mno" & _
            " = moneydetail.mno) ON openingbalance.no1 = adjustvalue.tono) LEFT OUTER JOIN party ON openingbalance.pcode = party.pcode) " & _
            " WHERE moneydetail.acctype = 'CR' AND Format([money].mdate,'MMM yy') = '" & mName & "' AND [money].SalesPersonNo = " & FirstValue & " AND adjustvalue.type = 15 AND adjustvalue.totype = 'OPENING'" & _
            " and openingbalance.salespersonno<>" & FirstValue & " and party.pcode =" & SecondValue & OpenAdjType

            End If
        End If

        ' The combine step for pass four is chosen by Tbl. DISTRIBUTION sums older and current
        ' sale parts plus openings, TRANSFEROUT the transfer parts plus openings, and any other
        ' value all five parts. Unadjusted receipts and remainders are not included in this pass.
        If Tbl = "DISTRIBUTION" Then
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale & " UNION ALL " & _
       selectSale1 & " union all " & selectSale2 & ") where amttt>0"
        ElseIf Tbl = "TRANSFEROUT" Then
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSaleToOtherParty & _
               " UNION ALL " & selectSaleToOtherDist & " UNION ALL " & selectSale2 & ")  where amttt>0"
        Else
            SQLstr = "select iif(sum(cnttt) is null,0,sum(cnttt)) as cnt,iif(sum(amttt) is null,0,sum(amttt)) as amt,iif(sum(taxamttt) is null,0,sum(taxamttt)) as taxamt from (" & selectSale & _
                    " Union all " & selectSaleToOtherParty & " UNION ALL " & selectSale1 & " UNION ALL " & selectSaleToOtherDist & " UNION ALL " & selectSale2 & ")  where amttt>0"

        End If

        ' The totals of pass four are added to the reversal totals and to the SoReport
        ' accumulators.
        rsTrm.Open(SQLstr, DCn, CursorTypeEnum.adOpenStatic)
        Dim SoReportSaleAmountReversalString As String
        ' "0//0" remains the reversal segment when no row comes back or its first field is null.
        SoReportSaleAmountReversalString = "0//0"
        If rsTrm.RecordCount > 0 Then
            If IsDBNull(rsTrm.Fields(0).Value) Then
            Else

                ' Example: pass three gave 525 and 40, and pass four gives 140 and 7. The totals
                ' become 665 and 47, and the string becomes "665//47".
                SoReportSaleAmountReversal = SoReportSaleAmountReversal + rsTrm.Fields("Amt").Value
                SoReportTaxSaleAmountReversal = SoReportTaxSaleAmountReversal + rsTrm.Fields("TaxAmt").Value
                SoReportSaleAmountReversalString = SoReportSaleAmountReversal & "//" & SoReportTaxSaleAmountReversal

                ' These fields receive pass four's figures in both modes, but only the OtherGroup
                ' layout reports them.
                SoReportSaleAmount = SoReportSaleAmount + rsTrm.Fields("amt").Value
                SoReportTaxSaleAmount = SoReportTaxSaleAmount + rsTrm.Fields("taxamt").Value
            End If
        End If


        rsTrm.Close()

        mRsss = New ADODB.Recordset
        selectSale1 = ""
        ' This counts every row of pass four's receipt lists. "val(fromno)>0" leaves out rows
        ' whose receipt number is zero or not numeric.
        selectSale1 = "select count(fromno) as cnt from ( " & findMn & ") where val(fromno)>0"
        mRsss.Open(selectSale1, DCn, CursorTypeEnum.adOpenStatic)
        If mRsss.RecordCount > 0 Then
            ' The count goes to both salesBill and collEc, since each output layout reports one of
            ' the two.
            If mRsss.Fields("cnt").Value > 0 Then
                salesBill = salesBill + mRsss.Fields("cnt").Value
                collEc = collEc + mRsss.Fields("cnt").Value
            End If
        End If
        mRsss.Close()

        If OtherGroup = False Then
            ' The default layout is bills::amount//tax::receipts::reversalAmount//reversalTax.
            ' Example: 3, 1500, 75, 4 and "665//47" give "3::1500//75::4::665//47".
            trmSale = billCount & "::" & SaleAmount & "//" & SaleAmount2 & "::" & collEc & "::" & SoReportSaleAmountReversalString
        Else
            ' The OtherGroup layout is bills::amount::tax. Example: 6, 2165 and 122 give
            ' "6::2165::122".
            trmSale = salesBill & "::" & SoReportSaleAmount & "::" & SoReportTaxSaleAmount
        End If
        as_SMDetails290912 = trmSale

        ' State 1 is the ADO open state. The connection is closed only if it is still open at this
        ' point.
        If DCn.State = 1 Then DCn.Close()
    End Function


End Class
