' Works out a product's opening stock for a given date. It takes the quantity recorded as opening
' stock and then applies every stock movement dated from the day before the company's year start
' up to the day before the requested date. Inward movements are added and outward movements are
' subtracted. Everything runs through one ADODB connection and one recordset, which is reused for
' each query in turn: each query is opened, its single sum is read, and it is closed before the
' next query is built.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' pco is the product number matched against pno1 in every query, and cdtt is the date whose
    ''' opening balance is wanted. No return type is declared, so with Option Strict Off the
    ''' function returns Object holding the Double total.
    ''' </summary>
    Public Function ReturnOpeningStockBilled_g08022018(ByVal constring As String, ByVal pco As Long, ByVal cdtt As Date)
        ' With this in force, a statement that fails is skipped and execution carries on with the
        ' next statement instead of raising an error to the caller.
        On Error Resume Next

        Dim con3 As ADODB.Connection
        Dim rs3 As ADODB.Recordset
        Dim uptodt As Date
        Dim strsql1 As String
        Dim strsql2 As String
        Dim strsql4 As String
        Dim prodopbal As Double
        Dim sdt2, tdt2 As String
        Dim strsql7 As String
        Dim Rsyear As Recordset
        con3 = New ADODB.Connection
        con3.Open(constring)


        rs3 = New ADODB.Recordset
        ' The balance is taken at the end of the previous day, so movements dated cdtt itself are
        ' left out.
        uptodt = DateAdd(DateInterval.Day, -1, cdtt)
        Dim Stryear As String
        Dim fyear As Date
        Rsyear = New ADODB.Recordset
        Stryear = "SELECT yearfrom, yearto,prefix From company"
        ' yearfrom is read from the first row the company query returns; the yearto and prefix
        ' columns are fetched but not used.
        Rsyear.Open(Stryear, con3, ADODB.CursorTypeEnum.adOpenStatic)
        ' The window starts one day before yearfrom. For example, with yearfrom 1 April and cdtt
        ' 15 April, fyear is 31 March, uptodt is 14 April, and the queries cover 31 March to 14
        ' April.
        fyear = DateAdd(DateInterval.Day, -1, CDate(Rsyear.Fields("yearfrom").Value))
        ' The dates are formatted as month/day/year because the queries place them inside #
        ' delimiters as date literals. BETWEEN makes both ends of the window inclusive.
        sdt2 = Format(fyear, "MM/dd/yyyy")
        tdt2 = Format(uptodt, "MM/dd/yyyy")
        ' Str puts a leading space before a non-negative number, so Str(123) gives " 123". LTrim
        ' removes that space before the number is put into the SQL. This opening quantity is
        ' summed with no date filter.
        strsql7 = "select sum(quantity) as temp from  prodstockopening where pno1 = " & LTrim(Str(pco)) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        prodopbal = 0
        ' SUM over no matching rows gives NULL. The IsDBNull test leaves the total unchanged in
        ' that case instead of adding a null, and the same guard is repeated after every query
        ' below.
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        ' When the requested date is still before the window start, no movements can fall inside
        ' it. The opening quantity is returned on its own after the recordset and the connection
        ' are closed.
        If uptodt < fyear Then
            rs3.Close()
            If con3.State = 1 Then con3.Close()
            ReturnOpeningStockBilled_g08022018 = prodopbal
            Exit Function
        End If


        rs3.Close()
        'purchase
        strsql7 = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  purchasedetail left join purchase on purchase.sno=purchasedetail.sno where sdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'creditnote
        strsql7 = "select sum(quantity) as temp,'1' as qtype from  creditdetail left join credit on credit.creditno=creditdetail.creditno where creditdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'transferin
        strsql7 = "select sum(qtybilled+qtyrepl) as temp,'1' as qtype from  transferindetail left join transferin on transferin.sno= transferindetail.sno where sdate between # " & sdt2 & "# and # " & tdt2 & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'hold
        strsql7 = "select sum(quantity) as temp,'2' as qtype from  holddetail left join hold on hold.invno=holddetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'Surplus
        strsql7 = "select sum(quantity) as temp,'1' as qtype from  surplusdetail left join surplus on surplus.invno=surplusdetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'sale
        strsql7 = "select sum(quantity+repqty) as temp,'2' as qtype from  saledetail left join sale on sale.invno=saledetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'sample
        strsql7 = "select sum(quantity+freequantity+repqty) as temp,'2' as qtype from  sampledetail left join sample on sample.invno=sampledetail.invno  where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'transferout
        strsql7 = "select sum(quantity+repqty) as temp,'2' as qtype from  transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and postinginreport=true and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'debitnote
        strsql7 = "select sum(quantity) as temp,'2' as qtype from  debitdetail left join debit on debit.creditno=debitdetail.creditno  where creditdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'breakage
        strsql7 = "select sum(quantity) as temp,'2' as qtype from  breakagedetail left join breakage on breakage.invno=breakagedetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'shortage
        strsql7 = "select sum(quantity) as temp,'2' as qtype from  shortagedetail left join shortage on shortage.invno=shortagedetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'replacement in
        strsql7 = "select sum(quantity) as temp,'1' as qtype from  replaceindetail left join replacein on replacein.creditno=replaceindetail.creditno where creditdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'replacement out
        strsql7 = "select sum(quantity) as temp,'2' as qtype from  replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'release
        strsql7 = "select sum(quantity) as temp ,'1' as qtype from  releasedetail left join release on release.invno=releasedetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'pack
        strsql7 = "select sum(quantity+repqty) as temp,'2' as qtype from  packdetail left join pack on pack.invno=packdetail.invno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'challan
        strsql7 = "select sum(qtybilled-convqty) as temp,'1' as qtype from  challandetail left join challan on challan.sno=challandetail.sno where sdate between # " & sdt2 & "# and # " & tdt2 & "#  and pno1 = " & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'salesreturn
        strsql7 = "select sum(quantity) as temp ,'1' as qtype from  salesreturndetail left join sale on sale.invno=salesreturndetail.creditno  where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql7, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'toutretrurn
        strsql1 = "select sum(quantity) as temp ,'1' as qtype from  toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno where invdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql1, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal + rs3.Fields("temp").Value
        End If
        rs3.Close()
        'purchaseretrurn
        strsql2 = "select sum(quantity) as temp ,'2' as qtype from  PurReturnDetail left join purchase on purchase.sno=PurReturnDetail.creditno where sdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql2, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        'tinretrurn
        strsql4 = "select sum(quantity) as temp ,'2' as qtype from  TinReturnDetail left join transferin on transferin.sno=TinReturnDetail.creditno where sdate between # " & sdt2 & "# and # " & tdt2 & "#  and status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ""
        rs3.Open(strsql4, con3, ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rs3.Fields("temp").Value) Then
        Else
            prodopbal = prodopbal - rs3.Fields("temp").Value
        End If
        rs3.Close()
        ' A State of 1 means the connection is open, so it is closed only in that case.
        If con3.State = 1 Then con3.Close()
        ' The result is the opening quantity plus the inward totals minus the outward totals. It
        ' can be negative if more stock went out than came in.
        ReturnOpeningStockBilled_g08022018 = prodopbal
    End Function
End Class
