''' <summary>The report period dialog: from and to dates, OK and Cancel.</summary>
Public Class SK_FrmDateDialog
    Inherits Form

    ''' <summary>
    ''' The pickers are public so a caller can set them before ShowDialog and read them afterwards.
    ''' Their values can carry a time part, so readers take .Date.
    ''' </summary>
    Public WithEvents dtpFrom As New DateTimePicker
    Public WithEvents dtpTo As New DateTimePicker
    Public WithEvents cmdOK As New Button
    Public WithEvents cmdCancel As New Button

    Public Sub New()
        Text = "Report Period"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(260, 120)
        AddLabel("From", 12, 15)
        AddLabel("To", 12, 48)
        For Each p As DateTimePicker In New DateTimePicker() {dtpFrom, dtpTo}
            p.Format = DateTimePickerFormat.Custom
            ' The custom format always shows the day first, whatever the system's date format.
            p.CustomFormat = "dd/MM/yyyy"
            p.SetBounds(70, If(p Is dtpFrom, 12, 45), 170, 24)
            Controls.Add(p)
        Next
        ' The buttons' DialogResult closes the dialog with that result, so no click handlers are
        ' needed.
        cmdOK.Text = "&OK" : cmdOK.DialogResult = DialogResult.OK : cmdOK.SetBounds(70, 82, 80, 28)
        cmdCancel.Text = "&Cancel" : cmdCancel.DialogResult = DialogResult.Cancel : cmdCancel.SetBounds(160, 82, 80, 28)
        Controls.Add(cmdOK) : Controls.Add(cmdCancel)
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' Labels get fixed bounds to the left of the pickers and are not kept in fields.
    ''' </summary>
    Private Sub AddLabel(ByVal caption As String, ByVal x As Integer, ByVal y As Integer)
        Dim l As New Label
        l.Text = caption : l.SetBounds(x, y, 55, 20)
        Controls.Add(l)
    End Sub
End Class
