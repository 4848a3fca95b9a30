Partial Public Class EvneVex
    ' Fills myform.MSHFlexGrid1 from rs for the salesman/collection report workers: rs field 0 is the
    ' group (a yellow heading row and a bold TOTAL row per group), fields 1.. fill columns 0..h.Length-1;
    ' the first nt columns are text (dates as dd/MM/yyyy), the others amounts that are totalled.
    ' Returns False (after "No Record Found..") when rs is empty or the user stops the report.
    Friend Function SkFillGroupedGrid(ByVal myform As Object, ByVal rs As ADODB.Recordset, ByVal h() As String, ByVal w() As Integer, ByVal nt As Integer, ByVal title As String, ByVal label As String) As Boolean
        Dim c, r, process As Integer
        Dim grp As String = Nothing
        Dim v As Object
        Dim st(h.Length), gt(h.Length) As Double
        With myform
            .Text = title
            .Label3.Text = label
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(h.Length)
            For c = 0 To h.Length - 1
                .MSHFlexGrid1.set_TextMatrix(0, c, h(c))
                .MSHFlexGrid1.set_ColWidth(c, w(c))
                .MSHFlexGrid1.set_ColAlignment(c, If(c < nt, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
            Next
            If rs.RecordCount <= 0 Then
                MsgBox("No Record Found..")
                Return False
            End If
            process = pmsSetProcess("Please Wait !!! Preparing Report.....", label)
            Do
                If rs.EOF OrElse grp Is Nothing OrElse grp <> rs.Fields(0).Value & "" Then
                    If grp IsNot Nothing Then
                        r = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = r + 1
                        .MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL : " & grp)
                        For c = 0 To h.Length - 1
                            If c >= nt Then .MSHFlexGrid1.set_TextMatrix(r, c, Format(st(c), "0.00"))
                            gt(c) = gt(c) + st(c)
                            st(c) = 0
                            .MSHFlexGrid1.Row = r
                            .MSHFlexGrid1.Col = c
                            .MSHFlexGrid1.CellFontBold = True
                        Next
                    End If
                    If rs.EOF Then Exit Do
                    grp = rs.Fields(0).Value & ""
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                    .MSHFlexGrid1.set_TextMatrix(r, 0, grp)
                    .MSHFlexGrid1.Row = r
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
                If pmsProcessStatus(process, "") Then
                    pmsCloseProcess(process)
                    Return False
                End If
                r = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = r + 1
                For c = 0 To h.Length - 1
                    v = rs.Fields(c + 1).Value
                    If c < nt Then
                        .MSHFlexGrid1.set_TextMatrix(r, c, If(TypeOf v Is Date OrElse v & "" Like "####-##-## ##:##:##", Format(CDate(v), "dd/MM/yyyy"), v & ""))
                    Else
                        st(c) = st(c) + Val(v & "")
                        .MSHFlexGrid1.set_TextMatrix(r, c, Format(Val(v & ""), "0.00"))
                    End If
                Next
                rs.MoveNext()
            Loop
            r = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = r + 1
            .MSHFlexGrid1.set_TextMatrix(r, 0, "GRAND TOTAL")
            For c = 0 To h.Length - 1
                If c >= nt Then .MSHFlexGrid1.set_TextMatrix(r, c, Format(gt(c), "0.00"))
                .MSHFlexGrid1.Row = r
                .MSHFlexGrid1.Col = c
                .MSHFlexGrid1.CellFontBold = True
            Next
            pmsCloseProcess(process)
        End With
        Return True
    End Function

    ' Product sale lines of d1..d2 (MM/dd/yyyy) summed per grp, level and product: mode 1 = sale, 2 = transfer-out,
    ' 3 = both. grp and filt may name {t} (the bill table), party_1 (salesman), party (customer), district
    ' (customer's HQtr), party_2 (product company), ProdLevel4 and product; lab / prod give the two text columns.
    ' filt's ? marks take the values fv; each part's values go into vals (for Rpt_CmdT).
    Friend Function SkProdSaleSql(ByVal mode As Integer, ByVal grp As String, ByVal filt As String, ByVal fv As List(Of Object), ByVal d1 As String, ByVal d2 As String, ByVal vals As List(Of Object), Optional ByVal lab As String = "ProdLevel4.Sname", Optional ByVal prod As String = "product.pname") As String
        Dim u As String = ""
        Dim t As String
        For Each t In New String() {"sale", "transferout"}
            If (t = "sale" And mode = 2) Or (t = "transferout" And mode = 1) Then Continue For
            If u <> "" Then u = u & " UNION ALL "
            u = u & Replace("SELECT " & grp & " As grp, " & lab & " As Label, " & prod & " As Product, {d}.quantity As qty, {d}.freequantity As free, {d}.quantity*{d}.rate-{d}.discount As amt FROM (((({t} INNER JOIN {d} ON {t}.invno = {d}.invno) LEFT JOIN party AS party_1 ON {t}.salespersonno = party_1.pcode) LEFT JOIN party ON {t}.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN ((product LEFT JOIN party AS party_2 ON product.company = party_2.pcode) LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno) ON product.pno1 = LevelProducts.Pno1) ON {d}.pno1 = product.pno1 WHERE {t}.invdate Between ? And ? And " & filt, "{d}", t & "detail").Replace("{t}", t)
            vals.Add(Rpt_MDY(d1)) : vals.Add(Rpt_MDY(d2)) : vals.AddRange(fv)
        Next
        Return "SELECT grp, Label, Product, Sum(qty) As tqty, Sum(free) As tfree, Sum(amt) As tamt FROM (" & u & ") GROUP BY grp, Label, Product ORDER BY grp, Label, Product"
    End Function

    ' "(?,?..)" for the items of a caller's list ("12,15" or "'A','B'"), the items added to fv.
    Friend Function SkIn(ByVal list As Object, ByVal fv As List(Of Object)) As String
        Dim items() As Object = Rpt_Items(list)
        fv.Add(items)
        Return "(" & Rpt_Marks(items) & ")"
    End Function
End Class
