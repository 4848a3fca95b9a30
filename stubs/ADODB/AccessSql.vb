' Stands in for the Access (Jet/ACE) SQL engine: translates the Access dialect the code sends
' into SQLite and registers Access's functions (format, val, mid, first, ...) as SQLite
' functions. Text inside string literals is never changed.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.CompilerServices
Imports Mono.Data.Sqlite

Namespace ADODB

    Friend Class Tok
        Public Ws As String = ""
        Public Text As String = ""
        Public Kind As Char ' s string, i identifier, b [name], n number, o operator, g (group), r rewritten
        Public Kids As List(Of Tok)
        Public CloseWs As String = ""
        Public Closed As Boolean = True

        Public Function Render() As String
            If Kind <> "g"c Then Return Ws & Text
            Return Ws & "(" & AccessSql.RenderAll(Kids) & CloseWs & If(Closed, ")", "")
        End Function

        Public Function Clone() As Tok
            Dim t As Tok = DirectCast(MemberwiseClone(), Tok)
            If Kids IsNot Nothing Then t.Kids = Kids.ConvertAll(Function(k) k.Clone())
            Return t
        End Function

        Public Function Name() As String
            Return If(Kind = "b"c, Text.Trim("["c, "]"c), Text).ToLowerInvariant()
        End Function

        Public Function Is_(word As String) As Boolean
            Return Kind = "i"c AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend Module AccessSql
        Private ReadOnly Keywords As New HashSet(Of String)(("select from where and or not on as between like in is group order by having union all " &
            "distinct distinctrow join inner left right outer full cross asc desc insert into values update set delete exists when then else end case escape limit top").Split(" "c))
        ' Access functions whose names SQLite reserves or defines otherwise.
        Private ReadOnly Renamed As New Dictionary(Of String, String) From {
            {"format", "acc_format"}, {"date", "acc_date"}, {"left", "acc_left"}, {"isnull", "acc_isnull"},
            {"first", "acc_first"}, {"last", "acc_last"}, {"int", "acc_int"}}
        Private registered As Boolean

        Friend Sub RegisterFunctions()
            If registered Then Return
            registered = True
            For Each t As Type In GetType(AccFn).Assembly.GetTypes()
                If t.IsSubclassOf(GetType(AccFn)) Then SqliteFunction.RegisterFunction(t)
            Next
        End Sub

        Friend Function RenderAll(l As List(Of Tok)) As String
            Dim sb As New Text.StringBuilder()
            For Each t As Tok In l
                sb.Append(t.Render())
            Next
            Return sb.ToString()
        End Function

        Friend Function Translate(sql As String) As String
            Return RenderAll(Process(Tokenize(sql)))
        End Function

        ' ---- tokens -------------------------------------------------------------------------
        Private Function Tokenize(s As String) As List(Of Tok)
            Dim root As New List(Of Tok), stack As New Stack(Of Tok), cur As List(Of Tok) = root
            Dim i As Integer = 0, ws As String = ""
            While i < s.Length
                Dim c As Char = s(i), j As Integer = i + 1
                Dim t As New Tok With {.Ws = ws}
                If Char.IsWhiteSpace(c) Then
                    ws &= c
                    i += 1
                    Continue While
                ElseIf c = "'"c OrElse c = """"c Then
                    While j < s.Length AndAlso Not (s(j) = c AndAlso Not (j + 1 < s.Length AndAlso s(j + 1) = c))
                        j += If(s(j) = c, 2, 1)
                    End While
                    j = Math.Min(j + 1, s.Length)
                    t.Kind = "s"c
                ElseIf c = "#"c AndAlso s.IndexOf("#"c, j) > 0 Then
                    j = s.IndexOf("#"c, j) + 1
                    Dim d As Date
                    If ParseAccessDate(s.Substring(i + 1, j - i - 2), d) Then
                        t.Kind = "s"c
                        t.Text = "'" & DateText(d) & "'"
                    Else
                        j = i + 1
                        t.Kind = "o"c
                    End If
                ElseIf c = "["c Then
                    j = s.IndexOf("]"c, j)
                    j = If(j < 0, s.Length, j + 1)
                    t.Kind = "b"c
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "$"c)
                        j += 1
                    End While
                    t.Kind = "i"c
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                    While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse
                        ((s(j) = "e"c OrElse s(j) = "E"c) AndAlso j + 1 < s.Length AndAlso (Char.IsDigit(s(j + 1)) OrElse s(j + 1) = "-"c OrElse s(j + 1) = "+"c)) OrElse
                        ((s(j) = "-"c OrElse s(j) = "+"c) AndAlso (s(j - 1) = "e"c OrElse s(j - 1) = "E"c)))
                        j += 1
                    End While
                    t.Kind = "n"c
                ElseIf c = "(" Then
                    t.Kind = "g"c
                    t.Kids = New List(Of Tok)
                    t.Closed = False
                    cur.Add(t)
                    stack.Push(t)
                    cur = t.Kids
                    ws = ""
                    i = j
                    Continue While
                ElseIf c = ")" AndAlso stack.Count > 0 Then
                    Dim g As Tok = stack.Pop()
                    g.CloseWs = ws
                    g.Closed = True
                    cur = If(stack.Count > 0, stack.Peek().Kids, root)
                    ws = ""
                    i = j
                    Continue While
                Else
                    If j < s.Length AndAlso ((c = "<"c AndAlso (s(j) = ">"c OrElse s(j) = "="c)) OrElse (c = ">"c AndAlso s(j) = "="c) OrElse (c = "!"c AndAlso s(j) = "="c) OrElse (c = "|"c AndAlso s(j) = "|"c)) Then j += 1
                    t.Kind = "o"c
                End If
                If t.Text = "" Then t.Text = s.Substring(i, j - i)
                cur.Add(t)
                ws = ""
                i = j
            End While
            If stack.Count > 0 Then stack.Peek().CloseWs = ws Else If ws <> "" Then root.Add(New Tok With {.Ws = ws, .Kind = "r"c})
            Return root
        End Function

        Private Function IsName(t As Tok) As Boolean
            Return (t.Kind = "i"c AndAlso Not Keywords.Contains(t.Text.ToLowerInvariant())) OrElse t.Kind = "b"c
        End Function

        Private Function StartsSelect(g As Tok) As Boolean
            Return g.Kind = "g"c AndAlso g.Kids.Count > 0 AndAlso g.Kids(0).Is_("select")
        End Function

        Private Function At(l As List(Of Tok), i As Integer) As Tok
            Return If(i >= 0 AndAlso i < l.Count, l(i), New Tok With {.Kind = "r"c})
        End Function

        ' ---- rewriting, one nesting level at a time -----------------------------------------------
        Private Function Process(seq As List(Of Tok)) As List(Of Tok)
            ' SELECT * FROM (A UNION ALL B), alone or as a union member, is A UNION ALL B: flattened, the
            ' deep nests of such tables the code builds stay within SQLite's parser stack.
            Dim i As Integer = 0
            While i + 3 < seq.Count
                Dim g As Tok = seq(i + 3), kinds As New List(Of Boolean) ' ALL or not, of the table's unions and the one before it: all alike keeps the meaning
                If seq(i).Is_("select") AndAlso seq(i + 1).Text = "*" AndAlso seq(i + 2).Is_("from") AndAlso StartsSelect(g) AndAlso (i + 4 = seq.Count OrElse seq(i + 4).Is_("union")) AndAlso
                   (i = 0 OrElse At(seq, i - 1).Is_("union") OrElse (At(seq, i - 1).Is_("all") AndAlso At(seq, i - 2).Is_("union"))) Then
                    For k As Integer = 0 To g.Kids.Count - 1
                        If g.Kids(k).Is_("union") Then kinds.Add(At(g.Kids, k + 1).Is_("all"))
                    Next
                    If kinds.Count > 0 AndAlso i > 0 Then kinds.Add(At(seq, i - 1).Is_("all"))
                End If
                If kinds.Count > 0 AndAlso kinds.Distinct().Count() = 1 Then
                    g.Kids(0).Ws = seq(i).Ws
                    seq.RemoveRange(i, 4)
                    seq.InsertRange(i, g.Kids)
                Else
                    i += 1
                End If
            End While
            ' (SELECT ...) UNION (SELECT ...): the members lose their parentheses (a table after FROM, a list after IN and a query after EXISTS keep them).
            i = 0
            While i < seq.Count
                If StartsSelect(seq(i)) AndAlso Not At(seq, i - 1).Is_("from") AndAlso Not At(seq, i - 1).Is_("in") AndAlso Not At(seq, i - 1).Is_("exists") AndAlso (At(seq, i + 1).Is_("union") OrElse At(seq, i - 1).Is_("union") OrElse (At(seq, i - 1).Is_("all") AndAlso At(seq, i - 2).Is_("union"))) Then
                    Dim g As Tok = seq(i)
                    seq.RemoveAt(i)
                    g.Kids(0).Ws = g.Ws & " " & g.Kids(0).Ws
                    seq.InsertRange(i, g.Kids)
                    seq.Insert(i + g.Kids.Count, New Tok With {.Kind = "r"c, .Ws = g.CloseWs & " "})
                Else
                    i += 1
                End If
            End While
            For i = 0 To seq.Count - 1
                Dim t As Tok = seq(i)
                If t.Kind <> "i"c OrElse At(seq, i - 1).Text = "." Then Continue For
                Dim lw As String = t.Text.ToLowerInvariant()
                If At(seq, i + 1).Kind = "g"c AndAlso Renamed.ContainsKey(lw) Then
                    t.Text = Renamed(lw)
                    ' Format(x, 'dd/MM/yy') compared with a #date#: Access reads the text back as a date (in the user's locale).
                    Dim op As Tok = At(seq, i + 2), lit As Tok = At(seq, i + 3)
                    If lw = "format" AndAlso (op.Is_("between") OrElse (op.Kind = "o"c AndAlso {"=", "<", ">", "<=", ">=", "<>"}.Contains(op.Text))) AndAlso lit.Kind = "s"c AndAlso IsDateText(lit.Text.Trim("'"c)) Then
                        t.Text = "cdate(acc_format"
                        At(seq, i + 1).CloseWs &= ")"
                    End If
                ElseIf lw = "val" AndAlso At(seq, i + 1).Kind = "g"c Then
                    ' Val(x) = '3' compares as numbers in Access: a numeric cast gives val() that affinity.
                    t.Text = "cast(val" : t.Kind = "r"c
                    At(seq, i + 1).CloseWs &= ") as numeric"
                ElseIf (lw = "trim" OrElse lw = "ltrim" OrElse lw = "rtrim") AndAlso At(seq, i + 1).Kind = "g"c Then
                    ' Trim(code) In (301, 302) matches in Access: text affinity makes the numbers compare as text.
                    t.Text = "cast(" & t.Text
                    At(seq, i + 1).CloseWs &= ") as text"
                ElseIf (lw = "true" OrElse lw = "false") AndAlso At(seq, i + 1).Text <> "." Then
                    t.Text = If(lw = "true", "-1", "0")
                    t.Kind = "n"c
                ElseIf lw = "delete" AndAlso At(seq, i + 1).Text = "*" Then
                    At(seq, i + 1).Text = ""
                End If
            Next
            seq = FixUnion(seq)
            For i = 0 To seq.Count - 1
                If seq(i).Is_("select") Then InlineAliases(seq, i + 1)
            Next
            For Each t As Tok In seq
                If t.Kind = "g"c Then t.Kids = Process(t.Kids)
            Next
            Return RewriteOperators(seq)
        End Function

        ' ORDER BY inside a UNION member is dropped; a final ORDER BY sorts the whole union as a
        ' derived table, its terms stripped of table qualifiers.
        Private Function FixUnion(seq As List(Of Tok)) As List(Of Tok)
            Dim unions As New List(Of Integer)
            For i As Integer = 0 To seq.Count - 1
                If seq(i).Is_("union") Then unions.Add(i)
            Next
            If unions.Count = 0 Then Return seq
            Dim firstSel As Integer = seq.FindIndex(Function(t) t.Is_("select"))
            If firstSel < 0 OrElse firstSel > unions(0) Then Return seq
            unions.Add(seq.Count)
            Dim res As New List(Of Tok)(seq.GetRange(0, firstSel))
            Dim body As New List(Of Tok), tail As New List(Of Tok)
            Dim start As Integer = firstSel
            For u As Integer = 0 To unions.Count - 1
                Dim member As List(Of Tok) = seq.GetRange(start, unions(u) - start)
                Dim ob As Integer = -1
                For k As Integer = 0 To member.Count - 2
                    If member(k).Is_("order") AndAlso member(k + 1).Is_("by") Then ob = k
                Next
                If ob >= 0 Then
                    If u = unions.Count - 1 Then tail = member.GetRange(ob, member.Count - ob)
                    member = member.GetRange(0, ob)
                End If
                body.AddRange(member)
                start = unions(u)
            Next
            If tail.Count = 0 Then
                res.AddRange(body)
                Return res
            End If
            For k As Integer = tail.Count - 3 To 0 Step -1
                If (tail(k).Kind = "i"c OrElse tail(k).Kind = "b"c) AndAlso tail(k + 1).Text = "." AndAlso (tail(k + 2).Kind = "i"c OrElse tail(k + 2).Kind = "b"c) Then
                    tail(k + 2).Ws = tail(k).Ws
                    tail.RemoveRange(k, 2)
                End If
            Next
            body(0).Ws = ""
            res.Add(New Tok With {.Kind = "r"c, .Ws = " ", .Text = "select * from"})
            res.Add(New Tok With {.Kind = "g"c, .Ws = " ", .Kids = body})
            res.AddRange(tail)
            Return res
        End Function

        ' Access lets a select-list alias be used later in the same list; SQLite does not, so the
        ' aliased expression is put in its place.
        Private Sub InlineAliases(seq As List(Of Tok), i As Integer)
            Dim aliases As New Dictionary(Of String, List(Of Tok))
            Dim itemStart As Integer = i
            While i <= seq.Count
                Dim t As Tok = At(seq, i)
                If i = seq.Count OrElse t.Text = "," OrElse (t.Kind = "i"c AndAlso Keywords.Contains(t.Text.ToLowerInvariant()) AndAlso Not t.Is_("as") AndAlso Not t.Is_("distinct") AndAlso Not t.Is_("all") AndAlso Not t.Is_("top")) Then
                    Dim item As List(Of Tok) = seq.GetRange(itemStart, i - itemStart)
                    If aliases.Count > 0 Then Substitute(item, aliases)
                    If item.Count >= 3 AndAlso item(item.Count - 2).Is_("as") Then
                        Dim name As String = item(item.Count - 1).Name()
                        Dim expr As List(Of Tok) = item.GetRange(0, item.Count - 2)
                        If (expr.Count > 0 AndAlso (expr(0).Is_("distinct") OrElse expr(0).Is_("all"))) Then expr.RemoveAt(0)
                        If expr.Count > 0 AndAlso Not Mentions(expr, name) Then aliases(name) = expr
                    End If
                    If i = seq.Count OrElse t.Text <> "," Then Exit While
                    itemStart = i + 1
                End If
                i += 1
            End While
        End Sub

        Private Function Mentions(l As List(Of Tok), name As String) As Boolean
            Return l.Exists(Function(t) ((t.Kind = "i"c OrElse t.Kind = "b"c) AndAlso t.Name() = name) OrElse (t.Kind = "g"c AndAlso Mentions(t.Kids, name)))
        End Function

        Private ReadOnly Aggregates As New HashSet(Of String)({"sum", "count", "min", "max", "avg", "first", "last", "acc_first", "acc_last"})

        Private Function HasAggregate(l As List(Of Tok)) As Boolean
            Return l.Exists(Function(t) t.Kind = "g"c AndAlso HasAggregate(t.Kids)) OrElse Enumerable.Range(0, l.Count).Any(Function(k) l(k).Kind = "i"c AndAlso Aggregates.Contains(l(k).Name()) AndAlso At(l, k + 1).Kind = "g"c)
        End Function

        ' Inside an aggregate, an alias of an aggregate would nest aggregates (an error in Access
        ' too), so there the name means the column.
        Private Sub Substitute(l As List(Of Tok), aliases As Dictionary(Of String, List(Of Tok)), Optional inAgg As Boolean = False)
            For k As Integer = 0 To l.Count - 1
                Dim t As Tok = l(k)
                If t.Kind = "g"c AndAlso Not StartsSelect(t) Then
                    Substitute(t.Kids, aliases, inAgg OrElse (At(l, k - 1).Kind = "i"c AndAlso Aggregates.Contains(At(l, k - 1).Name())))
                ElseIf IsName(t) AndAlso aliases.ContainsKey(t.Name()) AndAlso At(l, k - 1).Text <> "." AndAlso At(l, k + 1).Text <> "." AndAlso
                        At(l, k + 1).Kind <> "g"c AndAlso Not At(l, k - 1).Is_("as") AndAlso Not (inAgg AndAlso HasAggregate(aliases(t.Name()))) Then
                    Dim kids As List(Of Tok) = aliases(t.Name()).ConvertAll(Function(x) x.Clone())
                    kids(0).Ws = ""
                    t.Kind = "g"c
                    t.Kids = kids
                    t.Text = ""
                    t.CloseWs = ""
                    t.Closed = True
                End If
            Next
        End Sub

        ' + (adds numbers, joins text), & (joins text) and / (real division) become registered
        ' functions; operands and precedence follow Access. Access compares text without regard to case:
        ' a comparison's left operand (not a column that UPDATE ... SET assigns) takes COLLATE NOCASE.
        Private Function RewriteOperators(seq As List(Of Tok)) As List(Of Tok)
            Dim res As New List(Of Tok), i As Integer = 0, inSet As Boolean = False
            While i < seq.Count
                If IsOperand(seq, i) Then
                    Dim assigned As Boolean = inSet AndAlso (At(seq, i - 1).Is_("set") OrElse At(seq, i - 1).Text = ",")
                    Dim s As String = Level(seq, i, 3)
                    Dim op As Tok = If(At(seq, i).Is_("not"), At(seq, i + 1), At(seq, i))
                    If Not assigned AndAlso ((op.Kind = "o"c AndAlso {"=", "<>", "<", ">", "<=", ">="}.Contains(op.Text)) OrElse op.Is_("in") OrElse op.Is_("between")) Then s &= " collate nocase "
                    res.Add(New Tok With {.Kind = "r"c, .Text = s})
                Else
                    If seq(i).Is_("set") OrElse seq(i).Is_("where") Then inSet = seq(i).Is_("set")
                    res.Add(seq(i))
                    i += 1
                End If
            End While
            Return res
        End Function

        Private Function IsOperand(seq As List(Of Tok), i As Integer) As Boolean
            Dim t As Tok = At(seq, i)
            Select Case t.Kind
                Case "s"c, "n"c, "b"c, "g"c : Return True
                Case "i"c : Return Not Keywords.Contains(t.Text.ToLowerInvariant())
                Case "o"c : Return t.Text = "?" OrElse ((t.Text = "-" OrElse t.Text = "+") AndAlso IsOperand(seq, i + 1))
            End Select
            Return False
        End Function

        Private Function Level(seq As List(Of Tok), ByRef i As Integer, lvl As Integer) As String
            If lvl = 0 Then Return Atom(seq, i)
            Dim left As String = Level(seq, i, lvl - 1)
            Dim ops As String = {"", "*/", "+-", "&"}(lvl)
            While i < seq.Count AndAlso seq(i).Kind = "o"c AndAlso seq(i).Text.Length = 1 AndAlso ops.Contains(seq(i).Text) AndAlso IsOperand(seq, i + 1)
                Dim op As Tok = seq(i)
                i += 1
                Dim right As String = Level(seq, i, lvl - 1)
                Dim fn As String = If(op.Text = "+", "acc_add", If(op.Text = "/", "acc_div", If(op.Text = "&", "acc_cat", "")))
                If fn = "" Then
                    left = left & op.Render() & right
                Else
                    left = left.Substring(0, left.Length - left.TrimStart().Length) & fn & "(" & left.Trim() & ", " & right.Trim() & ")"
                End If
            End While
            Return left
        End Function

        Private Function Atom(seq As List(Of Tok), ByRef i As Integer) As String
            Dim t As Tok = seq(i)
            i += 1
            If t.Kind = "o"c AndAlso t.Text <> "?" Then Return t.Render() & Atom(seq, i)
            Dim s As String = t.Render()
            If t.Kind = "i"c OrElse t.Kind = "b"c Then
                While At(seq, i).Text = "." AndAlso (At(seq, i + 1).Kind = "i"c OrElse At(seq, i + 1).Kind = "b"c OrElse At(seq, i + 1).Text = "*")
                    s &= seq(i).Render() & seq(i + 1).Render()
                    i += 2
                End While
                If At(seq, i).Kind = "g"c Then
                    s &= seq(i).Render()
                    i += 1
                End If
            End If
            Return s
        End Function

        ' ---- dates ----------------------------------------------------------------------------
        ' Jet's reading of a #...# literal: month first when that is a valid date, else day first.
        Friend Function ParseAccessDate(text As String, ByRef d As Date) As Boolean
            Dim m = Regex.Match(text.Trim(), "^(\d{1,4})\s*[/\-.]\s*(\d{1,2})\s*[/\-.]\s*(\d{1,4})(?:\s+(.+))?$")
            If Not m.Success Then Return Date.TryParse(text.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, d)
            Dim a As Integer = CInt(m.Groups(1).Value), b As Integer = CInt(m.Groups(2).Value), c As Integer = CInt(m.Groups(3).Value)
            Dim y As Integer = c, mo As Integer = a, dd As Integer = b
            If m.Groups(1).Value.Length > 2 Then
                y = a : mo = b : dd = c
            ElseIf y < 100 Then
                y += If(y < 30, 2000, 1900)
            End If
            If mo > 12 OrElse mo < 1 OrElse dd < 1 OrElse dd > 31 OrElse dd > Date.DaysInMonth(y, Math.Max(1, Math.Min(12, mo))) Then
                Dim x As Integer = mo : mo = dd : dd = x
            End If
            If y < 1 OrElse y > 9999 OrElse mo < 1 OrElse mo > 12 OrElse dd < 1 OrElse dd > Date.DaysInMonth(y, mo) Then Return False
            d = New Date(y, mo, dd)
            If m.Groups(4).Success Then
                Dim tm As Date
                If Not Date.TryParse("2000-01-01 " & m.Groups(4).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, tm) Then Return False
                d = d.Add(tm.TimeOfDay)
            End If
            Return True
        End Function

        Friend Function DateText(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Friend Function IsDateText(s As String) As Boolean
            Return s.Length = 19 AndAlso Regex.IsMatch(s, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
        End Function

        Friend Function ParseDateText(s As String) As Date
            Return Date.ParseExact(s, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ' ADO Filter criteria to DataView.RowFilter: only the #date# literals differ. Unlike Jet SQL,
        ' ADO reads a Filter date in the user's locale (the code writes CStr(date) or dd/MM/yy there).
        Friend Function FilterText(s As String) As String
            Return Regex.Replace(s, "#([^#]*)#", Function(m)
                                                     Dim d As Date
                                                     Return If(Date.TryParse(m.Groups(1).Value, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse ParseAccessDate(m.Groups(1).Value, d), "#" & d.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#", m.Value)
                                                 End Function)
        End Function

        ' A value as SQLite stores it: dates as text, Yes/No as -1/0.
        Friend Function ToDb(v As Object) As Object
            If TypeOf v Is Field Then v = DirectCast(v, Field).Value
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return DateText(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), -1L, 0L)
            If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
            ' Single and Decimal values are stored as Double here, so they lose the exact
            ' fixed-point precision that an Access Currency or Decimal column keeps.
            If TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return CDbl(v)
            Return v
        End Function

        ' ---- Access functions ---------------------------------------------------------------
        Private Function Nul(o As Object) As Boolean
            Return o Is Nothing OrElse o Is DBNull.Value
        End Function

        Private Function Txt(o As Object) As String
            If Nul(o) Then Return ""
            Return If(TypeOf o Is String, CStr(o), Conversions.ToString(o))
        End Function

        Private Function IsNum(o As Object) As Boolean
            Return TypeOf o Is Long OrElse TypeOf o Is Double
        End Function

        Private Function ToDate(o As Object, ByRef d As Date) As Boolean
            If TypeOf o Is Date Then d = CDate(o) : Return True
            If IsNum(o) Then d = Date.FromOADate(CDbl(o)) : Return True
            Dim s As String = Txt(o)
            If IsDateText(s) Then d = ParseDateText(s) : Return True
            Return Date.TryParse(s, d)
        End Function

        Private Function DateOf(o As Object) As Object
            Dim d As Date
            If Nul(o) OrElse Not ToDate(o, d) Then Return Nothing
            Return d
        End Function

        Friend Function Fn(name As String, a As Object()) As Object
            If a.Length > 0 AndAlso Nul(a(0)) AndAlso name <> "acc_isnull" AndAlso name <> "acc_cat" AndAlso name <> "datediff" Then Return DBNull.Value
            Dim d As Date, x As Double
            Select Case name
                Case "acc_add"
                    If Nul(a(1)) Then Return DBNull.Value
                    If IsNum(a(0)) AndAlso IsNum(a(1)) Then
                        If TypeOf a(0) Is Long AndAlso TypeOf a(1) Is Long Then Return CLng(a(0)) + CLng(a(1))
                        Return CDbl(a(0)) + CDbl(a(1))
                    End If
                    For k As Integer = 0 To 1
                        Dim s As String = TryCast(a(k), String), o As Object = a(1 - k)
                        If s Is Nothing OrElse Not IsNum(o) Then Continue For
                        If IsDateText(s) Then Return DateText(ParseDateText(s).AddDays(CDbl(o)))
                        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, x) Then Return x + CDbl(o)
                    Next
                    ' Non-numeric text plus a number is joined as text here, unlike Access, where
                    ' "abc" + 1 fails with a type mismatch.
                    Return Txt(a(0)) & Txt(a(1))
                Case "acc_cat"
                    If Nul(a(0)) AndAlso Nul(a(1)) Then Return DBNull.Value
                    Return Txt(a(0)) & Txt(a(1))
                Case "acc_div"
                    ' A zero divisor gives Null in this stub, unlike Access, which raises a
                    ' division-by-zero error.
                    If Nul(a(1)) OrElse Conversions.ToDouble(a(1)) = 0 Then Return DBNull.Value
                    Return Conversions.ToDouble(a(0)) / Conversions.ToDouble(a(1))
                Case "acc_format" : Return Format(a(0), If(a.Length > 1, Txt(a(1)), ""))
                Case "val" : Return Conversion.Val(Txt(a(0)))
                ' Text is returned unchanged here, unlike Access Str, which converts the text to a
                ' number first, so that "12" gives " 12" with its leading sign space.
                Case "str" : Return If(IsNum(a(0)), Conversion.Str(a(0)), Txt(a(0)))
                Case "len" : Return CLng(Txt(a(0)).Length)
                Case "ucase" : Return Txt(a(0)).ToUpper()
                ' A Null argument gives Null here (the Null check above runs first), unlike Access
                ' CStr, which fails with an invalid use of Null.
                Case "cstr" : Return Txt(a(0))
                Case "mid"
                    ' A negative length is clamped to zero here, so Mid returns an empty string,
                    ' unlike Access, which raises an invalid procedure call error.
                    If a.Length > 2 Then Return Strings.Mid(Txt(a(0)), CInt(a(1)), Math.Max(0, CInt(a(2))))
                    Return Strings.Mid(Txt(a(0)), CInt(a(1)))
                ' A negative length gives an empty string here, unlike Access Left, which raises
                ' an invalid procedure call error.
                Case "acc_left" : Return Strings.Left(Txt(a(0)), Math.Max(0, CInt(a(1))))
                Case "acc_isnull" : Return If(Nul(a(0)), -1L, 0L)
                Case "acc_int" : Return Math.Floor(Conversions.ToDouble(a(0)))
                Case "acc_date" : Return DateText(Date.Today)
                ' Text that cannot be read as a date gives Null here, unlike Access CDate, which
                ' fails with a type mismatch. The result is the stored text form, not a Date
                ' value.
                Case "cdate" : Return If(ToDate(a(0), d), DateText(d), DBNull.Value)
                Case "day", "month", "year"
                    ' An unreadable date gives Null here, where Access Day, Month and Year fail
                    ' with a type mismatch.
                    If Not ToDate(a(0), d) Then Return DBNull.Value
                    Return CLng(If(name = "day", d.Day, If(name = "month", d.Month, d.Year)))
                Case "datediff"
                    Dim d1 = DateOf(a(1)), d2 = DateOf(a(2))
                    If d1 Is Nothing OrElse d2 Is Nothing Then Return DBNull.Value
                    Return DateAndTime.DateDiff(Txt(a(0)), CDate(d1), CDate(d2))
            End Select
            Throw New InvalidOperationException("no function " & name)
        End Function

        ' Access Format(): number patterns (0.00, #,##0.00) and date patterns where m/mm is the
        ' month (minutes only right after an hour) and n is the minute.
        Private Function Format(v As Object, f As String) As Object
            Dim d As Date
            If Regex.IsMatch(f, "^[#0.,%]+$") AndAlso (IsNum(v) OrElse IsNumeric(v)) Then
                Dim x As Double = Conversions.ToDouble(v)
                If Math.Abs(x) < 1.0E+20 Then Return CDec(x).ToString(f, CultureInfo.InvariantCulture)
                Return x.ToString(f, CultureInfo.InvariantCulture)
            End If
            If f = "" OrElse Not ToDate(v, d) OrElse (IsNum(v) AndAlso Not Regex.IsMatch(f, "[dmyhnsDMYHNS]")) Then Return Txt(v)
            Dim sb As New Text.StringBuilder(), lastRun As Char = " "c, lf As String = f.ToLowerInvariant(), i As Integer = 0
            While i < lf.Length
                Dim c As Char = lf(i), n As Integer = 1
                While i + n < lf.Length AndAlso lf(i + n) = c
                    n += 1
                End While
                Select Case c
                    Case "m"c : sb.Append(If(lastRun = "h"c, New String("m"c, Math.Min(n, 2)), New String("M"c, Math.Min(n, 4))))
                    Case "n"c : sb.Append(New String("m"c, Math.Min(n, 2)))
                    ' Hours always come out in 24-hour form here. Access switches to 12-hour form
                    ' when the pattern holds AM/PM, but this stub does not recognise AM/PM: its
                    ' letters are escaped and its m's are read as months.
                    Case "h"c : sb.Append(New String("H"c, Math.Min(n, 2)))
                    ' A single y gives the two-digit year in this stub, unlike Access Format,
                    ' where y is the day of the year (1 to 366).
                    Case "y"c : sb.Append(If(n <= 2, "yy", "yyyy"))
                    ' Runs of d are capped at four (the long weekday name), so Access's ddddd
                    ' (short date) and dddddd (long date) are not produced by this stub.
                    Case "d"c, "s"c : sb.Append(New String(c, Math.Min(n, If(c = "d"c, 4, 2))))
                    Case "/"c, ":"c, "-"c, " "c, "."c, ","c : sb.Append(c, n)
                    Case Else
                        For k As Integer = 1 To n
                            sb.Append("\"c).Append(f(i + k - 1))
                        Next
                End Select
                If Char.IsLetter(c) Then lastRun = c
                i += n
            End While
            Dim pat As String = sb.ToString()
            Return d.ToString(If(pat.Length = 1, "%" & pat, pat), CultureInfo.InvariantCulture)
        End Function
    End Module

    ' One SQLite function per Access function; each forwards to AccessSql.Fn by its SQL name.
    Friend Class AccFn
        Inherits SqliteFunction
        Private ReadOnly nm As String = DirectCast(Me.GetType().GetCustomAttributes(GetType(SqliteFunctionAttribute), False)(0), SqliteFunctionAttribute).Name

        Public Overrides Function Invoke(args() As Object) As Object
            Return AccessSql.Fn(nm, args)
        End Function

        ' first/last aggregates: the value of the group's first or last row.
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If stepNumber = 1 OrElse nm = "acc_last" Then contextData = New Object() {args(0)}
        End Sub

        Public Overrides Function Final(contextData As Object) As Object
            Return If(contextData Is Nothing, DBNull.Value, DirectCast(contextData, Object())(0))
        End Function
    End Class

    <SqliteFunction(Name:="acc_add", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class FAdd : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_cat", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class FCat : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_div", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class FDiv : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_format", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FFormat : Inherits AccFn : End Class
    <SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FVal : Inherits AccFn : End Class
    <SqliteFunction(Name:="str", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FStr : Inherits AccFn : End Class
    <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FLen : Inherits AccFn : End Class
    <SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FUcase : Inherits AccFn : End Class
    <SqliteFunction(Name:="cstr", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FCstr : Inherits AccFn : End Class
    <SqliteFunction(Name:="mid", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FMid : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_left", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class FLeft : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_isnull", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FIsNull : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_int", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FInt : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_date", Arguments:=0, FuncType:=FunctionType.Scalar)> Friend Class FDate : Inherits AccFn : End Class
    <SqliteFunction(Name:="cdate", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FCDate : Inherits AccFn : End Class
    <SqliteFunction(Name:="day", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FDay : Inherits AccFn : End Class
    <SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FMonth : Inherits AccFn : End Class
    <SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class FYear : Inherits AccFn : End Class
    <SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)> Friend Class FDateDiff : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_first", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class FFirst : Inherits AccFn : End Class
    <SqliteFunction(Name:="acc_last", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class FLast : Inherits AccFn : End Class

End Namespace
