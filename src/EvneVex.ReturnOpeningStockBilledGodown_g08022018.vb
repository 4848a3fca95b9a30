' Computes a product's stock in one godown at the start of a given date by reading quantities from
' many transaction tables through ADODB. The function opens its own connection from the supplied
' string and reads the year start from the company table. It then runs one aggregate query per
' document type and folds each non-Null total into a running Double. Inflow documents such as
' purchases, credits, transfers in, surplus, replace-ins, releases, challans and returns are
' added. Outflow documents such as holds, sales, samples, transfers out, debits, breakage,
' shortage, replace-outs and packs are subtracted.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Color
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the quantity in stock at the start of cdtt for product pco in godown ggg. This is
    ''' the carried-in quantity plus every signed movement dated from the year start through the day
    ''' before cdtt. The result is a Double returned as Object.
    ''' </summary>
    Public Function ReturnOpeningStockBilledGodown_g08022018(ByVal constring As String, ByVal pco As Integer, ByVal cdtt As Date, ByVal ggg As Object) As Object
        ' A runtime error skips to the next statement, so failures do not reach the caller as
        ' exceptions.
        On Error Resume Next
        ' Each call opens its own connection from constring rather than sharing one with other
        ' members of the class.
        Dim conn1 As New ADODB.Connection
        conn1.Open(constring)
        ' One recordset object serves the carried-in query and every movement query, and each read
        ' takes the Temp column of the single aggregate row.
        Dim rs_CHKSTOCKMATCHING As New ADODB.Recordset
        ' Running total that starts from the carried-in quantity and then has each movement total
        ' added or subtracted in turn.
        Dim TOPENINGSTOCK As Double
        ' Start of the inclusive date range used by every movement query.
        Dim yearform As Date
        ' Inclusive end of the date range.
        Dim dtt As Date
        Dim sql As String
        Dim frstr As New ADODB.Recordset
        ' Movements dated on cdtt itself are left out. For example, cdtt of 10 Feb sums movements
        ' up to and including 9 Feb.
        dtt = cdtt.AddDays(-1)
        ' Doubling single quotes keeps a godown name containing an apostrophe inside the SQL
        ' string literal. A Null ggg becomes an empty name.
        Dim godown As String = Replace(CStr(ggg & ""), "'", "''")

        ' This query reads only yearfrom and has no WHERE clause.
        sql = "SELECT yearfrom From company"
        ' Cursor type 3 is a static cursor and lock type -1 leaves the lock unspecified; every
        ' Open in this function passes the same pair.
        frstr.Open(sql, conn1, 3, -1)
        ' Only the first company row is read; its yearfrom is the start of every date range below.
        yearform = CDate(frstr.Fields("yearfrom").Value)

        ' The carried-in quantity has no date filter. SUM over no matching rows gives Null, which
        ' the check below treats as zero.
        rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " and godownname='" & godown & "'", conn1, 3, -1)
        ' Set to zero before any sum is read, so a Null carried-in sum leaves the total at zero.
        TOPENINGSTOCK = 0
        ' The empty Then branch means a Null sum is skipped rather than added; every movement
        ' block below has the same shape.
        If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
        Else
            TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
        End If
        'purchase
        If dtt < yearform Then
            ' With an empty date range the result is the carried-in quantity alone. For example,
            ' with yearfrom 01/04/2017 and cdtt 01/04/2017, dtt is 31/03/2017, which is before
            ' yearform, so no movement table is queried.
            ReturnOpeningStockBilledGodown_g08022018 = TOPENINGSTOCK
            Exit Function
        Else
            ' The date literal is rebuilt from CStr by position: characters 4-5 as month, 1-2 as
            ' day and 7-10 as year. This needs the short date format to be dd/mm/yyyy; 05/04/2017
            ' becomes #04-05-2017#. BETWEEN includes both end dates. Str puts a leading space
            ' before a positive number, hence the trims.
            rs_CHKSTOCKMATCHING.Open("select sum(qtybilled+qtyrepl) as temp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Purchases add billed plus replacement quantity. The date filter is on the purchase
            ' header's sdate, and the product and godown filters are on the detail rows.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'credit
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", conn1, 3, -1)
            ' Credit notes add only detail rows whose status is 'F', dated by the credit header's
            ' creditdate.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'transferin
            rs_CHKSTOCKMATCHING.Open("select sum(qtybilled+qtyrepl) as temp from transferindetail where sno in (select transferin.sno from transferin where ((sdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", conn1, 3, -1)
            ' Transfers in add billed plus replacement quantity, counting only headers with
            ' postinginreport true.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'hold
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from holddetail where invno in (select hold.invno from hold where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Hold quantities are subtracted.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                ' For example, a carried-in 100 with purchases of 50, no credits or transfers in,
                ' and holds of 20 gives 100 + 50 - 20 = 130 at this point.
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'surplus
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Surplus quantities are added.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'sale
            rs_CHKSTOCKMATCHING.Open("select sum(quantity+repqty) as temp from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Sales subtract quantity plus repqty, so replacement units on a sale reduce the total
            ' as well.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'sample
            rs_CHKSTOCKMATCHING.Open("select sum(quantity+repqty) as temp from sampledetail where invno in (select sample.invno from sample where ((invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", conn1, 3, -1)
            ' Samples subtract quantity plus repqty, counting only headers with postinginreport
            ' true.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'transfer out
            rs_CHKSTOCKMATCHING.Open("select sum(quantity+repqty) as temp from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", conn1, 3, -1)
            ' Transfers out subtract quantity plus repqty, again limited to headers with
            ' postinginreport true.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'debit
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", conn1, 3, -1)
            ' Debit notes subtract status 'F' rows. They use the same header and detail shape as
            ' credit notes but with the opposite sign.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'breakage
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from breakagedetail where invno in (select breakage.invno from breakage where ((invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", conn1, 3, -1)
            ' Breakage subtracts with no status or posting filter.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'shortage
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from shortagedetail where invno in (select shortage.invno from shortage where ((invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", conn1, 3, -1)
            ' Shortage subtracts with no status or posting filter.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'replaceing
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", conn1, 3, -1)
            ' Replace-in rows with status 'F' are added.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'replaceout
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Replace-out quantities are subtracted.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'release
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from releasedetail where invno in (select release.invno from release where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Releases add back. A hold of 20 and a release of 20 inside the same range therefore
            ' net to zero.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'pack
            rs_CHKSTOCKMATCHING.Open("select sum(quantity+repqty) as temp from packdetail where invno in (select pack.invno from pack where (invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and convert = false) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Packs subtract quantity plus repqty only for headers whose convert flag is false.
            ' Packs with convert true leave the total unchanged.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK - rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'challan
            rs_CHKSTOCKMATCHING.Open("select sum(qtybilled-convqty) as temp from challandetail where sno in (select challan.sno from challan where sdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", conn1, 3, -1)
            ' Challans add billed quantity less convqty. For example, qtybilled 10 with convqty 4
            ' adds 6.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'salesreturn
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", conn1, 3, -1)
            ' Sales returns add. Their creditno is matched against sale invoice numbers, so the
            ' date range applies to the original sale's invdate, not to a date on the return.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            'transferout return
            rs_CHKSTOCKMATCHING.Open("select sum(quantity) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(CStr(yearform), 4, 2) & "-" & Mid(CStr(yearform), 1, 2) & "-" & Mid(CStr(yearform), 7, 4) & "# and #" & Mid(CStr(dtt), 4, 2) & "-" & Mid(CStr(dtt), 1, 2) & "-" & Mid(CStr(dtt), 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", conn1, 3, -1)
            ' Transfer-out returns add. Their creditno is matched against transferout invno, so
            ' the range is applied to the original transfer's invdate.
            If IsDBNull(rs_CHKSTOCKMATCHING.Fields("Temp").Value) Then
            Else
                TOPENINGSTOCK = TOPENINGSTOCK + rs_CHKSTOCKMATCHING.Fields("Temp").Value
            End If
            ' State 1 is the open state, so Close is called only on an open connection.
            If (conn1.State = 1) Then conn1.Close()
            ' The Double total is returned boxed as Object. For example, carried-in 100, purchases
            ' 50, sales 30, challans adding 6 and every other sum Null gives 100 + 50 - 30 + 6 =
            ' 126.
            ReturnOpeningStockBilledGodown_g08022018 = TOPENINGSTOCK
            ' Both branches leave the function explicitly, so nothing after the If block runs.
            Exit Function
        End If

    End Function


End Class
