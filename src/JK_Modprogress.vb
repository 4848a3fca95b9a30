''' <summary>Progress window with Stop for reports; it is the same window as pmsSetProcess.</summary>
Public Module JK_Modprogress

    Public Sub JK_ShowProgressbar(ByVal title As String, ByVal text As String, ByVal form As Object, Optional ByVal value As Integer = 0, Optional ByVal maxvalue As Integer = 0, Optional ByVal status As String = "")
        pmsSetProcess(text, title)
    End Sub

    ''' <summary>Steps the window; True once the user pressed Stop (the window is then closed).</summary>
    Public Function JK_ReSetProgressbar(ByVal title As String, ByVal text As String, Optional ByVal value As Integer = 0, Optional ByVal maxvalue As Integer = 0, Optional ByVal status As String = "", Optional ByVal stepby As Integer = -1) As Boolean
        Return pmsProcessStatus(0, status)
    End Function

    Public Sub JK_CloseProgressbar()
        pmsCloseProcess(0)
    End Sub

End Module
