' Builds a company-wise sale report by settling a date range, asking the user for filters, and
' passing the choices to SK_CompanyProfitReport. The range comes from the passed dates, from the
' company table's year bounds, or from a date dialog. The filter form SK_FrmCusparty is filled by
' Sk_LoadCusparty and then read back grid by grid. The chosen parameters are also pushed onto the
' DispRecord stack, and the new stack depth and the array are returned in the retval11 collection.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports ADODB
Partial Public Class EvneVex
    Function SK_CompanyProfitReport_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With errors ignored, a failed query or grid read leaves the variable at its prior value
        ' and execution goes on, so every later step must cope with defaults.
        On Error Resume Next
        Dim FRMCIT As New clsPmsErrorLog
        Dim Data1 As New ADODB.Connection
        Data1.Open(constring)

        ' Clears the target form's grid and captions before any data is loaded.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0) : myform.label3.text = "" : myform.text = ""
        Dim str, str1, str2, tpstr1, str3, str4, str5, str6, str7 As String
        Dim tpdate As Date
        Dim br As ADODB.Recordset
        Dim fdt1 As String = ""
        Dim fdt2 As String = ""
        Dim partyStr As String = ""
        Dim tpstr As String = ""
        Dim c As Object
        Dim i As Integer = 0
        Dim NoofCheck As Integer = 0
        Dim DateVisibility As Integer = 0
        Dim ReportType As Integer = 0
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            br = New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            br.Open(str, Data1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set compares equal to "12:00:00 AM", so if either bound is
            ' missing, both fall back to the company's yearfrom and yearto. tpdate is assigned
            ' only here; otherwise it keeps the default Date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = br.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = br.Fields("yearto").Value
                cdt1.AddDays(1)
                tpdate = br.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            br.Close()
            ' A return of 5 from the date dialog closes the connection and ends the function
            ' early, returning nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then Data1.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Data1.Close() : Exit Function
            End If
        End If

        ' Month/day/year text copies of the range, used both in the report call and in the stack
        ' entry.
        fdt1 = Format(cdt1, "MM/dd/yyyy")
        fdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        str6 = "|SL|SALE, TRANSFEROUT"
        str5 = "SELECT TYPE"
        str4 = "2000"
        str3 = "1"
        str2 = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        str1 = "SELECT COMPANY, PCODE"
        str = "4000,2000"
        tpstr1 = "1,1"
        str7 = "|SL|DATE WISE DETAIL, DATE WISE SUMMARY"
        ' Offers three pick lists: sale type, companies found by joining products to parties, and
        ' a detail or summary layout.
        Call Sk_LoadCusparty(str6, 1, str5, str4, str3, 1, Data1, 0, "", "", str2, 0, str1, str, tpstr1, 1, Data1, str7, 1, str5, str4, str3, 2, Data1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked Then
            Data1.Close()
            Exit Function
        End If
        ' Rows 1 and 2 of the first grid act as checkboxes. Both ticked or neither ticked gives 3,
        ' only row 1 gives 1, and only row 2 gives 2; for example, 1 and 0 yields ReportType 1.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            ReportType = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                ReportType = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                ReportType = 2
            End If
        End If
        NoofCheck = 0
        ' A grid with only its header row has no companies to choose from, so the report is not
        ' run.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Data1.Close() : Exit Function
        ' Joins column 3 of each ticked row with commas, so ticks on two rows holding X and Y give
        ' "X,Y".
        For c = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(c, 1) = 1 Then
                If partyStr = "" Then
                    partyStr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(c, 3)
                Else
                    partyStr = partyStr + "," + SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(c, 3)
                End If
                i = i + 1
                NoofCheck = NoofCheck + 1
            End If
        Next
        ' When nothing is ticked, every listed row is taken instead.
        If NoofCheck = 0 Then
            For c = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If partyStr = "" Then
                    partyStr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(c, 3)
                Else
                    partyStr = partyStr + "," + SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(c, 3)
                End If
                i = i + 1
            Next
        End If
        ' Row 2 is checked last, so when both rows are ticked DateVisibility ends as 2; if neither
        ' is ticked it stays 0.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            DateVisibility = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            DateVisibility = 2
        End If
        SK_FrmCusparty.Close()

        ' DispStack is passed by value, so the incremented depth reaches the caller only through
        ' the returned collection, while writes into DispRecord land in the caller's array.
        DispStack = DispStack + 1
        ' Slot 0 holds the title with a trailing code. Slots 1 to 10 hold the form, the connection
        ' string, the dates and the filter choices, in that order.
        DispRecord(DispStack, 0) = "HQtr/Party Wise Sale Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdt1
        DispRecord(DispStack, 4) = fdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = partyStr
        DispRecord(DispStack, 8) = CStr(DateVisibility)
        DispRecord(DispStack, 9) = CStr(ReportType)
        DispRecord(DispStack, 10) = CStr(tpdate)
        Call SK_CompanyProfitReport(myform, constring, fdt1, fdt2, cdt1, cdt2, partyStr, DateVisibility, ReportType, tpdate, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' Key "1" carries the new stack depth and key "2" carries the updated array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Data1.Close()
        Return retval11
    End Function

End Class
