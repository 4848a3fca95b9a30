' Runs the clearing-date report. It settles the date range, asks the user through the
' SK_FrmCusparty picker for transaction types, a clearing-date mode and one party, and then hands
' those choices to K_Report_AllClear. Dates come from the caller or from the company year, and
' Sk_CallDateDialog can cancel the run. The same choices are stored as a new row of the caller's
' DispRecord table at index DispStack + 1, and the new depth and table are returned together in
' retval11.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Partial Public Class EvneVex

	Public Function K_Report_AllClear_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

		' Errors do not stop the run: a failing statement is skipped and the next one runs, so a
		' bad connection string or a missing field leaves variables at their defaults instead of
		' raising.
		On Error Resume Next
        Dim error_ As New clsPmsErrorLog
        Dim rs As New ADODB.Connection
        rs.Open(constring)
        ' Clearing the caller's grid and captions first means a cancelled run leaves an empty
        ' form, not the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""

        Dim P As Object
        Dim cFrom As String
        Dim cTo As String
        Dim PYearFrom2 As Date
        Dim type1 As String
        Dim seltype As String
        Dim Selextra As String
        Dim prefix As String
        Dim temppayment As String
        Dim ld As String
        Dim type04 As String
        Dim type05 As String
        Dim selpcode As String
        Dim str As String
        Dim R_Party() As Object

        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim mrd As ADODB.Recordset
            mrd = New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            mrd.Open(str, rs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date counts as missing when it fails IsDate or equals midnight, which is what an
            ' unset Date holds. In that case the company's yearfrom and yearto replace both ends.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = mrd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = mrd.Fields("yearto").Value
                cdt1.AddDays(1)
                PYearFrom2 = mrd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            mrd.Close()
            ' A return of 5 from the date dialog abandons the run, and the function then returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then rs.Close() : Exit Function

        Else
            ' When report-wide dates are in use, the dialog is shown only if a date is missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then rs.Close() : Exit Function
            End If
        End If

        ' Both ends are formatted month first with a four-digit year.
        cFrom = Format(cdt1, "MM/dd/yyyy")
        cTo = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If IsDate(cdt1) = False Then Exit Function
        If IsDate(cdt2) = False Then Exit Function

        type1 = "|SL|Money Receipt,Voucher,Journal"
        seltype = "|SL|Transaction Having Clearing Date,Transaction Not Having Clearing Date,Clearing Date In Range,To Be Deposit/Withdraw Date"
        Selextra = "Select Type"
        selpcode = "3000"
        prefix = "1"


        Dim rs2 As String
        ' UNION drops repeats, so each party code found in money, journal or voucher detail lines
        ' is listed once.
        rs2 = "select pcode from moneydetail union select distinct(pcode) from journaldetail union select distinct(pcode) from voucherdetail"
        Dim rs3 As New ADODB.Recordset
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(rs2, rs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Codes are joined with commas, e.g. 12, 40 and 7 give "12,40,7". This text goes unquoted
        ' into the IN list of the party query below.
        If rs3.RecordCount > 0 Then
            Do While Not rs3.EOF
                If temppayment = "" Then
                    temppayment = rs3.Fields("pcode").Value
                Else
                    temppayment = temppayment & "," & rs3.Fields("pcode").Value
                End If
                rs3.MoveNext()
            Loop

        End If
        rs3.Close()
        rs2 = "select pname,pcode  from party where pcode in(" & temppayment & ") order by pname"

        ld = "Select Invoice Type Party Wise Report"

        ' Opens the picker with three lists: the receipt/voucher/journal types, the four
        ' clearing-date modes, and the parties found above, sorted by name. Its grids are read
        ' back after it returns.
        Sk_LoadCusparty(type1, 1, Selextra, selpcode, prefix, 1, rs, 0, "", "", seltype, 1, "Select Type ", "3000", "1", 2, rs, rs2, 0, "Select Party ", "2500,1000", "1,1", 2, rs, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ld, "", "", False)

        ' Ticking the reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then rs.Close() : Exit Function

        Dim rparty11 As String
        ' Ticked type rows are gathered as row numbers, e.g. rows 1 and 3 give "0,2"; with none
        ' ticked, every row is taken.
        For P = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(P, 1) = 1 Then
                rparty11 = rparty11 & (P - 1) & ","
            End If
        Next
        If rparty11 = "" Then
            For P = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                rparty11 = rparty11 & (P - 1) & ","
            Next
        End If
        ' Drops the trailing comma, so "0,2," becomes "0,2" and Split yields two entries.
        rparty11 = Mid(rparty11, 1, Len(rparty11) - 1)

        R_Party = Split(rparty11, ",")

        ' Rows are tested in order, so when several modes are ticked the last one wins; e.g. rows
        ' 2 and 4 ticked give 3. With none ticked, type04 stays Nothing.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then type04 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then type04 = 1
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then type04 = 2
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then type04 = 3


        ' Uses the same row tests as above to give the caption that matches type04.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then type05 = "Transaction Having Clearing Date"
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then type05 = "Transaction Not Having Clearing Date"
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then type05 = "Clearing Date In Range"
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then type05 = "To Be Deposit/Withdraw Date"

        Dim vparty As String
        vparty = ""
        ' Only the column 3 value of the last ticked party row is kept.
        For P = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(P, 1) = 1 Then
                vparty = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(P, 3)
            End If
        Next
        If vparty = "" Then
            MsgBox("Select Party First !!!")
            rs.Close()
            Exit Function
        End If

        SK_FrmCusparty.Close()

        ' The new entry goes one slot above the caller's depth. Slot 0 holds the report title, and
        ' slots 1 to 12 hold every argument later passed to K_Report_AllClear except
        ' LoginOperator, with the dates stored as text.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "CLEAR DATE REPORT" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = cFrom
        DispRecord(DispStack, 6) = cTo
        DispRecord(DispStack, 7) = type04
        DispRecord(DispStack, 8) = type05
        DispRecord(DispStack, 9) = temppayment
        DispRecord(DispStack, 10) = rparty11
        DispRecord(DispStack, 11) = R_Party
        DispRecord(DispStack, 12) = vparty


        K_Report_AllClear(myform, constring, cdt1, cdt2, cFrom, cTo, type04, type05, temppayment, rparty11, R_Party, vparty, LoginOperator)

        ' retval11 is not local, so it is cleared before the new depth and table are stored under
        ' keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        rs.Close()

        Return retval11
    End Function
End Class
