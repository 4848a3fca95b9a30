' Builds the purchase register account report. It opens a connection and clears the form's grid
' and captions. It then settles the reporting period, using the company table's year range when
' UseReportDateUniv is False and no period was passed in, and shows a selection form for document
' type and date basis. The choices become a type code and a date column name. These are stored as
' a new DispRecord entry and passed to PurchaseRegisterAccount, and the stack index and record
' array are returned in retval11.
Imports System.Collections.Specialized

Partial Public Class EvneVex

    Function PurchaseRegisterAccount_MAIN(ByVal myform As Object, ByVal constring As String,
    ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date,
    ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String,
    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any statement that fails, such as a connection that will not open or a missing company
        ' column, is skipped and execution carries on with the next line.
        On Error Resume Next

        Dim SKCmdString As String
        Dim cdtextra As String
        Dim cdtextra2 As String
        Dim cdt1C As String
        Dim cdt2C As String
        Dim cboHeading As String
        Dim cboHeading2 As String

        Dim gRcsBuild As New clsPmsErrorLog

        Dim gCnnBuild = New ADODB.Connection

        gCnnBuild.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' In this branch the date dialog is always shown; in the Else branch it is shown only when
        ' the period is missing.
        If UseReportDateUniv = False Then
            Dim RcsCompanyDet As ADODB.Recordset

            RcsCompanyDet = New ADODB.Recordset

            SKCmdString = "SELECT yearfrom, yearto,prefix From company"

            RcsCompanyDet.Open(SKCmdString, gCnnBuild, 3)
            ' #12:00:00 AM# is the default Date value, so an unset start or end counts as missing
            ' and the company's yearfrom and yearto are used instead.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then

                cdt1 = RcsCompanyDet.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = RcsCompanyDet.Fields("yearto").Value
                cdt1.AddDays(1)

                Dim cmptfrom As Date
                cmptfrom = RcsCompanyDet.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RcsCompanyDet.Close()
            RcsCompanyDet = Nothing

            ' A dialog result of 5 abandons the report and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then gCnnBuild.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then gCnnBuild.Close() : Exit Function
            End If
        End If

        ' Both bounds are kept as text in month, day, four-digit-year order for the report call,
        ' and again as Date strings in the record.
        cdt1C = Format(cdt1, "MM/dd/yyyy")
        cdt2C = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If

        cdtextra = ""
        ' Text after the |SL| prefix lists the two options for each selection grid: PURCHASE or
        ' TRANSFERIN, and INV DATE or REC DATE.
        cdtextra = "|SL|" & "PURCHASE, TRANSFERIN" & ""
        cboHeading = "Select type"

        cdtextra2 = "|SL|" & "INV DATE," & " REC DATE"
        cboHeading2 = "Select Invoice Type Date Wise Report"

        Sk_LoadCusparty(cdtextra, 1, cboHeading, "2000", "1", 1, gCnnBuild, 0, "", "",
            cdtextra2, 1, cboHeading, "2000", "1", 2, gCnnBuild, "", 0, "",
            "", "", 0, Nothing, "", 0, "", "", "", 0,
            Nothing, "", 0, 0, 0, 0, 0, 0, 0, False,
            cboHeading2, "", "", False)

        ' A checked reject box skips the report and falls through to the final close.
        If Sk_FrmCusparty.cbCheckReject.Checked Then
        Else
            ' A grid holding only its header row offers no options, so nothing is run.
            If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                gCnnBuild.Close()
                Exit Function
            Else

                Dim totaltype As Integer
                Dim totaldate As String

                ' Column 1 holds each option's 1/0 flag. Both or neither gives 3, row 1 alone
                ' gives 1, and row 2 alone gives 2; for example, row 1 = 1 with row 2 = 0 yields
                ' totaltype 1.
                If (Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                    totaltype = 3
                ElseIf Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    totaltype = 1
                ElseIf Sk_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    totaltype = 2
                End If

                ' Row 1 wins when both date options are flagged; if neither is, totaldate stays
                ' unset.
                If Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                    totaldate = "invdate"
                ElseIf Sk_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    totaldate = "sdate"
                End If

                Sk_FrmCusparty.Close()

                ' The entry goes into the slot after DispStack. Columns 0 to 8 hold the caption
                ' with its |PMS| tag, the form, the connection string, both text dates, both dates
                ' as strings, the type code and the date column.
                DispStack += 1
                DispRecord(DispStack, 0) = "PURCHASE RAGISTER ACCOUNT" &
                    "|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = cdt1C
                DispRecord(DispStack, 4) = cdt2C
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(totaltype)
                DispRecord(DispStack, 8) = totaldate

                PurchaseRegisterAccount(myform, constring, cdt1C, cdt2C, cdt1, cdt2, totaltype, totaldate, LoginOperator, RptMenuPath, RptLegend)
                ' retval11 is cleared first so it carries only the new stack index under key 1 and
                ' the record array under key 2.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                gCnnBuild.Close()

                Return retval11
            End If
        End If
        gCnnBuild.Close()
        Exit Function
    End Function
End Class
