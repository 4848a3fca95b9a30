Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    Function SK_StatReportDatewise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
                                     ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        ' Errors do not stop this function; each failing statement is skipped and execution
        ' continues with the next one.
        On Error Resume Next

        Dim retval As Object
        Dim k As New clsPmsErrorLog

        Dim s As String
        Dim cn3 As ADODB.Connection
        cn3 = New ADODB.Connection
        cn3.Open(constring, "", "", -1)
        'UPGRADE_WARNING: Form variable myform has new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="7BE6BC1D-DC62-476F-B80B-A0E50E5A3899"'
        'UPGRADE_WARNING: Couldn't resolve default property of object myform.mshflexgrid1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        myform.mshflexgrid1.rows = 0
        ' The screen is cleared before the dates are chosen, so a cancel leaves it empty.
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' variable initialisation
        Dim Sb1, sb2 As String

        'enter date range if date range is unknown to the user

        Dim rs1 As ADODB.Recordset

        ' When False, the date dialog always opens. When True, it opens only if a bound is
        ' missing.
        If UseReportDateUniv = False Then

            rs1 = New ADODB.Recordset

            s = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(s, cn3, ADODB.CursorTypeEnum.adOpenStatic, , -1)

            ' An unset bound (the Date default, shown as "12:00:00 AM") counts as missing. If
            ' either bound is missing, both come from the company's financial year.
            If Not (IsDate(cdt1)) = True Or cdt1 = "12:00:00 AM" Or ((Not (IsDate(cdt2)) = True) Or (cdt2 = "12:00:00 AM")) Then

                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                'UPGRADE_ISSUE: Return value of method 'System.DateTime.AddDays' is ignored. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="C3E22A69-DDC5-41ED-AC0A-9575CBE5947A"'
                cdt1.AddDays(1)
                Dim yearfrom As Date
                yearfrom = rs1.Fields("yearfrom").Value
                'UPGRADE_ISSUE: Return value of method 'System.DateTime.AddDays' is ignored. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="C3E22A69-DDC5-41ED-AC0A-9575CBE5947A"'
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs1.Close()

            'closes if user presses cancel button
            If Sk_CallDateDialog(constring, 0) = 5 Then cn3.Close() : Exit Function
        Else
            If Not (IsDate(cdt1)) = True Or cdt1 = "12:00:00 AM" Or ((Not (IsDate(cdt2)) = True) Or (cdt2 = "12:00:00 AM")) Then
                'closes if user presses cancel button
                If Sk_CallDateDialog(constring, 0) = 5 Then cn3.Close() : Exit Function
            End If
        End If

        'variable initialisation
        sb1 = Format(cdt1, "MM/dd/yyyy")
        ' Both bounds are formatted month-first, whatever the locale.
        sb2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not (IsDate(cdt1)) = True Then
            Exit Function
        End If

        If Not (IsDate(cdt2)) = True Then
            Exit Function
        End If

        ' Raised first so the new entry sits one above the caller's top entry.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Daily Check LIST" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = sb1
        DispRecord(DispStack, 6) = sb2

        'Call the report routine
        SK_StatReportDatewise(myform, constring, cdt1, cdt2, sb1, sb2, LoginOperator)

        'Dispstack always first element then object form field details
        retval11.Clear()
        ' Add throws on a duplicate key, so the Clear above must run first. Key "1" holds the
        ' stack depth and key "2" holds the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn3.Close()
        retval = retval11
        Return retval

    End Function

End Class
