' Runs the SD-RS month SR-wise value report. It settles the report date range, shows a selection
' form for the sale options, MSR and district, turns the user's ticks into filter codes, and
' passes them to nk_SD_RS_MONTH_SR to fill myform. The date range is kept in the cdt1/cdt2 fields
' outside this method: they are seeded from the arguments, may be replaced from the company year
' or the date dialog, and are copied back into cddt1/cddt2. Before the report call, the chosen
' parameters are pushed as a new row of DispRecord, and the stack counter and array are returned
' through retval11. Every exit path shown closes the one connection opened at the start, including
' the error handler.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

    '*****SD-RS MONTH SR WISE VALUE REPORT*****
    Public Function nk_SD_RS_MONTH_SR_Main(myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim sDate1, sDate2 As String
        Dim dYearFrom As Date
        Dim ssql, ssql1, sCusParty, sp_msrname, sp_district As String
        Dim sp_report_type, sp_sale, sp_isscolflex, sp_iscolwflex, sp_msrcol As String
        Dim sp_distcolflex, sp_distcolwflex, sp_districtcol, sp_formname As String
        Dim no, nn, cbreak1, ctype3, n3 As Integer
        Dim rsdata As New ADODB.Recordset
        Dim con_monthrs As New ADODB.Connection
        Dim strtmsr, strtdistrict As String
        Dim cntmsr, cntdistrict As Integer
        Dim i, checkeditems As Integer
        Dim j As Object
        Dim Response, strname As Object
        On Error GoTo ErrHandler
        Dim mdlsd As New clsPmsErrorLog
        con_monthrs.Open(constring)
        ' Empties the output grid and captions before any criteria are gathered, so an early exit
        ' leaves a blank form rather than an earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the universal report date is not used, the company's year range replaces the dates
        ' if either one is missing. Under Option Strict Off an unset Date equals "12:00:00 AM", so
        ' that comparison catches default values. dYearFrom is set only in this inner branch; on
        ' every other path it stays the default Date when passed on.
        If UseReportDateUniv = False Then
            ssql = "SELECT yearfrom, yearto,prefix From company"
            rsdata.Open(ssql, con_monthrs, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsdata.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdata.Fields("yearto").Value
                cdt1.AddDays(1)
                dYearFrom = rsdata.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdata.Close()
            ' On this path the date dialog is always offered, and a return of 5 abandons the
            ' report. In the universal-date branch below, the dialog appears only when a date is
            ' missing.
            If Sk_CallDateDialog(constring, 0) = 5 Then con_monthrs.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con_monthrs.Close() : Exit Function
            End If
        End If
        ' The range travels both as MM/dd/yyyy strings and as Date values. For example, day 5 of
        ' month 3 becomes "03/05/yyyy" with the year filled in.
        sDate1 = VB.Format(cdt1, "MM/dd/yyyy")
        sDate2 = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

' Both labels mark the same point, so an OK to either "nothing selected" prompt reopens the
' criteria form from here.
Start_4:
SelectCriteria:
        ' ssql is reused here for the option text handed to Sk_LoadCusParty rather than for a
        ' query.
        ssql = "|SL| SALE,TRANSFEROUT,|SL|INCLUDE CREDIT"
        sp_report_type = "1"
        sCusParty = "3000"
        sp_sale = "SELECT SALE TYPE"
        sp_msrname = "select msrname,msrno from msr order by msrname"
        rsdata = Nothing
        rsdata = New ADODB.Recordset
        ' cntmsr records how many MSR rows exist. When the msr table is empty, parties with
        ' accounttype 30 are listed instead and cntmsr stays 0.
        rsdata.Open(sp_msrname, con_monthrs, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rsdata.RecordCount > 0 Then
            cntmsr = rsdata.RecordCount
        Else
            sp_msrname = "SELECT party.pname, party.pcode FROM party WHERE party.accounttype=30 ORDER BY pname"
        End If
        If Not IsNothing(rsdata) Then
            If rsdata.State = 1 Then rsdata.Close()
            rsdata = Nothing
        End If
        sp_isscolflex = "1,1"
        sp_iscolwflex = "3000,1000"
        sp_msrcol = "SELECT MSR NAME,NO"

        sp_district = "SELECT district.districtname, district.districtno FROM district ORDER BY district.districtname"
        sp_distcolflex = "1,1"
        sp_distcolwflex = "3000,1000"

        sp_districtcol = "DISTRICT NAME,NO"
        sp_formname = "Select Invoice Type / MSR Name / District Wise"
        ' Sk_LoadCusParty fills SK_FrmCusparty, and the code below reads its grids. MSHFlexGrid1
        ' holds the option ticks, MSHFlexGrid2 the MSR or party list, and MSHFlexGrid3 the
        ' districts. Column 1 is the tick (1 means checked) and column 3 is the value collected.
        Call Sk_LoadCusParty(ssql, 1, sp_sale, sCusParty, sp_report_type, 1, con_monthrs, 0, "", "", sp_msrname, 0, sp_msrcol, _
                             sp_iscolwflex, sp_isscolflex, 1, con_monthrs, sp_district, 0, sp_districtcol, sp_distcolwflex, _
                             sp_distcolflex, 1, con_monthrs, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sp_formname, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con_monthrs.Close()
            Exit Function
        End If
        ' If rows 1 and 2 are both ticked or both clear, ctype3 is 3; if only row 1 is ticked it
        ' is 1; if only row 2 is ticked it is 2. Row 3 alone sets n3 to 1 or 0.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            ctype3 = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            ctype3 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            ctype3 = 2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            n3 = 1
        Else
            n3 = 0
        End If
        checkeditems = 0
        ' A grid with only its header row has nothing to choose, so the report ends silently.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            con_monthrs.Close()
            Exit Function
        End If
        ' Checked codes are joined with commas; for example, ticks on rows with codes 4 and 9 give
        ' "4,9". cntdistrict is counted here for MSR rows as well as in the district loops below.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                If strtmsr = "" Then
                    strtmsr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    strtmsr = strtmsr & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                cntdistrict = cntdistrict + 1
                checkeditems = checkeditems + 1
            End If
        Next
        'check atleast for one checked items...start
        If checkeditems = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If strtmsr = "" Then
                    strtmsr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                Else
                    strtmsr = strtmsr & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
                End If
                cntdistrict = cntdistrict + 1
            Next
        End If
        'check atleast for one checked items...end
        checkeditems = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            con_monthrs.Close()
            Exit Function
        End If
        For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 1) = 1 Then
                If strtdistrict = "" Then
                    strtdistrict = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                Else
                    strtdistrict = strtdistrict & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                End If
                cntdistrict = cntdistrict + 1
                checkeditems = checkeditems + 1
            End If
        Next
        'check atleast for one checked items...start
        If checkeditems = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If strtdistrict = "" Then
                    strtdistrict = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                Else
                    strtdistrict = strtdistrict & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(j, 3)
                End If
                cntdistrict = cntdistrict + 1
            Next
        End If
        ' Because the all-rows fallback fills the list whenever the grid has data rows, these
        ' prompts appear only when the collected code cells are blank.
        If strtmsr = Nothing Then
            strname = MsgBox("No MSR Name Selected!!, " & vbNewLine & " Select Cancel to Exit...", MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "Information")
            If strname = DialogResult.OK Then
                SK_FrmCusparty.Close()
                GoTo SelectCriteria
            Else
                con_monthrs.Close()
                Exit Function
            End If
        ElseIf strtdistrict = Nothing Then
            strname = MsgBox("No District Name Selected!!, " & vbNewLine & " Select Cancel to Exit...", MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "Information")
            If strname = DialogResult.OK Then
                SK_FrmCusparty.Close()
                GoTo Start_4
            Else
                con_monthrs.Close()
                Exit Function
            End If
        End If
        SK_FrmCusparty.Close()
        'end of report select /invoicetype/msr/district Combination

        'Call Stack Loading procedure with parameters...
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SD-RS MONTH SR Wise Val Report" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sDate1
        DispRecord(DispStack, 4) = sDate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(ctype3)
        DispRecord(DispStack, 8) = strtmsr
        DispRecord(DispStack, 9) = strtdistrict
        DispRecord(DispStack, 10) = CStr(n3)
        DispRecord(DispStack, 11) = CStr(dYearFrom)
        DispRecord(DispStack, 12) = CStr(cntmsr)
        ' The report is built from the same values stored in columns 3 to 12, passed in the same
        ' order.
        Call nk_SD_RS_MONTH_SR(myform, constring, sDate1, sDate2, cdt1, _
                cdt2, ctype3, strtmsr, strtdistrict, n3, dYearFrom, cntmsr, LoginOperator, RptMenuPath, RptLegend, letterformat)
        'Prepare Return record collection...
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        con_monthrs.Close()
        nk_SD_RS_MONTH_SR_Main = retval11
        Exit Function

' The error is logged under the current method's name and shown to the user. The connection is
' closed if still open (State 1), and the function returns without setting a result.
ErrHandler:
        Call mdlsd.Sk_PmsErrorLog(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        MsgBox(Err.Description)
        If con_monthrs.State = 1 Then con_monthrs.Close()
        Exit Function
    End Function
    '*****SD-RS MONTH SR WISE VALUE REPORT*****

End Class
