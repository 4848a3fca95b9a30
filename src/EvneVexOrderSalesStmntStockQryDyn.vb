' Builds a salesman-wise product report. It clears the caller's form, settles the date range, and
' asks the user to pick salesmen from a party list. It then pushes the report's parameters onto
' the caller's display stack and runs ProductChallan. The date step comes before salesman
' selection, and every exit path closes the connection opened at the start. The result holds the
' new stack depth and the record array, or is Nothing when the user cancels or selects nothing.
Partial Public Class EvneVex


    Public Function ProductChallan_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With this handler, a failing statement is skipped and execution continues at the next
        ' line, so one failed query or form call does not stop the method.
        On Error Resume Next
        Dim cddt11 As String
        Dim cddt22 As String

        Dim retval As Object
        Dim lnretval As Object

        Dim objErrLog As clsPmsErrorLog
        objErrLog = New clsPmsErrorLog

        Dim adoCn As New ADODB.Connection
        adoCn.Open(constring)

        Dim PartyCode As String
        Dim cSql As String
        Dim bySalesMan As String
        Dim ChkEntryque As String
        Dim ChkEntryitems As String
        Dim ChkEntryverify As String

        Dim RecCount As Integer

        ' The form is late bound, so myform must expose mshflexgrid1, Label3 and text.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""
        myform.text = ""

        ' From here on the method works on the shared cdt1 and cdt2 values, not on the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If Not UseReportDateUniv Then


            Dim rscompany As New ADODB.Recordset
            Dim strcompany As String

            Dim cmbprefixrefno As String


            Dim NewDate22nd As Date
            Dim NewDate11st As Date

            strcompany = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(strcompany, adoCn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date equal to midnight counts as unset; in that case the range falls back to the
            ' company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rscompany("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rscompany("yearto").Value
                cdt1.AddDays(+1)

                NewDate11st = rscompany("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If

            rscompany.Close()

            ' On this path the date dialog is always shown; a return of 5 cancels the whole
            ' report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then

                adoCn.Close()
                Exit Function
            End If

        Else
            ' With the universal report date, the dialog appears only when a date is still unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    adoCn.Close()
                    Exit Function
                End If

            End If
        End If

        ' The dates are formatted month first, as strings for the report query.
        cddt11 = Format(cdt1, "MM/dd/yyyy")

        cddt22 = Format(cdt2, "MM/dd/yyyy")

        ' These are ByVal parameters, so the write-back is only seen inside this method.
        cddt1 = cdt1
        cddt2 = cdt2

        ' Only parties with accounttype 30 and status 'Continue' are offered, sorted by name, in
        ' two columns of widths 3500 and 1500.
        cSql = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM PARTY where accounttype = 30 and status='Continue'  ORDER BY PNAME"
        Dim HideColnames0 = "SELECT SALESMAN, PCODE"
        Dim sCommand0 = "3500,1500"
        Dim IsNumber0 = "1,1"
        Dim Display_Message = "Select SalesMan Wise Report"
        Call Sk_ModCusparty.Sk_LoadCusparty(cSql, 0, HideColnames0, sCommand0, IsNumber0, 2, adoCn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Display_Message)


        ' A checked cbCheckReject means the user rejected the picker.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            Sk_ModCusparty.SK_FrmCusparty.Close()
            adoCn.Close()
            Exit Function
        Else


            Dim i As Integer
            Dim ii As Integer


            i = 0
            ' A grid holding only its header row has no salesmen to choose from.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Sk_ModCusparty.SK_FrmCusparty.Close()
                adoCn.Close()
                Exit Function

            End If

            ' A row whose column 1 equals 1 is ticked, and its column 3 code is appended, so
            ' ticking codes A and B yields "A,B".
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If bySalesMan = "" Then
                        bySalesMan = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        bySalesMan = bySalesMan & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    RecCount = RecCount + 1 'for records

                    ii = ii + 1
                End If
            Next

            Sk_ModCusparty.SK_FrmCusparty.Close()

            If bySalesMan = "" Then
                MsgBox("Pls Select SalesMan...!!!")
                adoCn.Close()
                Exit Function
            Else

                ' Array writes reach the caller, but DispStack is ByVal, so its new depth reaches
                ' the caller only through the returned value.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Product Wise Report For Sales Man" & "|" & "PMS" & "|" & CStr(5)

                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = cddt11
                DispRecord(DispStack, 4) = cddt22
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = bySalesMan


                Call ProductChallan(myform, constring, cddt11, cddt22, cdt1, cdt2, bySalesMan, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

                ' retval11 is emptied before it is refilled, so no entries from an earlier call
                ' remain.
                retval11.Clear()

                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)

                adoCn.Close()

                Return retval11
            End If
        End If

    End Function

    '===============================================================================

End Class
