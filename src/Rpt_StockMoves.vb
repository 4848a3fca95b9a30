' Builds one union query of stock movements from a table of pipe-separated part descriptions, one
' select per document type. Each part brings its own source, date, document, party and quantity
' expressions. The shared filter text is rewritten for each part so that its {p} and {g}
' placeholders point at that part's product and godown columns. The returned SQL and the vals list
' must stay in step. Every part adds its two date markers and then the filter's markers, and its
' values are appended in that same order, so the text and vals must be used together as returned.
Partial Public Class EvneVex

    ' The stock movements dated d1..d2, each as ReturnOpeningStock_g170318 counts it, and with
    ' godowns also the transfers between godowns (stocktransfer: into togno, out of fromgno, both
    ' godown names) as the godown-wise routines count them; as a union with the columns dt, typ,
    ' docno, pc (party code), pno1, qi (received) and qo (issued). filt is added to each part's
    ' where ({p} = its product column, {g} = its godown column); its values fv go into vals once a part.
    Private Function Rpt_StockMoves(ByVal godowns As Boolean, ByVal d1 As Date, ByVal d2 As Date, ByVal filt As String, ByVal fv() As Object, ByVal vals As List(Of Object)) As String
        ' typ|lines l joined to their document h|date|doc no|party|received|issued|condition[|product|godown]
        Dim parts As New List(Of String) From {
            "PURCHASE|purchasedetail as l inner join purchase as h on l.sno=h.sno|h.sdate|h.invno|h.pcode|l.qtybilled+l.qtyfree+l.qtyrepl|0|",
            "TRANSFER IN|transferindetail as l inner join transferin as h on l.sno=h.sno|h.sdate|h.invno|h.pcode|l.qtybilled+l.qtyfree+l.qtyrepl|0| and h.postinginreport=true",
            "CREDIT|creditdetail as l inner join credit as h on l.creditno=h.creditno|h.creditdate|h.creditno|h.pcode|l.quantity+l.quantityfree|0| and l.status='F'",
            "SURPLUS|surplusdetail as l inner join surplus as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|l.quantity+l.freequantity|0|",
            "REPLACE IN|replaceindetail as l inner join replacein as h on l.creditno=h.creditno|h.creditdate|h.creditno|h.pcode|l.quantity+l.quantityfree|0| and l.status='F'",
            "RELEASE|releasedetail as l inner join [release] as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|l.quantity+l.freequantity|0|",
            "CHALLAN|challandetail as l inner join challan as h on l.sno=h.sno|h.sdate|h.invno|h.pcode|l.qtybilled+l.qtyfree-l.convqty|0|",
            "SALES RETURN|salesreturndetail as l inner join sale as h on l.creditno=h.invno|h.invdate|h.invno|h.pcode|l.quantity+l.quantityfree|0| and l.status='F'",
            "TRANSFER OUT RETURN|toutreturndetail as l inner join transferout as h on l.creditno=h.invno|h.invdate|h.invno|h.pcode|l.quantity+l.quantityfree|0| and l.status='F'",
            "PACK RETURN|packreturndetail as l inner join pack as h on l.creditno=h.invno|h.invdate|h.invno|h.pcode|l.quantity+l.quantityfree|0| and l.status='F' and h.[convert]=false",
            "PROCESSED|processingoutdetail as l inner join processing as h on l.processingname=h.processingname|h.dateofprocessing|h.processingname|null|l.outpno1qty|0||l.outpno1",
            "SALE|saledetail as l inner join sale as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity+l.repqty|",
            "TRANSFER OUT|transferoutdetail as l inner join transferout as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity+l.repqty| and h.postinginreport=true",
            "DEBIT|debitdetail as l inner join debit as h on l.creditno=h.creditno|h.creditdate|h.creditno|h.pcode|0|l.quantity+l.quantityfree| and l.status='F'",
            "HOLD|holddetail as l inner join hold as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity|",
            "SAMPLE|sampledetail as l inner join [sample] as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity+l.repqty| and h.postinginreport=true",
            "PURCHASE RETURN|purreturndetail as l inner join purchase as h on l.creditno=h.sno|h.sdate|h.invno|h.pcode|0|l.quantity+l.quantityfree| and l.status='F'",
            "TRANSFER IN RETURN|tinreturndetail as l inner join transferin as h on l.creditno=h.sno|h.sdate|h.invno|h.pcode|0|l.quantity+l.quantityfree| and l.status='F'",
            "BREAKAGE|breakagedetail as l inner join breakage as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity|",
            "SHORTAGE|shortagedetail as l inner join shortage as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity|",
            "REPLACE OUT|replaceoutdetail as l inner join replaceout as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity|",
            "PACKING SLIP|packdetail as l inner join pack as h on l.invno=h.invno|h.invdate|h.invno|h.pcode|0|l.quantity+l.freequantity+l.repqty-l.convqty|",
            "TO PROCESSING|processingindetail as l inner join processing as h on l.processingname=h.processingname|h.dateofprocessing|h.processingname|null|0|l.inpno1qty||l.inpno1"}
        ' The stock transfer table has no header to join, and each row holds a single quantity. So
        ' it appears twice: once as received, keyed by the destination godown column, and once as
        ' issued, keyed by the source godown column. Without the godown split the pair would net
        ' to zero.
        If godowns Then
            parts.Add("STOCK TRANSFER|stocktransfer as l|l.sdate|cstr(l.transferno)|null|l.quantity|0||l.pno1|l.togno")
            parts.Add("STOCK TRANSFER|stocktransfer as l|l.sdate|cstr(l.transferno)|null|0|l.quantity||l.pno1|l.fromgno")
        End If
        ' u gathers the union text. The separator goes in only before the second and later
        ' selects, so a single part gives a plain select.
        Dim u As String = ""
        Dim f() As String
        Dim p, g As String
        For Each part As String In parts
            f = Split(part, "|")
            ' Parts with fewer than nine fields use l.pno1 and l.godownname. The processing parts
            ' set field 8 to their own product column, so {p} in filt becomes l.inpno1 for TO
            ' PROCESSING. The stock transfer parts also set field 9.
            p = If(f.Length > 8, f(8), "l.pno1")
            g = If(f.Length > 9, f(9), "l.godownname")
            If u <> "" Then u = u & " union all "
            ' Field 7 follows the date range directly, so each condition must begin with " and",
            ' and an empty field adds nothing. For filt " and {p} = ?", SALE gets " and l.pno1 =
            ' ?" and PROCESSED gets " and l.outpno1 = ?". Type names sit inside quotes, so they
            ' must not contain a single quote.
            u = u & "select " & f(2) & " as dt, '" & f(0) & "' as typ, " & f(3) & " as docno, " & f(4) & " as pc, " & p & " as pno1, " & f(5) & " as qi, " & f(6) & " as qo from " & f(1) & " where " & f(2) & " between ? and ?" & f(7) & Replace(Replace(filt, "{p}", p), "{g}", g)
            ' Values go in the order their markers appear in this select: d1, d2, then fv. With 23
            ' parts, no godowns and a one-value fv, vals ends with 69 entries; with godowns it
            ' ends with 75.
            vals.Add(d1) : vals.Add(d2) : vals.AddRange(fv)
        Next
        ' No order by is added, so rows come back in whatever order the database returns them.
        Return u
    End Function

End Class
