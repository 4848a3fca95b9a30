''' <summary>The form of ShowCustomeMsgBoxJK: the text above a row of buttons.</summary>
Public Class JK_FrmCustomeMsgBox
    Inherits Form

    Public lblText As New Label
    Public pnlButtons As New FlowLayoutPanel
    ''' <summary>Number of the button pressed, from 1; 0 while none was.</summary>
    Public Result As Integer

    ''' <summary>
    ''' Each comma-separated caption becomes a button numbered from 1 in its Tag, in order, so
    ''' "Yes,No" gives Yes 1 and No 2. The button whose number equals defaultButton becomes
    ''' AcceptButton and is pressed by Enter; with no match, Enter presses none.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal buttons As String, ByVal title As String, ByVal defaultButton As Integer)
        Me.Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        lblText.Text = text
        lblText.AutoSize = True : lblText.MaximumSize = New Size(460, 0)
        lblText.Location = New Point(12, 12)
        pnlButtons.AutoSize = True
        pnlButtons.Location = New Point(12, 24)
        Controls.Add(lblText) : Controls.Add(pnlButtons)
        Dim n As Integer = 0
        For Each caption As String In Split(buttons, ",")
            n = n + 1
            Dim b As New Button
            b.Text = caption : b.Tag = n : b.Width = 90
            AddHandler b.Click, AddressOf ButtonClick
            pnlButtons.Controls.Add(b)
            If n = defaultButton Then AcceptButton = b
        Next
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' By now AutoSize has fitted the label to its wrapped text, so the buttons go 12 pixels
        ' below it, replacing the constructor's provisional position.
        pnlButtons.Top = lblText.Bottom + 12
        MyBase.OnLoad(e)
    End Sub

    Private Sub ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The button's Tag number becomes Result, and Close ends the ShowDialog call in
        ' ShowCustomeMsgBoxJK.
        Result = sender.Tag
        Close()
    End Sub
End Class
