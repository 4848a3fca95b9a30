Partial Public Class EvneVex

    ' Shared by the report workers: writes the rows of one
    ' query (SQL text or a Command with ? parameters) into myform's grid below the headings in
    ' row 0. heads, widths (twips) and aligns are comma lists, one entry a column. Columns named
    ' in sumCols (",3,4,") are shown as 0.00 and summed into a bold Total row. Date values are
    ' shown dd/MM/yyyy. Returns the number of detail rows written.
    Private Function Rpt_FillGrid(ByVal myform As Object, ByVal cn As ADODB.Connection, ByVal src As Object, ByVal heads As String, ByVal widths As String, ByVal aligns As String, Optional ByVal sumCols As String = "") As Integer
        Dim h() As String = Split(heads, ",")
        Dim w() As String = Split(widths, ",")
        Dim a() As String = Split(aligns, ",")
        Dim tot(h.Length - 1) As Double
        Dim c, r As Integer
        Dim v As Object
        Dim rs As New ADODB.Recordset
        rs.Open(src, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(h.Length)
        For c = 0 To h.Length - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c, Trim(h(c)))
            myform.MSHFlexGrid1.set_ColWidth(c, Val(w(c)))
            myform.MSHFlexGrid1.set_ColAlignment(c, Val(a(c)))
        Next
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            r = r + 1
            myform.MSHFlexGrid1.Rows = r + 1
            For c = 0 To h.Length - 1
                v = rs.Fields(c).Value
                If InStr(sumCols, "," & c & ",") > 0 Then
                    If Not IsDBNull(v) Then tot(c) = tot(c) + CDbl(v) Else v = 0
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(CDbl(v), "0.00"))
                ElseIf IsDBNull(v) Then
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, "")
                ElseIf TypeOf v Is Date Then
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(v, "dd/MM/yyyy"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, CStr(v))
                End If
            Next
            rs.MoveNext()
        Loop
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If sumCols <> "" And r > 0 Then Rpt_TotalRow(myform, "Total", sumCols, tot)
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1
        Return r
    End Function

    ' Adds a bold row with caption in column 0 and tot(c) in each column named in sumCols.
    Private Sub Rpt_TotalRow(ByVal myform As Object, ByVal caption As String, ByVal sumCols As String, ByVal tot() As Double)
        Dim c As Integer
        Dim r As Integer = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = r + 1
        myform.MSHFlexGrid1.set_TextMatrix(r, 0, caption)
        For c = 0 To tot.Length - 1
            If InStr(sumCols, "," & c & ",") > 0 Then myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(tot(c), "0.00"))
        Next
        myform.MSHFlexGrid1.Row = r
        For c = 0 To myform.MSHFlexGrid1.Cols - 1
            myform.MSHFlexGrid1.Col = c
            myform.MSHFlexGrid1.CellFontBold = True
        Next
    End Sub

End Class
