' Runs the label-wise sale report. It first settles the date range from the passed dates, the
' company year or a date dialog. It then asks for invoice types and a level through dialogs,
' records the choices on the caller's display stack and passes them to NK_LableWiseSale. The
' fields cdt1 and cdt2 carry the range between steps, and retval11 returns the stack depth and
' records. Cancelling any dialog closes the connection and returns Nothing.
Imports ADODB


Partial Public Class EvneVex

    Public Function NK_LableWiseSale_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object

        ' Errors do not stop the function; a failing step is skipped and the next one runs.
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows() = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim rs As Recordset
        If UseReportDateUniv = False Then
            rs = New Recordset
            Dim str As String = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(str, cn, CursorTypeEnum.adOpenStatic)
            ' A date equal to the default Date value counts as unset, and if either end is unset,
            ' the company's yearfrom and yearto replace both ends.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(+1)
                Dim st1d As Date
                st1d = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the date dialog is called even when the passed dates were kept, and a
            ' result of 5 ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report dates, the dialog is shown only when a date is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim strdate1 As String
        ' Both ends are formatted month-first, and the same strings are stored in the display
        ' record and passed to the report.
        strdate1 = Format(cdt1, "MM/dd/yyyy")
        Dim strdate2 As String
        Dim strdate3 As String
        Dim stypeno As Integer
        Dim strtype2 As String
        strdate2 = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments do not reach the caller.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim addparam1 As Object
        Dim addparam2 As Object
        Dim addparam3 As Object
        addparam1 = Nothing
        addparam2 = Nothing
        addparam3 = Nothing
        Dim str1 As String
        str1 = "|SL|SALE, TRANSFEROUT"
        Dim str2 As String
        str2 = ""
        Dim str3 As String
        str3 = ""
        Dim str4 As String
        str4 = "2500"

        strdate3 = "Select Invoice Type Report"
        Sk_LoadCusparty(str1, 1, str2, str4, str3, 1, cn, 0, "", "", "", 0, "", "", "", 0, addparam1, "", 0, "", "", "", 0, addparam2, "", 0, "", "", "", 0, addparam3, "", 0, 0, 0, 0, 0, 0, 0, False, strdate3, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        ' And binds tighter than Or. If rows 1 and 2 are both 1 or both 0, the result is 3; if
        ' only row 1 is 1, it is 1; if only row 2 is 1, it is 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) And (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0) And (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            stypeno = 3
        ElseIf (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) Then
            stypeno = 1
        ElseIf (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Then
            stypeno = 2
        End If
        SK_FrmCusparty.Check1.Checked = True
        strtype2 = NK_CHECK_LEVEL_DIALOG(constring)
        SK_FrmCusparty.Close()
        ' Nothing from the level dialog is treated as a cancel.
        If strtype2 Is Nothing Then
            cn.Close()
            Exit Function
        End If

        ' DispStack is ByVal, so the new depth reaches the caller only through the returned
        ' collection. The row holds the label, form, connection string and chosen filters.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "LABEL WISE SALE REPORT BILL ALL|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strdate1
        DispRecord(DispStack, 4) = strdate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(stypeno)
        DispRecord(DispStack, 8) = strtype2


        NK_LableWiseSale(myform, constring, strdate1, strdate2, cdt1, cdt2, stypeno, strtype2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is cleared first so that keys "1" and "2" are not added twice across runs.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return (retval11)
    End Function

End Class
