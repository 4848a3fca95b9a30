' Stands in for System.Data.OleDb, which has no provider under Mono: an OleDbDataAdapter fills a DataTable with
' the rows of its SQL from the same Access file, read through this ADODB stand-in.
Namespace ADODB.OleDb
    Public Class OleDbConnection
        Public ReadOnly ConnectionString As String

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly sql As String
        Private ReadOnly conn As OleDbConnection

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            sql = selectCommandText
            conn = selectConnection
        End Sub

        ' Adds the rows of the query to table, with a column a field; returns the number of rows.
        Public Function Fill(table As DataTable) As Integer
            Dim rs As New Recordset
            Dim i, n As Integer
            rs.Open(sql, conn.ConnectionString)
            If rs.State <> ObjectStateEnum.adStateOpen Then Return 0
            For i = 0 To rs.Fields.Count - 1
                If Not table.Columns.Contains(rs.Fields(i).Name) Then table.Columns.Add(rs.Fields(i).Name)
            Next
            Do While Not rs.EOF
                Dim row As DataRow = table.NewRow()
                For i = 0 To rs.Fields.Count - 1
                    row(rs.Fields(i).Name) = rs.Fields(i).Value
                Next
                table.Rows.Add(row)
                n += 1
                rs.MoveNext()
            Loop
            rs.Close()
            Return n
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
