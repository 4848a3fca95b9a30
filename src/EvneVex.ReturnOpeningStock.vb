' Computes a product's stock balance as it stood at the start of a given day, from an ADODB
' connection string. ReturnOpeningStock first reads the stored opening quantity, then adds every
' inward movement and subtracts every outward movement dated from the company's year start up to
' the day before. Movements are gathered in one UNION ALL query whose rows are tagged '1' (add) or
' '2' (subtract). An optional godown name and batch list narrow every query alike; BuildBatchList
' and FormatBatchItem turn the caller's batch text into a SQL IN list first.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class EvneVex
    ''' <summary>
    ''' Returns a Double (boxed as Object). pco is the product number, matched against pno1. cdtt is
    ''' the day whose opening balance is wanted. An empty Gname means all godowns, and an empty
    ''' BATCH_NO means all batches.
    ''' </summary>
    Public Function ReturnOpeningStock(ByVal pco As Long, ByVal cdtt As Date, ByVal constring As String, Optional ByVal Gname As String = "", Optional ByVal BATCH_NO As String = "") As Object
        ' Any failing statement is skipped and the next one runs, so a failed query adds nothing
        ' and the method still returns whatever dblTemp holds at that point.
        On Error Resume Next
        Dim logs As clsPmsErrorLog

        logs = New clsPmsErrorLog
        Dim CN As New ADODB.Connection

        Dim RsTemp As New ADODB.Recordset

        Dim RsTemp1 As New ADODB.Recordset

        ' The one connection is shared by the schema lookup and all three queries, and it is
        ' closed near the end.
        CN.Open(constring)
        Dim Temp As String

        Dim aTemp As String

        Dim bTemp As String

        Dim cTemp As String

        Dim dTemp As String

        Dim eTemp As String

        Dim fTemp As String

        Dim gTemp As String

        Dim hTemp As String

        Dim iTemp As String

        Dim jTemp As String

        Dim kTemp As String

        Dim lTemp As String

        Dim mTemp As String

        Dim nTemp As String

        Dim oTemp As String

        Dim PTemp As String

        Dim qTemp As String

        Dim rTemp As String

        Dim sTemp As String

        Dim tTemp As String

        Dim uTemp As String

        Dim vTemp As String

        Dim dblTemp As Double

        Dim STRING3, string4 As String

        Dim dttfrm, dtt As Date

        Dim strBatch, pogo, ingo As String
        ' The batch filter is built once in three forms. strBatch uses an unqualified column. pogo
        ' and ingo qualify BATCHNO with the processing detail table, because the processing
        ' queries join a second table.
        If BATCH_NO <> "" Then
            ' Normalises the raw text before it is placed inside IN (...). For example, 12,
            ' A1,"x'y" becomes 12,'A1','x''y'.
            BATCH_NO = BuildBatchList(BATCH_NO)
            strBatch = " AND BATCHNO IN (" & BATCH_NO & ") "
            pogo = " AND processingindetail.BATCHNO IN (" & BATCH_NO & ") "
            ingo = " AND processingoutdetail.BATCHNO IN (" & BATCH_NO & ") "
        Else
            strBatch = ""
            pogo = ""
            ingo = ""
        End If

        ' Doubling single quotes lets the godown name sit inside the '...' literals below without
        ' ending them early.
        Gname = Replace(Gname, "'", "''")

        Dim rsProcessing As New ADODB.Recordset

        ' Lists the database's tables so the processing movements are only queried where a table
        ' named PROCESSING exists. The name match ignores case, and the loop stops at the first
        ' match.
        rsProcessing = CN.OpenSchema(ADODB.SchemaEnum.adSchemaTables)

        Dim processflag As Boolean = False

        Do While rsProcessing.EOF = False

            If rsProcessing("TABLE_NAME").Value.ToString.ToUpper = "PROCESSING" Then
                processflag = True
                Exit Do
            End If

            rsProcessing.MoveNext()

        Loop

        rsProcessing.Close()

        ' Movements are counted only up to the day before cdtt, so nothing dated cdtt itself
        ' affects its opening balance.
        dtt = cdtt.AddDays(-1)

        Temp = "SELECT yearfrom, yearto,prefix From company"

        RsTemp = Nothing

        RsTemp = New ADODB.Recordset

        RsTemp.Open(Temp, CN, CursorTypeEnum.adOpenStatic)

        ' Only the first company row is read. If the table is empty, the error is skipped and
        ' dttfrm keeps the default Date value.
        dttfrm = RsTemp.Fields("yearfrom").Value

        ' RsTemp is released as soon as yearfrom is read, because only that one value is needed
        ' from it.
        If Not IsNothing(RsTemp) Then

            If RsTemp.State = 1 Then
                RsTemp.Close()

            End If
            RsTemp = Nothing

        End If

        ' SUM over the opening-stock rows that match product, godown and batch. It gives NULL when
        ' no row matches, and the NULL check below then leaves the total at 0.
        If Gname = "" Then
            Temp = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & strBatch

        Else
            Temp = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " And Godownname ='" & Gname & "'" & strBatch

        End If

        RsTemp1 = Nothing

        RsTemp1 = New ADODB.Recordset

        RsTemp1.Open(Temp, CN, CursorTypeEnum.adOpenStatic)

        dblTemp = 0

        ' A NULL sum is skipped, so dblTemp stays 0 rather than taking a null value.
        If IsDBNull(RsTemp1("Temp").Value) Then
        Else
            dblTemp = dblTemp + RsTemp1("Temp").Value
        End If

        If Not IsNothing(RsTemp1) Then

            If RsTemp1.State = 1 Then
                RsTemp1.Close()

            End If
            RsTemp1 = Nothing

        End If

        ' Before the year's first day, no movement can fall inside the range. For example, with
        ' yearfrom 1 April and cdtt 1 April, dtt is 31 March, so only the stored opening is
        ' returned. With cdtt 2 April, the movements dated 1 April are counted too.
        If dtt < dttfrm Then
            ReturnOpeningStock = dblTemp
            Exit Function

        End If

        ' Each string below sums one movement table for this product between dttfrm and dtt. Type1
        ' '1' marks stock coming in: purchases, credits, transfers in, surplus, replacements in,
        ' releases, challans, sales/transfer-out/pack returns and processing output. Type1 '2'
        ' marks stock going out: holds, sales, samples, transfers out, debits, purchase and
        ' transfer-in returns, breakage, shortage, replacements out, packs and processing input.
        If Gname = "" Then
            ' The Mid calls pull characters 4-5, 1-2 and 7-10 from the dates' string form, so a
            ' day-first value such as 05/04/2023 becomes the #04-05-2023# literal with the month
            ' first. Dates that convert to any other text layout would produce a wrong range.
            aTemp = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            bTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ")" & strBatch
            cTemp = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & strBatch
            ' Some tables store the free quantity as freequantity and others as quantityfree or
            ' qtyfree, so each string names its own columns.
            dTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            eTemp = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            fTemp = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            gTemp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & strBatch
            hTemp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & strBatch
            iTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & strBatch
            ' Return detail rows are dated through the parent document. Instead of a join, the
            ' subquery keeps only returns whose creditno belongs to a purchase dated inside the
            ' range.
            jTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & strBatch
            kTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & strBatch
            lTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            mTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ")" & strBatch
            nTemp = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & strBatch
            oTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            PTemp = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            ' convqty is subtracted inside the sum, so only the unconverted part of a pack counts
            ' as an outflow.
            qTemp = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            rTemp = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & strBatch
            sTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & strBatch
            tTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & strBatch
            ' Pack returns count only against packs whose convert flag is false.
            uTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & strBatch
            ' Processing output adds stock for the product that appears as outpno1, with its
            ' quantity taken from outpno1qty.
            vTemp = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & ingo
            ' Processing input removes stock for the product consumed as inpno1.
            string4 = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & pogo

        Else
            ' This branch repeats the same queries, with a godown condition added to each WHERE
            ' clause.
            aTemp = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            bTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            cTemp = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            dTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            eTemp = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            fTemp = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            gTemp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            hTemp = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            iTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            jTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & strBatch

            kTemp = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & strBatch

            lTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            mTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            nTemp = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & strBatch

            oTemp = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            PTemp = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            qTemp = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            rTemp = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & strBatch

            sTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & strBatch

            tTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & strBatch

            uTemp = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & strBatch

            vTemp = "select '1' as Type1, sum(processingoutdetail.outpno1qty) as temp from processingoutdetail inner join processing on processingoutdetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and processingoutdetail.outpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & ingo

            string4 = "select '2' as Type1, sum(processingindetail.inpno1qty) as temp from processingindetail inner join processing on processingindetail.processingname = PROCESSING.processingname where Processing.dateofprocessing between #" & Mid(dttfrm, 4, 2) & "-" & Mid(dttfrm, 1, 2) & "-" & Mid(dttfrm, 7, 4) & "# and #" & Mid(dtt, 4, 2) & "-" & Mid(dtt, 1, 2) & "-" & Mid(dtt, 7, 4) & "# and processingindetail.INpno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & pogo

        End If

        ' The two processing queries are appended only when the PROCESSING table was found,
        ' because a query naming a missing table would fail as a whole. That gives 23 SELECTs
        ' instead of 21.
        If processflag = True Then
            ' UNION ALL keeps rows that happen to be identical. Under plain UNION, a purchase sum
            ' of 10 and a credit sum of 10 would both be ('1', 10) and would merge into one row,
            ' so 10 would be lost.
            STRING3 = aTemp & " Union ALL " & bTemp & " Union ALL " & cTemp & " Union ALL " & dTemp & " Union ALL " & eTemp & " Union ALL " & fTemp & " Union ALL " & gTemp & " Union ALL " & hTemp & " Union ALL " & iTemp & " Union ALL " & jTemp & " Union ALL " & kTemp & " Union ALL " & lTemp & " Union ALL " & mTemp & " Union ALL " & nTemp & " Union ALL " & oTemp & " Union ALL " & PTemp & " Union ALL " & qTemp & " Union ALL " & rTemp & " Union ALL " & sTemp & " Union ALL " & tTemp & " Union ALL " & uTemp & " Union ALL " & vTemp & " Union ALL " & string4
        Else
            STRING3 = aTemp & " Union ALL " & bTemp & " Union ALL " & cTemp & " Union ALL " & dTemp & " Union ALL " & eTemp & " Union ALL " & fTemp & " Union ALL " & gTemp & " Union ALL " & hTemp & " Union ALL " & iTemp & " Union ALL " & jTemp & " Union ALL " & kTemp & " Union ALL " & lTemp & " Union ALL " & mTemp & " Union ALL " & nTemp & " Union ALL " & oTemp & " Union ALL " & PTemp & " Union ALL " & qTemp & " Union ALL " & rTemp & " Union ALL " & sTemp & " Union ALL " & tTemp & " Union ALL " & uTemp
        End If

        RsTemp1 = Nothing

        RsTemp1 = New ADODB.Recordset

        ' A static cursor is used so that RecordCount below returns a real count.
        RsTemp1.Open(STRING3, CN, CursorTypeEnum.adOpenStatic)

        ' State 1 means the recordset opened. If the combined query failed, this skips the loop
        ' and dblTemp keeps the opening quantity.
        If RsTemp1.State = 1 AndAlso RsTemp1.RecordCount > 0 Then
            RsTemp1.MoveFirst()

            Do While RsTemp1.EOF = False
                ' A source with no matching rows still returns one row whose sum is NULL. That row
                ' is skipped rather than added.
                If IsDBNull(RsTemp1("temp").Value) = False Then

                    ' Tagged rows are folded into the running total, which already holds the
                    ' opening quantity. For example, opening 100 with purchases 50 and sales 30
                    ' gives 100 + 50 - 30 = 120.
                    If RsTemp1("type1").Value = "1" Then

                        dblTemp = dblTemp + RsTemp1("temp").Value

                    ElseIf RsTemp1("type1").Value = "2" Then

                        dblTemp = dblTemp - RsTemp1("temp").Value

                    End If

                End If

                RsTemp1.MoveNext()

            Loop

        End If

        If Not IsNothing(RsTemp1) Then

            If RsTemp1.State = 1 Then
                RsTemp1.Close()

            End If
            RsTemp1 = Nothing

        End If

        ' The connection is closed only if it is still open, since a failed Open earlier leaves it
        ' closed.
        If CN.State = 1 Then
            CN.Close()
        End If

        ReturnOpeningStock = dblTemp

    End Function

    ''' <summary>
    ''' Splits a comma-separated batch list into SQL literals and joins them back with commas. Text
    ''' inside single or double quotes is kept as written, including commas, so "a,b" stays one
    ''' item. Unquoted items are trimmed and passed to FormatBatchItem.
    ''' </summary>
    Private Shared Function BuildBatchList(ByVal list As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        Dim current As New System.Text.StringBuilder
        ' quoted records that the current item opened a quote. After the quote closes, any further
        ' characters before the next comma are dropped, so 'a'b yields 'a'.
        Dim quoted As Boolean = False
        ' inQuote is true only between an opening quote and its matching close.
        Dim inQuote As Boolean = False
        ' q holds whichever quote character opened the item, so a single quote inside "..." is
        ' plain text and needs no doubling.
        Dim q As Char = "'"c
        Dim i As Integer = 0
        Do While i < list.Length
            Dim c As Char = list(i)
            If inQuote Then
                If c = q Then
                    ' Inside a quoted item, a doubled quote character stands for one literal
                    ' quote. Both characters are consumed, so 'O''K' collects O'K.
                    If i + 1 < list.Length AndAlso list(i + 1) = q Then
                        current.Append(c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "'"c OrElse c = """"c Then
                inQuote = True
                quoted = True
                q = c
            ElseIf c = ","c Then
                items.Add(FormatBatchItem(current.ToString(), quoted))
                current.Length = 0
                quoted = False
            ElseIf Not quoted Then
                current.Append(c)
            End If
            i += 1
        Loop
        ' The last item has no trailing comma, so it is flushed here. Input "5," gives 5,''.
        items.Add(FormatBatchItem(current.ToString(), quoted))
        Return String.Join(",", items.ToArray())
    End Function

    ''' <summary>
    ''' Leaves plain numbers bare so they compare as numbers in the IN list. Everything else becomes
    ''' a single-quoted SQL string with inner quotes doubled.
    ''' </summary>
    Private Shared Function FormatBatchItem(ByVal value As String, ByVal quoted As Boolean) As String
        If Not quoted Then
            value = value.Trim()
            Dim number As Decimal
            ' The check uses the invariant culture with only a sign and a decimal point allowed.
            ' So -12.5 stays bare, while 1e5 or a value with spaces inside is quoted.
            If Decimal.TryParse(value, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, number) Then
                Return value
            End If
        End If
        ' Items that were quoted in the input are always emitted as strings, even when they look
        ' numeric, so '12' stays '12'.
        Return "'" & Replace(value, "'", "''") & "'"
    End Function
End Class
