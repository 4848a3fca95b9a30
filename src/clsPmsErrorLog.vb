''' <summary>Error log of the reports: each call appends one line to ErrorLog.txt in the program folder.</summary>
Public Class clsPmsErrorLog

    Public Sub PmsErrorMsgWrite(ByVal text As String, ByVal user As String, ByVal constring As String)
        WriteErrorLog(text & ";" & user)
    End Sub

    ''' <summary>
    ''' The fields are joined with ';' in this order: module, procedure, error number, description.
    ''' </summary>
    Public Sub ErrorLog(ByVal description As String, ByVal number As Integer, ByVal procName As String, ByVal moduleName As String)
        WriteErrorLog(moduleName & ";" & procName & ";" & number & ";" & description)
    End Sub

    Public Sub Sk_PmsErrorLog(ByVal description As String, ByVal procName As String)
        WriteErrorLog(procName & ";" & description)
    End Sub

    Public Sub pmsRuntimeExceptionTracker(ByVal err As ErrObject, ByVal moduleName As String, Optional ByVal resumeNext As Boolean = False)
        WriteErrorLog(moduleName & ";" & err.Number & ";" & err.Description)
    End Sub

    ''' <summary>
    ''' Each line starts with the time as yyyy-MM-dd HH:mm:ss, and the fields after it are separated
    ''' by ';'.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal text As String)
        ' Any exception while writing is caught and dropped, so a logging call never raises.
        Try
            IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & text & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

End Class
