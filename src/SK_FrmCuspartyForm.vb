' Presents up to five tickable lists, each filled from SQL or from a fixed option string, and lets
' one list be narrowed by the ticks in the list before it. LoadList must run for every wanted list
' before the form is shown, because OnLoad lays out only lists whose data is set. Ticking in one
' list re-filters the next through ShowRows, which then cascades onward. Each row keeps its load
' position in hidden column 0, so ticks can be written back to the stored rows whatever subset is
' on show.
Imports System.Text.RegularExpressions

' The selection form behind Sk_ModCusparty.SK_FrmCusparty: up to five lists, each row ticked
' ("1" in column 1, "0" when not), name in column 2, code in column 3; OK or Cancel closes it.
Public Class SK_FrmCuspartyForm
    Inherits Form

    ''' <summary>
    ''' Callers read ticks through these names; the constructor points them at the same grids as the
    ''' private array.
    ''' </summary>
    Public MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4, MSHFlexGrid5 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public Check1 As New CheckBox With {.AutoSize = True}
    Public Check2 As New CheckBox With {.AutoSize = True}
    Public cbCheckReject As New CheckBox With {.Visible = False}
    Public Text1 As New TextBox With {.Width = 80}
    Public Label23 As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Public Label24 As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Public cmdOK As New Button With {.Text = "&OK", .DialogResult = DialogResult.OK}
    Public cmdCancel As New Button With {.Text = "&Cancel", .DialogResult = DialogResult.Cancel}

    Private grids(4) As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    ''' <summary>
    ''' data(k) holds every row loaded for list k, shown or not. Nothing marks a list not loaded or
    ''' loaded from blank text, and layout, ticking and filtering all skip such a list.
    ''' </summary>
    Private data(4) As List(Of String())
    Private oneOnly(4) As Boolean
    ''' <summary>
    ''' filterField(k) is the field of list k that is compared with field filterParent(k) of the
    ''' list before it. Fields count from 0 after the two leading columns, and -1 means the list is
    ''' not filtered.
    ''' </summary>
    Private filterField() As Integer = {-1, -1, -1, -1, -1}
    Private filterParent(4) As Integer
    Private bar As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False
        For k As Integer = 0 To 4
            grids(k) = New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid With {.Visible = False, .Name = "MSHFlexGrid" & (k + 1), .Rows = 1}
            AddHandler grids(k).MouseDown, AddressOf GridMouse
            AddHandler grids(k).KeyDown, AddressOf GridKey
            Controls.Add(grids(k))
        Next
        MSHFlexGrid1 = grids(0) : MSHFlexGrid2 = grids(1) : MSHFlexGrid3 = grids(2) : MSHFlexGrid4 = grids(3) : MSHFlexGrid5 = grids(4)
        bar.Controls.AddRange(New Control() {Label23, Text1, Check1, Check2, Label24, cmdOK, cmdCancel, cbCheckReject})
        Controls.Add(bar)
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    ' Fills list k (0-4) from SQL or, when isList, from a comma list of options.
    Friend Sub LoadList(ByVal k As Integer, ByVal text As String, ByVal isList As Boolean, ByVal captions As String, ByVal widths As String, ByVal oneRow As Boolean, ByVal cn As Object)
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = grids(k)
        Dim rows As New List(Of String())
        Dim nf As Integer = 2
        ' The state is reset before the blank-text check, so blank text leaves data(k) as Nothing
        ' even after an earlier load.
        oneOnly(k) = oneRow : filterField(k) = -1 : data(k) = Nothing
        g.Rows = 1
        If text.Trim() = "" Then Return
        If isList Then
            Dim items() As String = text.Split(","c)
            For i As Integer = 0 To items.Length - 1
                Dim t As String = items(i).Trim(), tick As String = "0"
                ' Leading |XX| marks: |SL| ticks the option at the start; others are dropped.
                Do While t.StartsWith("|") AndAlso t.IndexOf("|", 1) > 0
                    If t.ToUpper().StartsWith("|SL|") Then tick = "1"
                    t = t.Substring(t.IndexOf("|", 1) + 1).Trim()
                Loop
                ' An option row holds its position twice, as the hidden number and as the code.
                ' For "Yes,|SL|No" the rows are 1,0,Yes,1 and 2,1,No,2.
                rows.Add(New String() {CStr(i + 1), tick, t, CStr(i + 1)})
            Next
        Else
            ' A trailing ::n=m is cut from the SQL and kept as the filter. With "::1=0", field 1
            ' of each row is matched against field 0 of the ticked rows in the list before.
            Dim m As Match = Regex.Match(text, "::\s*(\d+)\s*=\s*(\d+)\s*$")
            If m.Success Then
                text = text.Substring(0, m.Index)
                filterField(k) = CInt(m.Groups(1).Value) : filterParent(k) = CInt(m.Groups(2).Value)
            End If
            Try
                Dim rs As New ADODB.Recordset
                rs.Open(text, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
                nf = rs.Fields.Count
                Do While Not rs.EOF
                    ' Each row has a position column, a tick column and one column per field, so
                    ' the array holds nf+2 entries.
                    Dim r(nf + 1) As String
                    r(0) = CStr(rows.Count + 1) : r(1) = "0"
                    For i As Integer = 0 To nf - 1
                        r(i + 2) = rs.Fields(i).Value & ""
                    Next
                    rows.Add(r)
                    rs.MoveNext()
                Loop
                rs.Close()
            Catch ex As Exception
                Console.Error.WriteLine("Sk_LoadCusparty list " & (k + 1) & ": " & ex.Message)
            End Try
            ' A filter field past the last query field is dropped, so ShowRows never indexes
            ' beyond the end of a row.
            If filterField(k) >= nf Then filterField(k) = -1
        End If
        data(k) = rows
        g.FixedRows = 1
        g.Cols = nf + 2
        Dim caps() As String = captions.Split(","c), ws() As String = widths.Split(","c)
        ' w starts with the 300-twip tick column and adds every field width, in twips.
        Dim w As Integer = 300
        g.set_ColWidth(0, 0) : g.set_ColWidth(1, 300)
        For i As Integer = 0 To nf - 1
            g.set_TextMatrix(0, i + 2, If(i < caps.Length, caps(i).Trim(), ""))
            g.set_ColWidth(i + 2, If(i < ws.Length, CInt(Val(ws(i))), 0))
            w += If(i < ws.Length, CInt(Val(ws(i))), 0)
        Next
        Dim h As Integer = (g.Font.Height + 4) * (rows.Count + 1) + 4
        ' Twips divided by 15 give pixels at 96 dpi. The list is kept between 120 and 640 pixels
        ' wide and at most 300 high, with 22 extra pixels for a scroll bar when the rows need more
        ' height. Widths "3000,1200" give w 4500, which is 300 pixels plus 4.
        g.Size = New Size(Math.Max(120, Math.Min(640, w \ 15 + If(h > 300, 22, 4))), Math.Min(300, h))
        g.Visible = True
        ShowRows(k)
    End Sub

    ' Puts list k's rows on show: all of them, or for a "::n=m" list those whose field n matches
    ' field m of a ticked row of the list before (all when none is ticked). Ticks are kept.
    Private Sub ShowRows(ByVal k As Integer)
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = grids(k)
        If data(k) Is Nothing Then Return
        For r As Integer = 1 To g.Rows - 1
            ' Ticks on show are copied back through the hidden position before the rebuild: row
            ' "5" writes to data(k)(4). Rows hidden by the filter therefore keep their tick.
            data(k)(CInt(Val(g.get_TextMatrix(r, 0))) - 1)(1) = g.get_TextMatrix(r, 1)
        Next
        Dim keys As New List(Of String)
        If k > 0 AndAlso filterField(k) >= 0 AndAlso data(k - 1) IsNot Nothing Then
            Dim pg As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = grids(k - 1)
            For r As Integer = 1 To pg.Rows - 1
                ' Keys are read from the parent grid as displayed, with the column clamped to its
                ' last one, so only ticked parent rows now on show count.
                If pg.get_TextMatrix(r, 1) = "1" Then keys.Add(pg.get_TextMatrix(r, Math.Min(filterParent(k) + 2, pg.Cols - 1)))
            Next
        End If
        Dim shown As New List(Of String())
        For Each row As String() In data(k)
            ' keys is empty when the list is unfiltered, when the parent has no data or when
            ' nothing there is ticked, and then every row is shown.
            If keys.Count = 0 OrElse keys.Contains(row(filterField(k) + 2)) Then shown.Add(row)
        Next
        g.Rows = shown.Count + 1
        For r As Integer = 1 To shown.Count
            For c As Integer = 0 To shown(r - 1).Length - 1
                g.set_TextMatrix(r, c, shown(r - 1)(c))
            Next
        Next
        g.Row = 0
        ' Re-filtering cascades, because a change here can alter which ticked rows list k+1 shows,
        ' and those drive list k+2.
        If k < 4 AndAlso filterField(k + 1) >= 0 Then ShowRows(k + 1)
    End Sub

    ' A click or Space ticks or unticks the current row; a one-row-only list keeps one tick.
    Private Sub Toggle(ByVal k As Integer)
        ' k is -1 when the sender is not one of the five grids.
        If k < 0 OrElse data(k) Is Nothing Then Return
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = grids(k)
        Dim r As Integer = g.Row
        If r < 1 OrElse r >= g.Rows Then Return
        Dim v As String = If(g.get_TextMatrix(r, 1) = "1", "0", "1")
        ' In a one-row list the clicked row always ends ticked and every other row is cleared, so
        ' a second click does not untick it.
        If oneOnly(k) Then
            For i As Integer = 1 To g.Rows - 1
                g.set_TextMatrix(i, 1, "0")
            Next
            v = "1"
        End If
        g.set_TextMatrix(r, 1, v)
        g.Invalidate()
        If k < 4 AndAlso filterField(k + 1) >= 0 Then ShowRows(k + 1)
    End Sub

    ' The grid moves Row only for a click on a row of items, so Row is put back on the header
    ' after each click: a click on the header then ticks nothing.
    Private Sub GridMouse(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        Toggle(Array.IndexOf(grids, sender))
        CType(sender, Control).Focus()
        sender.Row = 0
    End Sub

    Private Sub GridKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Space is marked handled so it toggles once and is not also handled by the grid.
        If e.KeyCode = Keys.Space Then Toggle(Array.IndexOf(grids, sender)) : e.Handled = True
    End Sub

    ' Lays the shown lists out two to a line, with the options and buttons below.
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim x As Integer = 8, y As Integer = 8, lineH As Integer = 0, maxW As Integer = 200, n As Integer = 0
        For k As Integer = 0 To 4
            If data(k) Is Nothing Then Continue For
            ' Lists go two to a line; a third starts a new line below the taller of the two before
            ' it.
            If n = 2 Then
                x = 8 : y += lineH + 8 : lineH = 0 : n = 0
            End If
            grids(k).Location = New Point(x, y)
            x += grids(k).Width + 8 : lineH = Math.Max(lineH, grids(k).Height) : maxW = Math.Max(maxW, x) : n += 1
        Next
        bar.Location = New Point(8, y + lineH + 8)
        ' The width is the larger of the lists' right edge and the bar's width. The height ends 8
        ' pixels below the bar.
        ClientSize = New Size(Math.Max(maxW, bar.PreferredSize.Width + 16), bar.Top + bar.PreferredSize.Height + 8)
        ' Layout runs before the base call, which raises Load, so Load handlers see the final
        ' sizes.
        MyBase.OnLoad(e)
    End Sub

End Class
