' Sets up and launches the party birth-date and important-date report. It opens an ADO connection
' and settles the report start and end dates, using the company year or a date dialog when needed.
' It then shows a selection dialog for date type, a 7, 15 or 30 day window, and account groups.
' The picks become comma lists of group codes and day-of-month numbers. The dialog and connection
' are closed before the values are pushed as a new row on the display stack, passed to the report
' builder, and returned in retval11 together with the stack depth.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Math

Partial Public Class EvneVex


    Public Function As_PartyBirthDateAndImportantDateReport_040611_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing step, such as opening the connection or reading a missing grid row, is
        ' skipped silently and execution continues with the next statement.
        On Error Resume Next
        Dim i, j As Object
        Dim O As New clsPmsErrorLog
        Dim Ao_Ark As New ADODB.Connection
        Ao_Ark.Open(constring)
        myForm.mshflexgrid1.rows = 0 : myForm.mshflexgrid1.cols = 0
        myForm.Label3.Text = ""
        myForm.Text = ""
        Dim Ao_lngLotSize As Double
        Dim Ao_lngCessionSize As Double
        Dim Ao_ds As String
        Dim Ao_yf As String
        Dim ao_yt As String
        Dim diccdt1 As Date, ao_dt2cddt2 As String
        Dim Ao_dgrd1 As String, ao_gno As String
        Dim AO_dgrd2 As String
        Dim ao_dgrd3 As String, ao_gname As String
        Dim ao_trty As String
        Dim ao_heading As String
        Dim ao_crit As String
        Dim nt As Double
        Dim Ao_mfm As String
        Dim Ao_flname As String
        Dim cddt, chk1 As String, strTempCurrencyFormat As String
        Dim N1 As Double
        Dim Ao_act2 As String
        Dim ao_dec, ao_decc As String
        Dim Ao_logo As Boolean
        Dim Ao_datediff As Double
        Dim ao_br As String
        Dim Ao_pname, Ao_companyname As String
        Dim Ao_type1 As String
        Dim ao_itemtextf As String
        Dim Ao_krc, ao_inssno   As String
        Dim ao_heading1 As String
        Dim ao_ddate As Date
        Dim ao_chk2 As Object
        Dim Ao_rst As ADODB.Recordset
        Dim ao_rst1 As ADODB.Recordset
        Dim Ao_days As Integer
        Dim Ao_imp, ao_day As Boolean
        Dim AO_DayName As String
        Dim ao_lastdate As Date
        Dim ao_df1, insno, ao_itrty As String
        Dim ao_dayname1 As String = ""
        Dim ao_frmdate As Date
        Dim ao_myForm As Object = myForm
        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the universal date, blank or midnight-only dates are taken from the company
        ' table's yearfrom and yearto columns. The date dialog is shown either way, and a result
        ' of 5 closes the connection and abandons the report.
        If UseReportDateUniv = False Then
            Dim ao_rs1 As Recordset
            ao_rs1 = New ADODB.Recordset
            Ao_yf = "SELECT yearfrom, yearto,prefix From company"
            Call ao_rs1.Open(Ao_yf, Ao_Ark, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = ao_rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1) : cdt2 = ao_rs1.Fields("yearto").Value : cdt1.AddDays(1)
                diccdt1 = ao_rs1.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            ao_rs1.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then Ao_Ark.Close() : Exit Function
        Else
            ' With the universal date, the date dialog appears only when either date is blank or
            ' midnight-only.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then Ao_Ark.Close() : Exit Function
            End If
        End If
        ' These MM/dd/yyyy strings are kept for the display record and for the report call.
        ao_df1 = Format(cdt1, "MM/dd/yyyy")
        ao_dt2cddt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        Ao_rst = New ADODB.Recordset
        ' Configures the dialog's three lists: the two date types in this order, the three day
        ' windows built from the start date, and group name/code rows from groupaccount.
        ao_crit = "BIRTH DATE,IMPORTANT DATE"
        Ao_krc = ""
        ao_decc = "3600"
        ao_dec = "0"
        ao_itemtextf = "|SL|IN 7 DAYS FROM " & Format(cdt1, "dd/MM/yy") & ",IN 15 DAYS FROM " & Format(cdt1, "dd/MM/yy") & ",IN 30 DAYS FROM " & Format(cdt1, "dd/MM/yy")
        ao_trty = ""
        ao_br = "3600"
        ao_inssno = "0"
        Ao_mfm = "Select groupname, groupaccno from groupaccount order by groupname"
        ao_dgrd3 = "GROUP NAME,GROUP CODE"
        ao_gno = "3600"
        ao_heading = "0"
        ao_heading1 = "Select Invoice Type / Days Wise Report"
        Call SK_LoadCusparty(ao_crit, 1, Ao_krc, ao_decc, ao_dec, 1, Ao_Ark, 0, "", "", ao_itemtextf, 1, ao_trty, ao_br, ao_inssno, 2, Ao_Ark, Ao_mfm, 0, ao_dgrd3, ao_gno, ao_heading, 1, Ao_Ark, "", 0, "", "", "", 0, Nothing, "", 0, 0, _
       0, 0, 0, 0, 0, 0, 0, False, ao_heading1, "", "", False)
        ' Ticking reject, or a first grid holding only its header row, ends the function with the
        ' connection closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Ao_Ark.Close()
            Exit Function

        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Ao_Ark.Close() : Exit Function
        Ao_days = 1


        Ao_logo = AS_CheckItemIsSelectedInGrid_040611(SK_FrmCusparty.MSHFlexGrid3)


        N1 = 0
        ' Column 1 holds 1 for ticked rows and column 3 holds the group code. When nothing is
        ' ticked, N1 stays 0 and every row's code is joined instead, so an empty selection means
        ' all groups.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If insno = "" Then
                    insno = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    insno = insno & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                N1 = 1
            End If

        Next
        If N1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If insno = "" Then
                    insno = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    insno = insno & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
            Next
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            Ao_type1 = "B"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            Ao_type1 = "I"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            Ao_type1 = "B,I"
        Else
            chk1 = "B,I"
        End If
        ' The first ticked window row wins. If none is ticked, Ao_days keeps the 1 set earlier.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            Ao_days = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            Ao_days = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
            Ao_days = 3
        End If

        If SK_FrmCusparty.Check1.Checked = True Then Ao_logo = True

        ' The offsets are one less than the window length because the start date counts as day
        ' one. For example, with Ao_days = 2 and a start on the 20th of a 31-day month, the end
        ' date is the 3rd of the next month, giving 15 days.
        If Ao_days = 1 Then
            ao_ddate = DateAdd("d", 6, cdt1)
        ElseIf Ao_days = 2 Then
            ao_ddate = DateAdd("d", 14, cdt1)
        ElseIf Ao_days = 3 Then
            ao_ddate = DateAdd("d", 29, cdt1)
        End If
        ao_frmdate = cdt1
        ' Each date in the inclusive range appends its day of month to cddt, so the example above
        ' yields 20,21,…,31,1,2,3. GetMonth_040611 folds each date's month into ao_dayname1. The
        ' loop leaves ao_frmdate one day past ao_ddate, and that value is what gets stored and
        ' passed on.
        Do Until ao_frmdate > ao_ddate
            If cddt = "" Then
                cddt = ao_frmdate.Day
            Else
                cddt = cddt & "," & ao_frmdate.Day
            End If

            ao_dayname1 = GetMonth_040611(Month(ao_frmdate), ao_dayname1)
            ao_frmdate = DateAdd("d", 1, ao_frmdate)
        Loop
        ' The report builder receives only the connection string, so the dialog and connection are
        ' released here.
        SK_FrmCusparty.Close()
        ao_myForm = Nothing
        If Ao_Ark.State = ADODB.ObjectStateEnum.adStateOpen Then
            Ao_Ark.Close()
        End If
        ' Slot 0 holds the menu label and slots 1 to 13 hold the values needed to rebuild this
        ' report from the stack. The insno group list is passed to the report call only.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "OTHER REPORT->PARTY BIRTH DAY/IMP. DAY REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = ao_df1
        DispRecord(DispStack, 6) = ao_dt2cddt2
        DispRecord(DispStack, 7) = CStr(ao_frmdate)
        DispRecord(DispStack, 8) = ao_dayname1
        DispRecord(DispStack, 9) = CStr(ao_ddate)
        DispRecord(DispStack, 10) = CStr(Ao_logo)
        DispRecord(DispStack, 11) = CStr(Ao_days)
        DispRecord(DispStack, 12) = Ao_type1
        DispRecord(DispStack, 13) = cddt
        As_PartyBirthDateAndImportantDateReport_040611(myForm, constring, cdt1, cdt2, ao_df1, ao_dt2cddt2, ao_frmdate, ao_dayname1, ao_ddate, Ao_logo, insno, Ao_days, Ao_type1, cddt, LoginOperator)
        ' Key "1" carries the new stack depth and key "2" carries the record array back to the
        ' caller.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
