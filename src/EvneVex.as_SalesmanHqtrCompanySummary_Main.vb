' Builds a sales summary by salesman, headquarters and company into myform. It first settles the
' date range, taking it from the company year or a date dialog, then opens a selection form loaded
' from four lists and turns the ticked rows into comma-separated code lists. Those codes, an
' invoice-type option and one district number go to AS_PrepairReportSalesmanHqtrCompany, and the
' request is written into a new DispRecord row. The shared fields cdt1 and cdt2 carry the dates
' from the dialog to the report call. The function returns retval11, or Nothing when it stops
' early.
Partial Public Class EvneVex

    Function as_SalesmanHqtrCompanySummary_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, _
                ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution continues with the next one, so a bad
        ' cell or query does not stop the report.
        On Error Resume Next
        Dim qryCompany As Object, hdrCompany As Object, widthCompany As Object, alignCompany As Object
        Dim qryHqtr As Object, hdrHqtr As Object, widthHqtr As Object, alignHqtr As Object
        Dim a As Object
        Dim ComCode As Object
        Dim errLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid, label and caption are cleared first, so an early exit leaves the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim tmpstring As String, strqueryCompany As String, strSalesHeader As String, strSalesWidth As String, strInvTypes As String, strInvWidth As String, strTitle As String
        Dim strInvHeader As String, strInvAlign As String, strSalesAlign As String
        Dim date12 As Date
        Dim P As Object
        Dim cnt As Integer
        Dim strSalesman_Cod As String
        Dim O As Integer, no_of_com As Integer
        Dim strcom_code As String
        Dim Com_Code As Integer
        P = myform
        cdt1 = cddt1
        cdt2 = cddt2

        'Showing Dialogbox Asking for Date Range
        If UseReportDateUniv = False Then
            ' Without the universal report date, unset dates default to the company's yearfrom and
            ' yearto. The dialog is then shown whatever the dates are.
            Dim rs7 As New ADODB.Recordset
            tmpstring = "SELECT yearfrom, yearto,prefix From company"
            rs7.Open(tmpstring, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date is treated as unset when it is not a date or holds only midnight.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs7!yearfrom : cdt1.AddDays(-1)
                cdt2 = rs7!yearto : cdt1.AddDays(1)
                date12 = rs7!yearfrom : cdt1.AddDays(-1)
            Else
                cdt1 = (cddt1) : cdt2 = (cddt2)
            End If
            rs7.Close()
            ' A dialog result of 5 ends the function with no report and no return value.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal date, the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        'End of Dialogbox


        cddt1 = cdt1 : cddt2 = cdt2
        ' cddt1 and cddt2 are ByVal, so copying into them only affects this call.
        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If
        ' A fixed BLANK row with code 0 is unioned ahead of parties with account type 30, and the
        ' list is sorted by name.
        strqueryCompany = "select pname, pcode from (select distinct 'BLANK' AS PNAME, 0 as pcode from party union select pname,pcode from party where accounttype=30) order by pname"
        strSalesHeader = "SALESMAN NAME,CODE"
        strSalesWidth = 3600
        strInvTypes = "|SL|SALE,TOUT"
        strInvWidth = 3600
        qryCompany = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode  Order By Party.Pname"
        hdrCompany = "COMPANY, PCODE"
        widthCompany = "4000,2000"
        alignCompany = "1,1"
        qryHqtr = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
        hdrHqtr = "HQtr NAME, NO"
        widthHqtr = "3000,2000"
        alignHqtr = "1,1"
        strTitle = "Select Invoice Type SalesMan Wise Report "
        ' The code below reads the form's grids as follows: MSHFlexGrid1 holds salesmen,
        ' MSHFlexGrid2 invoice types, MSHFlexGrid3 companies and MSHFlexGrid4 headquarters. In
        ' each grid, column 1 is the tick flag and column 3 the code.
        Call Sk_LoadCusparty(strqueryCompany, 0, strSalesHeader, strSalesWidth, strSalesAlign, 1, cn, 1, "", "", strInvTypes, 1, strInvHeader, strInvWidth, strInvAlign, 1, cn, qryCompany, 0, hdrCompany, widthCompany, alignCompany, 1, cn, qryHqtr, 0, hdrHqtr, widthHqtr, alignHqtr, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, strTitle, "", "", False)

        ' When the reject box is checked, nothing is built and the function returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            'continue
        Else
            ' A grid with only its header row has no salesman to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            strSalesman_Cod = ""
            ' For example, ticked rows with codes 12 and 40 give "12,40"; cnt records that at
            ' least one row was ticked.
            For a = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 1)) = 1 Then
                    If strSalesman_Cod = "" Then
                        strSalesman_Cod = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 3)
                    Else
                        strSalesman_Cod = strSalesman_Cod & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 3)
                    End If
                    cnt = 1
                End If
            Next a
            ' With no ticks, every row's code goes into the list, including 0 from the BLANK row.
            If cnt = 0 Then            ', if nothing is selected go for all
                For a = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If strSalesman_Cod = "" Then
                        strSalesman_Cod = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 3)
                    Else
                        strSalesman_Cod = strSalesman_Cod & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a, 3)
                    End If
                    cnt = 1
                Next a
            End If

            ' O is 1 when only the first invoice row is ticked, 2 when only the second is, and 3
            ' when both or neither are.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
                O = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    O = 2
                Else
                    O = 3
                End If
            End If
            no_of_com = 0
            strcom_code = ""
            ' no_of_com counts the ticked companies; when it stays 0, all company codes are used.
            For a = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 1) = 1 Then
                    If strcom_code = "" Then
                        strcom_code = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 3)
                    Else
                        strcom_code = strcom_code & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 3)
                    End If
                    no_of_com = no_of_com + 1
                End If
            Next a
            If no_of_com = 0 Then            ', if nothing is selected go for all
                For a = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If strcom_code = "" Then
                        strcom_code = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 3)
                    Else
                        strcom_code = strcom_code & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(a, 3)
                    End If
                Next a
            End If

            ComCode = 0
            Com_Code = 0
            ' Only one headquarters code is kept: the last ticked row wins, and it stays 0 when no
            ' row is ticked.
            For a = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(a, 1) = 1 Then
                    Com_Code = Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(a, 3))
                End If
            Next a
            ' Splitting an empty string yields a single empty element, so this test is true only
            ' when the salesman list is empty.
            If Split(strSalesman_Cod, ",").Length = 1 AndAlso strSalesman_Cod = "" Then
                MessageBox.Show("Selesman record not found! existing")
            Else
                SK_FrmCusparty.Close()
                ' DispStack is ByVal, so the caller sees the new depth only through retval11's "1"
                ' entry. DispRecord's elements are shared with the caller.
                DispStack = DispStack + 1
                ' Row layout: 0 is the report key, 1 the form, 2 the connection string, 3 and 4
                ' the dates as strings, 5 the salesman codes and 6 the option O. Company and
                ' headquarters codes are not stored.
                DispRecord(DispStack, 0) = "Daily-Salesman-HQtr-Company|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord((DispStack), 2) = constring
                DispRecord((DispStack), 3) = CStr(cdt1)
                DispRecord((DispStack), 4) = CStr(cdt2)
                DispRecord((DispStack), 5) = strSalesman_Cod
                DispRecord((DispStack), 6) = CStr(O)
                AS_PrepairReportSalesmanHqtrCompany(myform, constring, cdt1, cdt2, strSalesman_Cod, O, LoginOperator, strcom_code, Com_Code)
                P.Show()
                P = Nothing

                ' retval11 is cleared and refilled, with key "1" holding the stack depth and key
                ' "2" the record array.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                Return retval11
            End If
        End If
        cn.Close()
    End Function

End Class
