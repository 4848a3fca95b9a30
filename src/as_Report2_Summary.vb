' Builds an executive by product group sale grid for a period. It reads the invoice types from s
' and makes a filter on salesman names, sale month and optional groups. SkProdSaleSql then
' supplies the query, with a row label and a second column chosen by lvl. The grid headings and
' widths follow the same level.
Partial Public Class EvneVex
    ' Executive (salesman) x product group sale of cdate1..cdate2 (MM/dd/yyyy): s = ticked invoice types
    ' (DISTRIBUTION / TRANSFEROUT), SMan = quoted months ('May 24'), SManName = quoted salesman names,
    ' isselect = quoted product groups. lvl 1 = HQtr-wise summary (as_Report1_SummaryHqtrWise), 2 = summary, 3 = product detail.
    Public Sub as_Report2_Summary(ByVal myform As Object, ByVal s As String, ByVal decimalformat As String, ByVal exe_incdec_per As Double, ByVal cq1 As Integer, ByVal SMan As String, ByVal SManName As String, ByVal SMe1 As String, ByVal SMe2 As String, ByVal tit_inc_dec As String, ByVal chk_p As Boolean, ByVal RetGrp As Boolean, ByVal constring As String, ByVal CheckItem1 As Boolean, ByVal CheckItem2 As Boolean, ByVal isselect As String, ByVal onlygrid As Boolean, ByVal uptodt1 As Date, ByVal cdate1 As String, ByVal cdate2 As String, Optional ByVal lvl As Integer = 2)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' DISTRIBUTION adds 1 and TRANSFEROUT adds 2, so both give 3. With neither, the report
        ' takes both types, because 0 is sent on as 3.
        Dim mode As Integer = If(InStr(UCase(s), "DISTRIBUTION") > 0, 1, 0) + If(InStr(UCase(s), "TRANSFEROUT") > 0, 2, 0)
        Dim fv As New List(Of Object), vals As New List(Of Object)
        ' Months are matched against the invoice date formatted as 'mmm yy'. The group filter is
        ' added only when isselect is not blank.
        Dim f As String = "party_1.pname In " & SkIn(SManName, fv) & " And format({t}.invdate, 'mmm yy') In " & SkIn(SMan, fv) & If(Trim(isselect) = "", "", " And product.groupname In " & SkIn(isselect, fv))
        ' Level 1 labels the rows by HQtr, with BLANK for a missing district; the other levels
        ' label them by product group.
        Dim lab As String = If(lvl = 1, "iif(district.districtname Is Null, 'BLANK', district.districtname)", "product.groupname")
        Dim rs As New ADODB.Recordset
        ' The second column is the product group at level 1, the product name at level 3, and an
        ' empty literal at level 2.
        rs.Open(Rpt_CmdT(cn, SkProdSaleSql(If(mode = 0, 3, mode), "party_1.pname", f, fv, cdate1, cdate2, vals, lab, If(lvl = 1, "product.groupname", If(lvl = 3, "product.pname", "''"))), vals.ToArray()))
        ' The cdate strings are MM/dd/yyyy and are rearranged by position to day/month/year before
        ' CDate for the title.
        Dim d1 As Date = CDate(Mid(cdate1, 4, 2) & "/" & Left(cdate1, 2) & "/" & Right(cdate1, 4))
        Dim d2 As Date = CDate(Mid(cdate2, 4, 2) & "/" & Left(cdate2, 2) & "/" & Right(cdate2, 4))
        ' At level 2 the empty second column gets a width of 100, so it barely shows.
        SkFillGroupedGrid(myform, rs, New String() {"EXECUTIVE / " & If(lvl = 1, "HQtr", "GROUP"), If(lvl = 1, "GROUP", If(lvl = 3, "PRODUCT", "")), "QTY", "FREE", "AMOUNT"}, New Integer() {3500, If(lvl = 2, 100, 3500), 1200, 1200, 1500}, 2, "|| Executive Group Sales Summary ||", "Executive Product Group Wise Sales " & If(lvl = 3, "Detail", "Summary") & " From : " & Format(d1, "dd/MM/yyyy") & " To " & Format(d2, "dd/MM/yyyy"))
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
