' Works out a product's running stock quantity as of the day before a given date: the opening
' quantity plus every movement dated from the day before the company's year start through the day
' before that date. One ADODB connection is opened from the supplied string and shared by every
' query. The company's year start is read first, then the product's opening quantity is summed; if
' the target date falls before the year start, that opening sum alone is returned. Otherwise about
' twenty SUM queries run in turn over detail/header table pairs, each adding inward quantities or
' subtracting outward ones. Errors do not stop the method, because execution resumes at the next
' statement.
Imports ADODB
Imports MSDATASRC


Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility

Imports System.Drawing.Printing
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns the stock for product number pco as of cdtt - 1, using only the connection it opens
    ''' from constring. With no As clause the result is returned as Object holding the Double total,
    ''' so callers must convert it.
    ''' </summary>
    Public Function ReturnOpeningStockBilled(ByVal constring As String, ByVal pco As Long, ByVal cdtt As Date)
        ' Any failing Open or field read falls through to the next statement instead of raising,
        ' so callers get no error signal from a bad connection string or query.
        On Error Resume Next
        Dim pcs As New clsPmsErrorLog
        Dim pconn As New ADODB.Connection
        pconn.Open(constring)

        Dim pRs As New ADODB.Recordset
        Dim vsql As String
        Dim vsdt, vedt, vsql2, vsql3, vsql4 As String
        Dim vstk As Double
        Dim vTDate As Date
        ' pdays is the last day counted. Movements on cdtt itself are excluded, so the result is
        ' the stock at the start of cdtt.
        Dim pdays As Date = cdtt.AddDays(-1)
        Dim pf As New Recordset

        'Check for the year frm or year to in comp if still then open stock billedinvoice  will not be added
        vsql = "SELECT yearfrom, yearto,prefix From company"
        ' Only the first row of company is read. The query has no filter, so with several company
        ' rows the year start comes from whichever row the provider returns first.
        pf.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' vTDate is one day before the year start. The window below begins here so that the year's
        ' first day is covered by BETWEEN even when stored dates carry a time part.
        vTDate = CDate(pf.Fields("yearfrom").Value).AddDays(-1)
        ' Both bounds use month-first text because they are spliced into #...# date literals,
        ' which Jet/Access reads as month/day/year regardless of the machine locale.
        vedt = Format(vTDate, "MM/dd/yyyy")
        ' Example: if the year starts on the 1st and cdtt is the 10th of the same month, vedt is
        ' the last day of the previous month and vsdt is the 9th. BETWEEN includes both ends.
        vsdt = Format(pdays, "MM/dd/yyyy")


        ' Str puts a leading space before a non-negative number, so LTrim is needed to build "pno1
        ' = 5". A negative pco would come out as "-5".
        vsql = "select sum(quantity) as temp from  prodstockopening where pno1 = " & LTrim(Str(pco))
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' SUM over no matching rows gives NULL rather than 0. The IsDBNull test leaves the total
        ' unchanged in that case, and every later query uses the same guard.
        vstk = 0
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        ' This holds only when cdtt is earlier than the year start. When cdtt equals the year
        ' start, pdays equals vTDate, the test fails, and the window below covers just that one
        ' day before the year start.
        If pdays < vTDate Then
            ' All three objects are closed here because this path returns before the shared
            ' cleanup at the end.
            If pRs.State = 1 Then pRs.Close()
            If pf.State = 1 Then pf.Close()
            If pconn.State = 1 Then pconn.Close()
            Return vstk
        End If

        ' The same open recordset variable is reused for each query, so it must be closed and
        ' released before the next Open. That close-and-reset step repeats after every sum below.
        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        '<stockbilled>
        vsql = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  purchasedetail left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        pRs = Nothing
        pRs = New Recordset
        ' Purchases add both billed and replacement quantities. The date test is on the joined
        ' header's sdate, so detail rows with no matching purchase header have a NULL date and are
        ' left out by the WHERE clause.
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Credit-note quantities are added only for headers whose status is 'F'. The '1' or '2'
        ' qtype literal in each query is never read; it matches the sign the code applies, where
        ' '1' is added and '2' subtracted.
        vsql = "select sum(quantity) as temp,'1' as qtype from  creditdetail left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Transfers in count only when postinginreport is true, the same flag that filters samples
        ' and transfers out below.
        vsql = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  transferindetail left join transferin on transferin.sno= transferindetail.sno where sdate between # " & vedt & "# and # " & vsdt & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        ' Hold quantities reduce stock by the same rule as sales, dated by the hold header's
        ' invdate.
        vsql = "select sum(quantity) as temp,'2' as qtype from  holddetail left join hold on hold.invno=holddetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        vsql = "select sum(quantity) as temp,'1' as qtype from  surplusdetail left join surplus on surplus.invno=surplusdetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Sales subtract the sold quantity plus the replacement quantity. Free quantity is not
        ' part of this sum, whereas the sample query below does include freequantity.
        vsql = "select sum(quantity+repqty) as temp,'2' as qtype from  saledetail left join sale on sale.invno=saledetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Sample issues remove quantity, free quantity and replacement quantity together.
        vsql = "select sum(quantity+freequantity+repqty) as temp,'2' as qtype from  sampledetail left join sample on sample.invno=sampledetail.invno  where invdate between # " & vedt & "# and # " & vsdt & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        vsql = "select sum(quantity+repqty) as temp,'2' as qtype from  transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Debit notes are matched to their headers through creditno, like credit notes, and only
        ' status 'F' headers count.
        vsql = "select sum(quantity) as temp,'2' as qtype from  debitdetail left join debit on debit.creditno=debitdetail.creditno  where creditdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        vsql = "select sum(quantity) as temp,'2' as qtype from  breakagedetail left join breakage on breakage.invno=breakagedetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        vsql = "select sum(quantity) as temp,'2' as qtype from  shortagedetail left join shortage on shortage.invno=shortagedetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        ' Replacements received are added, while replacements sent out, two steps below, are
        ' subtracted.
        vsql = "select sum(quantity) as temp,'1' as qtype from  replaceindetail left join replacein on replacein.creditno=replaceindetail.creditno where creditdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        vsql = "select sum(quantity) as temp,'2' as qtype from  replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        vsql = "select sum(quantity) as temp ,'1' as qtype from  releasedetail left join release on release.invno=releasedetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        ' Packing subtracts quantity plus repqty, the same pair used for sales and transfers out.
        vsql = "select sum(quantity+repqty) as temp,'2' as qtype from  packdetail left join pack on pack.invno=packdetail.invno where invdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        ' Challans add billed quantity less convqty. If convqty exceeds qtybilled on some rows,
        ' those rows lower the total.
        vsql = "select sum(qtybilled-convqty) as temp,'1' as qtype from  challandetail left join challan on challan.sno=challandetail.sno where sdate between # " & vedt & "# and # " & vsdt & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Sales returns join salesreturndetail.creditno to sale.invno, so each return is dated by
        ' the original sale's invdate rather than by a date of its own, and it is counted only
        ' when that header's status is 'F'.
        vsql = "select sum(quantity) as temp ,'1' as qtype from  salesreturndetail left join sale on sale.invno=salesreturndetail.creditno  where invdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' Returns of transfers out are likewise dated by the transferout header's invdate and are
        ' added back.
        vsql2 = "select sum(quantity) as temp ,'1' as qtype from  toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno where invdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql2, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk + pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If


        ' Purchase returns are dated by the purchase header's sdate and subtracted, mirroring the
        ' purchase query that added the goods.
        vsql3 = "select sum(quantity) as temp ,'2' as qtype from  PurReturnDetail left join purchase on purchase.sno=PurReturnDetail.creditno where sdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql3, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If


        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If
        ' Returns of transfers in are dated by the transferin header's sdate and subtracted.
        vsql4 = "select sum(quantity) as temp ,'2' as qtype from  TinReturnDetail left join transferin on transferin.sno=TinReturnDetail.creditno where sdate between # " & vedt & "# and # " & vsdt & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        pRs = Nothing
        pRs = New Recordset
        pRs.Open(vsql4, pconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(pRs.Fields("temp").Value) Then
        Else
            vstk = vstk - pRs.Fields("temp").Value
        End If

        If Not IsNothing(pRs) Then
            If pRs.State = 1 Then pRs.Close()
            pRs = Nothing
        End If

        ' pf has stayed open since the year-start read, because it was not closed when the early
        ' return was skipped, so it is released here.
        If Not IsNothing(pf) Then
            If pf.State = 1 Then pf.Close()
            pf = Nothing
        End If
        If pconn.State = 1 Then pconn.Close()
        ' The total can be negative when outward movements in the window exceed the opening
        ' quantity plus inward movements.
        Return vstk
    End Function

End Class
