' Builds and runs Jet SQL that totals cash and cheque collections per bill series, where a series
' is the first BillSize characters of an invoice number, over the date range held in the shared
' fields cdt1 and cdt2. AS_GetAmt_171211_BillSeries only returns a SQL string for its caller to
' run. That string splits collections into current ones, paid on the invoice date, and previous
' ones, paid on another date, then regroups them into one row per series and date.
' ChequeCountForBillSeries and GetCashCollAmount_ForBillSeries_180212 each open their own
' connection from constring, run one aggregate for a single series and day, close the connection
' and return the number. All three choose their source the same way: 1 reads sale, 2 reads
' transferout, and a combining value unions both. cdt1 and cdt2 must be set before the string
' builder is called, because their values are written into the text.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' SalesPerson is pasted as is inside IN (...), so it must already be a ready SQL list of
    ''' quoted series such as 'AB','CD'. BillSize is the prefix length: with BillSize 2, invoice
    ''' AB1234 falls in series AB.
    ''' </summary>
    Private Function AS_GetAmt_171211_BillSeries(ByVal SalesPerson As String, ByVal tblfrom As Integer, Optional ByVal BillSize As Integer = 0) As String
        ' With errors skipped, a failure while building leaves the string as far as it got. The
        ' text is never run here, so a broken query only shows when the caller executes it.
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim CashCollFirstQry As String = ""
        Dim strqry As String
        Dim ChequeCollFirstQry As String = ""
        Dim strchequeqry As String = ""

        ' There are six branches, each with the same nine columns in the same order. UNION ALL
        ' matches columns by position, so edits must keep that order. Branches one and two sum
        ' same-day cash ('C') and cheque ('H') DISTRIBUTION adjustments for invoices dated in
        ' range. Branches three and four sum payments made in range on a day other than the
        ' invoice date, grouped by payment date under the invdate alias. Branch five takes cheques
        ' for in-range invoices paid outside the range. Branch six sums gross per payment date,
        ' once per matching adjustment row, with no mode filter.
        CashCollFirstQry = " SELECT LEFT(SALE.INVNO," & BillSize & ") AS GROUPNAME, SALE.INVDATE," _
                & "SUM(adjustvalue.amount) AS CurCashColl, 0 AS CurChequeColl, 0 AS CurTotalCheque, " _
                & "0 AS PrevCashColl, 0 AS PrevChequeColl, 0 AS PrevTotalCheque,0 as TotalGross " _
                & "FROM  (sale INNER JOIN ([money] INNER JOIN adjustvalue ON [money].mno = adjustvalue.fromno) " _
                & "ON sale.invdate = [money].mdate AND sale.invno = adjustvalue.tono)  " _
                & " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND " _
                & "([money].mop = 'C') and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " _
                & "and left(sale.invno," & BillSize & ") in (" & SalesPerson & ") GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") " _
                & "Union All " _
                & " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, SALE.INVDATE,0 AS CurCashColl, SUM(adjustvalue.amount) AS CurChequeColl, " _
                & "COUNT(money.mop) AS CurTotalCheque, 0 AS PrevCashColl, 0 AS PrevChequeColl, 0 AS PrevTotalCheque,0 as TotalGross " _
                & "FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) " _
                & "ON sale.invdate = money.mdate AND sale.invno = adjustvalue.tono)  " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') " _
                & "and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and " _
                & "LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ") " _
                & "GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") " _
                & "Union All  " _
                & "SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate,0 as curCashColl,0 as curChequeColl," _
                & "0 as curTotalCheque, SUM(adjustvalue.amount) AS prevCashColl,0 as prevChequeColl,0 as prevTotalCheque,0 as TotalGross " _
                & "FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money] " _
                & "ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate) " _
                & "INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno) " _
                & "WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and " _
                & "LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ")" _
                & "GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate " _
                & "Union All " _
                & " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname, mn.mdate as invdate,0 as curCashColl,0 as curchequecoll,0 as curTotalCheque,0 as precCashcoll, " _
                & "SUM(adjustvalue.amount) AS prevChequeColl, COUNT(adjustvalue.tono) AS prevTotalCheque,0 as TotalGross " _
                & "FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)  " _
                & "INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate <> sale.invdate)  " _
                & " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" _
                & " AND LEFT(SALE.INVNO," & BillSize & ") IN (" & SalesPerson & ") " _
                & "AND ucase(ADJUSTVALUE.totype)='DISTRIBUTION' GROUP BY mn.mdate, LEFT(SALE.INVNO," & BillSize & ") " _
                & " union all " _
                & " SELECT LEFT(SALE.INVNO," & BillSize & ") as groupname,SALE.INVDATE,0 AS CurCashColl, 0 AS CurChequeColl, 0 AS CurTotalCheque, 0 AS PrevCashColl, " _
                & " SUM(adjustvalue.amount) AS PrevChequeColl, COUNT(money.mop) As PrevTotalCheque,0 as TotalGross " _
                & " FROM (sale INNER JOIN ([money] INNER JOIN adjustvalue ON money.mno = adjustvalue.fromno) ON sale.invdate <> money.mdate " _
                & " AND sale.invno = adjustvalue.tono) " _
                & " WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') AND ([money].mop = 'H') " _
                & " AND NOT ([money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#) " _
                & "and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and " _
                & " LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY SALE.INVDATE,LEFT(SALE.INVNO," & BillSize & ") " _
                & " Union all  " _
                & " SELECT LEFT(SALE.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate,0 as curCashColl,0 as curChequeColl,0 as curTotalCheque, " _
                & " 0 AS prevCashColl,0 as prevChequeColl,0 as prevTotalCheque,SUM(prevsale.gross) as TotalGross" _
                & " FROM  (((sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [money]  " _
                & " ON adjustvalue.fromno = [money].mno AND sale.invdate <> [money].mdate)  " _
                & " INNER JOIN sale PrevSale ON adjustvalue.tono = PrevSale.invno)" _
                & "  WHERE  [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and " _
                & " LEFT(SALE.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY LEFT(SALE.INVNO," & BillSize & "), [money].mdate"

        strqry = ""
        ChequeCollFirstQry = ""
        ' This is the transferout counterpart, matched on totype 'TRANSFEROUT' and joining
        ' transferout to itself as PrevSale. It has five branches: same-day cash, same-day cheque,
        ' previous cash, previous cheque and gross, with no branch for cheques paid outside the
        ' range. As in the sale text, the previous-cash and gross branches do not filter on
        ' totype. Its column order must match the sale text, because tblfrom values other than 1
        ' and 2 union the two.
        strqry = " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE,SUM(adjustvalue.amount) AS CurCashColl, 0 AS CurChequeColl, 0 AS CurTotalCheque, 0 AS PrevCashColl, 0 AS PrevChequeColl," _
                & " 0 AS PrevTotalCheque,0 as totalgross FROM  (transferout INNER JOIN ([money] INNER JOIN adjustvalue" _
                & " ON [money].mno = adjustvalue.fromno) ON transferout.invdate = [money].mdate" _
                & " AND transferout.invno = adjustvalue.tono)   WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND" _
                & " ([money].mop = 'C') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and" _
                & " LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " _
                & " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ") Union All  SELECT  LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname,TRANSFEROUT.INVDATE,0 AS CurCashColl," _
                & " SUM(adjustvalue.amount) AS CurChequeColl, COUNT(money.mop) AS CurTotalCheque, 0 AS PrevCashColl, 0 AS PrevChequeColl, 0 AS PrevTotalCheque,0 as totalgross FROM (transferout INNER JOIN ([money] INNER JOIN adjustvalue" _
                & " ON money.mno = adjustvalue.fromno) ON TRANSFEROUT.invdate = money.mdate" _
                & " AND TRANSFEROUT.invno = adjustvalue.tono)  WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') AND" _
                & " ([money].mop = 'H') and TRANSFEROUT.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and" _
                & " LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") " _
                & " GROUP BY TRANSFEROUT.INVDATE,LEFT(TRANSFEROUT.INVNO," & BillSize & ") Union All  " _
                & " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate,0 as curCashColl,0 as curChequeColl,0 as curTotalCheque," _
                & " SUM(adjustvalue.amount) AS prevCashColl,0 as prevChequeColl,0 as prevTotalCheque,0 as TotalGross " _
                & " FROM  (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) " _
                & " INNER JOIN [money] ON adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate) " _
                & " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno)  " _
                & " WHERE ([money].mop = 'C') and [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and " _
                & " LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate " _
                & " Union All  " _
                & " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") as groupname, mn.mdate as invdate,0 as curCashColl,0 as curchequecoll,0 as curTotalCheque,0 as precCashcoll, SUM(adjustvalue.amount) AS prevChequeColl," _
                & " COUNT(adjustvalue.tono) AS prevTotalCheque,0 as TotalGross" _
                & " FROM ((adjustvalue INNER JOIN  [money] mn ON adjustvalue.fromno = mn.mno)  INNER JOIN TRANSFEROUT ON adjustvalue.tono = transferout.invno AND mn.mdate <> TRANSFEROUT.invdate) " _
                & " WHERE mn.mop = 'H' AND mn.mdate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# AND LEFT(TRANSFEROUT.INVNO," & BillSize & ") IN" _
                & " (" & SalesPerson & ") AND ucase(ADJUSTVALUE.totype)='TRANSFEROUT' GROUP BY mn.mdate, LEFT(TRANSFEROUT.INVNO," & BillSize & ") Union all " _
                & " SELECT LEFT(TRANSFEROUT.INVNO," & BillSize & ") AS groupname, [money].mdate as invdate,0 as curCashColl,0 as curChequeColl,0 as curTotalCheque," _
                & " 0 AS prevCashColl,0 as prevChequeColl,0 as prevTotalCheque,SUM(prevsale.gross) as TotalGross FROM" _
                & " (((transferout INNER JOIN adjustvalue ON transferout.invno = adjustvalue.tono) INNER JOIN [money] ON" _
                & " adjustvalue.fromno = [money].mno AND transferout.invdate <> [money].mdate)" _
                & " INNER JOIN transferout PrevSale ON adjustvalue.tono = PrevSale.invno) " _
                & " WHERE [money].mdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#  and" _
                & " LEFT(TRANSFEROUT.INVNO," & BillSize & ") in (" & SalesPerson & ") GROUP BY LEFT(TRANSFEROUT.INVNO," & BillSize & "), [money].mdate"

        AS_GetAmt_171211_BillSeries = ""
        ' The outer query adds fixed 0 or '' placeholders from MinBill to odis so the result has a
        ' full column set; only the collection sums and TotalGross carry data. Grouping by invdate
        ' and groupname merges the branch rows. For example, series AB on one day with 500 cash
        ' from one branch and 300 cheque from another becomes a single row with curcashcoll 500
        ' and curChequeColl 300.
        AS_GetAmt_171211_BillSeries = "select groupname,invdate,0 as MinBill,0 as MaxBill,'' as BillFromTo,'' as bSeries,'' as ttype,"
        AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & "0 as prodwisediscount,0 as prodwisetax, 0 as cashdiscount,0 as frieght,"
        AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & "0 as roundedoff,0 as gross,0 as saleamt,0 as dis1amt,0 as dis2amt,0 as dis3amt,0 as dis4amt,0 as odis, "
        AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & " sum(curcashcoll) as curcashcoll, sum(curChequeColl) as curChequeColl,sum(curTotalCheque) as curTotalCheque "
        AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & " ,sum(prevcashcoll) as prevcashcoll, sum(prevChequeColl) as prevChequeColl,sum(prevTotalCheque) as prevTotalCheque,SUM(totalGross) as TotalGross "

        ' tblfrom 1 reads only the sale text and 2 only transferout. Any other value unions both
        ' before the same regroup, ordered by series and then date.
        If tblfrom = 1 Then
            AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & " from (" & CashCollFirstQry & ") group by invdate,groupname order by groupname,invdate"
        ElseIf tblfrom = 2 Then
            AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & " from (" & strqry & ") group by invdate,groupname order by groupname,invdate"
        Else
            AS_GetAmt_171211_BillSeries = AS_GetAmt_171211_BillSeries & " from (" & CashCollFirstQry & " union all " & strqry & ") group by invdate,groupname order by groupname,invdate"
        End If

    End Function


    ''' <summary>
    ''' Counts cheque ('H') adjustments for one series BS on payment date dt. What 1 counts payments
    ''' made on the invoice date, and any other What counts payments made after it. forTbl 1 reads
    ''' sale, 2 reads transferout and 3 reads both. Any other forTbl leaves the query empty, so the
    ''' open fails and 0 is returned.
    ''' </summary>
    Private Function ChequeCountForBillSeries(ByVal constring As String, ByVal BS As String, ByVal dt As Date, ByVal What As Integer, ByVal forTbl As Integer, ByVal BillSize As Integer) As Long
        On Error Resume Next
        ' BS goes inside a quoted literal, so its apostrophes are doubled: a series O'K becomes
        ' O''K in the SQL.
        BS = Replace(BS, "'", "''")
        Dim errLog As New clsPmsErrorLog
        Dim mcn As ADODB.Connection
        Dim vSql As String
        Dim tSql As String
        Dim qSql As String
        Dim Q1 As ADODB.Recordset
        mcn = New ADODB.Connection
        ' Each call opens and closes its own connection, so calling this once per report row opens
        ' one connection per row.
        mcn.Open(constring)
        ' 0 is set first so it stays the result when any later step fails and is skipped.
        ChequeCountForBillSeries = 0

        Q1 = New ADODB.Recordset

        If What = 1 Then
            vSql = "SELECT count(mn.mop) as CCount " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) " _
                & "INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate = sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ") ='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"

            tSql = "SELECT count(mn.mop) as CCount " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) " _
                & "INNER JOIN transferout ON adjustvalue.tono = transferout.invno AND mn.mdate = transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(TRANSFEROUT.invno, " & BillSize & ") ='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
        Else
            vSql = "SELECT count(mn.mop) as CCount " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) " _
                & "INNER JOIN sale ON adjustvalue.tono = sale.invno AND mn.mdate > sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ") ='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
            tSql = "SELECT count(mn.mop) as CCount " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) " _
                & "INNER JOIN transferout ON adjustvalue.tono = transferout.invno AND mn.mdate > transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(TRANSFEROUT.invno, " & BillSize & ") ='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
        End If
        qSql = ""
        If forTbl = 1 Then
            qSql = vSql
        ElseIf forTbl = 2 Then
            qSql = tSql
        ElseIf forTbl = 3 Then
            ' Each inner count returns one row and the outer SUM adds them: 2 sale cheques and 1
            ' transferout cheque give 3.
            qSql = "Select sum(CCount) as CCount from (" & vSql & " union all " & tSql & ")"

        End If
        Q1 = Nothing
        Q1 = New ADODB.Recordset
        ' 3 is the static cursor and -1 leaves the lock type unspecified, matching the named
        ' constants used elsewhere. A static cursor makes RecordCount the real row count.
        Q1.Open(qSql, mcn, 3, -1)
        ' A COUNT aggregate without GROUP BY returns one row even when nothing matches, so a
        ' successful open always reaches this assignment. Option Strict Off lets the value convert
        ' to Long.
        If Q1.RecordCount > 0 Then ChequeCountForBillSeries = Q1.Fields("ccount").Value
        ' The recordset and connection are closed only when open, which they may not be if an
        ' earlier step failed.
        If IsNothing(Q1) = False Then
            If Q1.State = 1 Then Q1.Close()
            Q1 = Nothing
        End If
        If mcn.State = 1 Then mcn.Close()
    End Function

    ''' <summary>
    ''' Sums adjustment amounts for one series BS on payment date dt. What 1 is same-day cash, 2 is
    ''' same-day cheque, 3 is cash paid after the invoice date and 4 is cheque paid after it. Any
    ''' other What leaves both query texts unset, so the open fails and 0 is returned.
    ''' </summary>
    Private Function GetCashCollAmount_ForBillSeries_180212(ByVal constring As String, ByVal BS As String, ByVal dt As Date, ByVal What As Integer, ByVal BillSize As Integer, ByVal Tbl As Integer) As Double
        On Error Resume Next
        BS = Replace(BS, "'", "''")
        Dim errLog As New clsPmsErrorLog
        Dim mcn As ADODB.Connection
        Dim vSql As String
        Dim tSql As String
        Dim qSql As String
        Dim Q1 As ADODB.Recordset
        mcn = New ADODB.Connection
        mcn.Open(constring)

        Q1 = New ADODB.Recordset
        ' This value is returned unchanged if the open or the read fails.
        GetCashCollAmount_ForBillSeries_180212 = 0
        ' What 1 and 2 need the payment date to equal the invoice date, and 3 and 4 need it to be
        ' later. A payment dated before its invoice therefore falls into none of them.
        If What = 1 Then
            vSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM  ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN sale ON " _
                & "adjustvalue.tono = sale.invno AND mn.mdate = sale.invdate AND mn.mdate = sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='C'"
            tSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM  ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN transferout ON " _
                & "adjustvalue.tono = transferout.invno AND mn.mdate = transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(transferout.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#)  and mn.mop='C'"
        ElseIf What = 2 Then
            vSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM  ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN sale ON " _
                & "adjustvalue.tono = sale.invno AND mn.mdate = sale.invdate AND mn.mdate = sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
            tSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM  ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN transferout ON " _
                & "adjustvalue.tono = transferout.invno AND mn.mdate = transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(transferout.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#)  and mn.mop='H'"
        ElseIf What = 3 Then
            vSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN sale ON " _
                & "adjustvalue.tono = sale.invno AND mn.mdate > sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='C'"
            tSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN transferout ON " _
                & "adjustvalue.tono = transferout.invno AND mn.mdate > transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(transferout.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='C'"

        ElseIf What = 4 Then
            vSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN sale ON " _
                & "adjustvalue.tono = sale.invno AND mn.mdate > sale.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'DISTRIBUTION') " _
                & "AND (LEFT(sale.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
            tSql = "SELECT SUM(adjustvalue.amount) AS Amt " _
                & "FROM ((adjustvalue INNER JOIN [money] mn ON adjustvalue.fromno = mn.mno) INNER JOIN transferout ON " _
                & "adjustvalue.tono = transferout.invno AND mn.mdate > transferout.invdate) " _
                & "WHERE (UCASE(adjustvalue.totype) = 'TRANSFEROUT') " _
                & "AND (LEFT(transferout.invno, " & BillSize & ")='" & BS & "') AND (mn.mdate = #" & Format(dt, "MM/dd/yyyy") & "#) and mn.mop='H'"
        End If
        qSql = ""

        ' Unlike ChequeCountForBillSeries, which needs exactly 3, every Tbl other than 1 and 2
        ' combines both sources here.
        If Tbl = 1 Then
            qSql = vSql
        ElseIf Tbl = 2 Then
            qSql = tSql
        Else
            ' SUM skips a Null from a source with no rows, so 200 from sale and nothing from
            ' transferout gives 200. With no rows in either source the result is Null.
            qSql = "Select sum(Amt) as amt from (" & vSql & " union all " & tSql & ")"
        End If

        Q1 = Nothing
        Q1 = New ADODB.Recordset
        ' This uses the same static cursor and unspecified lock as ChequeCountForBillSeries.
        Q1.Open(qSql, mcn, 3, -1)
        If Q1.RecordCount > 0 Then
            ' SUM over no rows gives Null rather than 0, so a day with no matching payment returns
            ' 0 instead of failing the conversion.
            GetCashCollAmount_ForBillSeries_180212 = CDbl(IIf(IsDBNull(Q1.Fields("Amt").Value), 0, Q1.Fields("amt").Value))
        End If

        If IsNothing(Q1) = False Then
            If Q1.State = 1 Then Q1.Close()
            Q1 = Nothing
        End If
        ' The connection belongs to this call from open to close, so it is closed here whatever
        ' the result.
        If mcn.State = 1 Then mcn.Close()
    End Function
End Class
