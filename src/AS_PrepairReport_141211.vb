' Assembles one parameterized query for the daily sales and collection sheet. Per-day sale and/or
' transfer-out totals, grouped by salesman name or bill-number prefix, are unioned with the
' collection rows that AS_GetAmt_171211 or its bill-series variant builds. Both sides share one
' column layout, with zeros in the columns the other side fills, so the outer GROUP BY merges them
' into one line per group and day. The recordset then goes to SkFillGroupedGrid, and the run is
' written to the user log.
Partial Public Class EvneVex
    ' Daily sales / collection sheet of Module1's period cdt1..cdt2, one line per day: BillSeeriesNames 1
    ' groups by salesman (AllCreditorCodes = salesman codes), 2 by bill series (AllCreditorCodes = quoted
    ' series names, sizer = series prefix length); SPCode 1 = sale, 2 = transfer-out, 3 = both.
    Public Sub AS_PrepairReport_141211(ByVal myform As Object, ByVal constring As String, ByVal BillSeeriesNames As Integer, ByVal AllCreditorCodes As String, ByVal SPCode As Integer, ByVal sizer As Integer)
        ' Runtime errors are ignored, so every later statement still runs after a failure.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim bs As Boolean = (BillSeeriesNames = 2)
        Dim sales As String = ""
        Dim t, g As String
        Dim vals As New List(Of Object)
        For Each t In New String() {"sale", "transferout"}
            ' SPCode 2 skips the sale pass and SPCode 1 skips the transferout pass. Any other
            ' value keeps both, joined by UNION ALL.
            If (t = "sale" And SPCode = 2) Or (t = "transferout" And SPCode = 1) Then Continue For
            ' With a bill series the group key is the first sizer characters of invno. For
            ' example, sizer 2 puts AB101 and AB205 in group AB. Otherwise the key is the
            ' salesman's party name.
            g = If(bs, "Left(" & t & ".invno," & sizer & ")", "party.pname")
            If sales <> "" Then sales = sales & " UNION ALL "
            sales = sales & "SELECT " & g & " AS groupname, " & t & ".invdate AS invdate, Count(" & t & ".invno) AS bills, Min(" & t & ".invno) & '-' & Max(" & t & ".invno) AS BillFromTo, Sum(" & t & ".gross) AS saleamt, 0 AS curcashcoll, 0 AS curChequeColl, 0 AS curTotalCheque, 0 AS prevcashcoll, 0 AS prevChequeColl FROM " & t & " LEFT JOIN party ON " & t & ".salespersonno = party.pcode WHERE " & t & ".invdate Between ? And ? And " & If(bs, g, t & ".salespersonno") & " In " & SkIn(AllCreditorCodes, vals) & " GROUP BY " & g & ", " & t & ".invdate"
            vals.Insert(vals.Count - 1, cdt1.Date) : vals.Insert(vals.Count - 1, cdt2.Date)
        Next
        ' The collection query is used as a derived table, so its trailing order-by text is
        ' removed. Replace matches only that exact spelling.
        Dim coll As String = Replace(If(bs, AS_GetAmt_171211_BillSeries(AllCreditorCodes, SPCode, sizer), AS_GetAmt_171211(AllCreditorCodes, SPCode)), " order by groupname,invdate", "")
        ' Collection rows carry 0 bills and an empty BillFromTo, so Max keeps the sale row's range
        ' and Sum adds sale and collection figures into one line per group and day.
        Dim query As String = "SELECT groupname, invdate, Sum(bills) AS nbills, Max(BillFromTo) AS billft, Sum(saleamt) AS sale, Sum(curcashcoll) AS cash, Sum(curChequeColl) AS chq, Sum(curTotalCheque) AS nchq, Sum(prevcashcoll) AS pcash, Sum(prevChequeColl) AS pchq, Sum(curcashcoll) + Sum(curChequeColl) + Sum(prevcashcoll) + Sum(prevChequeColl) AS totcoll FROM (" & sales & " UNION ALL SELECT groupname, invdate, 0 AS bills, '' AS BillFromTo, 0 AS saleamt, curcashcoll, curChequeColl, curTotalCheque, prevcashcoll, prevChequeColl FROM (" & coll & ")) GROUP BY groupname, invdate ORDER BY groupname, invdate"
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, query, vals.ToArray()))
        Dim h() As String = {If(bs, "BILL SERIES", "SALESMAN") & " / DATE", "BILLS", "BILL FROM-TO", "SALE AMT", "CASH COLL", "CHEQUE COLL", "CHEQUES", "OLD BILL CASH", "OLD BILL CHEQUE", "TOTAL COLL"}
        SkFillGroupedGrid(myform, rs, h, New Integer() {2200, 700, 2200, 1300, 1300, 1300, 900, 1300, 1300, 1400}, 3, "|| Sales Man Daily Sales Coll Sheet ||", If(bs, "Bill Series", "Sales Man") & " Daily Sales / Collection Sheet From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
