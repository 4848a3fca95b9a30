''' <summary>
''' Shared report routines: the period dialog, the "please wait" window with Stop, the user log,
''' and the small names the reports use.
''' </summary>
Public Module SK_ModGlobal

    ''' <summary>Result of the period dialog; callers test for CancelButton (5).</summary>
    Public Enum DateButtonClick
        OkButton = 1
        CancelButton = 5
    End Enum

    ''' <summary>adjustvalue.type of the document adjusted against a bill: receipt, journal, credit note.</summary>
    Public Enum pmsTranstype
        ttadjustvariation_CreditCard_out = 3
        ttadjustvariation_CheckInv_out = 15
        ttadjustvariation_VIPAccount_Out = 20
    End Enum

    ''' <summary>Module numbers written after "|PMS|" in a navigation record.</summary>
    Public Enum PmsModuleName
        SK_Monthly_Report = 5
    End Enum

    Public Enum PmsReportModuleno
        PmsStockMgt = 5
    End Enum

    Public Const RptItem As Integer = 5

    ''' <summary>When True, reports that test it run without showing their form.</summary>
    Public errGlobalErrHandle As Boolean

    ''' <summary>The user named in error log lines.</summary>
    Public ReadOnly Property wstuid() As String
        Get
            Return Module1.LoginOperator
        End Get
    End Property

    Private ProcForm As SK_FrmProcess
    Private ProcCount As Integer

    ''' <summary>
    ''' Asks for the report period, starting from Module1.cdt1/cdt2 when set, else from the company
    ''' year. OK stores the period in Module1.cdt1/cdt2 and returns 1; Cancel returns 5 and leaves
    ''' them as they were. mode is accepted as the callers pass it (0 or 1) and changes nothing.
    ''' </summary>
    Public Function Sk_CallDateDialog(ByVal constring As String, Optional ByVal mode As Integer = 0) As Integer
        Dim d1 As Date = Module1.cdt1, d2 As Date = Module1.cdt2
        If d1 = Date.MinValue Or d2 = Date.MinValue Then
            d1 = Today : d2 = Today
            ReadCompanyYear(constring, d1, d2)
        End If
        Using f As New SK_FrmDateDialog
            f.dtpFrom.Value = d1
            f.dtpTo.Value = d2
            If f.ShowDialog() <> DialogResult.OK Then Return DateButtonClick.CancelButton
            Module1.cdt1 = f.dtpFrom.Value.Date
            Module1.cdt2 = f.dtpTo.Value.Date
        End Using
        Return DateButtonClick.OkButton
    End Function

    Private Sub ReadCompanyYear(ByVal constring As String, ByRef d1 As Date, ByRef d2 As Date)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        cn.Open(constring)
        rs.Open("SELECT yearfrom, yearto From company", cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then
            d1 = rs.Fields("yearfrom").Value
            d2 = rs.Fields("yearto").Value
        End If
        rs.Close()
        cn.Close()
    End Sub

    ''' <summary>Opens (or reuses) the "please wait" window and returns its process number.</summary>
    Public Function pmsSetProcess(ByVal message As String, ByVal title As String) As Integer
        If ProcForm Is Nothing OrElse ProcForm.IsDisposed Then ProcForm = New SK_FrmProcess
        ProcForm.Text = title
        ProcForm.lblMessage.Text = message
        ProcForm.lblStatus.Text = ""
        ProcForm.Show()
        Application.DoEvents()
        ProcCount = ProcCount + 1
        Return ProcCount
    End Function

    ''' <summary>
    ''' Steps the window and lets it answer the user. Returns True once Stop was pressed; the
    ''' window is then closed, as callers leave at once.
    ''' </summary>
    Public Function pmsProcessStatus(ByVal process As Object, Optional ByVal text As String = "") As Boolean
        Application.DoEvents()
        If ProcForm Is Nothing OrElse ProcForm.IsDisposed Then Return False
        If ProcForm.Stopped Then
            pmsCloseProcess(process)
            Return True
        End If
        If text <> "" Then ProcForm.lblStatus.Text = text
        ProcForm.ProgressBar1.Value = (ProcForm.ProgressBar1.Value + 1) Mod (ProcForm.ProgressBar1.Maximum + 1)
        Return False
    End Function

    Public Sub pmsCloseProcess(ByVal process As Object)
        If ProcForm IsNot Nothing Then ProcForm.Close()
        ProcForm = Nothing
    End Sub

    ''' <summary>Records who ran which report in table userlog.</summary>
    Public Sub WriteUserlog(ByVal title As String, ByVal text As String, ByVal constring As String, ByVal LoginOperator As String)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        cn.Open(constring)
        cmd.ActiveConnection = cn
        cmd.CommandText = "INSERT INTO userlog (logdate, operator, title, details) VALUES (?, ?, ?, ?)"
        cmd.Parameters.Append(cmd.CreateParameter("logdate", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 8, Now))
        cmd.Parameters.Append(cmd.CreateParameter("operator", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, LoginOperator))
        cmd.Parameters.Append(cmd.CreateParameter("title", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, title))
        cmd.Parameters.Append(cmd.CreateParameter("details", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, text))
        cmd.Execute()
        cn.Close()
    End Sub

End Module
