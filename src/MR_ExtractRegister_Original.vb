' Builds a warehouse stock register in the form's grid for the products listed in prdstr, with one
' row per product showing opening, receipt, issue and closing quantities, followed by a total row.
' A grouped query over Rpt_StockMoves gets receipts and issues per product and stores them in a
' dictionary keyed by product number. A second query then walks the products in name order and
' fetches each opening stock at cdt1. The heading shows cdt1 and cdt2, while the movement query
' uses fromdate and todate.
Partial Public Class EvneVex

    ' EXTRACT OF WAREHOUSE STOCK REGISTER (the version before the change): one row a product of
    ' prdstr (pno1 list; pcostr holds the same products' names quoted), its opening stock at
    ' cdt1, its receipts and issues (every stock movement, Rpt_StockMoves) from fromdate to
    ' todate (MM/dd/yyyy) and the closing stock, with bold totals.
    Public Sub MR_ExtractRegister_Original(ByVal myform As Object, ByVal constring As String, ByVal fromdate As String, ByVal todate As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal prdstr As String, ByVal pcostr As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' On Error Resume Next skips any failing statement, and the rs.State checks in the loop
        ' conditions keep a recordset that failed to open from being read.
        On Error Resume Next
        If prdstr = "" Then Exit Sub
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim ps() As Object = Rpt_Items(prdstr)
        Dim vals As New List(Of Object)
        ' Rpt_StockMoves fills vals with the values for its parameter marks, and vals goes to
        ' Rpt_CmdT with the statement; the outer query sums quantity in and out for each pno1.
        Dim sql As String = "select t.pno1, sum(t.qi) as qin, sum(t.qo) as qout from (" & Rpt_StockMoves(False, Rpt_MDY(fromdate), Rpt_MDY(todate), " and {p} in (" & Rpt_Marks(ps) & ")", ps, vals) & ") as t group by t.pno1"
        Dim mv As New Dictionary(Of String, Double())
        Dim rs As New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, sql, vals.ToArray()), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            ' Keys are the text form of pno1, the same form the lookup below uses, so the two
            ' queries' field types need not match.
            mv(CStr(rs.Fields("pno1").Value)) = New Double() {Val(rs.Fields("qin").Value & ""), Val(rs.Fields("qout").Value & "")}
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        myform.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER"
        myform.Label3.Text = "EXTRACT OF WAREHOUSE STOCK REGISTER FROM: " & Format(cdt1, "dd/MM/yyyy") & " TO: " & Format(cdt2, "dd/MM/yyyy")
        Dim heads() As String = Split("PRODUCT NAME,OPENING,RECEIPT,ISSUE,CLOSING", ",")
        Dim c, r As Integer
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(heads.Length)
        For c = 0 To heads.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, heads(c))
            myform.MSHFlexGrid1.set_ColWidth(c, IIf(c = 0, 4000, 1400))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c = 0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
        Next
        Dim tot(4) As Double
        Dim v(4) As Double
        rs = New ADODB.Recordset
        rs.Open(Rpt_CmdT(cn, "select pno1, pname from product where pno1 in (" & Rpt_Marks(ps) & ") order by pname", ps), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            v(1) = Val(ReturnOpeningStock_g170318(rs.Fields("pno1").Value, cdt1, constring) & "")
            v(2) = 0 : v(3) = 0
            ' A product with no movement in the range keeps 0 receipts and 0 issues.
            If mv.ContainsKey(CStr(rs.Fields("pno1").Value)) Then
                v(2) = mv(CStr(rs.Fields("pno1").Value))(0)
                v(3) = mv(CStr(rs.Fields("pno1").Value))(1)
            End If
            ' Closing is opening plus receipts minus issues, so 10 + 5 - 3 gives 12.
            v(4) = v(1) + v(2) - v(3)
            r = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = r + 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, rs.Fields("pname").Value & "")
            For c = 1 To 4
                myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(v(c), "0.00"))
                tot(c) = tot(c) + v(c)
            Next
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        cn.Close()
        ' The header row is fixed and the total row added only when at least one product row was
        ' written.
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
            Rpt_TotalRow(myform, "TOTAL", ",1,2,3,4,", tot)
        End If
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
