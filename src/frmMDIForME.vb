''' <summary>
''' The main window: an MDI parent whose MIS Reports menu opens each report in a new Extra1New.
''' </summary>
Partial Public Class frmMDIForME
    Inherits Form

    Private ReadOnly Rpt As New EvneVex
    Public UseReportDateUniv As Boolean = False
    Private ReadOnly MainMenu As New MenuStrip

    Public Sub New()
        Text = "EvneVex"
        IsMdiContainer = True
        Size = New Size(1024, 700)
        WindowState = FormWindowState.Maximized
        MainMenuStrip = MainMenu
        Controls.Add(MainMenu)
        MainMenu.Items.Add(MisReportsMenu())
    End Sub

    Private Sub frmMDIForME_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        LoadMain()
    End Sub
End Class
