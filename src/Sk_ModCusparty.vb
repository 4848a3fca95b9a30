' The selection dialog: Sk_LoadCusparty fills up to five lists of SK_FrmCusparty (form class
' SK_FrmCuspartyForm) and shows it modally; the callers then read the form's controls.
Public Module Sk_ModCusparty

    ' Values the callers pass in the dialog's numeric slots (0 = nothing special).
    Public Enum AccountsGroup
        AllGroups = 0
    End Enum
    Public Enum SelectStateCityArea
        AllArea = 0
    End Enum
    Public Enum SelectSubAreaList
        AllSubAreaType = 0
    End Enum
    Public Enum StaffList
        AllOperator = 0
    End Enum
    Public Enum SelectReportNumber
        ALL = 0
    End Enum
    Public Enum sortbyField
        PCODE = 0
    End Enum
    Public Enum SortbycomAddCom
        ACCODE = 0
    End Enum
    ' Passed as a list's kind: Series (non-zero) makes the list text a fixed option list.
    Public Enum optType
        Series = 1
    End Enum

    Private mForm As SK_FrmCuspartyForm
    Private mShown As Boolean
    Private mText1Left As String = ""

    ' The last dialog (a fresh one before the first call); it stays readable after it closes.
    Public ReadOnly Property SK_FrmCusparty As SK_FrmCuspartyForm
        Get
            If mForm Is Nothing Then mForm = New SK_FrmCuspartyForm : mShown = False
            Return mForm
        End Get
    End Property

    ''' <summary>
    ''' Lists 1-4 come from the groups (1-7), (11-17), (18-24), (25-31), each: list text, kind,
    ''' column captions, column widths (twips; columns without a width are hidden), column flags,
    ''' select mode, connection. Kind 0 = the text is SQL (a "::n=m" suffix shows only the rows
    ''' whose field n equals field m of a ticked row of the list before); non-zero = the text is a
    ''' comma list of options, "|SL|" before an option ticks it at the start. Select mode 2 = one
    ''' row only, else any number. 9 = caption of Text1 (hidden when empty), 10 = caption of
    ''' Check1, 32 = note in Label24, 41 = window caption, 43/44 = caption and state of Check2.
    ''' Calls with one or two extra values before the caption are read shifted.
    ''' </summary>
    Public Sub Sk_LoadCusparty(Optional ByVal MissRange As Object = "", Optional ByVal SelectId As Object = 0, Optional ByVal BackGrndGrid As Object = "", Optional ByVal BackGrndGridWidth As Object = "", Optional ByVal BackGrndDispIndex As Object = "", Optional ByVal DuplicateSelectId As Object = 1, Optional ByVal frmCaller As Object = Nothing,
                               Optional ByVal OptionBtnCheck As Object = 0, Optional ByVal QueryString As Object = "", Optional ByVal MainHeading As Object = "",
                               Optional ByVal strPartySelection As Object = "", Optional ByVal OptButtonCheck As Object = 0, Optional ByVal BackGrndGrid1 As Object = "", Optional ByVal BackGrndGridWidth1 As Object = "", Optional ByVal BackGrndDispIndex1 As Object = "", Optional ByVal SelectMode2 As Object = 1, Optional ByVal Conn2 As Object = Nothing,
                               Optional ByVal List3 As Object = "", Optional ByVal Kind3 As Object = 0, Optional ByVal Captions3 As Object = "", Optional ByVal Widths3 As Object = "", Optional ByVal Flags3 As Object = "", Optional ByVal SelectMode3 As Object = 1, Optional ByVal Conn3 As Object = Nothing,
                               Optional ByVal List4 As Object = "", Optional ByVal Kind4 As Object = 0, Optional ByVal Captions4 As Object = "", Optional ByVal Widths4 As Object = "", Optional ByVal Flags4 As Object = "", Optional ByVal SelectMode4 As Object = 1, Optional ByVal Conn4 As Object = Nothing,
                               Optional ByVal Note As Object = "", Optional ByVal Opt33 As Object = 0, Optional ByVal Opt34 As Object = 0, Optional ByVal Opt35 As Object = 0, Optional ByVal Opt36 As Object = 0, Optional ByVal Opt37 As Object = 0, Optional ByVal Opt38 As Object = 0, Optional ByVal Opt39 As Object = 0,
                               Optional ByVal Opt40 As Object = False, Optional ByVal Caption As Object = "", Optional ByVal Opt42 As Object = "", Optional ByVal Check2Caption As Object = "", Optional ByVal Check2Value As Object = False,
                               Optional ByVal Extra45 As Object = Nothing, Optional ByVal Extra46 As Object = Nothing)
        Dim a() As Object = {Nothing, MissRange, SelectId, BackGrndGrid, BackGrndGridWidth, BackGrndDispIndex, DuplicateSelectId, frmCaller, OptionBtnCheck, QueryString, MainHeading,
            strPartySelection, OptButtonCheck, BackGrndGrid1, BackGrndGridWidth1, BackGrndDispIndex1, SelectMode2, Conn2, List3, Kind3, Captions3, Widths3, Flags3, SelectMode3, Conn3,
            List4, Kind4, Captions4, Widths4, Flags4, SelectMode4, Conn4, Note, Opt33, Opt34, Opt35, Opt36, Opt37, Opt38, Opt39, Opt40, Caption, Opt42, Check2Caption, Check2Value, Extra45, Extra46}
        ' A new dialog takes Text1 from the last one when the caller set it after that one closed.
        If mForm Is Nothing OrElse mShown OrElse mForm.IsDisposed Then
            Dim preset As String = If(mForm IsNot Nothing AndAlso mForm.Text1.Text <> mText1Left, mForm.Text1.Text, "")
            mForm = New SK_FrmCuspartyForm
            mForm.Text1.Text = preset
        End If
        mShown = True
        Dim f As SK_FrmCuspartyForm = mForm
        ' A few calls put one or two more values before the caption.
        Dim s As Integer = 0
        If a(41) IsNot Nothing AndAlso Not TypeOf a(41) Is String Then s = If(TypeOf a(42) Is String, 1, 2)
        Dim starts() As Integer = {1, 11, 18, 25}
        Dim cn As Object = Nothing
        For k As Integer = 0 To 3
            Dim p As Integer = starts(k)
            If a(p + 6) IsNot Nothing Then cn = a(p + 6)
            f.LoadList(k, Txt(a(p)), Num(a(p + 1)) <> 0, Txt(a(p + 2)), Txt(a(p + 3)), Num(a(p + 5)) = 2, cn)
        Next
        f.Label23.Text = Txt(a(9)) : f.Label23.Visible = f.Label23.Text <> "" : f.Text1.Visible = f.Label23.Text <> ""
        f.Check1.Text = Txt(a(10)) : f.Check1.Visible = f.Check1.Text <> ""
        f.Label24.Text = Txt(a(32)) : f.Label24.Visible = f.Label24.Text <> ""
        f.Check2.Text = Txt(a(43 + s)) : f.Check2.Visible = f.Check2.Text <> "" : f.Check2.Checked = Num(a(44 + s)) <> 0
        f.Text = Txt(a(41 + s))
        f.cbCheckReject.Checked = f.ShowDialog() <> DialogResult.OK
        mText1Left = f.Text1.Text
    End Sub

    Private Function Txt(ByVal o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return CStr(o)
    End Function

    Private Function Num(ByVal o As Object) As Double
        On Error Resume Next
        Num = 0
        Num = CDbl(o)
    End Function

End Module
