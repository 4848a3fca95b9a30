' Builds a salesman-wise product ledger. It settles a date range, then takes salesmen and report
' options from one selection dialog and invoice and rate options from a second. From these it
' composes one product query and one rate column name, records all the settings in a new
' DispRecord row, and calls ProductLedgerBySalesMan_Time_Original once for each selected salesman.
' The opening connection serves both dialogs and the salesman lookup. The module-level dates
' cdt1/cdt2 and the result collection retval11 are shared with the rest of the class. With On
' Error Resume Next, a failing statement never stops the run; only the explicit Exit Function
' branches end it early.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' cddt1, cddt2 and DispStack are passed ByVal, so assigning them here never changes the
    ''' caller's variables. The updated stack counter reaches the caller only through the returned
    ''' collection.
    ''' </summary>
    Public Function ProductLedgerBySalesMan_Time_Main_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Errors are swallowed from here on. A failed query, a missing grid cell or a bad
        ' conversion leaves the affected variable at its previous value and execution continues
        ' with the next statement.
        On Error Resume Next
        Dim errQuery As New clsPmsErrorLog

        Dim mcnt As String
        Dim mc As String

        Dim cn As New ADODB.Connection
        ' One connection is used for the company lookup, both option dialogs and the salesman
        ' recordset, and it is closed before the function returns normally.
        cn.Open(constring)
        ' The host form is late-bound through Object, so these grid and label members are resolved
        ' at run time. Clearing them empties any previous report before a new one is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        Dim pc As String
        Dim a As Integer
        Dim Rs As New ADODB.Recordset
        ' cdt1 and cdt2 are not declared in this method, so they are shared with other members of
        ' the class. They become the working range for everything below.
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the first row of the company table supplies default
        ' year bounds and the date dialog is always shown.
        If UseReportDateUniv = False Then


            Dim rs11 As ADODB.Recordset
            Dim Dt1 As Date
            Dim dt2 As Date
            Dim q As String

            rs11 = New ADODB.Recordset
            q = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(q, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' The midnight comparison catches an unassigned Date: a time-only CDate carries the
            ' date 1/1/0001, the same as a Date's default value. In that case the company year
            ' bounds replace both dates.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rs11("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs11("yearto").Value)
                cdt1.AddDays(1)
                Dt1 = CDate(rs11("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs11.Close()

            ' A return value of 5 from the date dialog ends the report without building anything.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else

            ' In this branch the date dialog appears only when either date is still unset.
            ' Otherwise the dates passed in are used as they are.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim d1 As String
        Dim d2 As String
        ' d1 and d2 are month-first strings placed between # delimiters in the order queries and
        ' stored in DispRecord for the per-salesman call.
        d1 = Format(cdt1, "MM/dd/yyyy")
        d2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function


        Dim CJ As String
        Dim q2 As String

        Dim TitleStr1 As String
        Dim Title1 As String
        Dim TitleGrid1 As String
        Dim TitleForm1 As String

        ' The first dialog lists parties with accounttype 30 and status Continue. The paired
        ' strings hold one comma-separated entry per column, for example "3000,2000" for the name
        ' and pcode columns.
        q2 = "select party.pname as pname, party.pcode as pcode  from party where accounttype = 30 and status='Continue' order by Pname"
        Title1 = "Sales Man, Pcode"
        TitleGrid1 = "3000,2000"
        TitleForm1 = "1,1"

        TitleStr1 = "Challan Before Satelment,|SL|Challan After Satelment"
        Dim Title2 As String
        Dim TitleGrid2 As String
        Dim TitleForm2 As String
        Dim TitleStr2 As String

        TitleStr2 = "Report Type"
        Title2 = "3000"
        TitleGrid2 = "1"

        Dim Title9 As String
        Dim TitleStr9 As String
        Dim Title10 As String
        Dim TitleGrid9 As String
        Dim TitleForm9 As String


        Dim Title12 As String
        Dim TitleStr12 As String
        Dim Title15 As String
        Dim TitleGrid12 As String
        Dim TitleForm12 As String

        Title9 = "Market Lift"
        Title10 = "Select Type"
        TitleStr9 = "|SL|Use Case"
        TitleGrid9 = "3000"
        TitleForm9 = "1"


        Dim q22 As String

        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        q22 = "select Salesman Wise Challan Report"
        ' After this call, the code reads the user's choices from SK_FrmCusparty's grids and check
        ' boxes. Column 1 holds the tick value 1 in each grid, and column 3 of grid 1 holds the
        ' party code.
        Call Sk_LoadCusparty(q2, 0, Title1, TitleGrid1, TitleForm1, 2, cn, 0, "", "Use Ready Stock", TitleStr1, 1, TitleStr2, Title2, TitleGrid2, 2, cn, Title9, 1, Title10, TitleGrid9, TitleForm9, 1, cn, TitleStr9, 1, Title10, TitleGrid9, TitleForm9, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, q22, "", "", False)


        ' A ticked reject box cancels the report at this point.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim cntr9 As Integer
        Dim j12 As Object

        cntr9 = 0


        ' A single row means the salesman grid holds only its header, so there is nothing to
        ' report.
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            Exit Function
        End If
        ' pc collects the codes of the ticked rows as a comma-separated list that is pasted into
        ' SQL IN (...) clauses. For example, ticked codes 12 and 15 give "12,15".
        For j12 = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j12, 1) = 1 Then


                If pc = "" Then
                    pc = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j12, 3)
                Else
                    pc = pc & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j12, 3)
                End If
                a = a + 1
                cntr9 = cntr9 + 1
            End If
        Next


        ' If no row is ticked, every listed salesman is included instead.
        If cntr9 = 0 Then


            For j12 = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1


                If pc = "" Then
                    pc = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j12, 3)
                Else
                    pc = pc & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j12, 3)
                End If
                a = a + 1
            Next
        End If
        If pc = "" Then
            Exit Function
        End If

        ' cntr1 ends as 1 only when row 1 of the report-type grid is ticked; in every other case
        ' it stays 0. Together with cntr_25 it decides whether the product list is drawn from
        ' orders.
        Dim cntr1 As Integer
        cntr1 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            cntr1 = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then cntr1 = 0
        End If

        ' cntr3 mirrors row 1 of grid 4 and cntr2 mirrors row 1 of grid 3. These flags, with
        ' cntr_25 from Check1, are passed unchanged to every per-salesman call.
        Dim cntr2 As Integer
        Dim cntr3 As Integer
        cntr2 = 0
        cntr3 = 1
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            cntr3 = 1
        Else
            cntr3 = 0
        End If

        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then cntr2 = 1

        Dim cntr_25 As Integer
        cntr_25 = 0
        If SK_FrmCusparty.Check1.Checked = True Then cntr_25 = 1

        ' All first-dialog values are read before the form closes. The same form is filled again
        ' by the second dialog, and its grids are read after that.
        SK_FrmCusparty.Close()


        Dim rtcall As String
        Dim o As String
        Dim ty As String
        Dim qq As String
        Dim ik As Integer
        Dim Prate9 As String
        ' The returned string chooses between two paths. An empty string leads to a second dialog
        ' and date-filtered sale and transfer queries. Any other value leads to a query over the
        ' invoice numbers held in the temp table.
        rtcall = SK_SalesmanBillsToTemp(pc, cdt1, cdt2, constring, 0, 0)

        Prate9 = "PurchaseRate"
        If rtcall = "" Then

            q2 = "|SL|Sale, Transferout"
            TitleGrid1 = "2000"
            TitleForm1 = "1"
            Title1 = "Select Type"

            TitleStr9 = "|SL|PurchaseRate, SaleRate, Mrp, NetRate, TradeRate, InstRate"
            Title9 = "Rate Type"
            TitleGrid9 = "2000"
            TitleForm9 = "1"

            q22 = "Select Invoice Type"
            ' The second dialog's grid 1 rows 1 and 2 are read as Sale and Transferout, and grid 3
            ' rows 1 to 6 are read as rate choices.
            Call Sk_LoadCusparty(q2, 1, Title1, TitleGrid1, TitleForm1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, TitleStr9, 1, Title9, TitleGrid9, TitleForm9, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, q22, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If


            ' With Check1 ticked, qq and ty total quantity plus free, and value at the line rate,
            ' per product. They cover customer orders and company orders for the selected salesmen
            ' within d1 to d2.
            If cntr_25 = 1 Then

                qq = "SELECT DISTINCT (OrderIndetail.pno1) AS pnO1, product.pname AS prod, " _
                & "sum(OrderIndetail.quantity+OrderIndetail.free) AS qwe2, " _
                & "sum((OrderIndetail.quantity+OrderIndetail.free)* OrderIndetail.rate) AS qwe5, " _
                & "product.mrp as Msale, product.noofcase AS noofcase FROM (OrderIndetail LEFT JOIN OrderIn ON " _
                & "OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where " _
                & "OrderIn.salespersonno in (" & pc & ") and OrderIn.[date] between # " & d1 & "# and " _
                & "# " & d2 & "# group by OrderIndetail.pno1,product.pname,product.mrp,product.noofcase"


                ty = "select distinct(companyorderdetail.pno1) as pnO1,product.pname as prod," _
                & "sum(companyorderdetail.quantity+companyorderdetail.free) as qwe2, " _
                & "sum((companyorderdetail.quantity+companyorderdetail.free)*companyorderdetail.rate) as qwe5," _
                & "product.mrp as msale,product.noofcase as noofcase from (companyorder left join companyorderdetail on " _
                & "companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where " _
                & "companyorder.salespersonno in (" & pc & ") and companyorder.[date] between # " _
                & d1 & "# and # " & d2 & "# group by companyorderdetail.pno1,product.pname,product.mrp,product.noofcase"


            End If


            ' CJ totals quantity+freequantity+repqty and its value at the detail rate per product,
            ' for the selected salesmen's sales in the range. Each date literal is rebuilt from
            ' the Date's text using characters 4-5, 1-2 and 7-10, which turns a dd/MM/yyyy string
            ' into MM-dd-yyyy.
            CJ = "select saledetail.pno1 as pno1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe2," _
                  & "sum((quantity+freequantity+repqty) * saledetail.rate) AS qwe5,saledetail.mrp as MSale,Product.NoofCase " _
                  & "from (saledetail left join sale on saledetail.invno = sale.invno)left join Product on saledetail.pno1 = " _
                  & "product.pno1 where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#" _
                  & " and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and sale.salespersonno in (" & pc & ")) " _
                  & "group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "


            ' Title15 has the same columns and aliases as CJ, taken from transfer-out details, so
            ' the two can be joined with UNION.
            Title15 = "select transferoutdetail.pno1 as Pno1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe2," _
                  & "sum((quantity+freequantity+repqty) * transferoutdetail.rate) AS qwe5,transferoutdetail.mrp as MSale,Product.NoofCase " _
                  & "from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno)left join Product on transferoutdetail.pno1 = " _
                  & "product.pno1 where (invdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "#" _
                  & " and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "# and transferout.salespersonno in (" & pc & ")) " _
                  & "group by transferoutdetail.pno1,product.pname, transferoutdetail.mrp,noofcase "


            ' With neither Sale nor Transferout ticked, both sources are used and ik becomes 3.
            ' When cntr_25 is 1 and cntr1 is 0, the list instead holds only product numbers and
            ' names drawn from all four sources, with no date filter.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Or _
                (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then

                If cntr_25 = 1 And cntr1 = 0 Then
                    q2 = " select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail " _
                       & "left join OrderIn on " _
                       & "OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where " _
                       & "OrderIn.salespersonno in(" & pc & ") " _
                           & "  union select distinct(companyorderdetail.pno1), product.pname AS prod " _
                           & "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left " _
                           & "join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & pc & ") " _
                           & "  union select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on " _
                           & "sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno " _
                           & "in(" & pc & ") " _
                           & "  union select distinct(transferoutdetail.pno1), product.pname AS prod " _
                           & "from " _
                           & "(transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product " _
                           & "on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & pc & ")  order by prod,pno1"
                Else
                    ' The union is ordered by the Prod alias that both halves share.
                    q2 = CJ & " Union " & Title15 & "  order by Prod "
                End If
                ik = 3
            Else

                ' Row 1 is tested first, so ticking both Sale and Transferout gives ik = 1 (sales
                ' only). ik = 2 is reached only when row 1 is not ticked and row 2 is.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    If cntr_25 = 1 And cntr1 = 0 Then
                        q2 = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail " _
                           & "left join OrderIn on " _
                           & "OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where " _
                           & "OrderIn.salespersonno in(" & pc & ") " _
                               & "   union select distinct(companyorderdetail.pno1), product.pname AS prod " _
                               & "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left " _
                               & "join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & pc & ") " _
                               & "   union select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on " _
                               & "sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno " _
                               & "in(" & pc & ")    order by prod,pno1"
                    Else
                        q2 = CJ & " order by product.pname "
                    End If
                    ik = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        If cntr_25 = 1 And cntr1 = 0 Then
                            q2 = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail " _
                               & "left join OrderIn on " _
                               & "OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where " _
                               & "OrderIn.salespersonno in(" & pc & ") " _
                                   & "  union select distinct(companyorderdetail.pno1), product.pname AS prod " _
                                   & "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left " _
                                   & "join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & pc & ") " _
                                     & "  union select distinct(transferoutdetail.pno1), product.pname AS prod " _
                                     & "from " _
                                   & "(transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product " _
                                   & "on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & pc & ")  order by prod,pno1 "
                        Else
                            q2 = Title15 & "  order by product.pname "
                        End If
                        ik = 2
                    End If
                End If
            End If

            ' Each later ticked row overrides the earlier ones, so the last ticked rate wins. For
            ' example, rows 2 and 5 ticked give "traderate", and no ticks leave "PurchaseRate".
            Prate9 = "PurchaseRate"
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                Prate9 = "purchaserate+Excise"
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                Prate9 = "salerate"
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                Prate9 = "mrp"
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1) = 1 Then
                Prate9 = "netrate"
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(5, 1) = 1 Then
                Prate9 = "traderate"
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(6, 1) = 1 Then
                Prate9 = "instrate"
            End If
        Else
            ' On this path, the invoices are limited by the dstring values in the temp table
            ' rather than by a date condition. Prate9 stays "PurchaseRate" and ik stays 0.
            q2 = "select saledetail.pno1 as PNO1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe2," _
                & "sum((quantity+freequantity+repqty) * saledetail.rate) AS qwe5,saledetail.mrp as MSale,Product.NoofCase " _
                & "from saledetail left join Product on saledetail.pno1 = product.pno1 where invno in (select dstring from temp) " _
                & "group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "
        End If

        Dim r As Integer
        r = 0


        cddt1 = cdt1
        cddt2 = cdt2
        ' Rs re-reads the selected salesmen from party, and the loop below reuses pc for one code
        ' at a time.
        mcnt = "select party.pname,party.pcode from party where party.pcode in(" & pc & ")"
        Rs.Open(mcnt, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A new stack slot is filled with fixed positions 0 to 15. Position 0 holds a |-separated
        ' label, and the rest hold the form, the connection string, both date forms, the salesman
        ' list, the flags, the query, the rate column, rtcall and ik.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Road Challan|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = d1
        DispRecord(DispStack, 4) = d2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = pc
        DispRecord(DispStack, 8) = CStr(cntr1)
        DispRecord(DispStack, 9) = CStr(cntr2)
        DispRecord(DispStack, 10) = CStr(cntr_25)
        DispRecord(DispStack, 11) = q2
        DispRecord(DispStack, 12) = Prate9
        DispRecord(DispStack, 13) = rtcall
        DispRecord(DispStack, 14) = CStr(ik)
        DispRecord(DispStack, 15) = CStr(cntr3)
        ' With an empty recordset, MoveFirst raises an error that is skipped. EOF is then already
        ' true, so no per-salesman call is made.
        Rs.MoveFirst()


        Do While Not Rs.EOF

            ' The code is read before MoveNext, so each call receives the current row's pcode.
            ' Every call gets the same query, rate and flags, and only the salesman changes.
            pc = Rs("pcode").Value
            Rs.MoveNext()
            Call ProductLedgerBySalesMan_Time_Original(myform, constring, d1, d2, cdt1, cdt2, pc, cntr1, cntr2, cntr_25, q2, Prate9, rtcall, ik, cntr3, LoginOperator, RptMenuPath, RptLegend)
        Loop
        Rs.Close()


        ' retval11 is cleared and then filled with the updated stack counter and the record array.
        ' The function returns that shared collection, so a later run replaces its contents.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ProductLedgerBySalesMan_Time_Main_Original = retval11
        cn.Close()

    End Function


End Class
