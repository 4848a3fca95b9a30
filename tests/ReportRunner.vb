Imports System.IO

''' <summary>
''' Runs a MIS Reports entry as the user does: the main window, its menu item, and the dialogs
''' answered in turn from a timer. Each test gets a fresh data file built from src/schema.sql and tests/data.
''' </summary>
Public Module ReportRunner
    Public Messages As New List(Of String)
    ' Set by a test to press Stop on the "please wait" window as soon as it shows.
    Public StopOnProcess As Boolean
    Private Main As frmMDIForME

    Public Function RepoFile(ByVal relative As String) As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(Path.Combine(dir, "src", "schema.sql"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(dir, relative)
    End Function

    ' Builds D:\Sample\PMSWNET\pms17.accdb (the file Module1.LoadMain names) under a new ADODB_DRIVES folder.
    Public Sub NewDatabase(ByVal ParamArray extra() As String)
        Dim root As String = Path.Combine(Path.GetTempPath(), "evnevex-" & Guid.NewGuid().ToString("N"))
        Dim dir As String = Path.Combine(root, "D", "Sample", "PMSWNET")
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("ADODB_DRIVES", root)
        Dim sql As String = IO.File.ReadAllText(RepoFile("src/schema.sql"))
        For Each seed As String In Directory.GetFiles(RepoFile("tests/data"), "*.sql").OrderBy(Function(f) f)
            sql &= vbLf & IO.File.ReadAllText(seed)
        Next
        For Each name As String In extra
            sql &= vbLf & IO.File.ReadAllText(RepoFile("tests/data/extra/" & name & ".sql"))
        Next
        Dim p As New Process
        p.StartInfo = New ProcessStartInfo("sqlite3", Path.Combine(dir, "pms17.accdb")) With {.UseShellExecute = False, .RedirectStandardInput = True}
        p.Start()
        p.StandardInput.Write(sql)
        p.StandardInput.Close()
        p.WaitForExit()
        Module1.cdt1 = Nothing
        Module1.cdt2 = Nothing
        ' A fresh start: the display stack of earlier reports is empty.
        Module1.DispStack = 0
        ReDim Module1.DispRecord(70, 30)
    End Sub

    ' Runs one entry from the menu; each dialog that opens is handed to the next answer, and
    ' a dialog beyond the answers (a message) is recorded in Messages and closed.
    Public Function RunEntry(ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As Extra1New
        Return RunEntryOn(Nothing, routine, answers)
    End Function

    ' The same, on the shared seed plus tests/data/extra/<data>.sql.
    Public Function RunEntryOn(ByVal data As String, ByVal routine As String, ByVal ParamArray answers() As Action(Of Form)) As Extra1New
        If data Is Nothing Then NewDatabase() Else NewDatabase(data)
        Messages.Clear()
        If Main IsNot Nothing Then Main.Close()
        Main = New frmMDIForME
        Main.Show()
        Dim item As ToolStripMenuItem = FindItem(Main.MainMenuStrip.Items, routine)
        Assert.That(item, [Is].Not.Null, routine & " is not on the MIS Reports menu")
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim seen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = If(StopOnProcess, 1, 30)}
        AddHandler timer.Tick,
            Sub()
                ' A dialog that was closed and is shown again counts as a new one.
                seen.RemoveWhere(Function(x) Not x.Visible)
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.Modal AndAlso f.Visible AndAlso seen.Add(f) Then
                        If pending.Count > 0 Then
                            pending.Dequeue()(f)
                        Else
                            Messages.Add(f.Text & ": " & String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                            f.Close()
                        End If
                    End If
                Next
                If StopOnProcess Then
                    For Each f As SK_FrmProcess In Application.OpenForms.OfType(Of SK_FrmProcess)().ToList()
                        f.cmdStop.PerformClick()
                    Next
                End If
            End Sub
        timer.Start()
        item.PerformClick()
        timer.Stop()
        StopOnProcess = False
        Return Main.MdiChildren.OfType(Of Extra1New)().Last()
    End Function

    Private Function FindItem(ByVal items As ToolStripItemCollection, ByVal routine As String) As ToolStripMenuItem
        For Each item As ToolStripMenuItem In items.OfType(Of ToolStripMenuItem)()
            If String.Equals(CStr(item.Tag), routine, StringComparison.OrdinalIgnoreCase) Then Return item
            Dim inner As ToolStripMenuItem = FindItem(item.DropDownItems, routine)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Function Find(ByVal f As Form, ByVal name As String) As Object
        Return CallByName(f, name, CallType.Get)
    End Function

    ' Answers the date dialog with the period d1..d2.
    Public Function Period(ByVal d1 As Date, ByVal d2 As Date) As Action(Of Form)
        Return Sub(f As Form)
                   Find(f, "dtpFrom").Value = d1
                   Find(f, "dtpTo").Value = d2
                   Find(f, "cmdOK").PerformClick()
               End Sub
    End Function

    ' Answers the selection dialog: ticks the rows whose name (column 2) is given, in any list, and presses OK.
    Public Function Tick(ByVal ParamArray names() As String) As Action(Of Form)
        Return Sub(f As Form)
                   For g As Integer = 1 To 5
                       Dim grid As Object = Find(f, "MSHFlexGrid" & g)
                       If Not grid.Visible Then Continue For
                       For r As Integer = 1 To grid.Rows - 1
                           If names.Contains(CStr(grid.get_TextMatrix(r, 2)).Trim()) Then grid.set_TextMatrix(r, 1, "1")
                       Next
                   Next
                   Find(f, "cmdOK").PerformClick()
               End Sub
    End Function

    ' Answers the selection dialog with its box Check1 ticked ("USE LEVEL", "Show SuMMary Only", returns included),
    ' then OK with every row.
    Public Function UseLevel() As Action(Of Form)
        Return Sub(f As Form)
                   DirectCast(f, SK_FrmCuspartyForm).Check1.Checked = True
                   Tick()(f)
               End Sub
    End Function

    ' Answers the selection dialog: in each list holding one of the names, ticks those rows and unticks the rest;
    ' lists without a named row keep their ticks.
    Public Function Pick(ByVal ParamArray names() As String) As Action(Of Form)
        Return Sub(f As Form)
                   Dim dlg As SK_FrmCuspartyForm = DirectCast(f, SK_FrmCuspartyForm)
                   For Each grid In {dlg.MSHFlexGrid1, dlg.MSHFlexGrid2, dlg.MSHFlexGrid3, dlg.MSHFlexGrid4}
                       If grid.get_Cols() < 3 Then Continue For
                       Dim rows = Enumerable.Range(1, grid.Rows - 1)
                       If Not rows.Any(Function(r) names.Contains(grid.get_TextMatrix(r, 2).Trim())) Then Continue For
                       For Each r In rows
                           grid.set_TextMatrix(r, 1, If(names.Contains(grid.get_TextMatrix(r, 2).Trim()), "1", "0"))
                       Next
                   Next
                   dlg.cmdOK.PerformClick()
               End Sub
    End Function

    ' Presses the n-th button (from 1) of the program's own message box.
    Public Function Press(ByVal n As Integer) As Action(Of Form)
        Return Sub(f As Form) DirectCast(DirectCast(f, JK_FrmCustomeMsgBox).pnlButtons.Controls(n - 1), Button).PerformClick()
    End Function

    ' Closes a dialog without an answer (for a message the test expects).
    Public Function Dismiss() As Action(Of Form)
        Return Sub(f As Form) f.Close()
    End Function

    ' Presses Cancel on whatever dialog comes.
    Public Function Cancel() As Action(Of Form)
        Return Sub(f As Form) Find(f, "cmdCancel").PerformClick()
    End Function

    ' The grid's cells, one tab-joined line a row.
    Public Function Cells(ByVal report As Extra1New) As List(Of String)
        Dim rows As New List(Of String)
        Dim grid = report.MSHFlexGrid1
        For r As Integer = 0 To grid.Rows - 1
            Dim line As New List(Of String)
            For c As Integer = 0 To grid.get_Cols() - 1
                line.Add(grid.get_TextMatrix(r, c))
            Next
            rows.Add(String.Join(vbTab, line))
        Next
        Return rows
    End Function
End Module
