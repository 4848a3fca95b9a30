' Stands in for the Microsoft Hierarchical FlexGrid ActiveX control (MSHFlexGrid) as the program reaches it
' through its Windows Forms wrapper (AxMSHierarchicalFlexGridLib.AxMSHFlexGrid) and its enums
' (MSHierarchicalFlexGridLib): a Windows Forms control that holds the cells, paints and scrolls them.
' Only the members the program calls. Widths and heights are in twips, 15 to a pixel.
Imports System.Drawing
Imports System.Windows.Forms
Imports MSHierarchicalFlexGridLib

Namespace MSHierarchicalFlexGridLib
    ' Constants rather than an Enum: a file imports AlignmentSettings for its names and also calls Format(x, "0.00"),
    ' which an imported Enum would hide behind [Enum].Format.
    Public NotInheritable Class AlignmentSettings
        Private Sub New()
        End Sub
        Public Const flexAlignLeftTop As Integer = 0
        Public Const flexAlignLeftCenter As Integer = 1
        Public Const flexAlignLeftBottom As Integer = 2
        Public Const flexAlignCenterTop As Integer = 3
        Public Const flexAlignCenterCenter As Integer = 4
        Public Const flexAlignCenterBottom As Integer = 5
        Public Const flexAlignRightTop As Integer = 6
        Public Const flexAlignRightCenter As Integer = 7
        Public Const flexAlignRightBottom As Integer = 8
        Public Const flexAlignGeneral As Integer = 9
    End Class
    Public Enum FillStyleSettings
        flexFillSingle = 0
        flexFillRepeat = 1
    End Enum
    Public Enum SortSettings
        flexSortNone = 0
        flexSortGenericAscending = 1
        flexSortGenericDescending = 2
        flexSortNumericAscending = 3
        flexSortNumericDescending = 4
        flexSortStringNoCaseAscending = 5
        flexSortStringNoCaseDescending = 6
        flexSortStringAscending = 7
        flexSortStringDescending = 8
        flexSortCustom = 9
        flexSortUseColSort = 10
    End Enum
End Namespace

Namespace AxMSHierarchicalFlexGridLib
    ' The control's VB6 forms: TextMatrix(r, c), ColWidth(c), Cols, ... The wrapper's methods get_X/set_X are in
    ' AxMSHFlexGrid below, since VB names a property's own accessors get_X/set_X and one class can't hold both.
    Public Class AxMSHFlexGridBase
        Inherits ScrollableControl

        Friend Class Cell
            Public Text As String = ""
            Public Bold, Italic, Underline As Boolean
            Public Back As Color = Color.Empty
            Public Align As Integer = -1
        End Class
        Friend Class Column
            Public Width As Integer = -1, Align As Integer = AlignmentSettings.flexAlignGeneral, AlignFixed As Integer = -1, Data As Object = 0
        End Class

        Friend mCells As New List(Of Cell()), mColumns As New List(Of Column)  ' one array of cells a row
        Friend mHeights As New Dictionary(Of Integer, Integer), mCaptions As New Dictionary(Of String, String)
        Private mFixedRows As Integer = 1, mFixedCols As Integer = 1, mRow, mCol, mRowSel, mColSel, mFill As Integer
        Private mWrap, mExtentDirty As Boolean, mRedraw As Boolean = True, mRecordset As Object
        Private mFonts As New Dictionary(Of FontStyle, Font)

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = SystemColors.Window
            AutoScroll = True
            Rows = 2 : Cols = 2 : Row = 1 : Col = 1
        End Sub

        Friend Sub Bad()
            Err.Raise(381, "MSHFlexGrid", "Subscript out of range")
        End Sub
        Friend Sub CheckRow(r As Integer)
            If r < 0 OrElse r >= mCells.Count Then Bad()
        End Sub
        Friend Sub CheckCol(c As Integer)
            If c < 0 OrElse c >= mColumns.Count Then Bad()
        End Sub
        Private Function CellAt(r As Integer, c As Integer) As Cell
            CheckRow(r) : CheckCol(c)
            If mCells(r)(c) Is Nothing Then mCells(r)(c) = New Cell
            Return mCells(r)(c)
        End Function
        ' The current cell, or every cell of Row..RowSel x Col..ColSel when FillStyle is 1 (repeat).
        Private Sub ForSel(f As Action(Of Cell))
            If mFill <> FillStyleSettings.flexFillRepeat Then f(CellAt(mRow, mCol)) : Changed(False) : Return
            For r = Math.Min(mRow, mRowSel) To Math.Max(mRow, mRowSel)
                For c = Math.Min(mCol, mColSel) To Math.Max(mCol, mColSel)
                    f(CellAt(r, c))
                Next
            Next
            Changed(False)
        End Sub
        Friend Sub Changed(shape As Boolean)
            If shape Then
                mFixedRows = Math.Min(mFixedRows, mCells.Count) : mFixedCols = Math.Min(mFixedCols, mColumns.Count)
                mRow = Fit(mRow, mCells.Count) : mRowSel = Fit(mRowSel, mCells.Count)
                mCol = Fit(mCol, mColumns.Count) : mColSel = Fit(mColSel, mColumns.Count)
                mExtentDirty = True
            End If
            If mRedraw Then Invalidate()
        End Sub
        Private Shared Function Fit(i As Integer, n As Integer) As Integer
            Return Math.Max(0, Math.Min(i, n - 1))
        End Function
        Friend Shared Sub MoveItem(Of T)(a As IList(Of T), i As Integer, p As Integer)
            Dim x = a(i), s = If(p > i, 1, -1)
            Do While i <> p : a(i) = a(i + s) : i += s : Loop
            a(p) = x
        End Sub

        Public Property Rows As Integer
            Get
                Return mCells.Count
            End Get
            Set(value As Integer)
                If value < 0 Then Bad()
                If value < mCells.Count Then mCells.RemoveRange(value, mCells.Count - value)
                Do While mCells.Count < value : mCells.Add(New Cell(mColumns.Count - 1) {}) : Loop
                Changed(True)
            End Set
        End Property
        Public Property Cols As Integer
            Get
                Return mColumns.Count
            End Get
            Set(value As Integer)
                If value < 0 Then Bad()
                For i = 0 To mCells.Count - 1
                    Dim a = mCells(i) : ReDim Preserve a(value - 1) : mCells(i) = a
                Next
                If value < mColumns.Count Then mColumns.RemoveRange(value, mColumns.Count - value)
                Do While mColumns.Count < value : mColumns.Add(New Column) : Loop
                Changed(True)
            End Set
        End Property
        Public Property FixedRows As Integer
            Get
                Return mFixedRows
            End Get
            Set(value As Integer)
                If value < 0 OrElse value > mCells.Count Then Bad()
                mFixedRows = value : Changed(True)
            End Set
        End Property
        Public Property FixedCols As Integer
            Get
                Return mFixedCols
            End Get
            Set(value As Integer)
                If value < 0 OrElse value > mColumns.Count Then Bad()
                mFixedCols = value : Changed(True)
            End Set
        End Property
        ' Setting Row or Col also makes it the selection's other end (RowSel, ColSel).
        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(value As Integer)
                CheckRow(value) : mRow = value : mRowSel = value : Changed(False)
            End Set
        End Property
        Public Property Col As Integer
            Get
                Return mCol
            End Get
            Set(value As Integer)
                CheckCol(value) : mCol = value : mColSel = value : Changed(False)
            End Set
        End Property
        Public Property RowSel As Integer
            Get
                Return mRowSel
            End Get
            Set(value As Integer)
                CheckRow(value) : mRowSel = value : Changed(False)
            End Set
        End Property
        Public Property ColSel As Integer
            Get
                Return mColSel
            End Get
            Set(value As Integer)
                CheckCol(value) : mColSel = value : Changed(False)
            End Set
        End Property

        Public Property TextMatrix(row As Integer, col As Integer) As String
            Get
                CheckRow(row) : CheckCol(col)
                Dim x = mCells(row)(col)
                Return If(x Is Nothing, "", x.Text)
            End Get
            Set(value As String)
                CellAt(row, col).Text = If(value, "") : Changed(False)
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                If mCells Is Nothing OrElse mRow >= mCells.Count OrElse mCol >= mColumns.Count Then Return ""
                Return TextMatrix(mRow, mCol)
            End Get
            Set(value As String)
                If mCells Is Nothing Then MyBase.Text = value : Return
                ForSel(Sub(x) x.Text = If(value, ""))
            End Set
        End Property
        Public Property ColWidth(col As Integer) As Integer
            Get
                CheckCol(col)
                Return If(mColumns(col).Width < 0, 960, mColumns(col).Width)
            End Get
            Set(value As Integer)
                CheckCol(col) : mColumns(col).Width = value : Changed(True)
            End Set
        End Property
        Public Property ColAlignment(col As Integer) As Integer
            Get
                CheckCol(col) : Return mColumns(col).Align
            End Get
            Set(value As Integer)
                CheckCol(col) : mColumns(col).Align = value : Changed(False)
            End Set
        End Property
        Public Property ColAlignmentFixed(col As Integer) As Integer
            Get
                CheckCol(col) : Return If(mColumns(col).AlignFixed < 0, mColumns(col).Align, mColumns(col).AlignFixed)
            End Get
            Set(value As Integer)
                CheckCol(col) : mColumns(col).AlignFixed = value : Changed(False)
            End Set
        End Property
        Public Property ColData(col As Integer) As Object
            Get
                CheckCol(col) : Return mColumns(col).Data
            End Get
            Set(value As Object)
                CheckCol(col) : mColumns(col).Data = value
            End Set
        End Property

        Public Property CellFontBold As Boolean
            Get
                Return CellAt(mRow, mCol).Bold
            End Get
            Set(value As Boolean)
                ForSel(Sub(x) x.Bold = value)
            End Set
        End Property
        Public Property CellFontItalic As Boolean
            Get
                Return CellAt(mRow, mCol).Italic
            End Get
            Set(value As Boolean)
                ForSel(Sub(x) x.Italic = value)
            End Set
        End Property
        Public Property CellFontUnderline As Boolean
            Get
                Return CellAt(mRow, mCol).Underline
            End Get
            Set(value As Boolean)
                ForSel(Sub(x) x.Underline = value)
            End Set
        End Property
        Public Property CellBackColor As Color
            Get
                Return CellAt(mRow, mCol).Back
            End Get
            Set(value As Color)
                ForSel(Sub(x) x.Back = value)
            End Set
        End Property
        Public Property CellAlignment As Integer
            Get
                Dim a = CellAt(mRow, mCol).Align : Return If(a < 0, AlignmentSettings.flexAlignGeneral, a)
            End Get
            Set(value As Integer)
                ForSel(Sub(x) x.Align = value)
            End Set
        End Property
        Public Property FillStyle As Integer
            Get
                Return mFill
            End Get
            Set(value As Integer)
                mFill = value
            End Set
        End Property
        Public Property WordWrap As Boolean
            Get
                Return mWrap
            End Get
            Set(value As Boolean)
                mWrap = value : Changed(False)
            End Set
        End Property
        Public Property Redraw As Boolean
            Get
                Return mRedraw
            End Get
            Set(value As Boolean)
                mRedraw = value : Changed(value)
            End Set
        End Property

        ' Clear empties every cell (text and format) and keeps the shape; ClearStructure resets the columns' settings.
        Public Sub Clear()
            For Each a In mCells : Array.Clear(a, 0, a.Length) : Next
            Changed(False)
        End Sub
        Public Sub ClearStructure()
            For i = 0 To mColumns.Count - 1 : mColumns(i) = New Column : Next
            mHeights.Clear() : mCaptions.Clear() : Changed(True)
        End Sub
        ' A row from tab-separated text, added at the end or inserted at index (not among the fixed rows).
        Public Sub AddItem(item As String, Optional index As Object = Nothing)
            Dim i As Integer = If(index Is Nothing, mCells.Count, CInt(index))
            If i < 0 OrElse i > mCells.Count OrElse i < mFixedRows Then Bad()
            Dim a(mColumns.Count - 1) As Cell, parts = If(item, "").Split(ControlChars.Tab)
            For c = 0 To Math.Min(parts.Length, a.Length) - 1 : a(c) = New Cell With {.Text = parts(c)} : Next
            mCells.Insert(i, a) : Changed(True)
        End Sub
        ' Sorts the rows below the fixed ones by the columns Col..ColSel (SortSettings 1-8; odd ascending, even descending).
        Public WriteOnly Property Sort As Integer
            Set(value As Integer)
                ' Sort values 0, 9 and 10 return without sorting here. In the real control,
                ' flexSortCustom (9) sorts through its Compare event, and flexSortUseColSort (10)
                ' sorts each column by its own ColSort setting.
                If value < SortSettings.flexSortGenericAscending OrElse value > SortSettings.flexSortStringDescending Then Return
                Dim c1 = Math.Min(mCol, mColSel), c2 = Math.Max(mCol, mColSel), fr = mFixedRows
                Dim body = mCells.GetRange(fr, mCells.Count - fr), order = Enumerable.Range(0, body.Count).ToList()
                order.Sort(Function(i, j)
                               For c = c1 To c2
                                   Dim k = CompareText(Txt(body(i)(c)), Txt(body(j)(c)), value)
                                   If k <> 0 Then Return If(value Mod 2 = 0, -k, k)
                               Next
                               Return i.CompareTo(j)
                           End Function)
                For k = 0 To order.Count - 1 : mCells(fr + k) = body(order(k)) : Next
                Changed(False)
            End Set
        End Property
        Private Shared Function Txt(x As Cell) As String
            Return If(x Is Nothing, "", x.Text)
        End Function
        Private Shared Function CompareText(a As String, b As String, how As Integer) As Integer
            Select Case how
                Case SortSettings.flexSortGenericAscending, SortSettings.flexSortGenericDescending
                    If IsNumeric(a) AndAlso IsNumeric(b) Then Return CDbl(a).CompareTo(CDbl(b))
                    Return String.Compare(a, b, StringComparison.CurrentCulture)
                Case SortSettings.flexSortNumericAscending, SortSettings.flexSortNumericDescending
                    Return If(IsNumeric(a), CDbl(a), 0).CompareTo(If(IsNumeric(b), CDbl(b), 0))
                Case SortSettings.flexSortStringNoCaseAscending, SortSettings.flexSortStringNoCaseDescending
                    Return String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
            End Select
            Return String.CompareOrdinal(a, b)
        End Function
        ' Assigning a recordset fills the grid: a fixed row of field names, then one row a record, field i in column i.
        Public Property Recordset As Object
            Get
                Return mRecordset
            End Get
            Set(rs As Object)
                mRecordset = rs
                Dim n As Integer = rs.Fields.Count
                mCells.Clear() : Cols = n
                Dim h(n - 1) As Cell
                For c = 0 To n - 1 : h(c) = New Cell With {.Text = rs.Fields(c).Name} : Next
                mCells.Add(h) : mFixedRows = Math.Max(mFixedRows, 1)
                Try
                    rs.MoveFirst()
                Catch
                End Try
                Do Until rs.EOF
                    Dim a(n - 1) As Cell
                    For c = 0 To n - 1
                        Dim v = rs.Fields(c).Value
                        a(c) = New Cell With {.Text = If(IsDBNull(v) OrElse v Is Nothing, "", CStr(v))}
                    Next
                    mCells.Add(a) : rs.MoveNext()
                Loop
                Changed(True)
            End Set
        End Property

        ' ---- painting: fixed rows and columns stay in place, the rest scrolls ----
        Private Function ColPx(c As Integer) As Integer
            Return ColWidth(c) \ 15
        End Function
        Private Function RowPx(r As Integer) As Integer
            Dim h As Integer
            If mHeights.TryGetValue(r, h) AndAlso h >= 0 Then Return h \ 15
            Return Font.Height + 4
        End Function
        Private Function CellFont(x As Cell) As Font
            Dim s = If(x.Bold, FontStyle.Bold, 0) Or If(x.Italic, FontStyle.Italic, 0) Or If(x.Underline, FontStyle.Underline, 0)
            Dim f As Font = Nothing
            If Not mFonts.TryGetValue(s, f) Then f = New Font(Font, CType(s, FontStyle)) : mFonts(s) = f
            Return f
        End Function
        Protected Overrides Sub OnFontChanged(e As EventArgs)
            mFonts.Clear() : MyBase.OnFontChanged(e) : Changed(True)
        End Sub
        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            MyBase.OnScroll(se) : Invalidate()
        End Sub
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e) : Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Not mRedraw Then Return
            Dim g = e.Graphics, nr = mCells.Count, nc = mColumns.Count
            g.Clear(Color.Gray)
            Dim xs(nc), ys(nr) As Integer
            For c = 0 To nc - 1 : xs(c + 1) = xs(c) + ColPx(c) : Next
            For r = 0 To nr - 1 : ys(r + 1) = ys(r) + RowPx(r) : Next
            If mExtentDirty Then mExtentDirty = False : AutoScrollMinSize = New Size(xs(nc), ys(nr)) ' the scroll range
            Dim sx = -AutoScrollPosition.X, sy = -AutoScrollPosition.Y
            For pass = 0 To 3 ' scrolling cells, fixed columns, fixed rows, the corner: fixed ones drawn over
                Dim fixR = pass >= 2, fixC = (pass And 1) = 1
                For r = If(fixR, 0, mFixedRows) To If(fixR, mFixedRows, nr) - 1
                    Dim y = ys(r) - If(fixR, 0, sy)
                    If y >= ClientSize.Height Then Exit For
                    If y + ys(r + 1) - ys(r) <= 0 Then Continue For
                    For c = If(fixC, 0, mFixedCols) To If(fixC, mFixedCols, nc) - 1
                        Dim x = xs(c) - If(fixC, 0, sx)
                        If x >= ClientSize.Width Then Exit For
                        If x + xs(c + 1) - xs(c) <= 0 OrElse xs(c + 1) = xs(c) Then Continue For
                        DrawCell(g, r, c, New Rectangle(x, y, xs(c + 1) - xs(c), ys(r + 1) - ys(r)), fixR OrElse fixC)
                    Next
                Next
            Next
            MyBase.OnPaint(e)
        End Sub
        Private Sub DrawCell(g As Graphics, r As Integer, c As Integer, rc As Rectangle, fixd As Boolean)
            Dim x = mCells(r)(c)
            Dim back = If(fixd, SystemColors.Control, BackColor), fore = If(fixd, SystemColors.ControlText, ForeColor)
            If x IsNot Nothing AndAlso Not x.Back.IsEmpty Then back = x.Back
            If Not fixd AndAlso (mRow <> mRowSel OrElse mCol <> mColSel) AndAlso Not (r = mRow AndAlso c = mCol) AndAlso
               r >= Math.Min(mRow, mRowSel) AndAlso r <= Math.Max(mRow, mRowSel) AndAlso
               c >= Math.Min(mCol, mColSel) AndAlso c <= Math.Max(mCol, mColSel) Then
                back = SystemColors.Highlight : fore = SystemColors.HighlightText
            End If
            Using b As New SolidBrush(back) : g.FillRectangle(b, rc) : End Using
            If x IsNot Nothing AndAlso x.Text <> "" Then
                Dim a = x.Align
                If a < 0 Then a = If(fixd, ColAlignmentFixed(c), mColumns(c).Align)
                If a < 0 OrElse a > AlignmentSettings.flexAlignRightBottom Then a = If(IsNumeric(x.Text), AlignmentSettings.flexAlignRightCenter, AlignmentSettings.flexAlignLeftCenter) ' general: numbers right, text left
                Using sf As New StringFormat(If(mWrap, 0, StringFormatFlags.NoWrap)), b As New SolidBrush(fore)
                    sf.Alignment = CType(a \ 3, StringAlignment) : sf.LineAlignment = CType(a Mod 3, StringAlignment)
                    g.DrawString(x.Text, CellFont(x), b, New RectangleF(rc.X + 2, rc.Y + 1, rc.Width - 4, rc.Height - 2), sf)
                End Using
            End If
            Using p As New Pen(If(fixd, SystemColors.ControlDark, Color.LightGray))
                g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
            End Using
            If Focused AndAlso r = mRow AndAlso c = mCol Then ControlPaint.DrawFocusRectangle(g, rc)
        End Sub

        ' ---- the user: a click selects the cell under the mouse, the arrow keys move the current cell ----
        Private Function HitIndex(p As Integer, rows As Boolean) As Integer
            Dim n = If(rows, mCells.Count, mColumns.Count), nf = If(rows, mFixedRows, mFixedCols)
            Dim s = If(rows, -AutoScrollPosition.Y, -AutoScrollPosition.X), pos = 0
            For i = 0 To n - 1
                Dim sz = If(rows, RowPx(i), ColPx(i)), a = pos - If(i < nf, 0, s)
                If p >= a AndAlso p < a + sz Then Return i
                pos += sz
            Next
            Return -1
        End Function
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            Dim r = HitIndex(e.Y, True), c = HitIndex(e.X, False)
            ' A click here makes only the single cell under the mouse current and selected. The
            ' real control also extends the selection when the mouse is dragged across cells.
            If r >= mFixedRows AndAlso c >= mFixedCols Then mRow = r : mRowSel = r : mCol = c : mColSel = c : Invalidate()
            MyBase.OnMouseDown(e)
        End Sub
        Protected Overrides Function IsInputKey(k As Keys) As Boolean
            Return (k And Keys.KeyCode) >= Keys.Left AndAlso (k And Keys.KeyCode) <= Keys.Down OrElse MyBase.IsInputKey(k)
        End Function
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim r = mRow, c = mCol
            ' Only the four arrow keys move the current cell here, and Shift with an arrow does
            ' not extend the selection as it does in the real control.
            Select Case e.KeyCode
                Case Keys.Up : r -= 1
                Case Keys.Down : r += 1
                Case Keys.Left : c -= 1
                Case Keys.Right : c += 1
            End Select
            If r >= mFixedRows AndAlso r < mCells.Count AndAlso c >= mFixedCols AndAlso c < mColumns.Count AndAlso (r <> mRow OrElse c <> mCol) Then
                mRow = r : mRowSel = r : mCol = c : mColSel = c
                Dim top = 0, fh = 0, sy = -AutoScrollPosition.Y
                For i = 0 To r - 1 : top += RowPx(i) : Next
                For i = 0 To mFixedRows - 1 : fh += RowPx(i) : Next
                If top - sy < fh Then sy = top - fh
                If top + RowPx(r) - sy > ClientSize.Height Then sy = top + RowPx(r) - ClientSize.Height
                AutoScrollPosition = New Point(-AutoScrollPosition.X, sy)
                Invalidate()
            End If
            MyBase.OnKeyDown(e)
        End Sub
    End Class

    ' The wrapper's forms of the same members, and its events.
    Public Class AxMSHFlexGrid
        Inherits AxMSHFlexGridBase

        Public Event ClickEvent As EventHandler
        Public Event DblClick As EventHandler
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e) : RaiseEvent ClickEvent(Me, e)
        End Sub
        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e) : RaiseEvent DblClick(Me, e)
        End Sub

        Public Shadows Function get_TextMatrix(row As Integer, col As Integer) As String
            Return TextMatrix(row, col)
        End Function
        Public Shadows Sub set_TextMatrix(row As Integer, col As Integer, value As String)
            TextMatrix(row, col) = value
        End Sub
        ''' <summary>
        ''' bandNumber is ignored here and the grid's single column count is returned. In the real
        ''' control, Cols(bandNumber) gives the column count of that band.
        ''' </summary>
        Public Shadows Function get_Cols(Optional bandNumber As Integer = 0) As Integer
            Return Cols
        End Function
        Public Shadows Sub set_Cols(value As Integer)
            Cols = value
        End Sub
        Public Shadows Sub set_ColSel(value As Integer)
            ColSel = value
        End Sub
        Public Shadows Sub set_ColWidth(col As Integer, value As Integer)
            ColWidth(col) = value
        End Sub
        Public Shadows Sub set_ColAlignment(col As Integer, value As Integer)
            ColAlignment(col) = value
        End Sub
        Public Shadows Sub set_ColAlignmentFixed(col As Integer, value As Integer)
            ColAlignmentFixed(col) = value
        End Sub
        ' Band column headers are not shown (the program never turns them on), so their alignment is only checked.
        Public Sub set_ColAlignmentHeader(col As Integer, value As Integer)
            CheckCol(col)
        End Sub
        Public Shadows Function get_ColData(col As Integer) As Object
            Return ColData(col)
        End Function
        Public Shadows Sub set_ColData(col As Integer, value As Object)
            ColData(col) = value
        End Sub
        Public Function get_ColHeaderCaption(bandNumber As Integer, col As Integer) As String
            Dim s As String = Nothing
            CheckCol(col) : mCaptions.TryGetValue(bandNumber & "," & col, s) : Return If(s, "")
        End Function
        Public Sub set_ColHeaderCaption(bandNumber As Integer, col As Integer, value As String)
            CheckCol(col) : mCaptions(bandNumber & "," & col) = value
        End Sub
        Public Sub set_RowHeight(row As Integer, value As Integer)
            CheckRow(row) : mHeights(row) = value : Changed(True)
        End Sub
        ' Moves a row (column, with its settings) to the given position.
        Public Sub set_RowPosition(row As Integer, position As Integer)
            CheckRow(row) : CheckRow(position) : MoveItem(mCells, row, position) : Changed(False)
        End Sub
        Public Sub set_ColPosition(col As Integer, position As Integer)
            CheckCol(col) : CheckCol(position)
            For Each a In mCells : MoveItem(a, col, position) : Next
            MoveItem(mColumns, col, position) : Changed(True)
        End Sub
    End Class
End Namespace
