' Stands in for ADODB.Command, ADODB.Parameters and ADODB.Parameter: "?" markers in
' CommandText take the parameters (or the Execute value array) in order.
Namespace ADODB

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public ReadOnly Property Parameters As New Parameters()

        Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim rs As New Recordset()
            RecordsAffected = rs.Run(ActiveConnection, CommandText, Values(TryCast(Parameters, Object())))
            Return rs
        End Function

        ' Values for the "?" markers: the Execute array where given (ADO stores it into the
        ' parameters), else the appended parameters.
        Friend Function Values(given As Object()) As IList
            Dim vals As New List(Of Object)
            For i As Integer = 0 To Parameters.Count - 1
                If given IsNot Nothing AndAlso i < given.Length Then Parameters(i).Value = given(i)
                Dim v As Object = Parameters(i).Value, d As Date
                ' Jet reads a text parameter compared with a date column as a date.
                If TypeOf v Is String AndAlso Text.RegularExpressions.Regex.IsMatch(CStr(v), "^\s*\d{1,2}[/-]\d{1,2}[/-]\d{2,4}\s*$") AndAlso AccessSql.ParseAccessDate(CStr(v), d) Then v = d
                ' A whole number binds as an integer, so a text code column matches it as "6001", not "6001.0".
                If TypeOf v Is Double AndAlso CDbl(v) = Math.Floor(CDbl(v)) AndAlso Math.Abs(CDbl(v)) < 1.0E+15 Then v = CLng(v)
                vals.Add(v)
            Next
            If given IsNot Nothing Then
                For i As Integer = Parameters.Count To given.Length - 1
                    vals.Add(given(i))
                Next
            End If
            Return vals
        End Function
    End Class

    Public Class Parameters
        Private ReadOnly list As New List(Of Parameter)

        Public Sub Append(Item As Object)
            list.Add(DirectCast(Item, Parameter))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then Return list.Find(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return list(CInt(Index))
            End Get
        End Property
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property Direction As ParameterDirectionEnum
        Public Property Size As Integer
        Public Property Value As Object
    End Class

End Namespace
