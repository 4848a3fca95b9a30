' Works out how much of one product a godown held at the start of a given day. It reads the
' product's opening balance for that godown, then replays each stock movement dated from the
' company's year start up to the day before. One ADO connection is opened from the passed string,
' and recordset rs is closed and reopened for each movement table in turn. Each query returns a
' single summed value that is added to or subtracted from the running Double stockqty. Inward
' documents add, outward documents subtract, and the queries use Access-style iif, isnull and
' #date# syntax.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' pco is compared with each table's pno1 column and ggg with godownname, or with fromgno/togno
    ''' for stock transfers. The result is returned as an Object that holds the Double total.
    ''' </summary>
    Public Function ReturnOpeningStockGodown_g08022018(ByVal constring As String, ByVal pco As Integer, ByVal cdtt As Date, ByVal ggg As Object) As Object
        ' With this in force, an error raised by any step (a failed open, a missing field) does
        ' not stop the function; execution carries on with the following statement and the running
        ' total keeps whatever it held.
        On Error Resume Next
        ' Every query embeds the godown name inside '...' literals, so each single quote is
        ' doubled first; a name such as A'1 becomes A''1. The name is otherwise placed into the
        ' SQL text as given.
        ggg = Replace(ggg, "'", "''")
        Dim con As New Connection
        con.Open(constring)

        ' rs is reused for every movement query, rsTemp6 only reads the year start, and rsTemp1
        ' and rsTemp2 carry the two stock transfer directions.
        Dim rs As New ADODB.Recordset
        Dim rsTemp1 As New ADODB.Recordset
        Dim rsTemp2 As New ADODB.Recordset
        Dim rsTemp6 As New ADODB.Recordset

        Dim opendate, fdate, tdate As Date
        Dim stockqty As Double

        ' Only the yearfrom value of the first company row is read; it becomes the lower bound of
        ' every date window below.
        rsTemp6.Open("select yearfrom from company", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The window ends the day before the requested date, so movements on that date are
        ' excluded; for example, asking for 10 April sums movements up to and including 9 April.
        tdate = cdtt.AddDays(-1)
        fdate = rsTemp6.Fields("yearfrom").Value
        rsTemp6.Close()

        ' Free quantity is counted with the billed quantity, and a null free value is treated as 0
        ' through iif(isnull(...)).
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from prodstockopening where pno1 = " + LTrim(Str(pco)) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        stockqty = 0


        ' SUM returns NULL when no row matches, so the total is touched only when a value came
        ' back; this same check guards every query below.
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If

        ' When the requested date is on or before the year start, no movement window exists. For
        ' example, with a year start of 1 April and a request for 1 April, tdate is 31 March,
        ' which is less than fdate, so only the opening balance is returned.
        If tdate < fdate Then
            ReturnOpeningStockGodown_g08022018 = stockqty
            ' A State of 1 means the object is open; the connection and recordset are closed
            ' before this early exit.
            If rs.State = 1 Then rs.Close()
            If con.State = 1 Then con.Close()
            Exit Function
        End If
        ''''''''purchase
        If rs.State = 1 Then rs.Close()
        ' Each date is turned into a literal by taking characters 4-5, 1-2 and 7-10 of the date's
        ' string form. A form such as 05/04/2018 yields #04-05-2018#, month first as Access reads
        ' # literals. BETWEEN includes both ends of the window.
        rs.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        ''''''''''''''''''Credit Note
        If rs.State = 1 Then rs.Close()
        ' Only credit note lines with status 'F' for this product are added, selected through
        ' credit headers dated in the window.
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''Transfer In
        If rs.State = 1 Then rs.Close()
        ' Transfer-in lines count only when their header is dated in the window and has
        ' postinginreport set to true.
        rs.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from transferindetail where sno in (select transferin.sno from transferin where ((sdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        'Hold
        If rs.State = 1 Then rs.Close()
        ' Hold quantities reduce the stock.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from holddetail where invno in (select hold.invno from hold where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''surplus
        If rs.State = 1 Then rs.Close()
        ' Surplus quantities add to the stock.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''sale
        If rs.State = 1 Then rs.Close()
        ' Sale lines subtract billed, free and replacement quantity, with nulls in the last two
        ' treated as 0.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from saledetail where invno in (select sale.invno from sale where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If


        '''''''''''''''''''''''''''''''''''''''''''''''''''''sample
        If rs.State = 1 Then rs.Close()
        ' Samples subtract only when their header is dated in the window and postinginreport is
        ' true.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from sampledetail where invno in (select sample.invno from sample where ((invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''''''Transfer Out
        If rs.State = 1 Then rs.Close()
        ' Transfer-out lines subtract billed, free and replacement quantity, again only for
        ' headers flagged postinginreport.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If

        'Debit Note
        If rs.State = 1 Then rs.Close()
        ' Debit note lines with status 'F' reduce the stock, keyed through debit headers dated in
        ' the window.
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If

        'BREAKAGE
        If rs.State = 1 Then rs.Close()
        ' Breakage quantities subtract, with no posting flag checked.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from breakagedetail where invno in (select breakage.invno from breakage where ((invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#)) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''shortage
        If rs.State = 1 Then rs.Close()
        ' Shortage quantities subtract in the same way as breakage.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from shortagedetail where invno in (select shortage.invno from shortage where ((invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#)) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''Replace In Note
        If rs.State = 1 Then rs.Close()
        ' Replace-in lines with status 'F' add to the stock.
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If

        If rs.State = 1 Then rs.Close()
        ' Replace-out lines subtract.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''release
        If rs.State = 1 Then rs.Close()
        ' Release quantities add to the stock.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from releasedetail where invno in (select release.invno from release where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''Pack
        If rs.State = 1 Then rs.Close()
        ' Pack lines subtract their quantity plus free and replacement quantity, less convqty. For
        ' example, 10 + 2 + 0 - 4 removes 8.
        rs.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)-convqty) as temp from packdetail where invno in (select pack.invno from pack where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty -= rs.Fields("Temp").Value
        End If

        If rs.State = 1 Then rs.Close()
        ' Challan lines add qtybilled less convqty, with no free quantity counted.
        rs.Open("select sum(qtybilled-convqty) as temp from challandetail where sno in (select challan.sno from challan where sdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If

        If rs.State = 1 Then rs.Close()
        ' Sales return lines are chosen by matching their creditno against invoice numbers of
        ' sales dated in the window, and only status 'F' rows for the product are added.
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        If rs.State = 1 Then rs.Close()
        ' Transfer-out return lines are matched against invoice numbers of transfer-outs dated in
        ' the window, and status 'F' rows add to the stock.
        rs.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + ggg + "'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(rs.Fields("Temp").Value) = True Then
        Else
            stockqty += rs.Fields("Temp").Value
        End If
        ''stock transfer from------------------------------

        If rsTemp2.State = 1 Then rsTemp2.Close()
        ' Stock moved out of this godown is found by comparing ggg with fromgno and is subtracted.
        ' Only the plain quantity column is summed here.
        rsTemp2.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "# and fromgno='" + ggg + "' and pno1=" + LTrim(RTrim(Str(pco))) + ")", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rsTemp2.Fields("Temp").Value) = True Then
        Else
            stockqty -= rsTemp2.Fields("Temp").Value
        End If

        ''stock transfer to------------------------------

        If rsTemp1.State = 1 Then rsTemp1.Close()
        ' Stock moved into this godown, found by comparing ggg with togno, is added.
        rsTemp1.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" + Mid(fdate, 4, 2) + "-" + Mid(fdate, 1, 2) + "-" + Mid(fdate, 7, 4) + "# and #" + Mid(tdate, 4, 2) + "-" + Mid(tdate, 1, 2) + "-" + Mid(tdate, 7, 4) + "# and togno='" + ggg + "' and pno1=" + LTrim(RTrim(Str(pco))) + ")", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rsTemp1.Fields("Temp").Value) = True Then
        Else
            stockqty += rsTemp1.Fields("Temp").Value
        End If
        ' The connection is closed only after the last query has been read.
        If con.State = 1 Then con.Close()


        ' The result is the opening balance plus all inward movements minus all outward ones. For
        ' example, an opening of 100 with a purchase of 50, a sale of 30 and a transfer in of 5
        ' gives 125.
        ReturnOpeningStockGodown_g08022018 = stockqty
    End Function
End Class
