Partial Public Class EvneVex

    ' Helpers of the register workers for SQL that takes its values as
    ' parameters. Rpt_CmdT: a Command on cn for sql whose ? marks take vals in order; a Date goes
    ' in as adDate, a whole number as adInteger, another number as adDouble, the rest as text;
    ' an array value fills as many ? marks as it has items (see Rpt_Marks).
    Private Function Rpt_CmdT(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal ParamArray vals() As Object) As ADODB.Command
        Dim cmd As New ADODB.Command
        Dim v, x As Object
        Dim t As ADODB.DataTypeEnum
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        For Each v In vals
            For Each x In If(TypeOf v Is Array, CType(v, IEnumerable), New Object() {v})
                If TypeOf x Is Date Then
                    t = ADODB.DataTypeEnum.adDate
                ElseIf TypeOf x Is Integer Or TypeOf x Is Long Or TypeOf x Is Short Then
                    t = ADODB.DataTypeEnum.adInteger
                ElseIf TypeOf x Is Double Or TypeOf x Is Single Or TypeOf x Is Decimal Then
                    t = ADODB.DataTypeEnum.adDouble
                Else
                    t = ADODB.DataTypeEnum.adVarWChar
                End If
                cmd.Parameters.Append(cmd.CreateParameter("p", t, ADODB.ParameterDirectionEnum.adParamInput, , x))
            Next
        Next
        Return cmd
    End Function

    ' The values of a caller's list "12,15" or "'A','B'" (quotes and blanks dropped, codes of
    ' digits as numbers); an empty list gives no items.
    Private Function Rpt_Items(ByVal list As Object) As Object()
        Dim r As New List(Of Object)
        Dim s As String
        For Each s In Split(list & "", ",")
            s = Trim(s)
            If Len(s) >= 2 And Left(s, 1) = "'" And Right(s, 1) = "'" Then
                r.Add(Mid(s, 2, Len(s) - 2))
            ElseIf s <> "" Then
                r.Add(If(IsNumeric(s) And InStr(s, ".") = 0, CObj(CLng(s)), s))
            End If
        Next
        Return r.ToArray()
    End Function

    ' "?,?,?" for the items (a NULL, which matches nothing, for none).
    Private Function Rpt_Marks(ByVal items() As Object) As String
        If items.Length = 0 Then Return "NULL"
        Return String.Join(",", Enumerable.Repeat("?", items.Length))
    End Function

    ' The prefixes of a caller's filter "invno like 'A%' or invno like 'B%'", as "A%", "B%".
    Private Function Rpt_Likes(ByVal frag As Object) As Object()
        Dim r As New List(Of Object)
        Dim m As Text.RegularExpressions.Match
        For Each m In Text.RegularExpressions.Regex.Matches(frag & "", "like\s+'([^']*)'", Text.RegularExpressions.RegexOptions.IgnoreCase)
            r.Add(m.Groups(1).Value)
        Next
        Return r.ToArray()
    End Function

    ' Appends the rows of rs to myform's grid: the first nText fields as text (dates dd/MM/yyyy),
    ' the others as 0.00, summed into tot (one slot a column). Returns the rows added.
    Private Function Rpt_AddRows(ByVal myform As Object, ByVal rs As ADODB.Recordset, ByVal nText As Integer, ByVal tot() As Double) As Integer
        Dim c, r, n As Integer
        Dim v As Object
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            r = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            For c = 0 To rs.Fields.Count - 1
                v = rs.Fields(c).Value
                If c >= nText Then
                    tot(c) = tot(c) + Val(v & "")
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(Val(v & ""), "0.00"))
                ElseIf TypeOf v Is Date Then
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(v, "dd/MM/yyyy"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, v & "")
                End If
            Next
            n = n + 1
            rs.MoveNext()
        Loop
        Return n
    End Function

    ' "(col like ? or col like ? ...)" for n prefixes.
    Private Function Rpt_LikeAny(ByVal col As String, ByVal n As Integer) As String
        Return "(" & String.Join(" or ", Enumerable.Repeat(col & " like ?", Math.Max(n, 1))) & ")"
    End Function

    ' A caller's month-first text date "MM/dd/yyyy" as a Date.
    Private Function Rpt_MDY(ByVal s As String) As Date
        s = Trim(s)
        Return DateSerial(Val(Mid(s, 7, 4)), Val(Mid(s, 1, 2)), Val(Mid(s, 4, 2)))
    End Function

    ' Bill rows of sale (mode 1), transferout (2) or both (3) dated d1..d2, as a union with the
    ' columns dt, bno, pc, pn, kind, saleamt, onamt, netamt, tax, disc, cdisc, adj, roff. filt is
    ' added to each part's where ({t} = the table); its values fv go into vals once a part. With
    ' purchase, the bills of purchase (mode 1) and transferin (2), taxed as their lines' tax.
    Private Function Rpt_BillSrc(ByVal mode As Integer, ByVal d1 As Date, ByVal d2 As Date, ByVal filt As String, ByVal fv() As Object, ByVal vals As List(Of Object), Optional ByVal purchase As Boolean = False) As String
        Dim u As String = ""
        Dim t As String
        Dim tbls() As String = If(purchase, New String() {"purchase", "transferin"}, New String() {"sale", "transferout"})
        For Each t In tbls
            If (t = tbls(0) And mode = 2) Or (t = tbls(1) And mode = 1) Then Continue For
            If u <> "" Then u = u & " union all "
            u = u & Replace(Replace(Replace("select {t}.invdate as dt, {t}.invno as bno, {t}.pcode as pc, party.pname as pn, '" & UCase(t) & "' as kind, {t}.gross as saleamt, {t}.gross-{dis} as onamt, {t}.total as netamt, {tax} as tax, {dis} as disc, {t}.cashdiscount as cdisc, {t}.frieght+{t}.otheradj as adj, {t}.roundedoff as roff from {t} left join party on {t}.pcode=party.pcode where {t}.invdate between ? and ?" & filt,
                "{dis}", If(purchase, "{t}.proddis", "{t}.prodwisediscount")), "{tax}", If(purchase, "(select sum(tax) from {t}detail where {t}detail.sno={t}.sno)", "{t}.prodwisetax")), "{t}", t)
            vals.Add(d1) : vals.Add(d2) : vals.AddRange(fv)
        Next
        Return u
    End Function

    ' Notes in the columns of Rpt_BillSrc: tbl credit (credit notes) or debit (debit notes) dated
    ' d1..d2, amounts times sign; or the returns against the bills of tbl sale (lines in
    ' salesreturndetail), transferout (toutreturndetail), purchase (purreturndetail, by sno) or
    ' transferin (tinreturndetail, by sno), dated as their bill.
    Private Function Rpt_NoteSrc(ByVal tbl As String, ByVal sign As Integer, ByVal d1 As Date, ByVal d2 As Date, ByVal filt As String, ByVal fv() As Object, ByVal vals As List(Of Object)) As String
        vals.Add(d1) : vals.Add(d2) : vals.AddRange(fv)
        If tbl = "credit" Or tbl = "debit" Then
            Return Replace("select {t}.creditdate as dt, {t}.creditno as bno, {t}.pcode as pc, party.pname as pn, '" & UCase(tbl) & " NOTE' as kind, " & sign & "*{t}.gross as saleamt, " & sign & "*({t}.gross-{t}.lessdiscount) as onamt, " & sign & "*{t}.amount as netamt, 0 as tax, " & sign & "*{t}.lessdiscount as disc, 0 as cdisc, 0 as adj, " & sign & "*{t}.roundedoff as roff from {t} left join party on {t}.pcode=party.pcode where {t}.creditdate between ? and ?" & filt, "{t}", tbl)
        End If
        Return Replace(Replace("select {t}.invdate as dt, {d}.creditno as bno, {t}.pcode as pc, party.pname as pn, '" & UCase(tbl) & " RETURN' as kind, " & sign & "*sum({d}.amount) as saleamt, " & sign & "*sum({d}.amount) as onamt, " & sign & "*sum({d}.amount+{d}.taxamount) as netamt, " & sign & "*sum({d}.taxamount) as tax, 0 as disc, 0 as cdisc, 0 as adj, 0 as roff from ({d} inner join {t} on {d}.creditno={t}.invno) left join party on {t}.pcode=party.pcode where {t}.invdate between ? and ?" & filt & " group by {t}.invdate, {d}.creditno, {t}.pcode, party.pname", "{d}", Choose(Array.IndexOf(New String() {"sale", "transferout", "purchase", "transferin"}, tbl) + 1, "salesreturndetail", "toutreturndetail", "purreturndetail", "tinreturndetail")).Replace("={t}.invno", If(tbl = "sale" Or tbl = "transferout", "={t}.invno", "={t}.sno")), "{t}", tbl)
    End Function

    ' Bill lines of the parts named in parts ("sale", "transferout", and as minus lines "credit"
    ' the credit notes, "salesreturn"/"toutreturn" the returns against sale/transfer-out bills)
    ' dated d1..d2, as a union with the columns dt, bno, pn (party), sp (salesman code), comp
    ' (maker), grp (product group), prod, qty (none on a price-difference credit line, status 'P'),
    ' free, amt, netamt, saleamt (quantity at rate), cost (quantity at the batch's purchase rate),
    ' wt (weight a unit), cases (units a case).
    ' filt is added to each part's where with {t} the bill table, {d} its lines, {sp} the
    ' salesman column; its values fv go into vals once a part.
    Private Function Rpt_LineSrc(ByVal parts As String, ByVal d1 As Date, ByVal d2 As Date, ByVal filt As String, ByVal fv() As Object, ByVal vals As List(Of Object)) As String
        Dim u As String = ""
        Dim p, x() As String
        For Each p In Split(parts, ",")
            ' table, lines, date, number, join column, salesman, free, net amount, rate, sign
            x = Split(Choose(Array.IndexOf(New String() {"sale", "transferout", "credit", "salesreturn", "toutreturn"}, p) + 1,
                "sale,saledetail,invdate,{t}.invno,invno,{d}.salespersonno,freequantity,netamount,rate,",
                "transferout,transferoutdetail,invdate,{t}.invno,invno,{d}.salespersonno,freequantity,netamount,rate,",
                "credit,creditdetail,creditdate,{t}.creditno,creditno,{d}.salespersonno,quantityfree,amount,rate1,-",
                "sale,salesreturndetail,invdate,{d}.creditno,invno,{d}.salesmanno,quantityfree,amount,rate1,-",
                "transferout,toutreturndetail,invdate,{d}.creditno,invno,{d}.salesmanno,quantityfree,amount,rate1,-") & "", ",")
            If x.Length < 10 Then Continue For
            If u <> "" Then u = u & " union all "
            u = u & ("select {t}." & x(2) & " as dt, " & x(3) & " as bno, party.pname as pn, {sp} as sp, maker.pname as comp, product.groupname as grp, product.pname as prod, {s}" & If(p = "credit", "iif({d}.status='P',0,{d}.quantity)", "{d}.quantity") & " as qty, {s}{d}." & x(6) & " as free, {s}{d}.amount as amt, {s}{d}." & x(7) & " as netamt, {s}{d}.quantity*{d}." & x(8) & " as saleamt, {s}{d}.quantity*stock.purchaserate as cost, product.weight as wt, product.noofcase as cases" &
                " from (((({d} inner join {t} on {d}." & If(x(4) = "invno" And x(1).EndsWith("returndetail"), "creditno", x(4)) & "={t}." & x(4) & ") left join party on {t}.pcode=party.pcode) left join product on {d}.pno1=product.pno1) left join party as maker on product.company=maker.pcode) left join stock on ({d}.pno1=stock.pno1 and {d}.batchno=stock.batchno)" &
                " where {t}." & x(2) & " between ? and ?" & filt).Replace("{sp}", x(5)).Replace("{s}", x(9)).Replace("{d}", x(1)).Replace("{t}", x(0))
            vals.Add(d1) : vals.Add(d2) : vals.AddRange(fv)
        Next
        Return u
    End Function

    ' CREDIT/DEBIT NOTE REGISTER of the notes in tbl (credit or debit) of d1..d2 with the returns
    ' against the bills of rets (e.g. "sale,transferout"): grp 1 date-wise (monthly), 2 bill-wise,
    ' 3 party-wise (detail or summary) for the parties pcs; posted/adjusted 1 only the posted
    ' (postinginaccount set) / adjusted (paid) notes, 2 only the others, else all; amt the
    ' basis (1 ON AMT, 2 NET AMT, 3 SALE AMT) headed amtHead.
    Private Sub Rpt_NoteRegister(ByVal myform As Object, ByVal cn As ADODB.Connection, ByVal tbl As String, ByVal rets As String, ByVal title As String, ByVal d1 As Date, ByVal d2 As Date, ByVal grp As Integer, ByVal monthly As Boolean, ByVal detail As Boolean, ByVal amt As Integer, ByVal amtHead As String, ByVal posted As Integer, ByVal adjusted As Integer, ByVal pcs() As Object)
        Dim vals As New List(Of Object)
        Dim pf As String = If(grp = 3, " and {t}.pcode in (" & Rpt_Marks(pcs) & ")", "")
        Dim fv() As Object = If(grp = 3, New Object() {pcs}, New Object() {})
        Dim nf As String = Choose(If(posted = 1 Or posted = 2, posted, 3), " and {t}.postinginaccount<>0", " and ({t}.postinginaccount is null or {t}.postinginaccount=0)", "") & Choose(If(adjusted = 1 Or adjusted = 2, adjusted, 3), " and {t}.paid<>0", " and ({t}.paid is null or {t}.paid=0)", "")
        Dim src As String = Rpt_NoteSrc(tbl, 1, d1, d2, pf & nf, fv, vals)
        Dim r As String
        For Each r In Split(rets, ",")
            If r <> "" Then src = src & " union all " & Rpt_NoteSrc(r, 1, d1, d2, pf, fv, vals)
        Next
        If amt < 1 Or amt > 3 Then amt = 2
        Rpt_ShowBills(myform, cn, src, vals, If(grp = 2, 2, If(grp = 3, If(detail, 4, 3), 1)), monthly, If(amtHead = "", "AMOUNT", amtHead) & "=" & Choose(amt, "onamt", "netamt", "saleamt"), title, title & " FROM: " & Format(d1, "dd/MM/yyyy") & " TO: " & Format(d2, "dd/MM/yyyy"))
    End Sub

    ' SALE REGISTER of d1..d2 (with purchase, PURCHASE REGISTER): opt 1 sale (purchase) bills, 2
    ' transfer-out (transfer-in) bills, 3 both; with the first, rets = 1 adds the returns against
    ' their bills and notes = 1 the credit (debit) notes as minus rows. commo 1 date-wise
    ' (month-wise when monthly), 2 bill-wise (series Billstr, in series order when bySeries), 3
    ' party-wise for the party codes pcodes (detail or summary). The ON, NET and SALE (PURCHASE)
    ' AMT columns show as onAmt, netAmt and fullAmt say; typ names the chosen basis in the title.
    Private Sub Rpt_BillRegister(ByVal myform As Object, ByVal constring As String, ByVal purchase As Boolean, ByVal d1 As Date, ByVal d2 As Date, ByVal opt As Integer, ByVal rets As Integer, ByVal notes As Integer, ByVal onAmt As Integer, ByVal netAmt As Integer, ByVal fullAmt As Integer, ByVal commo As Integer, ByVal monthly As Boolean, ByVal typ As String, ByVal Billstr As String, ByVal bySeries As Boolean, ByVal detail As Boolean, ByVal pcodes As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim vals As New List(Of Object)
        Dim ser() As Object = Rpt_Items(Billstr).Select(Function(x) CObj(x & "%")).ToArray()
        Dim pcs() As Object = Rpt_Items(pcodes)
        Dim sf As String = If(ser.Length > 0, " and " & Rpt_LikeAny("{t}.invno", ser.Length), "")
        Dim pf As String = If(commo = 3, " and {t}.pcode in (" & Rpt_Marks(pcs) & ")", "")
        Dim fv() As Object = If(commo = 3, New Object() {ser, pcs}, New Object() {ser})
        Dim src As String = Rpt_BillSrc(If(opt < 1 Or opt > 3, 3, opt), d1, d2, sf & pf, fv, vals, purchase)
        If opt <> 2 And rets = 1 Then src = src & " union all " & Rpt_NoteSrc(If(purchase, "purchase", "sale"), -1, d1, d2, sf & pf, fv, vals)
        If opt <> 2 And notes = 1 Then src = src & " union all " & Rpt_NoteSrc(If(purchase, "debit", "credit"), -1, d1, d2, pf, If(commo = 3, New Object() {pcs}, New Object() {}), vals)
        Dim title As String = If(purchase, "PURCHASE", "SALE")
        Dim amts As String = ""
        If onAmt = 1 Then amts = "ON AMT=onamt"
        If netAmt = 1 Or (onAmt <> 1 And fullAmt <> 1) Then amts = amts & If(amts = "", "", "|") & "NET AMT=netamt"
        If fullAmt = 1 Then amts = amts & If(amts = "", "", "|") & title & " AMT=saleamt"
        Dim grp As Integer = If(commo = 2, 2, If(commo = 3, If(detail, 4, 3), 1))
        Rpt_ShowBills(myform, cn, src, vals, grp, monthly, amts, title & " REGISTER", title & " REGISTER (" & typ & ") FROM: " & Format(d1, "dd/MM/yyyy") & " TO: " & Format(d2, "dd/MM/yyyy"), If(bySeries, "bno, dt", "dt, bno"))
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

    ' Shows the rows of src (a union of Rpt_BillSrc/Rpt_NoteSrc columns; its ? values in vals):
    ' grp 1 date-wise (month-wise when monthly), 2 bill-wise, 3 party-wise summary, 4 party-wise
    ' detail (grouped by party); bill-wise rows go in billOrder. amts lists the amount columns
    ' as "HEADING=expr" joined by "|", each totalled in bold.
    Private Sub Rpt_ShowBills(ByVal myform As Object, ByVal cn As ADODB.Connection, ByVal src As String, ByVal vals As List(Of Object), ByVal grp As Integer, ByVal monthly As Boolean, ByVal amts As String, ByVal title As String, ByVal label As String, Optional ByVal billOrder As String = "dt, bno")
        Dim a() As String = Split(amts, "|")
        Dim d As String = If(monthly And grp = 1, "format(dt,'mmm yyyy')", "format(dt,'dd/mm/yyyy')")
        Dim h() As String = Split(Choose(grp, If(monthly, "MONTH", "DATE") & ",BILLS", "DATE,BILL NO,PARTY,TYPE", "PARTY,BILLS", "PARTY / DATE,BILL NO"), ",")
        Dim s As String = Choose(grp, "select " & d & ", count(bno)", "select " & d & ", bno, pn, kind", "select pn, count(bno)", "select pn, " & d & ", bno")
        Dim w As String = Choose(grp, "1500,800", "1200,1200,3500,1500", "3500,800", "3500,1200")
        Dim al As String = Choose(grp, "1,7", "1,1,1,1", "1,7", "1,1")
        Dim sums As String = ","
        Dim i, k As Integer
        k = h.Length
        For i = 0 To a.Length - 1
            h = h.Concat(New String() {Split(a(i), "=")(0)}).ToArray()
            s = s & ", sum(" & Split(a(i), "=")(1) & ")"
            w = w & ",1500"
            al = al & ",7"
            sums = sums & (k + i) & ","
        Next
        s = s & " from (" & src & ") as x" & Choose(grp, " group by " & d & " order by min(dt)", " group by dt, bno, pn, kind order by " & billOrder, " group by pn order by pn", " group by pn, dt, bno order by pn, dt, bno")
        myform.Text = title
        myform.Label3.Text = label
        If grp = 4 Then
            Dim rs As New ADODB.Recordset
            rs.Open(Rpt_CmdT(cn, s, vals.ToArray()))
            SkFillGroupedGrid(myform, rs, h, Split(w, ",").Select(Function(x) CInt(x)).ToArray(), 2, title, label)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Else
            Rpt_FillGrid(myform, cn, Rpt_CmdT(cn, s, vals.ToArray()), String.Join(",", h), w, al, sums)
        End If
    End Sub

End Class
