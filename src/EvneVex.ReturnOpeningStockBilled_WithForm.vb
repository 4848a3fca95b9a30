' Computes one product's opening stock quantity as of a given date, using a single ADODB
' connection opened from the passed connection string. It starts from the product's recorded
' opening quantity in prodstockopening. It then runs one summing query per document type over the
' span from the day before the company's year start to the day before the given date. Each query
' adds inward movements and subtracts outward ones. One recordset is reused, so each Open must be
' matched by a Close before the next query opens it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns the total as a Double boxed in Object. pco is matched against pno1 in every query,
    ''' and cdtt is the date whose opening stock is wanted, so movements dated on cdtt itself are
    ''' not counted.
    ''' </summary>
    Function ReturnOpeningStockBilled(ByVal constring As Object, ByVal myform As Object, ByVal pco As Long, ByVal cdtt As Date) As Object
        ' Any runtime error is ignored and execution carries on with the next statement, so the
        ' method still reaches its return with whatever total has built up.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog

        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)

        Dim aq, bi, bj, bk As String
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset
        Dim astockopvalue As Double
        Dim fromdate, todate As String
        Dim dtt As Date

        Dim company As ADODB.Recordset
        company = New ADODB.Recordset
        ' Ending the range one day before cdtt makes the result the stock at the start of cdtt
        ' rather than at its close.
        Dim cdt As Date = cdtt.AddDays(-1)
        aq = "SELECT yearfrom, yearto,prefix From company"
        ' Cursor type 3 is a static cursor; yearfrom is taken from the first row the query
        ' returns.
        company.Open(aq, cn, 3)

        ' Moving the start back one day makes every BETWEEN range below also include the day just
        ' before yearfrom.
        dtt = CDate(company.Fields("yearfrom").Value).AddDays(-1)
        ' The MM/dd/yyyy text is placed inside # delimiters in each query, which is the
        ' date-literal form the SQL strings are built around.
        fromdate = Format(dtt, "MM/dd/yyyy")

        todate = Format(cdt, "MM/dd/yyyy")
        '----------------CODE TO FIND OPENING STOCK OF BILLED
        aq = "select sum(quantity) as temp from  prodstockopening where pno1 = " & LTrim(Str(pco))
        ' Str puts a leading space before a non-negative number, which the trim removes. SUM over
        ' no matching rows gives NULL, and the IsDBNull branch then leaves the total unchanged, so
        ' a missing movement counts as zero.
        rs.Open(aq, cn, 3)
        astockopvalue = 0
        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If

        ' cdt is earlier than dtt exactly when cdtt is earlier than yearfrom, so no movement can
        ' fall in the period and the opening quantity alone is returned. When cdtt equals
        ' yearfrom, the range shrinks to the single day before yearfrom.
        If (cdt < dtt) Then
            ReturnOpeningStockBilled = astockopvalue
            rs.Close()
            company.Close()
            cn.Close()
            Exit Function
        End If


        rs.Close()
        ' Inward documents add to the total and outward ones subtract. The qtype literal in each
        ' query, 1 or 2, matches the sign applied in the assignment that follows the query.
        aq = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  purchasedetail left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))

        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()
        ' Credit-style documents count only when status is 'F'; the debit, replace-in and return
        ' queries below apply the same filter.
        aq = "select sum(quantity) as temp,'1' as qtype from  creditdetail left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)
        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' Transfer-ins count only when postinginreport is true; the sample and transfer-out
        ' queries apply the same filter.
        aq = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  transferindetail left join transferin on transferin.sno= transferindetail.sno where sdate between # " & fromdate & "# and # " & todate & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'2' as qtype from  holddetail left join hold on hold.invno=holddetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'1' as qtype from  surplusdetail left join surplus on surplus.invno=surplusdetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' Replacement quantity is added to the sold quantity, so both reduce stock.
        aq = "select sum(quantity+repqty) as temp,'2' as qtype from  saledetail left join sale on sale.invno=saledetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' Samples subtract quantity, free quantity and replacement quantity together.
        aq = "select sum(quantity+freequantity+repqty) as temp,'2' as qtype from  sampledetail left join sample on sample.invno=sampledetail.invno  where invdate between # " & fromdate & "# and # " & todate & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity+repqty) as temp,'2' as qtype from  transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'2' as qtype from  debitdetail left join debit on debit.creditno=debitdetail.creditno  where creditdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'2' as qtype from  breakagedetail left join breakage on breakage.invno=breakagedetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'2' as qtype from  shortagedetail left join shortage on shortage.invno=shortagedetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'1' as qtype from  replaceindetail left join replacein on replacein.creditno=replaceindetail.creditno where creditdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)
        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp,'2' as qtype from  replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity) as temp ,'1' as qtype from  releasedetail left join release on release.invno=releasedetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        aq = "select sum(quantity+repqty) as temp,'2' as qtype from  packdetail left join pack on pack.invno=packdetail.invno where invdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' Challan quantity is reduced by convqty before it is added to the total.
        aq = "select sum(qtybilled-convqty) as temp,'1' as qtype from  challandetail left join challan on challan.sno=challandetail.sno where sdate between # " & fromdate & "# and # " & todate & "#  and pno1 = " & RTrim(LTrim(Str(pco)))


        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' Sales-return lines are joined to sale through creditno, so they are dated by the sale
        ' header's invdate.
        aq = "select sum(quantity) as temp ,'1' as qtype from  salesreturndetail left join sale on sale.invno=salesreturndetail.creditno  where invdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(aq, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        bi = "select sum(quantity) as temp ,'1' as qtype from  toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno where invdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(bi, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue + (rs.Fields("temp").Value)

        End If
        rs.Close()

        bj = "select sum(quantity) as temp ,'2' as qtype from  PurReturnDetail left join purchase on purchase.sno=PurReturnDetail.creditno where sdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(bj, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            ' Worked example: an opening quantity of 100, purchases of 40, sales of 25 and a
            ' purchase return of 5 give 100 + 40 - 25 - 5 = 110.
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        bk = "select sum(quantity) as temp ,'2' as qtype from  TinReturnDetail left join transferin on transferin.sno=TinReturnDetail.creditno where sdate between # " & fromdate & "# and # " & todate & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco)))
        rs.Open(bk, cn, 3)

        If (IsDBNull(rs.Fields("temp").Value) = True) Then
        Else
            astockopvalue = astockopvalue - (rs.Fields("temp").Value)

        End If
        rs.Close()

        ' State 1 is the open state, so Close is called only on a connection that is actually
        ' open.
        If (cn.State = 1) Then
            cn.Close()
        End If
        ' The running total is returned, including any negative result when outward movements
        ' exceed the opening stock plus inward movements.
        ReturnOpeningStockBilled = (astockopvalue)
    End Function

End Class
