' Builds one grid of supplier-by-product purchase totals across several company files: the current
' connection plus each file listed in companysub. For each file it reads the company's year, moves
' the asked period into that year and writes a heading row. It then runs a union of purchase and
' transfer-in lines grouped by supplier and product, and closes the block with a total row. The
' grid headings are set once, before any file is read.
Partial Public Class EvneVex

    ' Multi Year Supplier Company Wise Product: for this file and each company file of CompanySub
    ' (WArea1\<dbname>.accdb, password D_pwd), with cdt1..cdt2 moved into that file's year, a block
    ' of the purchases (sk_type 2) / transfers in (3) / both (1) by supplier and product for the
    ' suppliers sk_sqli20, products sk_sqli22 and makers sk_sqli18 (codes), with a bold total.
    Public Sub SupplierProductByPurchaseMULTI(ByVal myform As Object, ByVal constring As String, ByVal sk_sqli19 As String, ByVal sk_sqli21 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal sk_sqli20 As String, ByVal sk_sqli22 As Object, ByVal sk_type As Object, ByVal sk_sqli18 As Object, ByVal Sk_tempaa1 As Date, ByVal D_pwd As String, ByVal WArea1 As String, ByVal LoginOperator As String, Optional ByVal sk_temp4 As Object = Nothing, Optional ByVal sk_temp5 As Object = Nothing)
        On Error Resume Next
        ' Each code list becomes an array that serves both for its placeholders and for their
        ' values.
        Dim sup() As Object = Rpt_Items(sk_sqli20)
        Dim prd() As Object = Rpt_Items(sk_sqli22)
        Dim mak() As Object = Rpt_Items(sk_sqli18)
        ' The current file comes first, so its block is shown before the others.
        Dim files As New List(Of String)(New String() {constring})
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        cn.Open(constring)
        rs.Open("select dbname from companysub order by cname", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' Blank dbnames are skipped. A backslash goes between WArea1 and the name only when
            ' the name lacks one, e.g. WArea1 D:\Data with ABC gives D:\Data\ABC.accdb.
            If rs.Fields(0).Value & "" <> "" Then files.Add(Sk_GetConStrR(WArea1 & If(Left(rs.Fields(0).Value & "", 1) = "\", "", "\") & rs.Fields(0).Value & ".accdb", D_pwd))
            rs.MoveNext()
        Loop
        ' The recordset is closed only when it opened, since errors are passed over.
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        Dim h() As String = {"SUPPLIER", "PRODUCT", "QTY", "FREE", "AMOUNT"}
        Dim c As Integer
        myform.Text = "Multi Year Supplier Company Wise Product"
        myform.Label3.Text = "MULTI YEAR SUPPLIER COMPANY WISE PRODUCT FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(h.Length)
        For c = 0 To h.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, h(c))
            myform.MSHFlexGrid1.set_ColWidth(c, If(c < 2, 3500, 1300))
            myform.MSHFlexGrid1.set_ColAlignment(c, If(c < 2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        Dim f As String
        For Each f In files
            cn = New ADODB.Connection
            cn.Open(f)
            rs = New ADODB.Recordset
            rs.Open("select yearfrom, yearto, name from company", cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A file whose company table cannot be read is skipped, with no heading row.
            If rs.State <> ADODB.ObjectStateEnum.adStateOpen Then Continue For
            Dim y1 As Date = rs.Fields("yearfrom").Value
            ' The day and month of cdt1 are placed in the year where the file's year starts; if
            ' that falls before the start, the date moves a year on. Example: a year starting 1
            ' April with cdt1 on 15 January gives 15 January of the next calendar year.
            Dim d1 As Date = DateSerial(Year(y1), Month(cdt1), cdt1.Day)
            If d1 < y1 Then d1 = d1.AddYears(1)
            Dim r As Integer = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            ' The heading row reads as the company name, then the start year in four digits and
            ' the end year in two, as name yyyy-yy.
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs.Fields("name").Value & " " & Format(y1, "yyyy") & "-" & Format(rs.Fields("yearto").Value, "yy"))
            rs.Close()
            Dim sql As String = ""
            Dim vals As New List(Of Object)
            Dim t As String
            For Each t In New String() {"purchase", "transferin"}
                ' sk_type 3 drops purchase, 2 drops transferin, and any other value keeps both.
                If (t = "purchase" And Val(sk_type & "") = 3) Or (t = "transferin" And Val(sk_type & "") = 2) Then Continue For
                sql = sql & If(sql = "", "", " union all ") & Replace("select party.pname as sp, product.pname as pn, {t}detail.qtybilled as q, {t}detail.qtyfree as fr, {t}detail.total as amt from (({t}detail inner join {t} on {t}detail.sno={t}.sno) left join party on {t}.pcode=party.pcode) left join product on {t}detail.pno1=product.pno1 where {t}.sdate between ? and ? and {t}.pcode in (" & Rpt_Marks(sup) & ") and {t}detail.pno1 in (" & Rpt_Marks(prd) & ") and product.company in (" & Rpt_Marks(mak) & ")", "{t}", t)
                ' The end date keeps the length of the asked period, so a 30-day period starting
                ' at d1 ends 30 days later. The values follow the placeholder order of each
                ' SELECT: two dates, then suppliers, products and makers.
                vals.AddRange(New Object() {d1, d1.AddDays((cdt2 - cdt1).TotalDays), sup, prd, mak})
            Next
            rs = New ADODB.Recordset
            rs.Open(Rpt_CmdT(cn, "select sp, pn, sum(q), sum(fr), sum(amt) from (" & sql & ") as x group by sp, pn order by sp, pn", vals.ToArray()))
            ' The totals start at zero for each file, so each block gets its own TOTAL row for
            ' columns 2 to 4.
            Dim tot(h.Length - 1) As Double
            Rpt_AddRows(myform, rs, 2, tot)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            cn.Close()
            Rpt_TotalRow(myform, "TOTAL", ",2,3,4,", tot)
        Next
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
