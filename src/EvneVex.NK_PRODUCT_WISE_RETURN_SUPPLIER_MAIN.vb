' Builds a product-wise return-to-supplier report from a date range, an invoice type and a set of
' supplier parties that the user picks. It settles the date range first, either from the passed
' dates or from the company year bounds, and may show a date dialog. It then collects the choices
' from a selection form and saves every report parameter in the next row of DispRecord. Finally it
' calls NK_PRODUCT_WISE_RETURN_SUPPLIER and returns retval11, which holds the stack index and the
' record array.
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports ADODB
Imports Microsoft.Win32
Imports EvneVex.SK_ModGlobal

Partial Public Class EvneVex

    Public Function NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN(ByVal myform As Object, ByVal ADOStrcnn As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String) As Object
        ' Any statement that fails is skipped and execution continues, so a failed open or a
        ' missing field does not stop the rest of the flow.
        On Error Resume Next
        Dim objErrLog As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        cnn.Open(ADOStrcnn)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        Dim dtStart As Date
        Dim strQuery, strFromDate, strToDate, strCaption1, strColCount1, strWidth1, strPartySql, strCaption2, strWidths2, strCheckCaption, strColFlags2, strColCount3, strCaption3, strWidth3, strPartyCodes As String
        Dim intReportType, i, intCount, intSelected, intIncludeReturn As Integer
        Dim strTitle As String
        ' When UseReportDateUniv is False, the company's yearfrom/yearto fill in the range if
        ' either passed date is not a date or has only a midnight time value. The date dialog is
        ' then always shown.
        If UseReportDateUniv = False Then
            Dim rsCompany As New ADODB.Recordset
            strQuery = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(strQuery, cnn, CursorTypeEnum.adOpenStatic)
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM") Then
                Module1.cdt1 = rsCompany.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = rsCompany.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                dtStart = rsCompany.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rsCompany.Close()
            ' A dialog result of 5 closes the connection and leaves without a return value, so the
            ' caller receives Nothing.
            If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then
                cnn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is True, the dialog is shown only if either date is missing
            ' or is bare midnight.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Both bounds are formatted month-first so they can go into the report call as strings,
        ' while Module1 keeps the Date values.
        strFromDate = Format(Module1.cdt1, "MM/dd/yyyy")
        strToDate = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        strQuery = "|SL|PURCHASE, TRANSFER IN"
        strCaption1 = "SELECT TYPE"
        strColCount1 = "1"
        strWidth1 = "2000"
        ' The second grid lists only parties with accounttype 2, sorted by name, with the name and
        ' code columns.
        strPartySql = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 ORDER BY party.pname"
        strCaption2 = "COMPANY NAME, NO"
        strColFlags2 = "1,1"
        strWidths2 = "5000,1000"
        strCheckCaption = "INCLUDE F5 RETURN"
        strCaption3 = "SELECT TYPE"
        strColCount3 = "1"
        strWidth3 = "2000"
        strTitle = "Select Invoice Type / Company Wise Report"
        ' Opens the shared selection form, with the invoice types from strQuery in MSHFlexGrid1
        ' and the parties in MSHFlexGrid2. The code below reads its grids after it returns.
        Sk_ModCusparty.Sk_LoadCusparty(strQuery, 1, strCaption1, strWidth1, strColCount1, 1, cnn, 0, "", "", strPartySql, 0, strCaption2, strWidths2, strColFlags2, 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strTitle, "", "", False)
        ' A checked cbCheckReject closes the form and the connection, and the function returns
        ' Nothing.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            Sk_ModCusparty.SK_FrmCusparty.Close()
            cnn.Close()
        Else
            ' Rows 1 and 2 of column 1 are the two type flags. If both are 1 or both are 0 the
            ' type is 1, if only row 1 is set it is 2, and if only row 2 is set it is 3.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                intReportType = 1
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    intReportType = 2
                Else
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        intReportType = 3
                    End If
                End If
            End If
            ' Rows = 1 means only the header row, so there are no parties to report on.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Sk_ModCusparty.SK_FrmCusparty.Close()
                cnn.Close()
                Exit Function
            End If
            ' Codes in column 3 of checked rows are joined with commas. For example, checked rows
            ' with codes 101 and 205 give "101,205".
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If strPartyCodes = "" Then
                        strPartyCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        strPartyCodes = strPartyCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    intCount = intCount + 1
                    intSelected = intSelected + 1
                End If
            Next
            ' If no row is checked, every listed party's code is used instead.
            If intSelected = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If strPartyCodes = "" Then
                        strPartyCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        strPartyCodes = strPartyCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    intCount = intCount + 1
                Next
            End If
            ' The include-return flag comes from the same row 1 type cell used for the report
            ' type.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                intIncludeReturn = 1
            Else
                intIncludeReturn = 0
            End If
            Sk_ModCusparty.SK_FrmCusparty.Close()
            cnn.Close()
            ' Advances the stack and stores the report key in column 0. Columns 1 to 9 hold each
            ' argument given to the report call below, in the same order.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "RETURN TO SUPPLIER PRODUCT WISE|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = ADOStrcnn
            DispRecord(DispStack, 3) = strFromDate
            DispRecord(DispStack, 4) = strToDate
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = CStr(intReportType)
            DispRecord(DispStack, 8) = strPartyCodes
            DispRecord(DispStack, 9) = CStr(intIncludeReturn)
            NK_PRODUCT_WISE_RETURN_SUPPLIER(myform, ADOStrcnn, strFromDate, strToDate, Module1.cdt1, Module1.cdt2, intReportType, strPartyCodes, intIncludeReturn, LoginOperator, "", "", 0)
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
