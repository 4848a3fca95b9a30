' Collects the parameters for a bill-wise salesman sale report and then runs it. The date range is
' settled in the shared cdt1 and cdt2 fields, possibly through the date dialog. Salesmen and
' invoice types are read back from the selection form that Sk_LoadCusparty shows. The choices are
' pushed onto the caller's DispRecord stack before SaleReportBillAllBillBySalesMan runs, and the
' shared retval11 collection returns the new stack depth and the array.
Imports EvneVex.SK_ModGlobal
Partial Public Class EvneVex
    Function SaleReportBillAllBillBySalesMan_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that fails below is skipped and execution continues, so a failed open or
        ' query does not stop the function.
        On Error Resume Next
        Dim i, j As Object
        Dim errorlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim rs As ADODB.Recordset
        Dim query As String
        Dim onnumberofcheck As Integer
        cdt1 = cddt1
        cdt2 = cddt2
        Dim yearfrom As Date
        ' When the universal report date is off, the company's financial year supplies the range
        ' if either passed date is unset.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            query = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(query, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value of "12:00:00 AM" is the empty Date, so it counts as unset just like a
            ' non-date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(+1)
                yearfrom = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        Dim date1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim date2 As String = Format(cdt2, "MM/dd/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments stay local.
        cddt1 = cdt1
        cddt2 = cdt2

        Dim tablename As String = "|SL|Distribution,Transferout"
        query = "select pname,pcode from party where accounttype=30 order by pname"
        Dim itemheader As String = "SALESMAN,CODE"
        Dim itemlength As String = "1,1"
        Dim columlength As String = "3000,1000"
        Dim rptcaption As String = "Select Invoice Type / SalesMan Wise Report"
        ' Lists parties with account type 30; a checked reject box on the form cancels the report.
        Sk_LoadCusparty(tablename, 1, "", "3000", "1", 1, cn, 1, "", "", query, 0, itemheader, columlength, itemlength, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptcaption, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        Dim selectedparty As String
        Dim recordfound As Integer
        ' A 1 in column 1 marks a ticked row, and column 3 holds its code; ticking S1 and S3 gives
        ' "S1,S3".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If selectedparty = "" Then
                    selectedparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    selectedparty = selectedparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                recordfound = 1
            End If
        Next
        ' With nothing ticked, every listed code is used, so the selection is empty only when the
        ' grid has no data rows.
        If recordfound = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If selectedparty = "" Then
                    selectedparty = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    selectedparty = selectedparty & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
            Next
        End If
        If selectedparty = "" Then
            MsgBox("NO SELECTION..")
            cn.Close()
            Exit Function
        End If
        ' Rows 1 and 2 act as flags: only row 1 gives 1, only row 2 gives 2, and both or neither
        ' give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                onnumberofcheck = 3
            Else
                onnumberofcheck = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                onnumberofcheck = 2
            Else
                onnumberofcheck = 3
            End If
        End If
        SK_FrmCusparty.Close()
        ' DispStack is ByVal, so the new depth reaches the caller only through retval11, while the
        ' row written to DispRecord is seen directly.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "BILL WISE SALE BY SALES EXEC SPECIAL REPORT|PMS|" & 7
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(onnumberofcheck)
        DispRecord(DispStack, 4) = selectedparty
        DispRecord(DispStack, 5) = date1
        DispRecord(DispStack, 6) = date2
        DispRecord(DispStack, 7) = CStr(cdt1)
        DispRecord(DispStack, 8) = CStr(cdt2)
        SaleReportBillAllBillBySalesMan(myform, constring, onnumberofcheck, selectedparty, date1, date2, cdt1, cdt2, LoginOperator)
        ' retval11 is shared, so it is cleared before key "1" gets the depth and key "2" gets the
        ' array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        SaleReportBillAllBillBySalesMan_Main = retval11
    End Function

End Class
