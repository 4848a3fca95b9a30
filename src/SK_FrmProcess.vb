''' <summary>The "please wait" window of a running report; Stop asks the report to end.</summary>
Public Class SK_FrmProcess
    Inherits Form

    Public lblMessage As New Label
    Public lblStatus As New Label
    Public ProgressBar1 As New ProgressBar
    Public WithEvents cmdStop As New Button
    ''' <summary>
    ''' Stopped only records the click; the running report sees it when it next polls the window.
    ''' Nothing in this class sets it back to False.
    ''' </summary>
    Public Stopped As Boolean

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ControlBox = False
        ShowInTaskbar = False
        ' TopMost keeps the window above the report form while a report runs.
        TopMost = True
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 120)
        lblMessage.SetBounds(12, 10, 336, 20)
        lblStatus.SetBounds(12, 32, 336, 20)
        ProgressBar1.SetBounds(12, 56, 336, 18)
        cmdStop.Text = "&Stop" : cmdStop.SetBounds(140, 84, 80, 28)
        Controls.AddRange(New Control() {lblMessage, lblStatus, ProgressBar1, cmdStop})
    End Sub

    Private Sub cmdStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStop.Click
        Stopped = True
    End Sub
End Class
