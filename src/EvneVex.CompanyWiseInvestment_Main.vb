' Runs the company-wise investment report from start to finish. It first settles a date range,
' filling it from the company table's financial year when it is unset. It then shows the shared
' criteria dialog with a month list built from that year and reads the month, party and company
' choices back from the dialog's grids. It pushes the chosen parameters onto the caller's display
' stack and calls CompanyWiseInvestment. Every path that reaches the end returns retval11, keyed
' "1" for the stack index and "2" for the record array, and the methods share the class fields
' cdt1, cdt2, retval11 and UseDateInDMY.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class EvneVex


    ''' <summary>
    ''' Skips row 0 as the header and scans the remaining rows for a column 1 value of 1, stopping
    ''' at the first match; a grid with no data rows gives False.
    ''' </summary>
    Private Function AS_CheckIfAnyItemIsSelectedInGrid_200511(ByVal grid As Object) As Boolean
        On Error Resume Next
        Dim Error_Counter As New clsPmsErrorLog
        Dim i As Integer = 0
        AS_CheckIfAnyItemIsSelectedInGrid_200511 = False
        For i = 1 To grid.Rows - 1
            If grid.TextMatrix(i, 1) = 1 Then
                AS_CheckIfAnyItemIsSelectedInGrid_200511 = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Stores the date-order flag in the shared UseDateInDMY field and always returns 0.
    ''' </summary>
    Public Function setUseDateInDMY(ByVal dFormateType As Boolean) As System.Int32
        UseDateInDMY = dFormateType
        Return 0
    End Function


    ''' <summary>
    ''' Returns the stack unchanged when the form or its grid is missing or the dialog is rejected.
    ''' When the dialog's first grid holds only its header row, it leaves through Exit Function, so
    ''' no collection is returned.
    ''' </summary>
    Public Function CompanyWiseInvestment_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped rather than raised; for example, if the company query
        ' fails, the dates stay as passed in.
        On Error Resume Next
        Dim MSHFlexGrid1 As Object
        Dim fdate1 As String
        Dim tdate1 As String

        Dim Error_Description As New clsPmsErrorLog
        Dim CN1 As New ADODB.Connection
        CN1.Open(constring)
        If IsNothing(myform) Then
            retval11.Clear()

            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            CN1.Close()
            Return retval11
        End If
        MSHFlexGrid1 = myform.MSHFlexGrid1
        If IsNothing(MSHFlexGrid1) Then
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            CN1.Close()
            Return retval11
        End If
        ' Empties the target grid before the dialog opens so no earlier report shows behind it.
        MSHFlexGrid1.Rows = 0
        MSHFlexGrid1.set_cols(0)
        myform.Label3.text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim xGroup As Integer
        Dim cnt1 As Integer
        Dim mcbcount As Integer
        Dim cntr As Integer
        Dim SrcField As String
        Dim RepCri As String

        Dim d As Date

        ' An unset Date turns into the text "12:00:00 AM", so this test also catches a default
        ' date, not only a non-date.
        If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
            Dim rsclint As New ADODB.Recordset
            Dim strxx As String
            strxx = "SELECT yearfrom, yearto,prefix From company"
            rsclint.Open(strxx, CN1, ADODB.CursorTypeEnum.adOpenStatic)
            If Not rsclint.EOF Then
                cdt1 = rsclint("yearfrom").Value
                cdt2 = rsclint("yearto").Value
                d = rsclint("yearfrom").Value
            End If
            rsclint.Close()
        End If
        Dim fdate As Date
        Dim tdate As Date
        fdate = cdt1
        tdate = cdt2
        ' fdate and tdate are always replaced by the company year bounds and only drive the month
        ' list; the report range stays in cdt1/cdt2.
        Dim rsfateto As New ADODB.Recordset
        rsfateto.Open("SELECT yearfrom, yearto From company", CN1, ADODB.CursorTypeEnum.adOpenStatic)
        If Not rsfateto.EOF Then
            fdate = rsfateto("yearfrom").Value
            tdate = rsfateto("yearto").Value
        End If
        rsfateto.Close()


        ' Formatted month-first whatever UseDateInDMY holds.
        fdate1 = Format(cdt1, "MM/dd/yyyy")
        tdate1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ''''''''''''''''''TAKING REPORT CRITERIA FIRST''''''''''''''''''''''''''
        RepCri = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        ' Each grid in the dialog is described by comma-separated column captions, widths and
        ' per-column flags; DestField's two captions match the two columns the company query
        ' returns.
        Dim SelectField As String = "SELECT"
        Dim SelectWidth As String = "3000"
        Dim SelectIsCombon As String = "1"
        Dim SrcSqlQry As String = "Select Distinct Party.Pname As Company, Party.Pcode From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        Dim DestField As String = "COMPANY NAME,CODE"
        Dim DestWidth As String = "3000,1200"
        Dim DestIsCombon As String = "1,1"
        Dim RsrcSrcField As String
        RsrcSrcField = ""
        Dim d3 As Date
        ' Starts at the first of fdate's month and adds one month while not past tdate. A year
        ' running April to March gives "|SL|Apr-yyyy,May-yyyy,…" with twelve entries.
        d3 = VB.DateSerial(VB.Year(fdate), VB.Month(fdate), 1)
        Do While d3 <= tdate
            If RsrcSrcField = "" Then
                RsrcSrcField = "|SL|" & VB.Format(d3, "MMM-yyyy")
            Else
                RsrcSrcField = RsrcSrcField & "," & VB.Format(d3, "MMM-yyyy")
            End If
            d3 = DateAdd(DateInterval.Month, 1, d3)
        Loop
        Dim SrcField1 As String = "MONTH WITH YEAR"
        Dim SrcWidth As String = "2200"
        Dim SrcIsCombon As String = "1"
        Dim ReportTitle As String
        ReportTitle = "Select Invoice Type Company Wise Report "
        ' The dialog's results are read afterwards from SK_FrmCusparty's grids, so that form must
        ' stay open until every value has been read.
        Sk_ModCusparty.Sk_LoadCusparty(RepCri, 1, SelectField, SelectWidth, SelectIsCombon, 1, CN1, 1, "", "", SrcSqlQry, 0, DestField, DestWidth, DestIsCombon, 1, CN1, RsrcSrcField, 1, SrcField1, SrcWidth, SrcIsCombon, 2, CN1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitle, "", "", False)
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            CN1.Close()
            Return retval11
        End If

        Dim fld As String = ""
        Dim IsCompanyComboFound As Boolean = False

        ' Only the first ticked row of the month grid counts; its column 2 text is matched against
        ' the month list below.
        For cntr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cntr, 1)) = 1 Then
                fld = Trim(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(cntr, 2))
                Exit For
            End If
        Next


        If fld <> "" Then

            d3 = VB.DateSerial(VB.Year(fdate), VB.Month(fdate), 1)
            Do While d3 <= tdate
                If UCase(VB.Format(d3, "MMM-yyyy")) = UCase(fld) Then
                    cdt1 = VB.DateSerial(VB.Year(d3), VB.Month(d3), 1)
                    ' Day 0 of the next month is the last day of this month, so February gives the
                    ' 28th or 29th. With no match, the full range is kept.
                    cdt2 = VB.DateSerial(VB.Year(d3), VB.Month(d3) + 1, 0)
                    fdate1 = VB.Format(cdt1, "MM/dd/yyyy")
                    tdate1 = VB.Format(cdt2, "MM/dd/yyyy")
                    cddt1 = cdt1
                    cddt2 = cdt2
                    Exit Do
                End If

                d3 = DateAdd(DateInterval.Month, 1, d3)
            Loop
        End If

        Dim PartySelection As Integer
        Dim AccountSelection As Integer
        Dim GroupName As String
        Dim SubNoCount As Integer
        Dim TrnxCount As Integer
        Dim OpeningDate As Integer

        PartySelection = 0
        AccountSelection = 0
        GroupName = ""
        SubNoCount = 0
        TrnxCount = 0
        OpeningDate = 0

        ' Rows 1 and 2 of this grid are the two criteria given in RepCri. Row 1 alone gives 1 and
        ' row 2 alone gives 2. Both or neither gives 3.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        Else
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    PartySelection = 3
                Else
                    PartySelection = 1
                End If
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    PartySelection = 2
                Else
                    PartySelection = 3
                End If
            End If

            AccountSelection = 0
            ' Ticked rows add their column 3 value to a comma list, and xGroup counts them. If no
            ' rows are ticked, or all mcbcount rows are ticked, the list is replaced by the
            ' all-companies marker.
            mcbcount = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            For cnt1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 1) = 1 Then
                    If GroupName = "" Then
                        GroupName = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 3)
                    Else
                        GroupName = GroupName & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt1, 3)
                    End If
                    xGroup = xGroup + 1
                    AccountSelection = 1
                End If
            Next
            If AccountSelection = 0 Or xGroup = mcbcount Then
                GroupName = "__ALL_COMPANIES__"
            End If
        End If
        TrnxCount = 0
        SubNoCount = 0
        OpeningDate = 0

        ' Closed only after all of its grids have been read.
        Sk_ModCusparty.SK_FrmCusparty.Close()
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(0)
        ' Lets the cleared grid repaint before the report work starts.
        System.Windows.Forms.Application.DoEvents()

        ' DispRecord must already have a row at the new index. Columns 0 to 12 keep the caption
        ' and every argument needed to run this report again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Investment Analysis, Company Wise|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(PartySelection)
        DispRecord(DispStack, 6) = CStr(OpeningDate)
        DispRecord(DispStack, 7) = fdate1
        DispRecord(DispStack, 8) = tdate1
        DispRecord(DispStack, 9) = SrcField
        DispRecord(DispStack, 10) = GroupName
        DispRecord(DispStack, 11) = CStr(SubNoCount)
        DispRecord(DispStack, 12) = CStr(TrnxCount)
        ' Runs the report with the settled range and selections.
        CompanyWiseInvestment(myform, constring, cdt1, cdt2, PartySelection, OpeningDate, fdate1, tdate1, SrcField, GroupName, SubNoCount, TrnxCount, LoginOperator)

        ' Hands the updated stack index and records back to the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        CN1.Close()
        Return retval11
    End Function

End Class
