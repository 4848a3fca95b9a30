' Computes a money value of stock for a date range by running one aggregate query after another,
' each summing quantity times rate over a detail table joined to its header, through ADODB.
' Detail-table totals from purchase, credit, transferin, surplus, replacein, release, challan,
' salesreturn and toutreturn accumulate in ptotal. Totals from hold, sale, sample, transferout,
' debit, breakage, shortage, replaceout and pack are subtracted into tper1, which therefore stays
' zero or negative. An optional prodstockopening total goes into tper. Opy picks which of these is
' returned, and every query shares one connection and one recordset variable that is closed and
' replaced between queries.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' Returns a Double boxed as Object. Opy 1 includes the opening total, 2 returns only ptotal, 3
    ''' returns only tper1, and any other value combines the totals. The period runs from cdtt1 to
    ''' cdtt2, both ends included by BETWEEN. Either constring or Con must supply the connection.
    ''' </summary>
    Public Function ReturnOpeningStockValueTotal_p(ByVal cdtt1 As Date, ByVal cdtt2 As Date, ByVal Opy As Integer, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "") As Object
        ' A failing Open or field read does not end the function; execution moves on to the next
        ' statement, so the remaining queries still run and add their totals.
        On Error Resume Next
        Dim xLogAip As New clsPmsErrorLog
        Dim xOpenedCon As New ADODB.Connection
        ' A non-empty constring takes precedence and opens a fresh connection; otherwise the
        ' caller's Con is used as it is.
        If constring <> "" Then
            xOpenedCon.Open(constring)
        Else
            ' This reuses the caller's connection object rather than opening a new one, so the
            ' caller's connection state is affected by what happens to it below.
            xOpenedCon = Con
        End If

        Dim rsOpStock As New ADODB.Recordset
        Dim tests As New ADODB.Recordset
        Dim orderstring As String
        Dim xdtt2 As Date
        xdtt2 = cdtt2
        Dim cdtt As Date
        cdtt = cdtt1
        Dim tper, ptotal As Double
        Dim tper1 As Double
        tper = 0
        ptotal = 0
        tper1 = 0
        ' Only Opy 1 reads opening stock. With Opy 0 or above 3, tper stays 0 and the combined
        ' result holds only the period movements.
        If Opy = 1 Then
            orderstring = "select sum(prodstockopening.quantity * prodstockopening.purchaserate) as temp from  prodstockopening left join product on prodstockopening.pno1=product.pno1"

            tests = Nothing
            tests = New ADODB.Recordset
            ' Cursor type 3 is a static cursor. The aggregate query always returns exactly one
            ' row, so the code reads it without moving the cursor.
            tests.Open(orderstring, xOpenedCon, 3)
            ' SUM over no rows yields NULL, so an empty table leaves the total unchanged instead
            ' of adding DBNull.
            If IsDBNull(tests("Temp").Value) = True Then
            Else
                tper = tper + tests("Temp").Value
            End If
        End If
        ' A reversed range such as a start after the end returns only the opening total, which is
        ' 0 unless Opy is 1, and skips every movement query.
        If xdtt2 < cdtt Then
            ReturnOpeningStockValueTotal_p = tper
            ' Only a connection opened here from constring is closed; a caller-supplied Con is
            ' left open on this path.
            If constring <> "" Then xOpenedCon.Close()
            Exit Function
        End If


        ' Each query block starts by closing the previous recordset if it is still open (State 1),
        ' so the same variable can be reopened on the connection.
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' The Date is turned to text and sliced with Mid. This works when its text starts with
        ' two-digit day, two-digit month and four-digit year, like dd/MM/yyyy. Characters 4-5, 1-2
        ' and 7-10 are rearranged into #MM-dd-yyyy#, the month-first form of a #-delimited date
        ' literal. Every later query builds its range the same way.
        orderstring = "select sum(purchasedetail.qtybilled * purchasedetail.purchaserate) as temp from  (purchasedetail left join purchase on purchase.sno=purchasedetail.sno)left join product on product.pno1=purchasedetail.pno1  where purchase.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        ' Purchase value is qtybilled times purchaserate, added to the inward total.
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If

        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Credit lines count only when the header has postinginaccount true and the detail status
        ' is 'F'.
        orderstring = "select sum(creditdetail.quantity * creditdetail.rate1) as temp from  (creditdetail left join credit on credit.creditno=creditdetail.creditno)left join product on creditdetail.pno1=product.pno1 where credit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and credit.postinginaccount = true and creditdetail.status='F' "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Transfers in count only when the header is flagged postinginreport.
        orderstring = "SELECT sum(transferindetail.qtybilled * transferindetail.purchaserate) AS temp FROM (transferindetail LEFT JOIN transferin ON transferin.sno = transferindetail.sno) LEFT JOIN product ON product.pno1=transferindetail.pno1 where transferin.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and transferin.postinginreport=true"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Surplus is keyed and dated by invno and invdate, unlike the sno/sdate pairs of purchase
        ' and transferin.
        orderstring = "select sum(surplusdetail.quantity * surplusdetail.rate) as temp from  (surplusdetail left join surplus on surplus.invno=surplusdetail.invno)left join product on product.pno1=surplusdetail.pno1 where  surplus.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Replacement-in lines are filtered by status 'F', like credit lines, but no posting flag
        ' is checked.
        orderstring = "SELECT sum(replaceindetail.quantity * replaceindetail.rate1) AS temp FROM (replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1=product.pno1 where replacein.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and replaceindetail.status='F'"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Release value is added to the inward total, along with the groups above.
        orderstring = "select sum(releasedetail.quantity * releasedetail.rate) as temp from  (releasedetail left join release on release.invno = releasedetail.invno)left join product on product.pno1=releasedetail.pno1 where release.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "#"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Only the unconverted part of each challan line counts. For example, qtybilled 10,
        ' convqty 4 and purchaserate 5 add (10-4)*5 = 30.
        orderstring = "select sum((challandetail.qtybilled - challandetail.convqty)* challandetail.purchaserate) as temp from (challandetail left join challan on challan.sno=challandetail.sno)left join product on product.pno1=challandetail.pno1 where challan.sdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Sales-return lines are matched to sale rows by creditno = invno, and the range is tested
        ' against sale.invdate rather than a return date.
        orderstring = "select sum(salesreturndetail.quantity * salesreturndetail.rate1) as temp from  (salesreturndetail left join sale on sale.invno=salesreturndetail.creditno) left join product on product.pno1=salesreturndetail.pno1 where sale.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and (salesreturndetail.status='F')"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Transfer-out returns are dated by the matching transferout invoice date, through
        ' creditno = invno.
        orderstring = "select sum(toutreturndetail.quantity * toutreturndetail.rate1) as temp from  (toutreturndetail left join transferout on toutreturndetail.creditno = transferout.invno)left join product on product.pno1=toutreturndetail.pno1 where transferout.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and toutreturndetail.status='F' "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            ptotal = ptotal + tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' From here on, each total is subtracted from tper1, so tper1 ends as the negative of all
        ' outward value.
        orderstring = "select sum(holddetail.quantity * holddetail.rate) as temp from  (holddetail left join hold on hold.invno=holddetail.invno)left join product on product.pno1=holddetail.pno1 where hold.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Sale value uses saledetail.rate; the table names are upper-cased here, which Jet SQL
        ' treats the same.
        orderstring = "select sum(saledetail.quantity * saledetail.rate) as temp from  (saledetail LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PRODUCT ON PRODUCT.PNO1=SALEDETAIL.PNO1  where SALE.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' The columns quantity, rate and postinginreport are unqualified here, so they must be
        ' unique across the joined tables or the query fails and contributes nothing.
        orderstring = "select sum(quantity*rate) as temp from  (sampledetail LEFT JOIN sample ON sample.INVNO=sampleDETAIL.INVNO)LEFT JOIN PRODUCT ON PRODUCT.PNO1=sampleDETAIL.PNO1  where sample.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "#  and postinginreport=true"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Transfer-out lines count only when the header is flagged postinginreport, which matches
        ' the transferin filter above.
        orderstring = "select sum(transferoutdetail.quantity * transferoutdetail.rate) as temp from  (transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)left join product on product.pno1=transferoutdetail.pno1 where transferout.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and transferout.postinginreport=true"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Debit lines use rate1 and status 'F', which mirrors the credit query on the inward side.
        orderstring = "select sum(debitdetail.quantity * debitdetail.rate1) as temp from(debitdetail left join debit on debitdetail.creditno =debit.creditno)left join product on product.pno1=debitdetail.pno1 where debit.creditdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# and (debitdetail.status='F') "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Breakage value is subtracted into tper1 along with the other outward totals.
        orderstring = "select sum(breakagedetail.quantity * breakagedetail.rate) as temp from  (breakagedetail left join breakage on breakagedetail.invno=breakage.invno)left join product on product.pno1=breakagedetail.pno1 where breakage.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Shortage value is subtracted into tper1 as well.
        orderstring = "select sum(shortagedetail.quantity * shortagedetail.rate) as temp from  (shortagedetail left join shortage on shortage.invno=shortagedetail.invno)left join product on product.pno1=shortagedetail.pno1 where shortage.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "#"
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' Replacement-out value is subtracted into tper1 here.
        orderstring = "select sum(replaceoutdetail.quantity * replaceoutdetail.rate) as temp from  (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)left join product on replaceoutdetail.pno1=product.pno1 where replaceout.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
        ' As with challan, only quantity minus convqty is valued, here at packdetail.rate.
        orderstring = "select sum((packdetail.quantity - packdetail.convqty)* packdetail.rate) as temp from  (packdetail left join pack on packdetail.invno=pack.invno)left join product on product.pno1=packdetail.pno1 where pack.invdate between #" & Mid(cdtt, 4, 2) & "-" & Mid(cdtt, 1, 2) & "-" & Mid(cdtt, 7, 4) & "# and #" & Mid(xdtt2, 4, 2) & "-" & Mid(xdtt2, 1, 2) & "-" & Mid(xdtt2, 7, 4) & "# "
        tests = Nothing
        tests = New ADODB.Recordset
        tests.Open(orderstring, xOpenedCon, 3)
        If IsDBNull(tests("Temp").Value) = True Then
        Else
            tper1 = tper1 - tests("Temp").Value
        End If
        ' This recordset is the last one opened and is still open when the result is chosen; it is
        ' closed after the branch.
        If Opy = 2 Then
            ReturnOpeningStockValueTotal_p = ptotal
        ElseIf Opy = 3 Then
            ' Because tper1 built up as a negative, Opy 3 returns the outward value with a minus
            ' sign. For example, outward totals of 300 return -300.
            ReturnOpeningStockValueTotal_p = tper1
        Else
            ' Multiplication binds first, so this is tper + ptotal - (-tper1). For example,
            ' opening 1000, inward 500 and tper1 = -300 give 1000 + 500 - 300 = 1200.
            tper = tper + ptotal - tper1 * -1
            ReturnOpeningStockValueTotal_p = tper
            ' Only this branch closes the connection, whether it came from constring or from Con.
            ' Opy 2 and 3 return with it still open.
            xOpenedCon.Close()
        End If
        ' The final recordset is closed after the return value is set, so cleanup runs on every
        ' branch.
        If IsNothing(tests) = False Then
            If tests.State = 1 Then
                tests.Close()
            End If
            tests = Nothing
        End If
    End Function
End Class
