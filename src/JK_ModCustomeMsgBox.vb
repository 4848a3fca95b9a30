''' <summary>Message box with the caller's own buttons.</summary>
Public Module JK_ModCustomeMsgBox

    Public Enum enmMsgBoxStyle
        MsgInfo = 0
    End Enum

    ''' <summary>
    ''' Shows text with the buttons listed in buttons ("&amp;OK" or "&amp;Confirm,&amp;Cancel") and returns
    ''' the number of the button pressed, counted from 1 (0 when the box is closed otherwise).
    ''' defaultButton is the number of the button that Enter presses. While the box is open it
    ''' is Module1.JK_FrmCustomeMsgBox1.
    ''' </summary>
    Public Function ShowCustomeMsgBoxJK(ByVal text As String, ByVal buttons As String, ByVal title As String, Optional ByVal helpText As String = "", Optional ByVal defaultButton As String = "1", Optional ByVal style As enmMsgBoxStyle = enmMsgBoxStyle.MsgInfo, Optional ByVal timeout As Integer = 0, Optional ByVal icon As Object = Nothing, Optional ByVal owner As Object = Nothing) As Integer
        Dim f As New JK_FrmCustomeMsgBox(text, buttons, title, Val(defaultButton))
        Module1.JK_FrmCustomeMsgBox1 = f
        f.ShowDialog()
        Module1.JK_FrmCustomeMsgBox1 = Nothing
        f.Dispose()
        Return f.Result
    End Function

End Module
