' Two report helpers over the money, adjustvalue, sale, transferout and party tables, written in
' Access SQL with # date literals, LEFT and UCASE. The first opens its own ADODB connection, runs
' one aggregate query and returns, for invoices whose number starts with a given series prefix,
' gross minus the adjustvalue amounts applied to them. The second runs nothing. It builds and
' returns a SQL string that lists group/date pairs with money linked through adjustvalue inside
' the cdt1..cdt2 window, and the caller opens that string. Both choose sale rows, transfer-out
' rows or both from an integer switch, and they share no state apart from the class fields read
' for the dates.
Imports System.Data.OleDb
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.IO.File
Imports ADODB
Imports EvneVex.Module1

Partial Public Class EvneVex


    ''' <summary>
    ''' Returns the sum, over matching invoices, of gross minus the total adjustvalue amount applied
    ''' to each, limited to invoices whose first BillSize characters equal BS. Each branch groups by
    ''' invoice number and gross, so a gross counts once however many adjustment rows it has. For
    ''' example, gross 1000 with adjustments 600 and 300 gives one row with GetMoney 900, which
    ''' contributes 100. Every join is INNER, so an invoice with no matching adjustvalue row does
    ''' not appear at all.
    ''' </summary>
    Private Function AS_GETOtherValue_ForBillSeries_180212(ByVal constring As String, ByVal BS As String, ByVal LastDate As Date, ByVal xtype As Integer, ByVal BillSize As Integer) As Double
        ' Because errors resume, a failed connect or query leaves the result at the 0 assigned
        ' below instead of raising, so the caller sees the same value as a genuine zero.
        On Error Resume Next
        Dim MyErr As New clsPmsErrorLog
        Dim MyConSMC As New ADODB.Connection
        ' The connection belongs to this call alone and is closed at the end, so every call opens
        ' its own.
        MyConSMC.Open(constring, "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
        AS_GETOtherValue_ForBillSeries_180212 = 0
        Dim Str, SaleStr, GetStr, ReturnStr As String
        Dim UMRs As New ADODB.Recordset

        ' Sale side, as two branches under UNION ALL: receipts dated before LastDate that fall on
        ' the invoice's own date, plus receipts dated exactly LastDate against invoices raised
        ' earlier. A receipt dated LastDate on a same-day invoice matches neither branch, and
        ' neither does an earlier receipt on an earlier invoice. BS has its single quotes doubled
        ' so it stays one string literal. Dates go out as MM/dd/yyyy inside #, the literal form
        ' Access SQL reads.
        SaleStr = "SELECT SUM(adjustvalue.amount) AS GetMoney, sale.gross AS SaleMoney, SaleMoney - Getmoney AS CreditMoney " & _
        "FROM  (([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) INNER JOIN sale ON adjustvalue.tono = sale.invno AND [money].mdate = sale.invdate) " & _
        "WHERE ([money].mdate < #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (LEFT(sale.invno, " & BillSize & ") = '" & Microsoft.VisualBasic.Replace(BS, "'", "''") & "') AND (adjustvalue.totype = 'Distribution') GROUP BY sale.invno, sale.gross Union All " & _
        " SELECT SUM(adjustvalue_1.amount) AS GetMoney, sale_1.gross AS SaleMoney, SaleMoney - Getmoney AS CreditMoney " & _
        "FROM         (([money] money_1 INNER JOIN adjustvalue adjustvalue_1 ON money_1.mno = adjustvalue_1.fromno) INNER JOIN sale sale_1 ON adjustvalue_1.tono = sale_1.invno AND money_1.mdate > sale_1.invdate) " & _
        "WHERE (money_1.mdate = #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (LEFT(sale_1.invno, " & BillSize & ") = '" & Microsoft.VisualBasic.Replace(BS, "'", "''") & "') AND (adjustvalue_1.totype = 'Distribution') GROUP BY sale_1.invno, sale_1.gross"


        ' Transfer-out counterpart of SaleStr, with the same two date branches and prefix test,
        ' matching adjustvalue rows whose totype is Transferout.
        GetStr = "SELECT SUM(adjustvalue.amount) AS GetMoney, transferout.gross AS SaleMoney, SaleMoney - Getmoney AS CreditMoney " & _
        "FROM  (([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) INNER JOIN transferout ON adjustvalue.tono = transferout.invno AND [money].mdate = transferout.invdate) " & _
        "WHERE ([money].mdate < #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (LEFT(transferout.invno, " & BillSize & ") = '" & Microsoft.VisualBasic.Replace(BS, "'", "''") & "') AND (adjustvalue.totype = 'Transferout') GROUP BY transferout.invno, transferout.gross Union All " & _
        " SELECT SUM(adjustvalue_1.amount) AS GetMoney, transferout.gross AS SaleMoney, SaleMoney - Getmoney AS CreditMoney " & _
        "FROM         (([money] money_1 INNER JOIN adjustvalue adjustvalue_1 ON money_1.mno = adjustvalue_1.fromno) INNER JOIN transferout ON adjustvalue_1.tono = transferout.invno AND money_1.mdate > transferout.invdate) " & _
        "WHERE (money_1.mdate = #" & Format(LastDate, "MM/dd/yyyy") & "#) AND (LEFT(transferout.invno, " & BillSize & ") = '" & Microsoft.VisualBasic.Replace(BS, "'", "''") & "') AND (adjustvalue_1.totype = 'Transferout') GROUP BY transferout.invno, transferout.gross"


        Str = ""
        ' xtype 1 sums only the sale branches and 2 only the transfer-out branches. Any other
        ' value unions all four branches, so an unexpected code means both.
        If xtype = 1 Then '---- sale
            ' The outer query recomputes salemoney-GetMoney for each row instead of reading the
            ' inner CreditMoney column. SUM over no rows gives Null, which is handled below.
            Str = "Select sum(salemoney-GetMoney) as yMoney from (" & SaleStr & ")"
        Else
            If xtype = 2 Then
                Str = "Select sum(salemoney-GetMoney) as yMoney from (" & GetStr & ")"
            Else
                Str = "Select sum(salemoney-GetMoney) as yMoney from (" & SaleStr & " union all " & GetStr & ")"
            End If
        End If

        UMRs = Nothing
        UMRs = New ADODB.Recordset
        ' A static cursor is opened because RecordCount is read next, and ADO reports -1 for it on
        ' a forward-only cursor.
        UMRs.Open(Str, MyConSMC, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If UMRs.RecordCount > 0 Then
            ' An aggregate with no GROUP BY returns a single row, so the no-data case arrives as a
            ' Null yMoney and is mapped to 0.
            AS_GETOtherValue_ForBillSeries_180212 = IIf(IsDBNull(UMRs.Fields("yMoney").Value) = True, 0, UMRs.Fields("yMoney").Value)
        End If

        If Not IsNothing(UMRs) Then
            If UMRs.State = ADODB.ObjectStateEnum.adStateOpen Then UMRs.Close()
            UMRs = Nothing
        End If
        ' The recordset is released before its connection, and the connection opened at the top is
        ' closed here on every path that reaches the end.
        If MyConSMC.State = ObjectStateEnum.adStateOpen Then MyConSMC.Close()
    End Function

    ''' <summary>
    ''' Builds, without running, a SELECT of groupname and invdate (plus groupno in SALE mode) for
    ''' every group whose invoices had money linked through adjustvalue in the cdt1..cdt2 window.
    ''' SalesPerson is pasted raw inside IN (...), so the caller must pass a ready list: party codes
    ''' matching salespersonno in SALE mode, or quoted prefixes of length BillSize otherwise. Any
    ''' forWhat other than "SALE" takes the series path, and BillSize is read only there.
    ''' </summary>
    Private Function AS_InvAndGroupName_BillSeries_180212(ByVal SalesPerson As String, ByVal tblfrom As Integer, Optional ByVal BillSize As Integer = 0, Optional ByVal forWhat As String = "SALE") As String
        On Error Resume Next
        Dim MyErr As New clsPmsErrorLog

        Dim Str1, Str2, Str3 As String
        Str1 = ""
        Str2 = ""
        Str3 = ""
        ' SALE mode groups rows by the invoice's salesperson, joined to party for the name and
        ' code.
        If forWhat = "SALE" Then
            ' The six branches under UNION ALL are: cash and cheque receipts on the invoice date,
            ' dated by invdate; cash on another date, dated by the money date; cheque on another
            ' date, dated by the money date; cheque on another date but dated and filtered by
            ' invdate; any mode on another date, dated by the money date. UNION ALL keeps
            ' duplicates, so a group and date can repeat, and GROUP BY only collapses repeats
            ' within one branch.
            Str1 = " SELECT PARTY.PNAME AS GROUPNAME,party.pcode as GroupNo, SALE.INVDATE " & _
                 " FROM  (sale INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) ON sale.invdate = [money].mdate AND sale.invno = adjustvalue.tono)" & _
                 " left join party on sale.salespersonno=party.pcode " & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'C') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and sale.salespersonno in (" & SalesPerson & ") GROUP BY SALE.INVDATE,party.pname,party.pcode Union All " & _
                 " SELECT  party.pname as groupname,party.pcode as GroupNo,  SALE.INVDATE" & _
                 " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON sale.invdate = money.mdate AND sale.invno = adjustvalue.tono)" & _
                 " left join party on sale.salespersonno=party.pcode" & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and sale.salespersonno in (" & SalesPerson & ") GROUP BY SALE.INVDATE,party.pname,party.pcode Union All " & _
                 " SELECT party.pname AS groupname,party.pcode as GroupNo,  [money].mdate as invdate" & _
                 " FROM  ((((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno" & _
                 " AND sale.invdate <> [money].mdate) INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno)" & _
                 " LEFT OUTER JOIN party ON sale.salespersonno = party.pcode) " & _
                 " WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and sale.salespersonno in (" & SalesPerson & ")" & _
                 " GROUP BY party.pname, [money].mdate,party.pcode" & _
                 " Union All " & _
                 " SELECT party.pname as groupname, party.pcode as GroupNo, mn.mdate as invdate" & _
                 " FROM (((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)" & _
                 " INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate <> sale.invdate)" & _
                 " INNER JOIN  party ON sale.salespersonno = party.pcode) " & _
                 " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " AND sale.salespersonno IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='DISTRIBUTION'" & _
                 " GROUP BY mn.mdate, party.pname,party.pcode" & _
                 " union all " & _
                 " SELECT party.pname as groupname,party.pcode as GroupNo, SALE.INVDATE" & _
                 " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON sale.invdate <> money.mdate AND sale.invno = adjustvalue.tono)" & _
                 " left join party on sale.salespersonno=party.pcode" & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and sale.salespersonno in (" & SalesPerson & ")" & _
                 " GROUP BY SALE.INVDATE,party.pname,party.pcode" & _
                 " Union all " & _
                 " SELECT party.pname AS groupname,party.pcode as GroupNo,  [money].mdate  as invdate" & _
                 " FROM  ((((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate)" & _
                 " INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno) LEFT OUTER JOIN party ON sale.salespersonno = party.pcode) " & _
                 " WHERE  [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and sale.salespersonno in (" & SalesPerson & ")" & _
                 " GROUP BY party.pname, [money].mdate,party.pcode"

            ' The same six branches run against transferout with totype TRANSFEROUT. As in the
            ' sale block, the two different-date branches that self-join PrevSale have no totype
            ' condition. The cheque branch dated by mn.mdate inner-joins party, so a salesperson
            ' with no party row drops out of that branch, while the LEFT JOIN branches return a
            ' Null groupname for it.
            Str2 = " SELECT party.pname as groupname,party.pcode as GroupNo, TRANSFEROUT.INVDATE" & _
                 " FROM  (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) ON transferout.invdate = [money].mdate AND transferout.invno = adjustvalue.tono) " & _
                 " left join party on transferout.salespersonno=party.pcode" & _
                 " WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'C') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and TRANSFEROUT.salespersonno in (" & SalesPerson & ") " & _
                 " GROUP BY TRANSFEROUT.INVDATE,party.pname,party.pcode Union All " & _
                 " SELECT  party.pname as groupname,party.pcode as GroupNo, TRANSFEROUT.INVDATE" & _
                 " FROM (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON TRANSFEROUT.invdate = money.mdate AND TRANSFEROUT.invno = adjustvalue.tono) " & _
                 " left join party on transferout.salespersonno=party.pcode" & _
                 " WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'H') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and TRANSFEROUT.salespersonno in (" & SalesPerson & ") " & _
                 " GROUP BY TRANSFEROUT.INVDATE,party.pname,party.pcode Union All " & _
                 " SELECT party.pname AS groupname,party.pcode as GroupNo,  [money].mdate as invdate" & _
                 " FROM  ((((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate)" & _
                 " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)" & _
                 " LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode) " & _
                 " WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and transferout.salespersonno in (" & SalesPerson & ")" & _
                 " GROUP BY party.pname, [money].mdate,party.pcode" & _
                 " Union All " & _
                 " SELECT party.pname as groupname,party.pcode as GroupNo,  mn.mdate as invdate" & _
                 " FROM (((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)" & _
                 " INNER JOIN TRANSFEROUT ON adjustvalue.tono = transferout.invno AND mn.mdate <> TRANSFEROUT.invdate)" & _
                 " INNER JOIN  party ON TRANSFEROUT.salespersonno = party.pcode) " & _
                 " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " AND TRANSFEROUT.salespersonno IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='TRANSFEROUT'" & _
                 " GROUP BY mn.mdate, party.pname,party.pcode " & _
                 " Union all " & _
                 " SELECT party.pname AS groupname, party.pcode as GroupNo, [money].mdate as invdate" & _
                 " FROM  ((((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate)" & _
                 " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)" & _
                 " LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode) " & _
                 " WHERE [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and transferout.salespersonno in (" & SalesPerson & ")" & _
                 " GROUP BY party.pname, [money].mdate,party.pcode"
        Else
            ' Series mode keeps the same six branch shapes, but the group is LEFT(invno, BillSize)
            ' and no party table is joined, so no groupno column exists. With BillSize 3, invoice
            ' AB1-0007 groups under AB1, and SalesPerson must then read like 'AB1','XY2'.
            Str1 = " SELECT LEFT(SALE.INVNO," & BillSize & ") AS GROUPNAME, SALE.INVDATE" & _
                 " FROM  (sale INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) ON sale.invdate = [money].mdate AND sale.invno = adjustvalue.tono)  " & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'C') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and left(sale.invno," & BillSize & ") in (" & SalesPerson & ") GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") Union All " & _
                 " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, SALE.INVDATE" & _
                 " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON sale.invdate = money.mdate AND sale.invno = adjustvalue.tono)" & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") Union All " & _
                 " SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                 " FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate)" & _
                 " INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno) " & _
                 " WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                 " GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate" & _
                 " Union All " & _
                 " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, mn.mdate as invdate" & _
                 " FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)" & _
                 " INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate <> sale.invdate)  " & _
                 " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " AND LEFT(SALE.INVNO," & BillSize & ") IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='DISTRIBUTION'" & _
                 " GROUP BY mn.mdate, LEFT(SALE.INVNO," & BillSize & ") " & _
                 " union all " & _
                 " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname,SALE.INVDATE" & _
                 " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON sale.invdate <> money.mdate AND sale.invno = adjustvalue.tono) " & _
                 " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") Union all " & _
                 " SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                 " FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate)" & _
                 " INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno)  " & _
                 " WHERE  [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                 " GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate"

            ' Transfer-out counterpart of the series query, grouping on the transferout invoice
            ' prefix.
            Str2 = " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE" & _
                 " FROM  (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) ON transferout.invdate = [money].mdate AND transferout.invno = adjustvalue.tono)  " & _
                 " WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'C') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " & _
                 " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ") Union All " & _
                 " SELECT  LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE" & _
                 " FROM (transferout INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON TRANSFEROUT.invdate = money.mdate AND TRANSFEROUT.invno = adjustvalue.tono) " & _
                 " WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND ([money].mop = 'H') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " & _
                 " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ") Union All " & _
                 " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                 " FROM  (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate)" & _
                 " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)  " & _
                 " WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                 " GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate" & _
                 " Union All " & _
                 " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname, mn.mdate as invdate" & _
                 " FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)" & _
                 " INNER JOIN TRANSFEROUT ON adjustvalue.tono = transferout.invno AND mn.mdate <> TRANSFEROUT.invdate) " & _
                 " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" & _
                 " AND LEFT(TRANSFEROUT.INVNO," & BillSize & ") IN (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='TRANSFEROUT'" & _
                 " GROUP BY mn.mdate, LEFT(TRANSFEROUT.INVNO," & BillSize & ")" & _
                 " Union all " & _
                 " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate" & _
                 " FROM  (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate)" & _
                 " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno) " & _
                 " WHERE [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " & _
                 " and LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ")" & _
                 " GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate"

        End If

        Dim Str11 As String

        Str11 = ""
        ' The outer column list must match the inner aliases. groupno exists only in SALE mode, so
        ' selecting it in series mode would name a missing column.
        If forWhat = "SALE" Then
            Str11 = "Select groupname,groupno,invdate "
        Else
            Str11 = "Select groupname,invdate "
        End If

        ' tblfrom uses the same convention as xtype above: 1 for sales, 2 for transfer-outs, and
        ' anything else joins both through UNION ALL.
        If tblfrom = 1 Then
            AS_InvAndGroupName_BillSeries_180212 = Str11 & " from (" & Str1 & ") "
        ElseIf tblfrom = 2 Then
            AS_InvAndGroupName_BillSeries_180212 = Str11 & " from (" & Str2 & ")"
        Else
            AS_InvAndGroupName_BillSeries_180212 = Str11 & " from (" & Str1 & " union all " & Str2 & ") "
        End If
    End Function


End Class
