' Stands in for ADODB.Recordset, ADODB.Fields and ADODB.Field: a static client-side recordset,
' fully read into a DataTable when opened; AddNew/UpdateBatch write back to the source table.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.CompilerServices
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Class Recordset
        Private tbl As DataTable
        Private view As DataView
        Private pos As Integer
        Private conn As Connection
        Private srcTable As String
        Private filt As Object = ""
        Public Property Index As String
        Public Property DataSource As Object

        Public ReadOnly Property State As Integer
            Get
                Return If(tbl Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' CursorType, LockType and Options are ignored: each recordset is a static snapshot that
        ''' accepts AddNew and Update, where ADO refuses them under adLockReadOnly.
        ''' </summary>
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            If tbl IsNot Nothing Then Throw New COMException("Operation is not allowed when the object is open.", &H800A0E79)
            Dim params As IList = Nothing
            Dim c As Connection = TryCast(ActiveConnection, Connection)
            Dim cmd As Command = TryCast(Source, Command)
            If cmd IsNot Nothing Then
                Source = cmd.CommandText
                params = cmd.Values(Nothing)
                If c Is Nothing Then c = cmd.ActiveConnection
            End If
            If c Is Nothing AndAlso TypeOf ActiveConnection Is String Then
                c = New Connection()
                c.Open(CStr(ActiveConnection))
            End If
            If c Is Nothing Then c = conn ' as in ADO, a closed recordset keeps its connection
            If c Is Nothing Then Throw New COMException("The connection cannot be used to perform this operation. It is either closed or invalid in this context.", &H800A0E7D)
            Run(c, CStr(Source), params)
        End Sub

        ' Runs one statement; a row-returning one leaves this recordset open with all its rows.
        Friend Function Run(c As Connection, sql As String, params As IList, Optional translate As Boolean = True) As Integer
            Dim text As String = sql
            Try
                If translate Then text = AccessSql.Translate(sql)
                Using cmd As New SqliteCommand(text, c.Db)
                    If params IsNot Nothing Then
                        For Each v As Object In params
                            cmd.Parameters.Add(New SqliteParameter() With {.Value = AccessSql.ToDb(v)})
                        Next
                    End If
                    Using r As SqliteDataReader = cmd.ExecuteReader()
                        If r.FieldCount = 0 Then Return r.RecordsAffected
                        Fill(r)
                    End Using
                End Using
            Catch ex As Exception When Not TypeOf ex Is COMException
                If Environment.GetEnvironmentVariable("ADODB_TRACE") <> "" Then
                    Console.Error.WriteLine("ADODB error: " & ex.Message & vbLf & "  sql: " & sql & vbLf & "  sqlite: " & text)
                End If
                ' Each SQLite failure surfaces with this single code, where ADO passes on the
                ' provider's own error numbers.
                Throw New COMException(ex.Message, &H80040E14)
            End Try
            conn = c
            ' Unlike ADO, only select * from one table, bare or with a where clause, is updatable:
            ' select * from t order by x leaves srcTable Nothing, so UpdateBatch raises.
            Dim m = System.Text.RegularExpressions.Regex.Match(sql, "^\s*select\s+\*\s+from\s+\[?(\w+)\]?(\s+where\s|\s*$)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            srcTable = If(m.Success, m.Groups(1).Value, Nothing)
            Return -1
        End Function

        Private Sub Fill(r As SqliteDataReader)
            Dim rows As New List(Of Object())
            Dim n As Integer = r.FieldCount
            While r.Read()
                Dim vals(n - 1) As Object
                For i As Integer = 0 To n - 1
                    Try
                        vals(i) = r.GetValue(i)
                        If TypeOf vals(i) Is Single OrElse TypeOf vals(i) Is Decimal Then vals(i) = r.GetDouble(i)
                    Catch
                        vals(i) = DBNull.Value
                    End Try
                    Dim s As String = TryCast(vals(i), String)
                    ' Any text that AccessSql.IsDateText accepts turns into a Date, in text
                    ' columns too, where ADO keeps a text field a string.
                    If s IsNot Nothing AndAlso AccessSql.IsDateText(s) Then vals(i) = AccessSql.ParseDateText(s)
                Next
                rows.Add(vals)
            End While
            Dim t As New DataTable()
            ' Types come from the fetched values, not the table definition as in ADO: 5 and 2.5
            ' give Double, 5 and 'x' give Object, and an empty or all-NULL column is Object.
            For i As Integer = 0 To n - 1
                Dim ty As Type = Nothing
                For Each row As Object() In rows
                    If row(i) Is DBNull.Value Then Continue For
                    Dim rt As Type = row(i).GetType()
                    If ty Is Nothing OrElse ty Is rt Then
                        ty = rt
                    ElseIf (ty Is GetType(Long) OrElse ty Is GetType(Double)) AndAlso (rt Is GetType(Long) OrElse rt Is GetType(Double)) Then
                        ty = GetType(Double)
                    Else
                        ty = GetType(Object)
                    End If
                Next
                ' SQLite may suffix a column name with ":1" (seen after RIGHT JOINs); Access names it plainly.
                Dim name As String = System.Text.RegularExpressions.Regex.Replace(r.GetName(i), ":\d+$", ""), k As Integer = 0
                While t.Columns.Contains(If(k = 0, name, name & "_" & k))
                    k += 1
                End While
                t.Columns.Add(If(k = 0, name, name & "_" & k), If(ty, GetType(Object)))
            Next
            For Each row As Object() In rows
                t.Rows.Add(row)
            Next
            t.AcceptChanges()
            tbl = t
            view = New DataView(t)
            filt = ""
            pos = 0
        End Sub

        Private ReadOnly Property Data As DataView
            Get
                If tbl Is Nothing Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
                Return view
            End Get
        End Property

        Public Sub Close()
            Dim v = Data
            tbl = Nothing
            view = Nothing
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= Data.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return pos < 0 OrElse Data.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Always the count of rows passing Filter, also where ADO's forward-only cursor would
        ''' report -1.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Data.Count
            End Get
        End Property

        Public ReadOnly Property AbsolutePosition As Integer
            Get
                Return If(BOF, -2, If(EOF, -3, pos + 1))
            End Get
        End Property

        ''' <summary>
        ''' Neither MoveFirst nor MoveLast raises on an empty recordset, unlike ADO's error 3021;
        ''' MoveLast then sets pos to -1, so BOF is True and EOF False.
        ''' </summary>
        Public Sub MoveFirst()
            Dim v = Data
            pos = 0
        End Sub

        Public Sub MoveLast()
            pos = Data.Count - 1
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw NoRecord()
            pos += 1
        End Sub

        Friend Shared Function NoRecord() As COMException
            Return New COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", &H800A0BCD)
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Dim v = Data
                ' Each Field is bound to the row current when it was made, so a Field kept across
                ' MoveNext still reads the old row, where an ADO Field follows the cursor.
                Return New Fields(tbl, If(pos >= 0 AndAlso pos < v.Count, v(pos).Row, Nothing))
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ' ADO criteria ("a='x' and d>=#1/5/2020#"); "" or adFilterNone clears.
        Public Property Filter As Object
            Get
                Return filt
            End Get
            Set(value As Object)
                ' Any number, adFilterPendingRecords included, clears the filter here, where ADO
                ' would show the pending or affected rows.
                Dim s As String = If(value Is Nothing OrElse TypeOf value Is FilterGroupEnum OrElse IsNumeric(value), "", CStr(value))
                Data.RowFilter = AccessSql.FilterText(s)
                filt = If(s = "", CObj(FilterGroupEnum.adFilterNone), s)
                pos = 0
            End Set
        End Property

        Public Sub AddNew()
            Dim r As DataRow = Data.Table.NewRow()
            If srcTable IsNot Nothing Then
                Using cmd As New SqliteCommand("pragma table_info([" & srcTable & "])", conn.Db), rd As SqliteDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim d As String = If(TypeOf rd("dflt_value") Is String, CStr(rd("dflt_value")), "")
                        If IsNumeric(d) AndAlso tbl.Columns.Contains(CStr(rd("name"))) Then r(CStr(rd("name"))) = Val(d)
                    End While
                End Using
            End If
            tbl.Rows.Add(r)
            For i As Integer = 0 To view.Count - 1
                If view(i).Row Is r Then pos = i
            Next
        End Sub

        ''' <summary>
        ''' Writes every pending row, not only the current one; and, unlike ADO's immediate mode,
        ''' moving off an added row does not save it, only Update or UpdateBatch does.
        ''' </summary>
        Public Sub Update()
            UpdateBatch()
        End Sub

        ' Writes added and changed rows back to the table named in "select * from <table> ...".
        Public Sub UpdateBatch(Optional AffectRecords As AffectEnum = AffectEnum.adAffectAll)
            ' AffectRecords is ignored, so adAffectCurrent still writes every added or changed
            ' row.
            Dim v = Data
            If srcTable Is Nothing Then Throw New COMException("Insufficient base table information for updating or refreshing.", &H80004005)
            For Each r As DataRow In tbl.Rows
                If r.RowState <> DataRowState.Added AndAlso r.RowState <> DataRowState.Modified Then Continue For
                Dim cols As New List(Of String), vals As New List(Of Object)
                For Each c As DataColumn In tbl.Columns
                    cols.Add("[" & c.ColumnName & "]")
                    vals.Add(r(c))
                Next
                Dim sql As String
                If r.RowState = DataRowState.Added Then
                    sql = "insert into [" & srcTable & "] (" & String.Join(",", cols) & ") values (" & String.Join(",", cols.ConvertAll(Function(x) "?")) & ")"
                Else
                    sql = "update [" & srcTable & "] set " & String.Join(",", cols.ConvertAll(Function(x) x & "=?")) &
                        " where rowid=(select rowid from [" & srcTable & "] where " & String.Join(" and ", cols.ConvertAll(Function(x) x & " is ?")) & " limit 1)"
                    For Each c As DataColumn In tbl.Columns
                        vals.Add(r(c, DataRowVersion.Original))
                    Next
                End If
                Dim rs As New Recordset()
                rs.Run(conn, sql, vals, False)
            Next
            tbl.AcceptChanges()
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly tbl As DataTable
        Private ReadOnly row As DataRow
        Friend Sub New(tbl As DataTable, row As DataRow)
            Me.tbl = tbl
            Me.row = row
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return tbl.Columns.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is Field Then Index = DirectCast(Index, Field).Value
                Dim col As DataColumn = Nothing
                If TypeOf Index Is String Then
                    col = tbl.Columns(CStr(Index))
                ElseIf IsNumeric(Index) AndAlso CInt(Index) >= 0 AndAlso CInt(Index) < tbl.Columns.Count Then
                    col = tbl.Columns(CInt(Index))
                End If
                If col Is Nothing Then Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", &H800A0CC1)
                Return New Field(col, row)
            End Get
        End Property
    End Class

    ' A field of the current row. Where the code leans on ADO's default property (rs!x + 1,
    ' rs("a") & "", cdt1 = rs!yearfrom), conversions and operators stand for Value.
    Public Class Field
        Implements IConvertible, IFormattable
        Private ReadOnly col As DataColumn
        Private ReadOnly row As DataRow
        Friend Sub New(col As DataColumn, row As DataRow)
            Me.col = col
            Me.row = row
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return col.ColumnName
            End Get
        End Property

        Public Property Value As Object
            Get
                If row Is Nothing Then Throw Recordset.NoRecord()
                Return row(col)
            End Get
            Set(v As Object)
                If row Is Nothing Then Throw Recordset.NoRecord()
                v = ValueOf(v)
                If v Is Nothing Then v = DBNull.Value
                ' Text that does not fit the column type throws a .NET FormatException or
                ' InvalidCastException here, not the COM error ADO raises.
                If col.DataType IsNot GetType(Object) AndAlso v IsNot DBNull.Value Then v = Convert.ChangeType(v, col.DataType)
                row(col) = v
            End Set
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                ' Types other than integers, Double and Date, Boolean included, report adVarWChar,
                ' where ADO gives the column's real type.
                Select Case System.Type.GetTypeCode(col.DataType)
                    Case TypeCode.Int64, TypeCode.Int32 : Return DataTypeEnum.adInteger
                    Case TypeCode.Double : Return DataTypeEnum.adDouble
                    Case TypeCode.DateTime : Return DataTypeEnum.adDate
                    Case Else : Return DataTypeEnum.adVarWChar
                End Select
            End Get
        End Property

        Public ReadOnly Property DefinedSize As Integer
            Get
                ' Fixed sizes rather than the column's declared size that ADO reports.
                Return If(Type = DataTypeEnum.adVarWChar, 255, 8)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Value Is DBNull.Value, "", Conversions.ToString(Value))
        End Function

        Public Overloads Function ToString(format As String, p As IFormatProvider) As String Implements IFormattable.ToString
            Dim f = TryCast(Value, IFormattable)
            Return If(f Is Nothing, ToString(), f.ToString(format, p))
        End Function

        Private Shared Function ValueOf(o As Object) As Object
            Return If(TypeOf o Is Field, DirectCast(o, Field).Value, o)
        End Function

        Public Shared Narrowing Operator CType(f As Field) As String
            Return Conversions.ToString(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Double
            Return Conversions.ToDouble(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Single
            Return Conversions.ToSingle(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Decimal
            Return Conversions.ToDecimal(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Integer
            Return Conversions.ToInteger(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Long
            Return Conversions.ToLong(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Short
            Return Conversions.ToShort(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Boolean
            Return Conversions.ToBoolean(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(f As Field) As Date
            Return Conversions.ToDate(f.Value)
        End Operator

        Public Shared Operator +(a As Field, b As Object) As Object
            Return Operators.AddObject(a.Value, ValueOf(b))
        End Operator
        Public Shared Operator +(a As Object, b As Field) As Object
            Return Operators.AddObject(ValueOf(a), b.Value)
        End Operator
        Public Shared Operator +(a As Field, b As Field) As Object
            Return Operators.AddObject(a.Value, b.Value)
        End Operator
        Public Shared Operator -(a As Field, b As Object) As Object
            Return Operators.SubtractObject(a.Value, ValueOf(b))
        End Operator
        Public Shared Operator -(a As Object, b As Field) As Object
            Return Operators.SubtractObject(ValueOf(a), b.Value)
        End Operator
        Public Shared Operator -(a As Field, b As Field) As Object
            Return Operators.SubtractObject(a.Value, b.Value)
        End Operator
        Public Shared Operator *(a As Field, b As Object) As Object
            Return Operators.MultiplyObject(a.Value, ValueOf(b))
        End Operator
        Public Shared Operator *(a As Object, b As Field) As Object
            Return Operators.MultiplyObject(ValueOf(a), b.Value)
        End Operator
        Public Shared Operator *(a As Field, b As Field) As Object
            Return Operators.MultiplyObject(a.Value, b.Value)
        End Operator
        Public Shared Operator /(a As Field, b As Object) As Object
            Return Operators.DivideObject(a.Value, ValueOf(b))
        End Operator
        Public Shared Operator /(a As Object, b As Field) As Object
            Return Operators.DivideObject(ValueOf(a), b.Value)
        End Operator
        Public Shared Operator /(a As Field, b As Field) As Object
            Return Operators.DivideObject(a.Value, b.Value)
        End Operator
        Public Shared Operator &(a As Field, b As Object) As Object
            Return Operators.ConcatenateObject(a.Value, ValueOf(b))
        End Operator
        Public Shared Operator &(a As Object, b As Field) As Object
            Return Operators.ConcatenateObject(ValueOf(a), b.Value)
        End Operator
        Public Shared Operator &(a As Field, b As Field) As Object
            Return Operators.ConcatenateObject(a.Value, b.Value)
        End Operator
        Public Shared Operator -(a As Field) As Object
            Return Operators.NegateObject(a.Value)
        End Operator
        Public Shared Operator Not(a As Field) As Object
            Return Operators.NotObject(a.Value)
        End Operator

        ' A NULL compares as "" with text and as 0 with numbers, as VB's Nothing does.
        Private Shared Function Cmp(a As Object, b As Object) As Integer
            a = ValueOf(a)
            b = ValueOf(b)
            If a Is DBNull.Value Then a = If(TypeOf b Is String, "", Nothing)
            If b Is DBNull.Value Then b = If(TypeOf a Is String, "", Nothing)
            Return Operators.CompareObject(a, b, False)
        End Function
        Public Shared Operator =(a As Field, b As Object) As Boolean
            Return Cmp(a, b) = 0
        End Operator
        Public Shared Operator <>(a As Field, b As Object) As Boolean
            Return Cmp(a, b) <> 0
        End Operator
        Public Shared Operator =(a As Object, b As Field) As Boolean
            Return Cmp(a, b) = 0
        End Operator
        Public Shared Operator <>(a As Object, b As Field) As Boolean
            Return Cmp(a, b) <> 0
        End Operator
        Public Shared Operator =(a As Field, b As Field) As Boolean
            Return Cmp(a, b) = 0
        End Operator
        Public Shared Operator <>(a As Field, b As Field) As Boolean
            Return Cmp(a, b) <> 0
        End Operator
        Public Shared Operator <(a As Field, b As Object) As Boolean
            Return Cmp(a, b) < 0
        End Operator
        Public Shared Operator >(a As Field, b As Object) As Boolean
            Return Cmp(a, b) > 0
        End Operator
        Public Shared Operator <(a As Object, b As Field) As Boolean
            Return Cmp(a, b) < 0
        End Operator
        Public Shared Operator >(a As Object, b As Field) As Boolean
            Return Cmp(a, b) > 0
        End Operator
        Public Shared Operator <(a As Field, b As Field) As Boolean
            Return Cmp(a, b) < 0
        End Operator
        Public Shared Operator >(a As Field, b As Field) As Boolean
            Return Cmp(a, b) > 0
        End Operator
        Public Shared Operator <=(a As Field, b As Object) As Boolean
            Return Cmp(a, b) <= 0
        End Operator
        Public Shared Operator >=(a As Field, b As Object) As Boolean
            Return Cmp(a, b) >= 0
        End Operator
        Public Shared Operator <=(a As Object, b As Field) As Boolean
            Return Cmp(a, b) <= 0
        End Operator
        Public Shared Operator >=(a As Object, b As Field) As Boolean
            Return Cmp(a, b) >= 0
        End Operator
        Public Shared Operator <=(a As Field, b As Field) As Boolean
            Return Cmp(a, b) <= 0
        End Operator
        Public Shared Operator >=(a As Field, b As Field) As Boolean
            Return Cmp(a, b) >= 0
        End Operator

        ' IConvertible: Convert.ToXxx, CDbl/CInt/CDate on Object, Val and Format see the value.
        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convert.GetTypeCode(Value)
        End Function
        Private Function AsConvertible() As IConvertible
            Return DirectCast(Value, IConvertible)
        End Function
        Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return AsConvertible.ToBoolean(p)
        End Function
        Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return AsConvertible.ToChar(p)
        End Function
        Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return AsConvertible.ToSByte(p)
        End Function
        Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return AsConvertible.ToByte(p)
        End Function
        Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return AsConvertible.ToInt16(p)
        End Function
        Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return AsConvertible.ToUInt16(p)
        End Function
        Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return AsConvertible.ToInt32(p)
        End Function
        Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return AsConvertible.ToUInt32(p)
        End Function
        Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return AsConvertible.ToInt64(p)
        End Function
        Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return AsConvertible.ToUInt64(p)
        End Function
        Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return AsConvertible.ToSingle(p)
        End Function
        Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return AsConvertible.ToDouble(p)
        End Function
        Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return AsConvertible.ToDecimal(p)
        End Function
        Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return AsConvertible.ToDateTime(p)
        End Function
        Public Overloads Function ToString(p As IFormatProvider) As String Implements IConvertible.ToString
            Return AsConvertible.ToString(p)
        End Function
        Public Function ToType(t As System.Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            Return AsConvertible.ToType(t, p)
        End Function
    End Class

End Namespace
