' Builds a party-wise product point report. It settles the date range, lets the user pick parties,
' companies and sort flags in a selection dialog, and passes these to RG_PartyProductPointReport
' to fill Form11's grid. The dates live in cdt1 and cdt2, which are not declared in this method
' and are also what the date dialog works with. Each run is pushed onto the DispStack/DispRecord
' pair, and both are returned through retval11. The connection is closed on every exit path shown.
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports EvneVex.SK_ModGlobal
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex

    Public Function RG_PartyWiseProductPointReport(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)

        ' With On Error Resume Next, a failing query, grid access or conversion does not stop the
        ' method; execution simply moves to the next statement.
        On Error Resume Next

        Dim ErrLog As New clsPmsErrorLog

        Dim cn11 As New ADODB.Connection

        cn11.Open(constring)

        ' The grid, label and caption are cleared before any dialog is shown, so a cancelled run
        ' leaves Form11 blank rather than showing the previous report.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)

        Form11.Label3.Text = ""
        Form11.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim SortingOption As Integer, SortingOption2 As Integer, AutoSelect As Integer, cntr1 As Integer
        Dim str1 As String, Str2 As String, str3 As String, str4 As String, sqlstring As String, fromdt As String, todt As String, tempFrmdate As Date
        Dim rs11 As ADODB.Recordset
        Dim i11 As Object, j As Object, k As Object

        If UseReportDateUniv = False Then

            rs11 = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sqlstring, cn11, 3)

            ' An unset Date shows as "12:00:00 AM", so either bound being empty makes the
            ' company's year span the default range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                tempFrmdate = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs11.Close()
            ' If the date dialog returns 5, the method exits without building a report or touching
            ' DispStack.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn11.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn11.Close()
                    Exit Function
                End If
            End If
        End If

        ' The bounds are formatted as MM/dd/yyyy strings; for example, 5 April gives "04/05/yyyy"
        ' with the year filled in.
        fromdt = Format(cdt1, "MM/dd/yyyy")
        todt = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        str1 = "select pname,pcode from party where accounttype=1 order by pname"
        Str2 = "select pname,pcode from party where accounttype=2 order by pname"
        str3 = "Select Party Company Wise Report"
        Call Sk_LoadCusparty(str1, 0, "SELECT PARTY,CODE", "3500,1000", "1,1", 1, cn11, 0, "", "SHOW PARTY WISE POINT SUMMARY", Str2, 0, "SELECT COMPANY,CODE", "4000,1000", "1,1", 1, cn11, "ROUND FIGURE ONLY", 1, "", "3000", "1", 1, cn11, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, str3, "", "", False)

        With SK_FrmCusparty

            ' Exiting here, or when the party grid holds only its header row, skips the report and
            ' the stack entry entirely.
            If .cbCheckReject.Checked = True Then cn11.Close() : Exit Function

            If .MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn11.Close()
                Exit Function
            End If

            SortingOption = 0
            ' Row 2's flag is tested last, so if rows 1 and 2 are both set, SortingOption becomes
            ' 2.
            If .MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then SortingOption = 1
            If .MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then SortingOption = 2

            AutoSelect = 0
            If .Check1.Checked = True Then AutoSelect = 1

            cntr1 = 0
            ' Codes in column 3 of the checked rows are joined with commas; checking the rows with
            ' codes 12 and 15 gives "12,15".
            For i11 = 1 To .MSHFlexGrid1.Rows - 1
                If .MSHFlexGrid1.get_TextMatrix(i11, 1) = 1 Then
                    If str4 = "" Then
                        str4 = .MSHFlexGrid1.get_TextMatrix(i11, 3)
                    Else
                        str4 = str4 & "," & .MSHFlexGrid1.get_TextMatrix(i11, 3)
                    End If
                    cntr1 = cntr1 + 1
                End If
            Next i11

            'if record is not exists then store all Customer
            If cntr1 = 0 Then
                For j = 1 To .MSHFlexGrid1.Rows - 1
                    If str4 = "" Then
                        str4 = .MSHFlexGrid1.get_TextMatrix(j, 3)
                    Else
                        str4 = str4 & "," & .MSHFlexGrid1.get_TextMatrix(j, 3)
                    End If
                Next j
            End If
            '------


            cntr1 = 0
            ' Str2 held the company SQL; from here it is reused for the comma list of company
            ' codes, with the same all-if-none rule.
            Str2 = ""
            For j = 1 To .MSHFlexGrid2.Rows - 1
                If .MSHFlexGrid2.get_TextMatrix(j, 1) = 1 Then
                    If Str2 = "" Then
                        Str2 = .MSHFlexGrid2.get_TextMatrix(j, 3)
                    Else
                        Str2 = Str2 & "," & .MSHFlexGrid2.get_TextMatrix(j, 3)
                    End If
                    cntr1 = cntr1 + 1
                End If
            Next j

            'if record is not exists then store all Customer
            If cntr1 = 0 Then
                For k = 1 To .MSHFlexGrid2.Rows - 1
                    If Str2 = "" Then
                        Str2 = .MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        Str2 = Str2 & "," & .MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                Next k
            End If

            '------

            SortingOption2 = 0
            If .MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then SortingOption2 = 1
            SK_FrmCusparty.Close()

            ' DispStack is passed ByVal, so the caller only sees the incremented value through
            ' retval11. Slot 0 holds a pipe-separated title, and slots 1 to 11 repeat the report
            ' arguments except LoginOperator.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Party Wise Product Point Report" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdt
            DispRecord(DispStack, 4) = todt
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(SortingOption)
            DispRecord(DispStack, 8) = CStr(AutoSelect)
            DispRecord(DispStack, 9) = str4
            DispRecord(DispStack, 10) = Str2
            DispRecord(DispStack, 11) = CStr(SortingOption2)

            ' The report itself is built here from the collected dates, filters and flags, and it
            ' fills Form11.
            RG_PartyProductPointReport(Form11, constring, fromdt, todt, cdt1, cdt2, SortingOption, AutoSelect, str4, Str2, SortingOption2, LoginOperator)

            ' The updated stack depth and record table are added to retval11 together with the
            ' values "1" and "2".
            retval11.Add("1", DispStack)

            retval11.Add("2", DispRecord)

            cn11.Close()

            Return retval11

        End With

    End Function

End Class
