' Builds a daily sale summary: it settles a date range, lets the user pick products from a list of
' every product, and passes the chosen codes and dates to RG_DailySaleview. The range comes from
' the caller or, when unset and UseReportDateUniv is False, from the company table's year bounds,
' and the date dialog can still cancel the run. Each completed run pushes its parameters onto the
' caller's DispRecord stack and returns the new stack index and that array through retval11.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.Win32

Partial Public Class EvneVex

    Function RG_DailySalesummary(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failing step such as a connection or query error is skipped
        ' and execution carries on with the next statement.
        On Error Resume Next
        Dim i As Object
        Dim Errorlog As New clsPmsErrorLog
        Dim connect As New ADODB.Connection
        connect.Open(constring)
        ' Clears the target grid and captions first, so a run that is cancelled later leaves the
        ' form empty.
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        Form11.label3.text = ""
        Form11.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim irs As New ADODB.Recordset
            Dim istr As String, rpYearFrom As Date
            istr = "SELECT yearfrom, yearto,prefix From company"
            irs.Open(istr, connect, 3)
            ' A date equal to the bare midnight value counts as unset, like a non-date, and if
            ' either bound is unset both are replaced by the company year bounds.
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = irs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = irs.Fields("yearto").Value
                cdt1.AddDays(1)
                rpYearFrom = irs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            irs.Close()
            ' A dialog result of 5 closes the connection and ends the run without a return value.
            If (Sk_CallDateDialog(constring, 0) = 5) Then connect.Close() : Exit Function
        Else
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                If (Sk_CallDateDialog(constring, 0) = 5) Then connect.Close() : Exit Function
            End If
        End If
        Dim strcdt1 As String, strcdt2 As String
        ' Month-first strings go to the report alongside the original Date values.
        strcdt1 = Format(cdt1, "MM/dd/yyyy")
        strcdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim str As String
        Dim str8 As String
        Dim str12 As String
        Dim str95 As String

        str = "SELECT product.pname, product.groupname, LTrim(RTrim(Str(product.pack1)))+'X'+LTrim(RTrim(Str(product.pack2))) AS pack, party.pname AS company, product.pno1 FROM product LEFT JOIN party ON product.company = party.pcode ORDER BY product.pname"

        str8 = "PRODUCT NAME,GROUP NAME,PACKING,COMPANY,CODE"
        ' str8, str12 and str95 each hold five comma-separated entries, one per column of the
        ' product query.
        str12 = "3000,2000,1200,2500,1000"
        str95 = "1,1,1,1,1"
        Dim HeadingFlag As String
        HeadingFlag = "Select Product Wise With Free QTY"

        Call Sk_LoadCusparty(str, 0, str8, str12, str95, 1, connect, 1, "", "Show Free QTY", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, HeadingFlag, "", "", False)
        Dim nstr1 As String
        ' A checked reject box means the user dismissed the picker, so nothing is reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then connect.Close() : Exit Function
        ' A grid with only its heading row listed no products, so the picker is closed and nothing
        ' is returned.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            connect.Close()
            SK_FrmCusparty.Close()
        Else
            Dim totalproduct As Integer
            totalproduct = 0
            nstr1 = ""
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' A 1 in column 1 marks a ticked row, and its column 6 value is appended to a
                ' comma list; for example, ticks on rows with codes 12 and 40 give "12,40".
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If nstr1 = "" Then
                        nstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                    Else
                        nstr1 = nstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                    End If
                    totalproduct = 1
                End If
            Next
            ' If no row was ticked, every listed row's code is used instead.
            If totalproduct = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If nstr1 = "" Then
                        nstr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                    Else
                        nstr1 = nstr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                    End If
                Next
            End If


            Dim Check1Value As Integer = 0
            ' The checkbox value is read before the picker form is closed.
            If SK_FrmCusparty.Check1.Checked = True Then Check1Value = 1

            SK_FrmCusparty.Close()
            ' Slots 0 to 8 of the new entry hold the title string, form, connection string, both
            ' date forms, the product list and the 0/1 flag.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Daily Sale Summary Report" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = strcdt1
            DispRecord(DispStack, 4) = strcdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = nstr1
            DispRecord(DispStack, 8) = CStr(Check1Value)
            RG_DailySaleview(Form11, constring, strcdt1, strcdt2, cdt1, cdt2, nstr1, Check1Value, LoginOperator, "", "", 0)
            ' Key "1" carries the stack index and key "2" the record array.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            connect.Close()
            RG_DailySalesummary = retval11
            Exit Function

        End If
    End Function


End Class
