' Builds the salesman summary grid for a period. It gathers a salesman filter and its parameter
' values. It then runs either a product-wise query from SkProdSaleSql or its own union of sale and
' transfer-out bills grouped by salesman and party. The recordset goes to SkFillGroupedGrid with
' headings, widths and titles. The connection is opened first and closed after the grid is filled,
' and then the run is written to the user log.
Partial Public Class EvneVex
    ' SalesMan summary of fdate1..tdate1 (MM/dd/yyyy): typewisesale 1 = sale, 2 = transfer-out, 3 = both;
    ' namesalesman = quoted salesman names; prdsale = 1 limits to the bills of the loads order1 (salesmen
    ' fld1); incprodwise = 1 shows product-wise sale instead of the party-wise bill summary.
    Public Sub Sk_SalesmanSaleReport_250310(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal fdate1 As String, ByVal tdate1 As String, ByVal fld1 As String, ByVal order1 As String, ByVal typewisesale As Integer, ByVal salesoption1 As String, ByVal namesalesman As String, ByVal salesoption As String, ByVal prdsale As Integer, ByVal vvs As String, ByVal vstworeportword As String, ByVal LoginOperator As String, Optional ByVal incprodwise As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' fv gathers the values for the In list's placeholders. With prdsale = 1 and a non-blank
        ' fld1, the load salesmen take the place of namesalesman as the list.
        Dim f As String = "party_1.pname In " & SkIn(If(prdsale = 1 And Trim(fld1) <> "", fld1, namesalesman), fv)
        ' The {t} token stays in f so each branch can put its table name in. The order numbers'
        ' values join fv after the names, matching the placeholder order in f.
        If prdsale = 1 And Trim(order1) <> "" Then f = f & " And {t}.invno In (SELECT CompanyOrderbilldetails.invno FROM CompanyOrderbilldetails WHERE CompanyOrderbilldetails.sno In " & SkIn(order1, fv) & ")"
        ' The title uses cdt1 and cdt2 while the query uses the fdate1 and tdate1 strings, so
        ' callers pass the same period in both forms.
        Dim title As String = "SalesMan Summary From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        Dim rs As New ADODB.Recordset
        If incprodwise = 1 Then
            rs.Open(Rpt_CmdT(cn, SkProdSaleSql(typewisesale, "party_1.pname", f, fv, fdate1, tdate1, vals), vals.ToArray()))
            SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / LEVEL", "PRODUCT", "QTY", "FREE", "AMOUNT"}, New Integer() {3000, 3500, 1200, 1200, 1500}, 2, "|| SalesMan Summary ||", title)
        Else
            Dim u As String = "", t As String
            For Each t In New String() {"sale", "transferout"}
                ' typewisesale 1 keeps only sale, 2 keeps only transferout, and any other value
                ' keeps both; with 3 the two SELECTs are joined by UNION ALL.
                If (t = "sale" And typewisesale = 2) Or (t = "transferout" And typewisesale = 1) Then Continue For
                If u <> "" Then u = u & " UNION ALL "
                u = u & Replace("SELECT party_1.pname As grp, party.pname As Party, {t}.gross As gross, {t}.prodwisetax As tax, {t}.total As total FROM ({t} INNER JOIN party AS party_1 ON {t}.salespersonno = party_1.pcode) LEFT JOIN party ON {t}.pcode = party.pcode WHERE {t}.invdate Between ? And ? And " & f, "{t}", t)
                ' Each SELECT repeats the two date placeholders followed by those of f, so the
                ' dates and then fv are added once per table. With n filter values and both
                ' tables, vals holds 2 + n values, then 2 + n again.
                vals.Add(Rpt_MDY(fdate1)) : vals.Add(Rpt_MDY(tdate1)) : vals.AddRange(fv)
            Next
            ' Count(total) gives the number of bills with a total for each salesman and party, and
            ' the sums add gross, tax and total over both tables alike.
            rs.Open(Rpt_CmdT(cn, "SELECT grp, Party, Count(total) As bills, Sum(gross) As tgross, Sum(tax) As ttax, Sum(total) As ttotal FROM (" & u & ") GROUP BY grp, Party ORDER BY grp, Party", vals.ToArray()))
            SkFillGroupedGrid(myform, rs, New String() {"SALESMAN / PARTY", "BILLS", "GROSS", "TAX", "BILL AMOUNT"}, New Integer() {3500, 800, 1500, 1300, 1500}, 2, "|| SalesMan Summary ||", title)
        End If
        rs.Close()
        cn.Close()
        ' Only the first 200 characters of the report caption go to the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
