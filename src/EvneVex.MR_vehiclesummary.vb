' Runs the setup for the vehicle summary report. It settles a date range, lets the user pick
' transports that had sales in that range, and hands the result to MR_vehiclesummarySub. Dates
' come from the caller, from the company table's year bounds or from SK_CallDateDialog, and are
' kept in the class fields cdt1 and cdt2, which the later steps read. The chosen transports become
' a quoted, comma-separated list. That list and the dates are stored in DispRecord at the next
' DispStack slot before the sub runs. Early exits return Nothing.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    Public Function MR_vehiclesummary(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With Resume Next, a failing step such as an unreachable database or a missing field is
        ' skipped silently, and the method carries on with whatever values it already has.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn2 As ADODB.Connection
        cn2 = New ADODB.Connection
        cn2.Open(constring)
        ' Clears the caller's grid, label and caption so that no output from an earlier report
        ' stays visible while this one is prepared.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsPre101 As ADODB.Recordset
            rsPre101 = New ADODB.Recordset
            Dim fstr As String
            fstr = "SELECT yearfrom, yearto,prefix From company"
            rsPre101.Open(fstr, cn2, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim finyear As String

            ' A date equal to midnight with no day is the Date default, so it counts as no date
            ' given, and the range falls back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsPre101.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsPre101.Fields("yearto").Value
                cdt1.AddDays(1)
                finyear = rsPre101.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsPre101.Close()
            ' If the date dialog returns 5, the report ends here, and the connection opened above
            ' is closed first.
            If SK_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If SK_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
            End If
        End If

        Dim cdt1form, cdt2form As String
        ' The # date literals in the query are read month first, so 5 March 2024 becomes
        ' 03/05/2024.
        cdt1form = Format(cdt1, "MM/dd/yyyy")
        cdt2form = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim str1, myFld, myFldWidth As String
        Dim hdg As String
        Dim myFldsName As String
        Dim i As Object
        Dim newStr As String
        Dim flg As Integer
        Dim flgCnt As Integer
        ' A blank transport comes back as a single space so that it still shows as a row the user
        ' can select in the picker.
        str1 = "select distinct iif(sale.transport = '',' ',sale.transport) as transport from sale where sale.invdate between # " & cdt1form & "# and # " & cdt2form & " # "
        myFld = "TRANSPORT"
        myFldWidth = "2500"
        hdg = "1"
        myFldsName = "Select Transport Wise Report"
        SK_LoadCusparty(str1, 0, myFld, myFldWidth, hdg, 1, cn2, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myFldsName, "", "", False)
        ' If the picker was rejected, the connection is closed and the method falls through to its
        ' end, returning Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn2.Close()
        Else

            ' Rows = 1 means the picker holds only its header row, so no transport had sales in
            ' the range.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn2.Close()
                Exit Function
            End If

            Dim itmp As Integer
            itmp = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds the tick flag and column 2 the transport. Apostrophes are doubled
                ' for SQL, so ticking A and O'Neil gives 'A','O''Neil'.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If newStr = "" Then
                        newStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        newStr = newStr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    flgCnt = flgCnt + 1
                    itmp = itmp + 1
                End If
            Next
            ' When nothing is ticked, every unticked row is taken, so an empty selection means all
            ' transports.
            If itmp = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 0 Then
                        If newStr = "" Then
                            newStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            newStr = newStr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                        End If
                    End If
                Next

            End If

            If newStr = "" Then
                cn2.Close()
                Exit Function
            End If
            cn2.Close()

            ' Slots 1 to 7 of the record follow the order of MR_vehiclesummarySub's first seven
            ' arguments: form, connection string, formatted dates, raw dates and the transport
            ' list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Vehicle Report Vehicle Summary|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1form
            DispRecord(DispStack, 4) = cdt2form
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = newStr
            Call MR_vehiclesummarySub(myform, constring, cdt1form, cdt2form, cdt1, cdt2, newStr, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' The new stack depth and the record array are both added to retval11, and retval11 is
            ' returned to the caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            MR_vehiclesummary = retval11

        End If
    End Function
End Class
