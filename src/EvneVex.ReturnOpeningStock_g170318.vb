' Computes a product's stock quantity at the start of a given date. It takes the stored opening
' balance and adds the net of every stock movement from the financial year start up to the
' previous day. The method opens an ADODB connection, checks whether a processing table exists and
' reads the year start from the company table. It then builds one SQL query per movement kind,
' each returning a single total tagged with a direction. The queries are chained with UNION ALL
' and read in one pass: totals tagged '1' are added and totals tagged '2' are subtracted. Optional
' godown and batch arguments narrow every query in the same way.
Imports ADODB
Imports System.Data.SqlClient
Partial Public Class EvneVex


    ''' <summary>
    ''' pco is the product number matched against the pno1 columns, and cdtt is the date whose
    ''' opening stock is wanted. Gname, when not empty, limits every query to that godown. BATCH_NO,
    ''' when not empty, is placed verbatim inside an SQL IN list, so the caller must pass it already
    ''' formatted, for example 5,7 for numbers or quoted values for text. With no As clause the
    ''' result is an Object holding the Double total.
    ''' </summary>
    Public Function ReturnOpeningStock_g170318(ByVal pco As Long, ByVal cdtt As DateTime, ByVal constring As String, Optional ByVal Gname As String = "", Optional ByVal BATCH_NO As String = "")
        ' With this in force no error is raised: after a failing statement, execution continues
        ' with the following statement, so the function still reaches its end and returns whatever
        ' total it had built.
        On Error Resume Next
        Dim conn As New ADODB.Connection
        ' One SQL string per movement source. Each is a single SELECT producing the columns Type1
        ' and temp, so all of them can be chained with UNION ALL.
        Dim sampleSql, transferOutSql, debitSql, purReturnSql, tinReturnSql, breakageSql, shortageSql, replaceInSql, replaceOutSql, releaseSql, packSql, challanSql, salesReturnSql, toutReturnSql, packReturnSql As String
        Dim processOutSql As String
        Dim rs As New ADODB.Recordset
        Dim schemaRs As New ADODB.Recordset
        Dim companyRs As New ADODB.Recordset
        Dim transferInSql, holdSql, surplusSql, saleSql As String
        Dim purchaseSql As String
        Dim yearfrom, toDate As Date
        ' Set when the database has a table named PROCESSING. Only then are the two processing
        ' queries added, because a query naming a missing table would fail as a whole.
        Dim hasProcessing As Boolean
        Dim openingSql, creditSql As String
        ' Untyped, so it is an Object; it holds the final combined query text.
        Dim unionSql
        ' Doubles each apostrophe so the godown name stays inside its quoted SQL literal; for
        ' example A's Store becomes A''s Store.
        Gname = Replace(Gname, "'", "''")
        conn.Open(constring)
        ' Three forms of the same batch condition. The plain BATCHNO form is for the ordinary
        ' tables, and the forms qualified with processingindetail or processingoutdetail are for
        ' the processing queries, which join to the processing table. All three stay empty when no
        ' batch is given, so appending them adds nothing.
        Dim batchFilter, inBatchFilter, outBatchFilter
        Dim processInSql As String
        If BATCH_NO <> "" Then
            ' BATCH_NO is inserted as is; for example, BATCH_NO = 3,4 gives AND BATCHNO IN (3,4).
            batchFilter = " AND BATCHNO IN (" & BATCH_NO & ") "
            inBatchFilter = " AND processingindetail.BATCHNO IN (" & BATCH_NO & ") "
            outBatchFilter = " AND processingoutdetail.BATCHNO IN (" & BATCH_NO & ") "
        Else
            batchFilter = ""
            inBatchFilter = ""
            outBatchFilter = ""
        End If
        ' Scans the table list returned by the provider schema. The name is upper-cased so any
        ' casing of processing matches, and the loop stops at the first match.
        schemaRs = conn.OpenSchema(SchemaEnum.adSchemaTables)
        hasProcessing = False
        Do While schemaRs.EOF = False
            If schemaRs.Fields("TABLE_NAME").Value.ToString.ToUpper = "PROCESSING" Then hasProcessing = True : Exit Do
            schemaRs.MoveNext()
        Loop
        schemaRs.Close()
        ' Movements are counted only up to the day before cdtt, so the result is the stock at the
        ' start of cdtt rather than after that day's transactions.
        toDate = (cdtt).AddDays(-1)
        ' Cursor type 3 is a static cursor. Only the first company row is read, and its yearfrom
        ' value is where the movement window begins.
        companyRs.Open("SELECT yearfrom, yearto,prefix From company", conn, 3)
        yearfrom = companyRs.Fields("yearfrom").Value

        ' The stored opening balance is regular plus free quantity for the product, optionally
        ' limited to one godown and to the batch list.
        If Gname = "" Then
            openingSql = "select sum(quantity+quantityfree) as temp from prodstockopening where " _
                    & "pno1 = " & LTrim(Str(pco)) & batchFilter
        Else
            openingSql = "select sum(quantity+quantityfree) as temp from prodstockopening where " _
                    & "pno1 = " & LTrim(Str(pco)) & " And Godownname ='" & Gname & "'" & batchFilter
        End If
        rs.Open(openingSql, conn, 3)
        Dim Opening As Double
        Opening = 0
        ' SUM over no rows yields NULL, so a product with no opening record starts at 0 instead of
        ' failing on the addition.
        If IsDBNull(rs.Fields("Temp").Value) Then
        Else
            Opening = Opening + rs.Fields("Temp").Value
        End If
        rs.Close()
        ' When cdtt is on or before the year start, the window holds no movement days, so only the
        ' stored balance is returned. For example, cdtt equal to yearfrom makes toDate one day
        ' earlier and takes this exit.
        If toDate < yearfrom Then
            If conn.State = ObjectStateEnum.adStateOpen Then
                conn.Close()
            End If
            ReturnOpeningStock_g170318 = Opening
            Exit Function
        End If
        ' Without a godown, each query sums one movement kind for the product between yearfrom and
        ' toDate inclusive. The Type1 tag ('1' for stock coming in, '2' for stock going out) alone
        ' decides the sign in the final loop.
        If Gname = "" Then
            ' Mid on a Date works on its default text form, taking positions 1-2 as day, 4-5 as
            ' month and 7-10 as year, so dd/mm/yyyy text becomes the month-first literal
            ' #mm-dd-yyyy#. This depends on the current culture printing a two-digit day and month
            ' first; any other layout gives wrong or invalid dates. Str puts a leading space
            ' before a positive number, and the trims remove it, so 42 becomes 42 rather than "
            ' 42".
            purchaseSql = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on " _
                      & "purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Credit lines add stock only when the document status is 'F'.
            creditSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on " _
                      & "creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ")" & batchFilter
            ' Transfers in count only when postinginreport is true, the same flag that samples and
            ' transfers out must carry below.
            transferInSql = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on " _
                      & "transferindetail.sno = transferin.sno where (sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            ' Hold lines take stock out for the period, counting quantity plus free quantity.
            holdSql = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on " _
                      & "holddetail.invno = hold.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter
            ' Surplus entries bring stock in, counting quantity plus free quantity.
            surplusSql = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on " _
                      & "surplusdetail.invno = surplus.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Sales subtract the billed, free and replacement quantities together.
            saleSql = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                   & "-" & Mid(toDate, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Samples subtract like sales, but only those flagged for posting in reports.
            sampleSql = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on " _
                & "sampledetail.invno = sample.invno where (invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
       & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            transferOutSql = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on " _
                   & "transferoutdetail.invno = transferout.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            ' Debit notes subtract only when their status is 'F'.
            debitSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on " _
                   & "debitdetail.creditno = debit.creditno where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                  & "-" & Mid(toDate, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            ' Purchase returns are not dated by their own rows. Their creditno must name a
            ' purchase whose sdate lies in the window, so a return falls in the period of the
            ' purchase it refers to. Transfer-in, sales, transfer-out and pack returns follow the
            ' same pattern against their own parent tables.
            purReturnSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) &
        "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & batchFilter

            tinReturnSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & _
        "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & batchFilter

            ' Breakage lines reduce stock by quantity plus free quantity.
            breakageSql = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on " _
                      & "breakagedetail.invno = breakage.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Shortages subtract; the extra parentheses only group the date test with the product
            ' test before the batch filter is appended.
            shortageSql = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on " _
                    & "shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                    & "-" & Mid(toDate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            ' Replacements received add stock, counting only status 'F' documents.
            replaceInSql = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on " _
                   & "replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
       & "-" & Mid(toDate, 7, 4) & "#" & " and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & batchFilter

            ' Replacements sent out subtract stock.
            replaceOutSql = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on " _
                    & "replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Release entries add stock back, counting quantity plus free quantity.
            releaseSql = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                       & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter
            ' Packing subtracts quantity plus free plus replacement minus convqty, so converted
            ' units are not taken out. For example, 10 + 2 + 0 - 3 removes 9.
            packSql = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join " _
                 & "pack on packdetail.invno = pack.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Challans add billed plus free minus convqty; for example, 8 + 1 - 4 adds 5.
            challanSql = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from " _
                  & "challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & batchFilter

            ' Sales returns add stock back, but only against sales dated within the window.
            salesReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) &
        "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & batchFilter

            toutReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & batchFilter

            ' Pack returns add stock only when the parent pack is in the window and its convert
            ' flag is false.
            packReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & batchFilter
            '---processing
            processOutSql = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname " _
           & "where Processing.dateofprocessing between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & outBatchFilter
            ' Processing runs the opposite way to its table names. Output lines for this product
            ' (outpno1) add stock with type '1', and input lines consumed (INpno1) subtract with
            ' type '2'. Both are dated by the processing header's dateofprocessing.
            processInSql = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname " _
            & "where Processing.dateofprocessing between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & inBatchFilter
            '---end
        Else
            ' The godown branch builds the same queries with godownname appended, giving the same
            ' signs and windows for a single godown.
            purchaseSql = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on " _
                      & "purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            creditSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on " _
                      & "creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            transferInSql = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on " _
                      & "transferindetail.sno = transferin.sno where (sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            holdSql = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on " _
                      & "holddetail.invno = hold.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            surplusSql = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on " _
                      & "surplusdetail.invno = surplus.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter


            saleSql = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                  & "-" & Mid(toDate, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            sampleSql = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on " _
                & "sampledetail.invno = sample.invno where (invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            transferOutSql = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on " _
                   & "transferoutdetail.invno = transferout.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            debitSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on " _
                   & "debitdetail.creditno = debit.creditno where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                  & "-" & Mid(toDate, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            ' In the return queries the godown test sits outside the IN subquery, so it filters
            ' the return rows themselves, not the parent documents.
            purReturnSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) &
        "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & batchFilter

            tinReturnSql = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & _
        "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & batchFilter

            breakageSql = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on " _
                      & "breakagedetail.invno = breakage.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            shortageSql = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on " _
                    & "shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                    & "-" & Mid(toDate, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            replaceInSql = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on " _
                   & "replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
       & "-" & Mid(toDate, 7, 4) & "#" & " and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & batchFilter

            replaceOutSql = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on " _
                    & "replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            releaseSql = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                       & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter
            packSql = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join " _
                 & "pack on packdetail.invno = pack.invno where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            challanSql = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from " _
                  & "challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) _
                      & "-" & Mid(toDate, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & batchFilter

            salesReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) &
        "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & batchFilter

            toutReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & batchFilter

            packReturnSql = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & batchFilter


            ' This is the same processing pair with the godown test added before the
            ' table-qualified batch filter.
            processOutSql = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname " _
           & "where Processing.dateofprocessing between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & outBatchFilter
            processInSql = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname " _
         & "where Processing.dateofprocessing between #" & Mid(yearfrom, 4, 2) & "-" & Mid(yearfrom, 1, 2) & "-" & Mid(yearfrom, 7, 4) & "# and #" & Mid(toDate, 4, 2) & "-" & Mid(toDate, 1, 2) & "-" & Mid(toDate, 7, 4) & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & inBatchFilter
        End If
        ' The processing pair joins the union only when the table exists; otherwise the union ends
        ' after the pack returns.
        If hasProcessing = True Then
            ' UNION ALL keeps duplicate rows. If purchases and credits both total 10 with type
            ' '1', a plain UNION would merge them into one row and count 10 instead of 20.
            unionSql = purchaseSql & " Union ALL " & creditSql & " Union ALL " & transferInSql & " Union ALL " & holdSql & " Union ALL " & surplusSql _
            & " Union ALL " & saleSql & " Union ALL " & sampleSql & " Union ALL " & transferOutSql & " Union ALL " & debitSql & " Union ALL " & purReturnSql _
            & " Union ALL " & tinReturnSql & " Union ALL " & breakageSql & " Union ALL " & shortageSql & " Union ALL " & replaceInSql & " Union ALL " & replaceOutSql _
            & " Union ALL " & releaseSql & " Union ALL " & packSql & " Union ALL " & challanSql & " Union ALL " & salesReturnSql _
            & " Union ALL " & toutReturnSql & " Union ALL " & packReturnSql & " Union ALL " & processOutSql & " Union ALL " & processInSql
        Else
            unionSql = purchaseSql & " Union ALL " & creditSql & " Union ALL " & transferInSql & " Union ALL " & holdSql & " Union ALL " & surplusSql _
        & " Union ALL " & saleSql & " Union ALL " & sampleSql & " Union ALL " & transferOutSql & " Union ALL " & debitSql & " Union ALL " & purReturnSql _
        & " Union ALL " & tinReturnSql & " Union ALL " & breakageSql & " Union ALL " & shortageSql & " Union ALL " & replaceInSql & " Union ALL " & replaceOutSql _
        & " Union ALL " & releaseSql & " Union ALL " & packSql & " Union ALL " & challanSql & " Union ALL " & salesReturnSql _
        & " Union ALL " & toutReturnSql & " Union ALL " & packReturnSql
        End If

        ' The static cursor makes RecordCount available before the rows are read.
        rs.Open(unionSql, conn, 3)

        ' Each part is an ungrouped SUM and so yields exactly one row. A full run returns 23 rows
        ' with processing or 21 without, with a NULL temp wherever a source had no matches.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            Do While rs.EOF = False
                ' NULL totals come from sources with no matching rows and are skipped. For
                ' example, opening 50, purchases 30, sales 12 and breakage 3 give 50 + 30 - 12 - 3
                ' = 65.
                If IsDBNull(rs.Fields("temp").Value) = False Then
                    ' Type1 is compared as the text '1' or '2', matching the quoted literals
                    ' written into each SELECT.
                    If rs.Fields("type1").Value = "1" Then

                        Opening = Opening + rs.Fields("temp").Value
                    ElseIf rs.Fields("type1").Value = "2" Then
                        Opening = Opening - rs.Fields("temp").Value
                    End If
                End If
                rs.MoveNext()
            Loop
        End If
        ' The connection is closed only if it is open, since it may never have opened when an
        ' earlier step failed.
        If conn.State = ObjectStateEnum.adStateOpen Then
            conn.Close()
        End If
        ' The running total is returned through the function name once all rows have been applied.
        ReturnOpeningStock_g170318 = Opening
    End Function
End Class
