Partial Public Class EvneVex

    ' Checks that the company table of the data file in constring can be read before a report
    ' reads its year; an error is logged as the siblings log theirs.
    Public Sub Open_Company_Table(ByVal constring As String)
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Try
            cn.Open(constring)
            rs.Open("SELECT yearfrom, yearto, prefix FROM company", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            rs.Close()
            cn.Close()
        Catch ex As Exception
            Dim k As New clsPmsErrorLog
            k.Sk_PmsErrorLog(ex.Message, "Open_Company_Table")
        End Try
    End Sub

End Class
