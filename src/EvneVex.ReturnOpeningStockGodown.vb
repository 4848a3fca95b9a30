' Computes the stock quantity of one product in one godown as it stood at the start of a given
' day. It starts from the product's opening-stock rows for that godown. It then adds or subtracts
' the summed quantities of every stock-moving document dated from the company's year start through
' the day before. All queries share one ADODB connection opened from the supplied connection
' string. Each query's single SUM value is folded into the running total `stockval`, which is
' returned.
Option Strict Off
Option Explicit On
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports ADODB.ObjectStateEnum
Partial Public Class EvneVex

    ''' <summary>
    ''' `pco` is the product number matched against `pno1`, `cdtt` is the day whose opening stock is
    ''' wanted, and `ggg` is the godown name. The result is a Double boxed as Object; for example,
    ''' opening 100, purchases 50 and sales 30 give 120.
    ''' </summary>
    Public Function ReturnOpeningStockGodown(ByVal constring As String, ByVal pco As Integer, ByVal cdtt As Date, ByVal ggg As Object) As Object
        ' Any failing call, such as a bad connection string or query, does not raise to the
        ' caller; execution moves on to the next statement.
        On Error Resume Next
        Dim clserror As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rssql As New ADODB.Recordset
        Dim rsinv1 As New ADODB.Recordset
        Dim rsunit As New ADODB.Recordset
        Dim rsunit1 As New ADODB.Recordset
        rsunit = Nothing
        rsunit = New ADODB.Recordset
        ' Only the first row of `company` is read, so its `yearfrom` sets the lower bound of every
        ' date range below.
        rsunit.Open("select yearfrom from company", cn, adOpenStatic, adLockUnspecified)
        Dim fdate, tdate As Date
        Dim stockval As Double
        ' Doubling single quotes keeps the godown name inside its SQL string literal, so `O'Neil`
        ' becomes `O''Neil`.
        Dim godown As String = Replace(CStr(ggg), "'", "''")
        ' Movements are counted up to and including the day before `cdtt`, so documents dated on
        ' `cdtt` itself do not affect that day's opening figure.
        tdate = cdtt.AddDays(-1)
        fdate = rsunit.Fields("yearfrom").Value
        If Not IsNothing(rsunit) Then
            If rsunit.State = adStateOpen Then rsunit.Close()
            rsunit = Nothing
        End If
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Opening-stock rows have no date filter and are always counted. `Str` gives a positive
        ' number a leading space (`Str(42)` is " 42"), which `LTrim` removes. A null free quantity
        ' counts as 0, while a null `quantity` makes the row's sum null, and SUM skips such rows.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        stockval = 0
        ' SUM over no matching rows returns Null, so a product with no rows leaves the total
        ' unchanged instead of failing the addition.
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' When `cdtt` falls on or before the year start, no date range exists and the opening rows
        ' alone are the answer.
        If tdate < fdate Then
            ReturnOpeningStockGodown = stockval
            Exit Function
        End If
        ' select Purchase quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Each date literal is built by cutting the Date's text form, assuming it reads
        ' dd/mm/yyyy. Characters 4–5, 1–2 and 7–10 are rearranged into the `#mm-dd-yyyy#` form
        ' Access expects. Purchases add billed, free and replacement quantities.
        rssql.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select credit quantity upto date
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Credit notes count only when `status='F'`, and they add to stock. The `pno1` test sits
        ' inside the parentheses with the status check, while the godown test applies to the
        ' detail rows.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select stock transfer in quantity upto date
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Incoming transfers are added only when their header has `postinginreport` set to true.
        rssql.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from transferindetail where sno in (select transferin.sno from transferin where ((sdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select hold quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Hold quantities are subtracted, with a null free quantity treated as 0.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from holddetail where invno in (select hold.invno from hold where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select surplus quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Surplus entries add to stock, the opposite sign to breakage and shortage below.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select sales quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Sales subtract quantity plus free and replacement quantities, each null treated as 0.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' sample quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Samples reduce stock only when their header is flagged `postinginreport=true`; unflagged
        ' samples are ignored.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from sampledetail where invno in (select sample.invno from sample where ((invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select stock transfer out quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Outgoing transfers follow the same posting flag as samples and are subtracted.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select debit quantity upto date
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Debit notes with `status='F'` are subtracted, mirroring the credit-note query above but
        ' with the opposite sign.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select breakage quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Breakage has no posting flag, so every breakage row in range and godown is subtracted.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from breakagedetail where invno in (select breakage.invno from breakage where ((invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select shortage quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Shortage rows are subtracted on the same terms as breakage.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from shortagedetail where invno in (select shortage.invno from shortage where ((invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select replacein quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Replace-in documents use the credit-style layout (`creditno`, `creditdate`,
        ' `status='F'`) and add to stock.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select replaceout quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Replace-out quantities are subtracted without any status filter.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' select release quantity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Released quantities are added back to stock.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from releasedetail where invno in (select release.invno from release where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select pack quatity upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Pack lines subtract their quantity net of `convqty`. For example, quantity 10, free 2,
        ' replacement 0 and convqty 4 subtract 8; a negative net would raise the total.
        rssql.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)-convqty) as temp from packdetail where invno in (select pack.invno from pack where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rssql.Fields("Temp").Value
        End If
        ' challan out qty upto one day back
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Challan lines add `qtybilled - convqty`, with no free-quantity term. A null in either
        ' column drops that row from the sum.
        rssql.Open("select sum(qtybilled-convqty) as temp from challandetail where sno in (select challan.sno from challan where sdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        'select sales return till last day
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Sales returns are chosen by the date of the sale invoice they point to, not by a return
        ' date. Only `status='F'` lines count, and they are added.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select tout return quantity upto date
        rssql = Nothing
        rssql = New ADODB.Recordset
        ' Transfer-out returns are likewise dated by their transfer-out header and added when
        ' `status='F'`.
        rssql.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rssql.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rssql.Fields("Temp").Value
        End If
        ' select godown to godown transfer quantity upto one day back
        If Not IsNothing(rssql) Then
            ' Closing the shared recordset before the godown-to-godown queries keeps those two
            ' queries on their own recordset objects.
            If rssql.State = adStateOpen Then rssql.Close()
            rssql = Nothing
        End If
        rsinv1 = Nothing
        rsinv1 = New ADODB.Recordset
        ' Transfers whose source godown (`fromgno`) is this godown are subtracted. Here the godown
        ' and product tests sit inside the date parentheses on a single table.
        rsinv1.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "# and fromgno='" & godown & "' and pno1=" & LTrim(RTrim(Str(pco))) & ")", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rsinv1.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval - rsinv1.Fields("Temp").Value
        End If
        If Not IsNothing(rsinv1) Then
            If rsinv1.State = adStateOpen Then rsinv1.Close()
            rsinv1 = Nothing
        End If
        rsunit1 = Nothing
        rsunit1 = New ADODB.Recordset
        ' Transfers whose target godown (`togno`) is this godown are added, so a transfer between
        ' two godowns nets to zero across both.
        rsunit1.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" & Mid(fdate, 4, 2) & "-" & Mid(fdate, 1, 2) & "-" & Mid(fdate, 7, 4) & "# and #" & Mid(tdate, 4, 2) & "-" & Mid(tdate, 1, 2) & "-" & Mid(tdate, 7, 4) & "# and togno='" & godown & "' and pno1=" & LTrim(RTrim(Str(pco))) & ")", cn, adOpenStatic, adLockUnspecified)
        If IsDBNull(rsunit1.Fields("Temp").Value) Then
            stockval = stockval
        Else
            stockval = stockval + rsunit1.Fields("Temp").Value
        End If
        If Not IsNothing(rsunit1) Then
            If rsunit1.State = adStateOpen Then rsunit1.Close()
            rsunit1 = Nothing
        End If
        ' The connection is closed only on this path, after the total is assigned as the return
        ' value.
        ReturnOpeningStockGodown = stockval
        If cn.State = adStateOpen Then cn.Close()
    End Function

End Class
