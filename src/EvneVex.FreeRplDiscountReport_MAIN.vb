' Builds a supplier-filtered discount report from user choices. It opens a connection and settles
' the period, taking the company year or the passed dates, with a date dialog as a fallback. It
' then lets the user mark suppliers in a selection grid and hands the comma-joined supplier codes
' to FreeRplDiscountReport. Before that call it pushes the run's parameters onto the caller's
' display stack, and it returns the new depth and the array through retval11.
Partial Public Class EvneVex

    Public Function FreeRplDiscountReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error passes on to the next statement, so a failed query or grid call does
        ' not stop the flow.
        On Error Resume Next
        Dim r As New clsPmsErrorLog
        Dim mc As New ADODB.Connection
        mc.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        ' cdt1 and cdt2 are not locals, so the dates settled here stay visible to the rest of the
        ' class.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim format01 As String
        Dim yrdt1 As Date

        If UseReportDateUniv = False Then
            Dim mrstemp As New ADODB.Recordset
            Dim tempsql1 As String
            tempsql1 = "SELECT yearfrom, yearto,prefix From company"
            mrstemp.Open(tempsql1, mc, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set equals midnight of its default day, so this test catches a
            ' missing start or end date. In that case the company's yearfrom and yearto fill the
            ' gap.
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or _
           Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                cdt1 = mrstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = mrstemp.Fields("yearto").Value
                cdt1.AddDays(1)
                yrdt1 = mrstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                ''Modified on 27/06/2010 for displaying year date
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            mrstemp.Close()
            ' In this branch the date dialog is always shown. A return of 5 closes the connection
            ' and ends the function with no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then mc.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or _
          Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 0) = 5 Then mc.Close() : Exit Function
            End If
        End If
        format01 = Format(cdt1, "MM/dd/yyyy")
        Dim format02 As String
        format02 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If
        Dim p_str As String
        p_str = ""
        Dim l_str1, l_str2, l_header1, l_header2, caption As String
        Dim row, l_row As Integer
        ' Only parties with ACCOUNTTYPE 2 are offered, sorted by name.
        l_str1 = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party WHERE PARTY.ACCOUNTTYPE=2 ORDER BY PNAME"
        l_str2 = "SELECT SUPPLIER, PCODE"
        l_header1 = "3500,1500"
        l_header2 = "1,1"
        caption = "Select Supplier Wise Report"
        Sk_LoadCusparty(l_str1, 0, l_str2, l_header1, l_header2, 1, mc, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, caption, "", "", False)
        ' When the user rejects the selection, no report is produced.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mc.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            mc.Close()
            Exit Function
        End If

        Dim markcount As Integer
        markcount = 0
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            Exit Function
        End If
        For row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
            ' A 1 in column 1 marks a chosen row, and column 3 holds its code. For rows with codes
            ' A, B and C where only B and C are marked, p_str becomes "B,C".
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(row, 1) = 1 Then
                If p_str = "" Then
                    p_str = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(row, 3)
                Else
                    p_str = p_str & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(row, 3)
                End If
                l_row = l_row + 1
                markcount = markcount + 1
            End If
        Next row
        ' With nothing marked, every listed code is used. In the example above that gives "A,B,C".
        If markcount = 0 Then
            For row = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If p_str = "" Then
                    p_str = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(row, 3)
                Else
                    p_str = p_str & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(row, 3)
                End If
                l_row = l_row + 1
            Next row
        End If
        SK_FrmCusparty.Close()

        If p_str = "" Then mc.Close() : Exit Function
        ' DispStack is passed ByVal, so the incremented depth reaches the caller only through
        ' retval11. Each stack row keeps the title plus eight parameters so that the run can be
        ' repeated.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Scheme Ledger(Product Wise)" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = format01
        DispRecord(DispStack, 4) = format02
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = p_str
        DispRecord(DispStack, 8) = CStr(yrdt1)
        FreeRplDiscountReport(myform, constring, format01, format02, cdt1, cdt2, p_str, yrdt1, LoginOperator, RptMenuPath, RptLegend, letterformat)

        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        mc.Close()
        Return retval11
    End Function

End Class
