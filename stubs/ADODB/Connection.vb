' Stands in for ADODB.Connection (and the Access engine behind it): opens the file named by the
' connection string's Data Source as a SQLite database and runs the Access SQL the code sends,
' translated by AccessSql.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Class Connection
        Private sq As SqliteConnection
        Private dataSource As String = ""
        Public Property ConnectionString As String = ""

        Public ReadOnly Property State As Integer
            Get
                Return If(sq Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' UserID, Password and Options are ignored and the open is always synchronous, where ADO
        ''' hands the credentials to the provider and returns early for adAsyncConnect.
        ''' </summary>
        Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
            If sq IsNot Nothing Then Throw New COMException("Operation is not allowed when the object is open.", &H800A0E79)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            dataSource = ""
            For Each part As String In Me.ConnectionString.Split(";"c)
                Dim kv() As String = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().ToLowerInvariant() = "data source" Then dataSource = kv(1).Trim().Trim(""""c)
            Next
            Dim path As String = MapPath(dataSource)
            If path = "" OrElse Not IO.File.Exists(path) Then Throw New COMException("Could not find file '" & dataSource & "'.", &H80004005)
            AccessSql.RegisterFunctions()
            Dim c As New SqliteConnection("Data Source=" & path & ";Version=3;Default Timeout=30")
            c.Open()
            sq = c
        End Sub

        ' X:\a\b.accdb -> $ADODB_DRIVES/X/a/b.accdb; a path without a drive keeps its place.
        Friend Shared Function MapPath(p As String) As String
            Dim m = Text.RegularExpressions.Regex.Match(p, "^([A-Za-z]):[\\/]*(.*)$")
            If m.Success Then
                Dim root As String = If(Environment.GetEnvironmentVariable("ADODB_DRIVES"), "")
                Return IO.Path.Combine(root, m.Groups(1).Value.ToUpperInvariant(), m.Groups(2).Value.Replace("\"c, "/"c))
            End If
            Return p.Replace("\"c, "/"c)
        End Function

        Public Sub Close()
            If sq Is Nothing Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
            sq.Close()
            sq = Nothing
        End Sub

        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim rs As New Recordset()
            RecordsAffected = rs.Run(Me, CommandText, Nothing)
            Return rs
        End Function

        ''' <summary>
        ''' Schema is ignored, so adSchemaColumns also gets the table list, where ADO returns one
        ''' row per column.
        ''' </summary>
        Public Function OpenSchema(Schema As SchemaEnum) As Recordset
            Dim rs As New Recordset()
            rs.Run(Me, "select name as TABLE_NAME, 'TABLE' as TABLE_TYPE from sqlite_master where type='table' and name not like 'sqlite%' order by name", Nothing, False)
            Return rs
        End Function

        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(dataSource)
            End Get
        End Property

        Friend ReadOnly Property Db As SqliteConnection
            Get
                If sq Is Nothing Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
                Return sq
            End Get
        End Property
    End Class

    ' Connection.Properties: the code reads only Properties(7).Value, the database file path.
    Public Class Properties
        Private ReadOnly path As String
        Friend Sub New(path As String)
            Me.path = path
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As [Property]
            Get
                Return New [Property](If(IsNumeric(Index) AndAlso CInt(Index) = 7, CObj(path), Nothing))
            End Get
        End Property
    End Class

    Public Class [Property]
        Friend Sub New(v As Object)
            Value = v
        End Sub
        Public Property Value As Object
    End Class

End Namespace
