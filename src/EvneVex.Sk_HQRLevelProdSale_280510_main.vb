' Builds the HQtr and level-wise product sale report for PMS. It settles the report date range,
' using the company year when no dates are set, and lets the user confirm it through
' Sk_CallDateDialog. It then collects the invoice type, level and HQtr filters through the
' SK_FrmCusparty dialog. Next it pushes the chosen parameters onto the DispStack/DispRecord screen
' stack and runs Sk_HQRLevelProdSale_280510. The shared cdt1, cdt2 and retval11 carry dates and
' results between these calls.
Partial Public Class EvneVex

    Public Function Sk_HQRLevelProdSale_280510_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        'error open
        On Error Resume Next
        Dim xError As New clsPmsErrorLog

        Dim i As Object

        ' Because of On Error Resume Next, a failed open or query does not stop the method;
        ' execution continues with the next statement.
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        ' Clears the target form's grid, label and caption before the dialogs run, so a cancelled
        ' run leaves the form empty.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        ' cdt1 and cdt2 are shared members, not locals, so Sk_CallDateDialog can read and change
        ' them; they are seeded from the caller's dates.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim cdt3 As Date
        Dim Sql As String
        ' When the universal report date is off, company year bounds are loaded and the date
        ' dialog is always shown. Otherwise the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim cncomp As New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            cncomp.Open(Sql, cnn, ADODB.CursorTypeEnum.adOpenStatic)

            'u cdt3 add kel ahe 28/04/07 sathi
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' A date equal to "12:00:00 AM" is an unset Date, so the company's yearfrom/yearto
                ' become the default range.
                cdt1 = cncomp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cncomp.Fields("yearto").Value
                cdt1.AddDays(+1)
                cdt3 = cncomp.Fields("yearfrom").Value ' u cdt3 add kel ahe 28/04/07 sathi
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 'u add kel ahe 20/03/07
                cdt2 = cddt2 'u add kel ahe 20/03/07
            End If
            cncomp.Close()
            ' value of cdt1,cdt2 return call dialog when none popup
            If Sk_CallDateDialog(constring, 0) = 5 Then ' Statment for Cancel button  pressed
                cnn.Close()
                Exit Function
            End If
        Else
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then ' Statment for Cancel button  pressed
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim str1, str5, str6, str10 As String
        Dim rbvalue As String
        Dim cp8name, cpComboWidth, cpListName, cpListTitle, cplistwidth, cplistvisible As String
        Dim cpList2Name, cpList2Title, cplist2width, cplist2visible, cprptname As String
        str1 = Format(cdt1, "MM/dd/yyyy")
        str10 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Sql = ""
        ' Pipe-separated option list for the type combo, with code SL and caption "SALE,
        ' TRANSFEROUT".
        Sql = "|" & "SL" & "|" & "SALE, TRANSFEROUT"

        cp8name = "Select type"
        cpComboWidth = "2000"
        rbvalue = "1"
        cpListName = "Select Sname From ProdLevel4 Order By Sname"
        cpListTitle = "LEBEL "
        cplistwidth = "3000"
        cplistvisible = "1"
        cpList2Name = "Select districtname,DISTRICTNO From district Order By districtname"
        cpList2Title = "HQtr NAME "
        cplist2width = "3000"
        cplist2visible = "1"
        cprptname = "Select Invoice Type / HQtr / Lebel Wise"
        ' Opens the selection dialog with a type combo, a ProdLevel4 short-name list and a
        ' district list. Its grids are read below after the user closes it.
        Sk_LoadCusparty(Sql, 1, cp8name, cpComboWidth, rbvalue, 1, cnn, 0, "", "", cpListName, 0, cpListTitle, cplistwidth, cplistvisible, 1, cnn, cpList2Name, 0, cpList2Title, cplist2width, cplist2visible, 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cprptname, "", "", False)
        Dim nod, strPS9, ctr As Integer ' ctr u add kel ahe
        ' Reject means the user dismissed the selection, so nothing is reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnn.Close()
            Exit Function
        End If
        'single records of sale
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            ' Rows 1 and 2 of grid 1 are the two type choices. Both checked or both unchecked
            ' gives 3, meaning both; otherwise it is 1 or 2 for the single checked row.
            strPS9 = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            strPS9 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            strPS9 = 2
        End If
        ctr = 0 'u add kel ahe
        ' A grid with only its header row has no levels to pick, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cnn.Close()
            Exit Function
        End If
        ' Checked level names in column 2 become a quoted SQL list with quotes doubled. For
        ' example, checked A and O'Neil give 'A','O''Neil'.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If str5 = "" Then
                    str5 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    str5 = str5 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                nod += 1
                ctr += 1
            End If
        Next
        ' With no level checked, every level is included instead.
        If ctr = 0 Then ' u add kel ahe
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If str5 = "" Then
                    str5 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    str5 = str5 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                nod += 1
            Next
        End If
        ctr = 0 'u add kel ahe
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            cnn.Close()
            Exit Function
        End If
        ' Builds the HQtr list the same way but without doubling quotes. With nothing checked, all
        ' rows are used.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If str6 = "" Then
                    str6 = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                Else
                    str6 = str6 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                End If
                nod += 1
                ctr += 1
            End If
        Next
        If ctr = 0 Then ' u add kel ahe
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If str6 = "" Then
                    str6 = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                Else
                    str6 = str6 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                End If
                nod += 1
            Next
        End If
        ' Closes the dialog only after all its grids have been read.
        SK_FrmCusparty.Close()
        'for DispScreen
        DispStack += 1
        ' Records this report's parameters in the next stack slot so the display screen can re-run
        ' it. Column 0 holds the title and module.
        DispRecord(DispStack, 0) = "HQtr/Level Wise Product Sale Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = str1
        DispRecord(DispStack, 4) = str10
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(strPS9)
        DispRecord(DispStack, 8) = str5
        DispRecord(DispStack, 9) = str6
        ' Runs the actual report with the dates in MM/dd/yyyy form and the type, level and HQtr
        ' filters.
        Sk_HQRLevelProdSale_280510(myform, constring, str1, str10, cdt1, cdt2, strPS9, str5, str6, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' Returns the new stack depth and record array through retval11, because DispStack was
        ' passed by value.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cnn.Close()
        Return retval11
    End Function
End Class
