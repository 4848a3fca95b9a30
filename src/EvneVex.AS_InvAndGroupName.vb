' Builds and runs Jet-style SQL (# date literals, IIF, UCASE) through ADODB to report on money
' adjusted against sale and transferout invoices. AS_InvAndGroupName only composes query text from
' the class's cdt1 to cdt2 range and returns it for the caller to run. AS_GETOtherValue,
' AS_CountTotalBill and AS_CountTotalBillForBillSeries each open their own connection from a
' connection string, read one aggregate value, and close the recordset and connection before
' returning. Throughout, a selector of 1 picks sale, 2 picks transferout and 3 (in two methods,
' any other value) joins both with UNION ALL. Every method uses On Error Resume Next, so a failing
' step is skipped and the numeric methods return their initial 0 when no value is read.
Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' Returns SQL text listing group and date pairs on which money was adjusted against invoices
    ''' in the cdt1 to cdt2 range. SalesPerson is pasted verbatim inside IN (...), so it must
    ''' already be a comma-separated list in SQL literal form. In "SALE" mode it is compared with
    ''' salespersonno, for example "12,15"; in prefix mode it is compared with invoice-number
    ''' prefixes. BillSize matters only in prefix mode.
    ''' </summary>
    Private Function AS_InvAndGroupName(ByVal SalesPerson As String, ByVal tblfrom As Integer, Optional ByVal BillSize As Integer = 0, Optional ByVal forWhat As String = "SALE") As String
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim str As String = ""
        Dim str2 As String
        Dim str3 As String = ""
        Dim str4 As String = ""
        ' Any forWhat other than "SALE" switches from grouping by salesperson (party name and
        ' code) to grouping by the first BillSize characters of the invoice number.
        If forWhat = "SALE" Then
            ' Six UNION ALL branches over sale, each grouped so that several receipts on one day
            ' give one row. Branches 1 and 2 cover 'C' and 'H' money dated on the invoice day.
            ' Branches 3 and 4 cover money on a different day, dated inside the range, and report
            ' the money date. Branch 5 covers 'H' money dated outside the range and reports the
            ' invoice date. Branch 6 covers any money on a different day without a totype filter.
            ' Example, range 1st to 10th, invoice on the 3rd, 'C' money on the 5th: branches 3 and
            ' 6 each yield (group, 5th).
            str = " SELECT PARTY.PNAME AS GROUPNAME,party.pcode as GroupNo, SALE.INVDATE  " & _
                    "FROM  (sale INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                    "ON sale.invdate = [money].mdate AND sale.invno = adjustvalue.tono) " & _
                    "left join party on sale.salespersonno=party.pcode " & _
                    " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'C') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.salespersonno in (" & SalesPerson & ")" & _
                    " GROUP BY SALE.INVDATE,party.pname,party.pcode" & _
                    " Union All " & _
                    " SELECT  party.pname as groupname,party.pcode as GroupNo, " & _
                    " SALE.INVDATE FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                    "ON sale.invdate = money.mdate AND sale.invno = adjustvalue.tono) " & _
                    "left join party on sale.salespersonno=party.pcode " & _
                    "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.salespersonno in (" & SalesPerson & ")" & _
                    " GROUP BY SALE.INVDATE,party.pname,party.pcode" & _
                    " Union All " & _
                    " SELECT party.pname AS groupname,party.pcode as GroupNo, " & _
                    " [money].mdate as invdate " & _
                    "FROM  ((((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) " & _
                    "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate) " & _
                    "INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno) LEFT OUTER JOIN party ON sale.salespersonno = party.pcode)  " & _
                    "WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and sale.salespersonno in (" & SalesPerson & ") " & _
                    "GROUP BY party.pname, [money].mdate,party.pcode" & _
                    " Union All " & _
                    " SELECT party.pname as groupname, party.pcode as GroupNo, " & _
                    "mn.mdate as invdate FROM (((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno) " & _
                    "INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate <> sale.invdate) " & _
                    "INNER JOIN  party ON sale.salespersonno = party.pcode)  " & _
                    "WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "AND sale.salespersonno IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='DISTRIBUTION' GROUP BY mn.mdate, party.pname,party.pcode" & _
                    " union all " & _
                    " SELECT party.pname as groupname,party.pcode as GroupNo, " & _
                    "SALE.INVDATE FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                    "ON sale.invdate <> money.mdate AND sale.invno = adjustvalue.tono) " & _
                    "left join party on sale.salespersonno=party.pcode " & _
                    "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') AND NOT ([money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#) and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.salespersonno in (" & SalesPerson & ")" & _
                    " GROUP BY SALE.INVDATE,party.pname,party.pcode" & _
                    " Union all " & _
                    " SELECT party.pname AS groupname,party.pcode as GroupNo, " & _
                    " [money].mdate  as invdate " & _
                    "FROM  ((((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) " & _
                    "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate) " & _
                    "INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno) LEFT OUTER JOIN party ON sale.salespersonno = party.pcode)  " & _
                    "WHERE  [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and sale.salespersonno in (" & SalesPerson & ")" & _
                    " GROUP BY party.pname, [money].mdate,party.pcode"

            ' Transferout counterpart of str, filtered on totype 'TRANSFEROUT' where a filter is
            ' present. It has five branches: same-day 'C' and 'H', different-day 'C' and 'H' dated
            ' in range, and any different-day money in range. The PrevSale alias here is a second
            ' copy of transferout. UNION ALL keeps rows repeated across branches, so callers can
            ' see the same group and date more than once.
            str3 = " SELECT party.pname as groupname,party.pcode as GroupNo, TRANSFEROUT.INVDATE FROM  (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                    "ON transferout.invdate = [money].mdate AND transferout.invno = adjustvalue.tono)  " & _
                    "left join party on transferout.salespersonno=party.pcode " & _
                    "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'C') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and TRANSFEROUT.salespersonno in (" & SalesPerson & ") " & _
                    " GROUP BY TRANSFEROUT.INVDATE,party.pname,party.pcode" & _
                    " Union All " & _
                    " SELECT  party.pname as groupname,party.pcode as GroupNo, " & _
                    "TRANSFEROUT.INVDATE FROM (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                    "ON TRANSFEROUT.invdate = money.mdate AND TRANSFEROUT.invno = adjustvalue.tono)  " & _
                    "left join party on transferout.salespersonno=party.pcode " & _
                    "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'H') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and TRANSFEROUT.salespersonno in (" & SalesPerson & ") " & _
                    " GROUP BY TRANSFEROUT.INVDATE,party.pname,party.pcode" & _
                    " Union All " & _
                    " SELECT party.pname AS groupname,party.pcode as GroupNo, " & _
                    " [money].mdate as invdate " & _
                    "FROM  ((((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) " & _
                    "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate) " & _
                    "INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno) LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode)  " & _
                    "WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and transferout.salespersonno in (" & SalesPerson & ") " & _
                    "GROUP BY party.pname, [money].mdate,party.pcode" & _
                    " Union All " & _
                    " SELECT party.pname as groupname,party.pcode as GroupNo, " & _
                    " mn.mdate as invdate FROM (((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno) " & _
                    "INNER JOIN TRANSFEROUT ON adjustvalue.tono = transferout.invno AND mn.mdate <> TRANSFEROUT.invdate) " & _
                    "INNER JOIN  party ON TRANSFEROUT.salespersonno = party.pcode)  " & _
                    "WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                    "AND TRANSFEROUT.salespersonno IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='TRANSFEROUT' GROUP BY mn.mdate, party.pname,party.pcode " & _
                    " Union all " & _
                    " SELECT party.pname AS groupname, party.pcode as GroupNo, " & _
                    "[money].mdate as invdate " & _
                    "FROM  ((((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) " & _
                    "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate) " & _
                    "INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno) LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode)  " & _
                    "WHERE [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and transferout.salespersonno in (" & SalesPerson & ")" & _
                    " GROUP BY party.pname, [money].mdate,party.pcode"
        Else
            ' Prefix mode: groupname is LEFT(invno, BillSize), so with BillSize 2 the invoice
            ' "AB1023" falls in group "AB". No party join and no GroupNo column are produced. The
            ' branch logic matches the six sale branches of the "SALE" case, with the prefix used
            ' in place of salespersonno in the IN filter and the GROUP BY.
            str = " SELECT LEFT(SALE.INVNO," & BillSize & ") AS GROUPNAME, SALE.INVDATE FROM  (sale INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                        "ON sale.invdate = [money].mdate AND sale.invno = adjustvalue.tono)   " & _
                        "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'C') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and left(sale.invno," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ")" & _
                        " Union All " & _
                        " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, SALE.INVDATE" & _
                        " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                        "ON sale.invdate = money.mdate AND sale.invno = adjustvalue.tono) " & _
                        "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ")" & _
                        " Union All " & _
                        " SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                        " FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) " & _
                        "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate) " & _
                        "INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno)  " & _
                        "WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate" & _
                        " Union All " & _
                        " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, mn.mdate as invdate" & _
                        " FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno) " & _
                        "INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate <> sale.invdate)  " & _
                        " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                        "AND LEFT(SALE.INVNO," & BillSize & ") IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='DISTRIBUTION' GROUP BY mn.mdate, LEFT(SALE.INVNO," & BillSize & ") " & _
                        " union all " & _
                        " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname,SALE.INVDATE" & _
                        " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                        "ON sale.invdate <> money.mdate AND sale.invno = adjustvalue.tono) " & _
                        " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') AND NOT ([money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#) and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ")" & _
                        " Union all " & _
                        " SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                        " FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) " & _
                        "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate) " & _
                        "INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno)   " & _
                        "WHERE  [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate"

            ' Transferout version of the prefix query. It follows the five-branch layout of the
            ' transferout query in "SALE" mode, with LEFT(TRANSFEROUT.INVNO, BillSize) as the
            ' group key.
            str3 = " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE FROM  (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                        "ON transferout.invdate = [money].mdate AND transferout.invno = adjustvalue.tono)   " & _
                        "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'C') and TRANSFEROUT.invdate " & _
                        "between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " & _
                        " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ")" & _
                        " Union All " & _
                        " SELECT  LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE" & _
                        " FROM (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " & _
                        "ON TRANSFEROUT.invdate = money.mdate AND TRANSFEROUT.invno = adjustvalue.tono)  " & _
                        "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'H') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " & _
                        " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ")" & _
                        " Union All " & _
                        " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                        " FROM  (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) " & _
                        "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate) " & _
                        "INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)   " & _
                        "WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate" & _
                        " Union All " & _
                        " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname, mn.mdate as invdate" & _
                        " FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno) " & _
                        "INNER JOIN TRANSFEROUT ON adjustvalue.tono = transferout.invno AND mn.mdate <> TRANSFEROUT.invdate)  " & _
                        "WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                        "AND LEFT(TRANSFEROUT.INVNO," & BillSize & ") IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='TRANSFEROUT' GROUP BY mn.mdate, LEFT(TRANSFEROUT.INVNO," & BillSize & ")" & _
                        " Union all " & _
                        " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                        " FROM  (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) " & _
                        "INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate) " & _
                        "INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)  " & _
                        "WHERE [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                        " GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate"
        End If
        str4 = ""
        ' The outer column list must match what the inner branches produce: groupno exists only in
        ' "SALE" mode, so prefix mode selects just groupname and invdate.
        If forWhat = "SALE" Then
            str4 = "Select groupname,groupno,invdate "
        Else
            str4 = "Select groupname,invdate "
        End If
        ' tblfrom 1 wraps only the sale query and 2 only the transferout query. Any other value
        ' unions both, which works because within one forWhat mode str and str3 return the same
        ' columns in the same order.
        If tblfrom = 1 Then
            str2 = str4 & " from (" & str & ") "
        ElseIf tblfrom = 2 Then
            str2 = str4 & " from (" & str3 & ")"
        Else
            str2 = str4 & " from (" & str & " union all " & str3 & ") "
        End If

        ' Only the text is returned; no connection is opened here, and the caller runs the query.
        AS_InvAndGroupName = str2
        k = Nothing
    End Function
    ''' <summary>
    ''' Returns the outstanding amount before LastDate for the salesperson whose code equals
    ''' SalesManName: the gross total of invoices dated before LastDate minus the amounts adjusted
    ''' to that person's invoices from money entries dated before LastDate. xtype selects sale (1),
    ''' transferout (2) or the sum of both (any other value).
    ''' </summary>
    Private Function AS_GETOtherValue(ByVal constring As String, ByVal SalesManName As Long, ByVal LastDate As Date, ByVal xtype As Integer) As Double
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim retval As Double = 0
        Dim sqlstr19 As String
        Dim qr18 As String
        Dim qr20 As String
        Dim rs19 As New ADODB.Recordset

        ' The inner union gives one row holding the receipts total and 0, and another holding 0
        ' and the gross total. The outer SUMs then merge them into one row. Because the second row
        ' supplies a 0, SUM(GetMoney) is 0, not Null, when there are no receipts. The IIF then
        ' returns the plain sales total, which differs from the subtraction only when receipts sum
        ' to a negative amount. Example: gross 5000, receipts 3200 gives 1800.
        qr18 = "SELECT  iif(SUM(getmoney) > 0, SUM(saleMoney) - SUM(GetMoney), SUM(saleMoney)) AS CreditMoney " & _
                "FROM (SELECT SUM(adjustvalue.amount) AS GetMoney,  0 AS saleMoney " & _
                "FROM (([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                "INNER JOIN sale ON adjustvalue.tono = sale.invno) " & _
                " WHERE ([money].mdate < #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (sale.salespersonno = " & SalesManName & ") AND (adjustvalue.totype = 'Distribution') " & _
                "Union All  " & _
                "SELECT 0 AS GetMoney, SUM(gross) AS SaleAmt FROM  " & _
                " sale sale_1  WHERE (salespersonno = " & SalesManName & ") AND (invdate < #" & Format(LastDate, "MM/dd/yyyy") & "#))"

        ' Same shape for transferout with totype 'Transferout', but it always subtracts. For
        ' example, gross 900 with no receipts gives 900 - 0 = 900.
        qr20 = "SELECT SUM(saleMoney) - SUM(GetMoney) AS CreditMoney " & _
                "FROM (SELECT SUM(adjustvalue.amount) AS GetMoney,  0 AS saleMoney " & _
                "FROM (([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " & _
                "INNER JOIN transferout ON adjustvalue.tono = transferout.invno) " & _
                " WHERE ([money].mdate < #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (transferout.salespersonno = " & SalesManName & ") AND (adjustvalue.totype = 'Transferout') " & _
                "Union All  " & _
                "SELECT 0 AS GetMoney, SUM(gross) AS SaleAmt FROM  " & _
                " transferout transferout_1  WHERE (salespersonno = " & SalesManName & ") AND (invdate < #" & Format(LastDate, "MM/dd/yyyy") & "#))"

        sqlstr19 = ""
        If xtype = 1 Then
            sqlstr19 = qr18
        ElseIf xtype = 2 Then
            sqlstr19 = qr20
        Else
            ' Both credit queries return one CreditMoney row each, so summing their union adds
            ' them. Example: 1800 from sale and 400 from transferout gives 2200.
            sqlstr19 = " select sum(CreditMoney) as CreditMoney from ( " & qr18 & " union all " & qr20 & ")"
        End If

        rs19 = Nothing
        rs19 = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount reports the real row count instead of -1,
        ' which the check below relies on.
        rs19.Open(sqlstr19, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' An aggregate query without GROUP BY returns exactly one row, so this normally reads the
        ' single CreditMoney value.
        If rs19.RecordCount > 0 Then
            retval = rs19.Fields("CreditMoney").Value
        End If
        ' State 1 is adStateOpen. The recordset is closed before the connection it was opened on.
        If Not IsNothing(rs19) Then
            If rs19.State = 1 Then rs19.Close()
            rs19 = Nothing
        End If
        If cn.State = 1 Then cn.Close()
        AS_GETOtherValue = retval

        k = Nothing
    End Function
    ''' <summary>
    ''' Counts invoices dated exactly dt for one salesperson code. forTbl 1 counts sale, 2 counts
    ''' transferout, and 3 adds both counts through a union. Example: 4 sales and 2 transfers on
    ''' that day give 6 with forTbl 3.
    ''' </summary>
    Public Function AS_CountTotalBill(ByVal constring As String, ByVal SalesMan As Long, ByVal dt As Date, ByVal forTbl As Integer) As Long
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim retval As Long = 0
        Dim sqlstr As String = "SELECT     COUNT(invno) AS TotalInv " & _
                "From sale Where (invdate = #" & Format(dt, "MM/dd/yyyy") & "#) And (salespersonno = " & SalesMan & ")"
        Dim sqlstr2 As String = "SELECT     COUNT(invno) AS TotalInv " & _
                "From TRANSFEROUT Where (invdate = #" & Format(dt, "MM/dd/yyyy") & "#) And (salespersonno = " & SalesMan & ")"
        Dim sqlstr3 As String
        If forTbl = 1 Then
            sqlstr3 = sqlstr
        ElseIf forTbl = 2 Then
            sqlstr3 = sqlstr2
        ElseIf forTbl = 3 Then
            ' Each COUNT subquery yields one row, so SUM over their union returns a single
            ' combined TotalInv.
            sqlstr3 = "Select sum(TotalInv) as TotalInv from (" & sqlstr & " union all " & sqlstr2 & ")"
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor keeps RecordCount accurate for the RecordCount > 0 test.
        rs.Open(sqlstr3, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            retval = rs.Fields("TotalInv").Value
        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        ' The connection is closed here so that every call releases the connection it opened.
        If cn.State = 1 Then cn.Close()
        AS_CountTotalBill = retval

        k = Nothing
    End Function
    ''' <summary>
    ''' Counts invoices dated exactly dt whose first BillSize characters equal BS, with no
    ''' salesperson filter. forTbl selects sale (1), transferout (2) or their sum (3), in the same
    ''' way as AS_CountTotalBill.
    ''' </summary>
    Public Function AS_CountTotalBillForBillSeries(ByVal constring As String, ByVal BS As String, ByVal dt As Date, ByVal forTbl As Integer, ByVal BillSize As Integer) As Long
        On Error Resume Next
        Dim k As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim retval As Long = 0
        ' Single quotes in BS are doubled so that the value stays one SQL string literal; for
        ' example O'K becomes 'O''K'. The prefix length used in the SQL comes straight from
        ' BillSize.
        Dim sqlstr As String = "SELECT COUNT(invno) AS TotalInv " & _
                "From sale Where (invdate = #" & Format(dt, "MM/dd/yyyy") & "#) And left(invno," & BillSize & ")='" & Replace(BS, "'", "''") & "'"
        Dim sqlstr2 As String = "SELECT COUNT(invno) AS TotalInv " & _
                "From transferout Where (invdate = #" & Format(dt, "MM/dd/yyyy") & "#) And left(invno," & BillSize & ") ='" & Replace(BS, "'", "''") & "'"
        Dim sqlstr3 As String
        If forTbl = 1 Then
            sqlstr3 = sqlstr
        ElseIf forTbl = 2 Then
            sqlstr3 = sqlstr2
        ElseIf forTbl = 3 Then
            ' The two one-row counts are summed, giving the day's total across both tables for
            ' that series.
            sqlstr3 = "Select sum(TotalInv) as TotalInv from (" & sqlstr & " union all " & sqlstr2 & ")"
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount is meaningful when the result is checked.
        rs.Open(sqlstr3, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            retval = rs.Fields("TotalInv").Value
        End If
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        ' The recordset is released before the connection is closed, so each call leaves nothing
        ' open.
        If cn.State = 1 Then cn.Close()
        AS_CountTotalBillForBillSeries = retval

        k = Nothing
    End Function
End Class
