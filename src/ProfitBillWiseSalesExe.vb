' Builds a bill-wise profit grid for one salesman over a date range, from sale bills, transfer-out
' bills or both. The invoice-type choice is read from the still-open selection form's grid, which
' is then closed. One line query per chosen table is joined into a union, with its values bound
' through Rpt_CmdT and its dates parsed by Rpt_MDY. Lines are folded into one grid row per bill
' and a TOTAL row is appended. A second pass formats the amounts, derives profit and percentage
' for every row, and the run is logged with WriteUserlog.
Partial Public Class EvneVex
    ' Bill-wise profit of one sales executive (AGN_broker_SMAN = his party code) for J..K (MM/dd/yyyy).
    ' The invoice type (Distribution / Transferout) is read from the selection list the caller left open.
    Public Sub ProfitBillWiseSalesExe(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal J As String, ByVal K As String, ByVal ped As Object, ByVal AGN_broker_SMAN As String, ByVal LoginOperator As String)
        ' Under On Error Resume Next a failing step is skipped and execution continues, so a
        ' failed open or query still reaches the grid code.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sl As Boolean = True, tr As Boolean = True
        With Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1
            ' The choice narrows to one table only when exactly one of rows 1 and 2 is ticked;
            ' both or neither leave sl and tr True. For example, row 1 "1" and row 2 "" give sl
            ' True and tr False.
            If .Rows > 2 AndAlso (.TextMatrix(1, 1) = "1" Xor .TextMatrix(2, 1) = "1") Then
                sl = (.TextMatrix(1, 1) = "1")
                tr = Not sl
            End If
        End With
        Sk_ModCusparty.SK_FrmCusparty.Close()
        ' An empty code becomes "0" so the CLng(Val(...)) bindings below always receive a number.
        If Trim(AGN_broker_SMAN & "") = "" Then AGN_broker_SMAN = "0"
        Dim q As String = "", t As String, d As String
        Dim vals As New List(Of Object)
        For Each t In New String() {"sale", "transferout"}
            If (t = "sale" And sl) Or (t = "transferout" And tr) Then
                d = t & "detail"
                If q <> "" Then q = q & " UNION ALL "
                ' Cost is billed plus free quantity times the highest stock netrate for the same
                ' product and batch, while saleamt counts only billed quantity less discount, so
                ' free goods lower the profit.
                q = q & "SELECT " & t & ".invno As invno, " & t & ".invdate As invdate, party.pname As party, " & d & ".quantity*" & d & ".rate-" & d & ".discount As saleamt, (" & d & ".quantity+" & d & ".freequantity)*(SELECT Max(stock.netrate) FROM stock WHERE stock.pno1 = " & d & ".pno1 And stock.batchno = " & d & ".batchno) As cost FROM (" & t & " INNER JOIN " & d & " ON " & t & ".invno = " & d & ".invno) LEFT JOIN party ON " & t & ".pcode = party.pcode WHERE " & t & ".salespersonno = ? And " & t & ".invdate Between ? And ?"
                ' Each part adds three values in the order of its ? marks (salesman, from date, to
                ' date), so with both parts vals holds six.
                vals.Add(CLng(Val(AGN_broker_SMAN))) : vals.Add(Rpt_MDY(J)) : vals.Add(Rpt_MDY(K))
            End If
        Next
        Dim rs As New ADODB.Recordset
        ' Ordering by invdate then invno keeps each bill's lines adjacent, which the per-bill
        ' folding below relies on.
        rs.Open(Rpt_CmdT(cn, q & " ORDER BY invdate, invno", vals.ToArray()))
        Dim sm As New ADODB.Recordset
        sm.Open(Rpt_CmdT(cn, "select pname from party where pcode = ?", CLng(Val(AGN_broker_SMAN))))
        Dim h() As String = {"BILL NO", "DATE", "PARTY", "SALE AMT", "COST", "PROFIT", "PROFIT %"}
        Dim w() As Integer = {1500, 1100, 3500, 1400, 1400, 1400, 1000}
        Dim c, r As Integer
        Dim inv As String = Nothing
        Dim ts, tc As Double
        With myform
            .Text = "|| Bill Wise Profit By Sales Exec ||"
            .Label3.Text = "Bill Wise Profit Of " & IIf(sm.RecordCount > 0, sm.Fields("pname").Value & "", "") & " From : " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(h.Length)
            For c = 0 To h.Length - 1
                .MSHFlexGrid1.set_TextMatrix(0, c, h(c))
                .MSHFlexGrid1.set_ColWidth(c, w(c))
                .MSHFlexGrid1.set_ColAlignment(c, IIf(c < 3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter))
            Next
            ' This early exit closes only cn, and leaves the grid with just its header row.
            If rs.RecordCount = 0 Then
                MsgBox("No Record Found..")
                cn.Close()
                Exit Sub
            End If
            Do While Not rs.EOF
                ' A new grid row starts only when invno changes; later lines of the same bill add
                ' into row r.
                If inv <> rs.Fields("invno").Value Then
                    inv = rs.Fields("invno").Value
                    r = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = r + 1
                    .MSHFlexGrid1.set_TextMatrix(r, 0, inv)
                    .MSHFlexGrid1.set_TextMatrix(r, 1, Format(rs.Fields("invdate").Value, "dd/MM/yyyy"))
                    .MSHFlexGrid1.set_TextMatrix(r, 2, rs.Fields("party").Value & "")
                End If
                ' Running sums live in the row's own cells and are read back with Val, so lines of
                ' 100 and 50 leave 150.
                .MSHFlexGrid1.set_TextMatrix(r, 3, Val(.MSHFlexGrid1.get_TextMatrix(r, 3)) + Val(rs.Fields("saleamt").Value & ""))
                .MSHFlexGrid1.set_TextMatrix(r, 4, Val(.MSHFlexGrid1.get_TextMatrix(r, 4)) + Val(rs.Fields("cost").Value & ""))
                ts = ts + Val(rs.Fields("saleamt").Value & "")
                tc = tc + Val(rs.Fields("cost").Value & "")
                rs.MoveNext()
            Loop
            r = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = r + 1
            .MSHFlexGrid1.set_TextMatrix(r, 0, "TOTAL")
            .MSHFlexGrid1.set_TextMatrix(r, 3, ts)
            .MSHFlexGrid1.set_TextMatrix(r, 4, tc)
            ' The range ends at the TOTAL row, so it also gets profit and percentage; ts and tc
            ' are reused here as that row's values.
            For r = 1 To .MSHFlexGrid1.Rows - 1
                ts = Val(.MSHFlexGrid1.get_TextMatrix(r, 3))
                tc = Val(.MSHFlexGrid1.get_TextMatrix(r, 4))
                .MSHFlexGrid1.set_TextMatrix(r, 3, Format(ts, "0.00"))
                .MSHFlexGrid1.set_TextMatrix(r, 4, Format(tc, "0.00"))
                .MSHFlexGrid1.set_TextMatrix(r, 5, Format(ts - tc, "0.00"))
                ' For sale 200 and cost 150 this gives 25.00. The inner IIf guards the division
                ' because IIf evaluates both branches.
                .MSHFlexGrid1.set_TextMatrix(r, 6, IIf(ts <> 0, Format((ts - tc) * 100 / IIf(ts = 0, 1, ts), "0.00"), ""))
            Next
            ' Bold is set cell by cell by moving Row and Col across the last row, the TOTAL row.
            r = .MSHFlexGrid1.Rows - 1
            For c = 0 To h.Length - 1
                .MSHFlexGrid1.Row = r
                .MSHFlexGrid1.Col = c
                .MSHFlexGrid1.CellFontBold = True
            Next
        End With
        rs.Close()
        cn.Close()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub
End Class
