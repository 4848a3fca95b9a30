' Computes a product's stock quantity in one godown as it stands before a given date. It starts
' from the product's opening stock row, then walks every transaction table from the company's year
' start to the day before that date. Each table is summed by its own query over one ADODB
' connection, and the sum is added to or subtracted from a running Double. If the day before falls
' earlier than the year start, only the opening quantity is returned. On Error Resume Next lets
' execution continue past any failing step.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class EvneVex

    ''' <summary>
    ''' pco is the product number matched against pno1, cdtt is the date the stock is wanted for,
    ''' and ggg is the godown name. The result is the running Double sd, returned as Object.
    ''' </summary>
    Public Function ReturnOpeningStockBilledGodown(ByVal constring As String, ByVal pco As Integer, ByVal cdtt As Date, ByVal ggg As Object) As Object

        ' Any error resumes at the next statement, so a failed open or field read never reaches
        ' the caller and the total simply carries on.
        On Error Resume Next
        Dim objclass As New clsPmsErrorLog
        Dim cnt1 As New ADODB.Connection
        cnt1.Open(constring)
        Dim rst As New ADODB.Recordset
        Dim rsthd As New ADODB.Recordset
        Dim sh As String
        Dim sd As Double
        Dim osdate, cdat As Date
        ' Single quotes are doubled so the name can sit inside a single-quoted SQL literal; a
        ' godown named A'1 becomes A''1.
        Dim godown As String = Replace(CStr(ggg), "'", "''")
        Dim dat As New Date
        ' Transactions are counted only up to the day before cdtt, so a cdtt of the 10th sums
        ' movements through the 9th and gives the stock at the start of the 10th.
        dat = cdtt.AddDays(-1)
        sh = "SELECT yearfrom From company"
        rsthd = Nothing
        rsthd = New ADODB.Recordset
        ' Only the first row's yearfrom is read, so the company table is treated as holding a
        ' single year start.
        rsthd.Open(sh, cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        osdate = rsthd.Fields("yearfrom").Value
        rst = Nothing
        rst = New ADODB.Recordset
        ' The opening quantity is not date-filtered. Str puts a leading space before a positive
        ' number, so Str(42) is " 42", and LTrim strips it before it goes into the SQL.
        rst.Open("select sum(quantity) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        sd = 0
        ' SUM over no matching rows yields NULL, so an empty result leaves sd unchanged instead of
        ' adding DBNull. Every later query uses the same check.
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        ' With the cut-off day before the year start, the range would be empty, so the opening
        ' quantity is returned at once and everything opened so far is closed.
        If dat < osdate Then

            ReturnOpeningStockBilledGodown = sd
            If rst.State = 1 Then rst.Close()
            If rsthd.State = 1 Then rsthd.Close()
            If cnt1.State = 1 Then cnt1.Close()
            Exit Function
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' cdat is the inclusive upper bound that every following BETWEEN range uses.
        cdat = dat
        ' Mid slices the dates' string form as dd/mm/yyyy and rebuilds it as #mm-dd-yyyy# inside
        ' the # literal; day 05 of month 03 becomes #03-05-yyyy#. A different system date format
        ' would yield a different literal. Purchases add billed plus replacement quantity.
        rst.Open("select sum(qtybilled+qtyrepl) as temp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Only credit notes whose detail rows have status 'F' are counted, and they add to stock.
        rst.Open("select sum(quantity) as temp from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Transfers in add stock, but only headers flagged postinginreport=true count.
        rst.Open("select sum(qtybilled+qtyrepl) as temp from transferindetail where sno in (select transferin.sno from transferin where ((sdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Quantities on hold are subtracted.
        rst.Open("select sum(quantity) as temp from holddetail where invno in (select hold.invno from hold where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Surplus entries add stock.
        rst.Open("select sum(quantity) as temp from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Sales subtract both sold and replacement quantity.
        rst.Open("select sum(quantity+repqty) as temp from saledetail where invno in (select sale.invno from sale where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Samples subtract sold plus replacement quantity, limited to headers with
        ' postinginreport=true.
        rst.Open("select sum(quantity+repqty) as temp from sampledetail where invno in (select sample.invno from sample where ((invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Transfers out subtract, again only for headers with postinginreport=true.
        rst.Open("select sum(quantity+repqty) as temp from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and postinginreport=true) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Debit notes with status 'F' subtract. Their header table reuses the creditno and
        ' creditdate column names.
        rst.Open("select sum(quantity) as temp from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Breakage subtracts stock.
        rst.Open("select sum(quantity) as temp from breakagedetail where invno in (select breakage.invno from breakage where ((invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Shortage subtracts stock.
        rst.Open("select sum(quantity) as temp from shortagedetail where invno in (select shortage.invno from shortage where ((invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#)) and pno1 = " & RTrim(LTrim(Str(pco))) & ") and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Replacements received with status 'F' add stock.
        rst.Open("select sum(quantity) as temp from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then

        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Replacements sent out subtract stock.
        rst.Open("select sum(quantity) as temp from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Releases add stock.
        rst.Open("select sum(quantity) as temp from releasedetail where invno in (select release.invno from release where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Packing subtracts quantity plus repqty, but only for pack headers with convert = false.
        rst.Open("select sum(quantity+repqty) as temp from packdetail where invno in (select pack.invno from pack where (invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and convert = false) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd - rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Challans add only the unconverted part, qtybilled minus convqty; billed 10 with 4
        ' converted adds 6.
        rst.Open("select sum(qtybilled-convqty) as temp from challandetail where sno in (select challan.sno from challan where sdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & " and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Sales returns are linked to sale invoices through creditno. The date range applies to
        ' the original sale's invdate, not to a return date, and status 'F' rows add stock back.
        rst.Open("select sum(quantity) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        rst = Nothing
        rst = New ADODB.Recordset
        ' Returns against transfers out add stock. They are filtered by the transfer-out invoice
        ' date and status 'F'.
        rst.Open("select sum(quantity) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(osdate, 4, 2) & "-" & Mid(osdate, 1, 2) & "-" & Mid(osdate, 7, 4) & "# and #" & Mid(cdat, 4, 2) & "-" & Mid(cdat, 1, 2) & "-" & Mid(cdat, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) and godownname='" & godown & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(rst.Fields("Temp").Value) Then
        Else
            sd = sd + rst.Fields("Temp").Value
        End If
        ' State 1 means the recordset is still open. rsthd, the last rst and the connection are closed here.
        If Not IsNothing(rsthd) Then
            If rsthd.State = 1 Then rsthd.Close()
            rsthd = Nothing
        End If
        ' Only the last recordset and the connection are checked here.
        If rst.State = 1 Then rst.Close()
        If cnt1.State = 1 Then cnt1.Close()
        ' The Double total, opening plus inward minus outward movements, is handed back boxed as
        ' Object.
        ReturnOpeningStockBilledGodown = sd

    End Function

End Class
