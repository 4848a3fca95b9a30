' Builds the HQtr-wise MBO report request from dates and choices made in dialogs, runs it, and
' records it on a display stack. The method opens a connection and settles the report dates. If
' dates are missing, it takes them from the company year or from the date dialog. It then shows
' the SK_FrmCusparty selection form and turns its two grids into a report type and a comma list of
' group numbers. Those values go to Sk_HQRMBODetailReport, and a copy is pushed into DispRecord so
' the run is kept with its parameters.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    Public Function Sk_HQRMBODetailReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object

        ' With Resume Next, failing statements are skipped, so only code that tests Err.Number
        ' reacts to an error.
        On Error Resume Next
        Dim objErrorLog As New clsPmsErrorLog
        Dim sqlstr, frmdttm, todttm, selectedoperator, postflg, PostFlgStr, SelectedPartyString As String
        Dim Tableflg, CbPostStr, FTdatestr, TTdatestr As String
        Dim dbmaconnection As New ADODB.Connection
        Dim Dbcmpyrecordset, Dbmarecordset As ADODB.Recordset
        Dim Mainconstring, Tableconstring As String
        Dim strFieldTitleName As String
        Dim rpstr As String
        Dim I As Integer
        Dim Postinvflg, TmpPartyString As String
        Dim SelectReportType, SelectRejectFilter, Cnt, SelectField As Integer
        Dim txtFormulaField1, txtFormulaField2 As String

        Err.Clear()
        ' Err is cleared just before Open, so the check below sees only a connection failure and
        ' stops before any dialog appears.
        dbmaconnection.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        End If

        ' The host form's grid and labels are emptied first, so a run that ends early leaves
        ' nothing stale on screen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        ' cdt1 and cdt2 are not declared in this method, so they outlive the call, and later lines
        ' read them rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim datefrom As Date

            'If year definitions are used and no date has been defined we don't want to Request Dates
            Dbcmpyrecordset = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            Dbcmpyrecordset.Open(sqlstr, dbmaconnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date that is not valid, or that compares equal to 12:00:00 AM (an unset Date),
            ' counts as missing, and the company table's yearfrom and yearto fill both ends.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = Dbcmpyrecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Dbcmpyrecordset.Fields("yearto").Value
                cdt1.AddDays(1)
                datefrom = Dbcmpyrecordset.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Dbcmpyrecordset.Close()
            ' On this branch the date dialog is always shown, while the other branch shows it only
            ' when a date is missing; a result of 5 closes the connection and ends without a
            ' report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbmaconnection.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbmaconnection.Close()
                    Exit Function
                End If
            End If
        End If

        ' Both dates become MM/dd/yyyy text, which is passed to the report and stored in the stack
        ' record.
        frmdttm = Format(cdt1, "MM/dd/yyyy")
        todttm = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        'Changed SELECT
        sqlstr = ""
        sqlstr = "|SL|SALE, TRANSFEROUT"

        '****************************************************************************
        '
        '       REPORT TYPE FILTER
        '
        '****************************************************************************
        Dim txtFieldTitleName, txtTableSource, txtwherestring, txtSelectField, txtRptTitle As String

        txtFieldTitleName = "Select type"
        txtTableSource = "2000"
        txtwherestring = "1"

        '***************

        Dim txtCusPartyStr, txtgroupList, txtgrouptypestr, txtgroupSource, txtRptSortFldTblNm As String
        ' This query lists each district that has a party, once, ordered by name, with its number
        ' as a second column; the sort titles and the two comma lists each carry one entry per
        ' column.
        txtgroupList = "Select Distinct District.Districtname As Districtname,District.Districtno as dstno From Party INNER JOIN District On Party.Partydistrict = District.Districtno order By Districtname"
        txtRptSortFldTblNm = "HQtr NAME, HQtrNO "
        txtgrouptypestr = "3000,1500"
        txtgroupSource = "1,1"
        txtCusPartyStr = "Select Invoice Type / HQtr Wise Report"

        Call Sk_LoadCusparty(sqlstr, 1, txtFieldTitleName, txtTableSource, txtwherestring, 1, dbmaconnection, 0, _
        "", "", txtgroupList, 0, txtRptSortFldTblNm, txtgrouptypestr, txtgroupSource, 1, dbmaconnection, "", _
        0, "", "", "", 0, Nothing, "", 0, "", "", _
        "", 0, Nothing, "", 0, 0, 0, 0, _
        0, 0, 0, False, txtCusPartyStr, "", "", False)

        ' Ticking the reject box on the dialog cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbmaconnection.Close()
            Exit Function
        End If

        '***************

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or _
        SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            ' Column 1 of rows 1 and 2 holds 1 when ticked. Both ticked or both clear gives type
            ' 3, a tick only in row 1 gives 1, and a tick only in row 2 gives 2.
            SelectReportType = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                SelectReportType = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                SelectReportType = 2
            End If
        End If


        Dim tmppartystring1 As String
        Dim Cnt1 As Integer
        Cnt1 = 0

        ' A single row is only the header, since the loops start at row 1, so there are no groups
        ' to pick and the run ends.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            dbmaconnection.Close()
            Exit Function
        End If

        ' The column 3 numbers of ticked rows are joined with commas; for example, ticked rows
        ' holding 12 and 15 give "12,15".
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1) = 1 Then
                If tmppartystring1 = "" Then
                    tmppartystring1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    tmppartystring1 = tmppartystring1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
                Cnt = Cnt + 1
                Cnt1 = Cnt1 + 1
            End If
        Next
        ' When nothing is ticked, every row is joined, so an empty selection means all groups.
        If Cnt1 = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If tmppartystring1 = "" Then
                    tmppartystring1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                Else
                    tmppartystring1 = tmppartystring1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                End If
                Cnt = Cnt + 1
            Next
        End If

        ' The form is closed only after both grids have been read.
        SK_FrmCusparty.Close()

        ' The next stack slot gets a title record plus the form, connection, dates, type and group
        ' list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQtr WISE MBO REPORT" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = frmdttm
        DispRecord(DispStack, 4) = todttm
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(SelectReportType)
        DispRecord(DispStack, 8) = tmppartystring1


        Sk_HQRMBODetailReport(myform, constring, frmdttm, todttm, cdt1, cdt2, SelectReportType, _
        tmppartystring1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' The new stack depth goes back under key "1" and the array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        dbmaconnection.Close()
        Return retval11

    End Function

End Class
