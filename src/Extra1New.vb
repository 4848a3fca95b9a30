''' <summary>
''' The report window: every report entry writes its title into Label3 and its rows into MSHFlexGrid1.
''' </summary>
Public Class Extra1New
    Inherits Form

    Public WithEvents MSHFlexGrid1 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public WithEvents Label3 As New Label

    Public Sub New()
        Text = "Report"
        Size = New Size(900, 600)
        Label3.Dock = DockStyle.Top
        Label3.Height = 24
        Label3.TextAlign = ContentAlignment.MiddleLeft
        MSHFlexGrid1.Dock = DockStyle.Fill
        Controls.Add(MSHFlexGrid1)
        Controls.Add(Label3)
    End Sub
End Class
