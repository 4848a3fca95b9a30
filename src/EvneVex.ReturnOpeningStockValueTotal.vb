' Computes a money value of stock by summing quantity times rate across many movement tables for a
' date range, using ADO. The single function opens its own connection from the given string. It
' runs one aggregate query per table through a reused recordset. Inward totals are added into one
' running sum, and outward totals are subtracted into another. An optional flag decides whether
' the opening stock value is included, or whether only the inward or only the outward sum is
' returned. The connection is closed before each of the four returns, and a reversed date range
' exits before any movement query runs.
Partial Public Class EvneVex
    ''' <summary>
    ''' Opy selects the result. 1 returns the opening stock value plus the net movement. 2 returns
    ''' only the inward total. 3 returns only the outward total, as a negative number. 0 or any
    ''' other value returns the net movement without the opening value. No As clause is given, so
    ''' the caller receives an Object holding a Double. cdtt1 and cdtt2 are the inclusive bounds
    ''' used by every BETWEEN filter.
    ''' </summary>
    Public Function ReturnOpeningStockValueTotal(ByVal constring As String, ByVal cdtt1 As Date, ByVal cdtt2 As Date, Optional ByVal Opy As Integer = 0)
        ' A runtime error, such as a failed connection or a bad query, is not raised to the
        ' caller. Execution moves on to the next statement, so the returned figure can lack the
        ' contribution of a failed step with no sign of it.
        On Error Resume Next
        Dim clserror As New clsPmsErrorLog
        Dim payconob As New ADODB.Connection
        payconob.Open(constring)
        Dim rditdebbal As New ADODB.Recordset
        ' rditdebbaltot holds the opening value and later the combined result. mtotdb1 collects
        ' inward movements. mtotcr1 collects outward movements by subtraction, so it is zero or
        ' negative when the source sums are positive.
        Dim rditdebbaltot As Double
        Dim mtotdb1 As Double
        Dim mtotcr1 As Double
        Dim dt As Date
        Dim dt2 As Date
        dt2 = cdtt2
        dt = cdtt1
        rditdebbaltot = 0.0
        mtotdb1 = 0.0
        mtotcr1 = 0.0
        ' Only Opy = 1 reads the opening stock. For every other value rditdebbaltot stays 0 and
        ' adds nothing at the end.
        If Opy = 1 Then
            rditdebbal = Nothing
            rditdebbal = New ADODB.Recordset
            With rditdebbal
                ' The opening query has no date filter, so it values the whole opening table at
                ' purchase rate. The IN subquery keeps only rows whose product number is still
                ' present in product.
                .Open("select sum(quantity*purchaserate) as temp from  prodstockopening where pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
                ' SUM returns NULL when no rows match, so the empty Then branch leaves the total
                ' unchanged, which treats an empty result as zero. Otherwise Format rounds to two
                ' decimals and yields a string, which VB converts back to Double when adding. For
                ' example, 1234.5678 becomes "1234.57" and adds 1234.57.
                If IsDBNull(.Fields("Temp").Value) Then
                Else : rditdebbaltot = rditdebbaltot + Format(.Fields("Temp").Value, "#########0.00")
                End If
            End With
            ' State 1 is adStateOpen. The recordset is closed and released here because the same
            ' variable is reused for each following query.
            If Not IsNothing(rditdebbal) Then
                If rditdebbal.State = 1 Then rditdebbal.Close()
                rditdebbal = Nothing
            End If
        End If
        ' A start date later than the end date skips every movement query. The result is then the
        ' opening value when Opy = 1, or 0 otherwise, whatever the requested mode.
        If dt2 < dt Then
            If payconob.State = 1 Then payconob.Close()
            Return rditdebbaltot
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Each date is turned into text by implicit conversion under the current culture. Mid
            ' then takes characters 4-5, 1-2 and 7-10, so a dd/mm/yyyy string is rearranged into
            ' mm-dd-yyyy inside # date delimiters. A short date format with another layout or
            ' one-digit parts would produce a different literal. Purchase lines in the range are
            ' valued at purchase rate as inward stock.
            .Open("select sum(qtybilled*purchaserate) as temp from  purchasedetail where sno in (select purchase.sno from  purchase where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Credit note lines count as inward only when their header is in range and posted in
            ' account, and the line status is 'F'. Both conditions must hold.
            .Open("select sum(quantity*rate1) as temp from  creditdetail where (creditno in (select credit.creditno from  credit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "# and postinginaccount = true) and (status='F' and pno1 in (select product.pno1 from  product )))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Transfer-in lines count only when the header falls in the range and has
            ' postinginreport set.
            .Open("select sum(qtybilled*purchaserate) as temp from  transferindetail where sno in (select transferin.sno from  transferin where ((sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            .Open("select sum(quantity*rate) as temp from  surplusdetail where invno in (select surplus.invno from  surplus where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            ' The extra # in this mask does not change the value, because only the 0.00 part fixes
            ' the two decimals.
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Replace-in lines need status 'F' but, unlike credit notes, have no posting flag.
            .Open("select sum(quantity*rate1) as temp from  replaceindetail where (creditno in (select replacein.creditno from  replacein where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product)))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            .Open("select sum(quantity*rate) as temp from  releasedetail where invno in (select release.invno from  release where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Only the unconverted part of each challan line is valued. For example, 10 billed
            ' with 4 converted at rate 5 contributes (10 - 4) * 5 = 30.
            .Open("select sum((qtybilled-convqty)*purchaserate) as temp from  challandetail where sno in (select challan.sno from  challan where sdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Sales return lines are matched by creditno against sale invoice numbers whose
            ' invoice date is in range, with status 'F', and are added as inward stock.
            .Open("select sum(quantity*rate1) as temp from  salesreturndetail where (creditno in (select sale.invno from  sale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' These return lines are matched by creditno against transfer-out invoice numbers
            ' dated in range, with status 'F', and are added as inward stock.
            .Open("select sum(quantity*rate1) as temp from  toutreturndetail where (creditno in (select transferout.invno from  transferout where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotdb1 = mtotdb1 + Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' From here on each total is subtracted into mtotcr1 as outward stock, starting with
            ' hold lines.
            .Open("select sum(quantity*rate) as temp from  holddetail where invno in (select hold.invno from  hold where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            .Open("select sum(quantity*rate) as temp from  saledetail where invno in (select sale.invno from  sale where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Sample lines count only when the sample header is in range and has postinginreport
            ' set.
            .Open("select sum(quantity*rate) as temp from  sampledetail where invno in (select sample.invno from  sample where ((invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Transfer-out lines need the same postinginreport flag as transfer-in lines.
            .Open("select sum(quantity*rate) as temp from  transferoutdetail where invno in (select transferout.invno from  transferout where ((invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and postinginreport=true) and pno1 in (select product.pno1 from  product ))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Debit note lines need status 'F' but, unlike credit notes, are not filtered on a
            ' posting flag.
            .Open("select sum(quantity*rate1) as temp from  debitdetail where (creditno in (select debit.creditno from  debit where creditdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and (status='F' and pno1 in (select product.pno1 from  product )))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' Breakage lines are filtered only by date and product, with no posting or status
            ' flag.
            .Open("select sum(quantity*rate) as temp from  breakagedetail where invno in (select breakage.invno from  breakage where ((invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#)) and pno1 in (select product.pno1 from  product))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "##########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            .Open("select sum(quantity*rate) as temp from  shortagedetail where invno in (select shortage.invno from  shortage where ((invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#)) and pno1 in (select product.pno1 from  product ))", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            .Open("select sum(quantity*rate) as temp from  replaceoutdetail where invno in (select replaceout.invno from  replaceout where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product)", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        If Not IsNothing(rditdebbal) Then
            If rditdebbal.State = 1 Then rditdebbal.Close()
            rditdebbal = Nothing
        End If
        rditdebbal = Nothing
        rditdebbal = New ADODB.Recordset
        With rditdebbal
            ' As with challans, only the unconverted quantity of each pack line is subtracted. For
            ' example, 8 packed with 3 converted at rate 2 removes (8 - 3) * 2 = 10.
            .Open("select sum((quantity-convqty)*rate) as temp from  packdetail where invno in (select pack.invno from  pack where invdate between #" & Mid(dt, 4, 2) & "-" & Mid(dt, 1, 2) & "-" & Mid(dt, 7, 4) & "# and #" & Mid(dt2, 4, 2) & "-" & Mid(dt2, 1, 2) & "-" & Mid(dt2, 7, 4) & "#) and pno1 in (select product.pno1 from  product )", payconob, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(.Fields("Temp").Value) Then
            Else : mtotcr1 = mtotcr1 - Format(.Fields("Temp").Value, "#########0.00")
            End If
        End With
        ' Modes 2 and 3 return a single side of the movement and never include the opening value,
        ' even though the opening query ran only for mode 1.
        If Opy = 2 Then
            If payconob.State = 1 Then payconob.Close()
            Return mtotdb1
        ElseIf Opy = 3 Then
            If payconob.State = 1 Then payconob.Close()
            Return mtotcr1
        Else
            ' mtotcr1 is already negative, so subtracting mtotcr1 * -1 takes away the outward
            ' amount. For example, opening 1000, inward 500 and outward 300 give mtotcr1 = -300
            ' and 1000 + 500 - 300 = 1200. With Opy 0 the opening part is 0, so the same data
            ' returns 200.
            rditdebbaltot = rditdebbaltot + mtotdb1 - (mtotcr1 * -1)
            If payconob.State = 1 Then payconob.Close()
            Return rditdebbaltot
        End If
    End Function
End Class
