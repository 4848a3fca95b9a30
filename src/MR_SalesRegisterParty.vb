Partial Public Class EvneVex

    ' One company file's block of the MULTIHEAD SALE REGISTER PARTY: below the company's banner
    ' row in Form11's grid (headings set by the caller), a row a party of selName (codes) with its sale and transfer-out
    ' bills of fdt1..todt (this file's MM/dd/yyyy dates), registered (bstno set) when only
    ' flag_reg is 1, unregistered when only flag_unreg is 1, and sales above Pft; then a bold
    ' total. Returns the next free row.
    Public Function MR_SalesRegisterParty(ByVal Form11 As Object, ByVal ConStr As String, ByVal rptno As Object, ByVal fdt1 As String, ByVal todt As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal flag_reg As Object, ByVal flag_unreg As Object, ByVal cnt As Object, ByVal Pft As Double, ByVal selName As String, ByVal h_cdt1 As Object, ByVal LoginOperator As String, ByVal retval8 As Object, ByVal retval9 As Object) As Long
        On Error Resume Next
        Dim g As Object = Form11.MSHFlexGrid1
        ' The block starts below the caller's banner, the last row with a caption.
        Dim m4 As Integer = g.Rows - 1
        Do While m4 > 0 AndAlso g.get_TextMatrix(m4, 0) & "" = ""
            m4 = m4 - 1
        Loop
        m4 = m4 + 1
        Dim n As Integer = g.get_Cols
        Dim cn As New ADODB.Connection
        cn.Open(ConStr)
        Dim pcs() As Object = Rpt_Items(selName)
        Dim vals As New List(Of Object)
        Dim src As String = Rpt_BillSrc(3, Rpt_MDY(fdt1), Rpt_MDY(todt), " and {t}.pcode in (" & Rpt_Marks(pcs) & ")", New Object() {pcs}, vals)
        Dim rf As String = ""
        If Val(flag_reg & "") = 1 And Val(flag_unreg & "") <> 1 Then rf = " where party.bstno<>''"
        If Val(flag_reg & "") <> 1 And Val(flag_unreg & "") = 1 Then rf = " where (party.bstno is null or party.bstno='')"
        vals.Add(Pft)
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, "select party.pname, party.address1, party.city, district.districtname, party.dlno, sum(x.tax), sum(x.saleamt), sum(x.disc), sum(x.cdisc), sum(x.adj), sum(x.roff), sum(x.netamt), sum(x.onamt), sum(x.tax), sum(x.onamt+x.tax), count(x.bno) from ((" & src & ") as x inner join party on x.pc=party.pcode) left join district on party.partydistrict=district.districtno" & rf &
            " group by party.pname, party.address1, party.city, district.districtname, party.dlno having sum(x.saleamt) > ? order by party.pname", vals.ToArray()))
        ' query columns 5.. go to Local tax, Sales, Discount, then Cash Dis .. No. of Bills
        Dim cols() As Integer = {5, 7, 8, n - 9, n - 8, n - 7, n - 6, n - 5, n - 4, n - 3, n - 2}
        Dim tot(n - 1) As Double
        Dim c As Integer
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            g.Rows = m4 + 1
            For c = 0 To 4
                g.set_TextMatrix(m4, c, rs.Fields(c).Value & "")
            Next
            For c = 0 To cols.Length - 1
                tot(cols(c)) = tot(cols(c)) + Val(rs.Fields(c + 5).Value & "")
                g.set_TextMatrix(m4, cols(c), Format(Val(rs.Fields(c + 5).Value & ""), If(c = cols.Length - 1, "0", "0.00")))
            Next
            m4 = m4 + 1
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        g.Rows = m4 + 1
        g.set_TextMatrix(m4, 0, "TOTAL")
        For c = 0 To cols.Length - 1
            g.set_TextMatrix(m4, cols(c), Format(tot(cols(c)), If(c = cols.Length - 1, "0", "0.00")))
        Next
        g.Row = m4
        For c = 0 To n - 1
            g.Col = c
            g.CellFontBold = True
        Next
        WriteUserlog("MULTIHEAD SALE REGISTER PARTY", Mid(Form11.Label3.Text, 1, 200), ConStr, LoginOperator)
        Return m4 + 1
    End Function

End Class
