' Runs the scheme circular report launcher. Each entry point opens an ADO connection, clears the
' caller's grid, settles a date range from the caller, the company year or a date dialog, then
' shows a party picker and joins the chosen parties' codes into one comma-separated string. The
' range, that string and a level are pushed as one row onto the caller's display stack before the
' matching detail or summary routine runs. The first entry point always goes to detail, while the
' second adds a summary/detail choice to the picker. Both return a collection holding the new
' stack depth and the stack array, or return Nothing when the dialog or picker is abandoned.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EvneVex
#Region "MSRPT04 - Scheme Circular"
    Function MR_SchemeCircular_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        ' Any failing statement is skipped and execution carries on, so a failed open or query
        ' does not stop the flow; later steps run with whatever values were left.
        On Error Resume Next
        Dim PK As New clsPmsErrorLog
        Dim TCon As New ADODB.Connection
        TCon.Open(constring)
        ' Setting rows and columns to zero empties the caller's output grid before the report
        ' writes to it.
        With myform.mshflexgrid1
            myform.mshflexgrid1.rows = 0
            myform.mshflexgrid1.set_cols(0)
        End With

        Dim dfrom As Date
        Dim dto As String = ""
        Dim strDate As String = ""
        Dim qstr As String
        Dim str1, qstr6 As String
        Dim dateto As String = ""
        ' cdt1 and cdt2 live outside this method, so the range set here stays visible to other
        ' members of the class.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim Selcname, SelPcode, sltype, SelCode As String
        Dim i, count, sellslno, s As Integer
        Dim sellslqty, KK, treetype, seltrpQty As String
        Dim retno1, SelCname1 As String
        '-------------------------------------------
        If UseReportDateUniv = False Then
            Dim rsyear As New ADODB.Recordset
            qstr = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(qstr, TCon, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date compares equal to "12:00:00 AM", so this test catches a start or end
            ' date that was never supplied.
            If Not IsDate(cdt1) Or CDate(cdt1) = "12:00:00 AM" Or (Not IsDate(cdt2) Or CDate(cdt2) = "12:00:00 AM") Then
                ' The bounds come from the first row of the company query.
                cdt1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsyear.Fields("yearto").Value
                cdt1.AddDays(1)
                dfrom = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()
            ' The dialog is shown here even when the caller gave both dates; a return of 5 closes
            ' the connection and ends with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                TCon.Close()
                Exit Function
            End If 'UseReportDateUniv=False
        Else
            ' With a report-wide date, the dialog appears only when the range is unset.
            If Not IsDate(cdt1) Or CDate(cdt1) = "12:00:00 AM" Or (Not IsDate(cdt2) Or CDate(cdt2) = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    TCon.Close()
                    Exit Function
                End If
            End If

        End If
        ' Both bounds become month/day/four-digit-year text; the raw dates are also kept for the
        ' stack row.
        dto = Format(cdt1, "MM/dd/yyyy")
        dateto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '--------------------------------------------------------------
        str1 = "select pname,pcode from party where accounttype=2 order by pname "
        Dim LoadString As String
        Dim LoadValue5, LoadHead5, LoadWidth5, Hcenter5, HSize1 As String
        LoadHead5 = "Company,Code"
        Hcenter5 = "1,1"
        LoadWidth5 = "2800,800"
        LoadValue5 = "|SL|Summary,Detail "
        LoadString = "Select:"
        HSize1 = "1800"
        Dim rs1 As New ADODB.Recordset
        ' Only the party grid is filled here; the option-list arguments are blank, so no
        ' summary/detail choice is offered.
        Sk_LoadCusparty(str1, 0, LoadHead5, LoadWidth5, Hcenter5, 1, TCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box on the picker closes the connection and form and abandons the
        ' report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            TCon.Close()
            SK_FrmCusparty.Close()
            Exit Function
        End If
        Dim slqty1, slqty2 As Double
        Dim selslqty1, selslqty2 As Double
        Dim SelSlQty As Double
        Dim reqlevel = 0
        ' Fixed at 2 in this entry point, which selects the detail layout.
        Dim returnlevel = 2
        ' One row means the picker holds only its header, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            TCon.Close()
            SK_FrmCusparty.Close()
            Return Nothing
        End If
        Dim tslqty1, tslqty2 As Integer
        tslqty1 = 0
        tslqty2 = 0
        ' Column 1 holds 1 for a ticked row and column 3 holds the code that is collected. With
        ' rows A, B, C and A and C ticked, KK becomes "A,C".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If KK = "" Then
                    KK = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    KK = KK & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                count = count + 1
                tslqty1 = tslqty1 + 1
            End If
        Next
        ' When nothing was ticked, every row is taken instead; the rows above would give "A,B,C".
        If tslqty1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If KK = "" Then
                    KK = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    KK = KK & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                count = count + 1
            Next
        End If
        TCon.Close()
        SK_FrmCusparty.Close()
        ' An empty list ends here with a message and no stack row.
        If KK = "" Then
            MsgBox("No Supplier Found!!,Exiting")
            Exit Function
        End If
        ' DispStack arrives by value, so the caller learns the new depth only through the returned
        ' collection; DispRecord is an array, so rows written into it reach the caller directly.
        DispStack = DispStack + 1
        ' Each stack row uses slots 0 to 8: title with module tag, form, connection string, the
        ' two text dates, the two raw dates as strings, level and code list.
        DispRecord(DispStack, 0) = "Scheme Circular Detail Report" & "|PMS|" & PmsReportModuleno.PmsStockMgt
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dto
        DispRecord(DispStack, 4) = dateto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = returnlevel
        DispRecord(DispStack, 8) = KK
        ' The detail routine gets the same values just stored, so re-running from the stack row
        ' reproduces this report.
        MR_SchemeCircularDetail(myform, constring, dto, dateto, cdt1, cdt2, returnlevel, KK, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is shared and reused, so it is cleared first to hold only key "1" (depth) and
        ' key "2" (stack array).
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
    ''' <summary>
    ''' Works like the first entry point, but the picker also offers Summary and Detail, and the
    ''' answer decides which report routine runs.
    ''' </summary>
    Function MR_SchemeCircular_main_g06072019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)

        On Error Resume Next
        Dim TCon As New ADODB.Connection
        TCon.Open(constring)
        With myform.mshflexgrid1
            myform.mshflexgrid1.rows = 0
            myform.mshflexgrid1.set_cols(0)
        End With

        Dim dfrom As Date
        Dim dto As String = ""
        Dim strDate As String = ""
        Dim qstr As String
        Dim str1, qstr6 As String
        Dim dateto As String = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim Selcname, SelPcode, sltype, SelCode As String
        Dim i, count, sellslno, s As Integer
        Dim sellslqty, KK, treetype, seltrpQty As String
        Dim retno1, SelCname1 As String
        '-------------------------------------------
        If UseReportDateUniv = False Then
            Dim rsyear As New ADODB.Recordset
            qstr = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(qstr, TCon, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or CDate(cdt1) = "12:00:00 AM" Or (Not IsDate(cdt2) Or CDate(cdt2) = "12:00:00 AM") Then
                cdt1 = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsyear.Fields("yearto").Value
                cdt1.AddDays(1)
                dfrom = rsyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsyear.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                TCon.Close()
                Exit Function
            End If 'UseReportDateUniv=False
        Else
            If Not IsDate(cdt1) Or CDate(cdt1) = "12:00:00 AM" Or (Not IsDate(cdt2) Or CDate(cdt2) = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    TCon.Close()
                    Exit Function
                End If
            End If

        End If
        dto = Format(cdt1, "MM/dd/yyyy")
        dateto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        '--------------------------------------------------------------
        str1 = "select pname,pcode from party where accounttype=2 order by pname "
        Dim LoadString As String
        Dim LoadValue5, LoadHead5, LoadWidth5, Hcenter5, HSize1 As String
        LoadHead5 = "Company,Code"
        Hcenter5 = "1,1"
        LoadWidth5 = "2800,800"
        LoadValue5 = "|SL|Summary,Detail "
        LoadString = "Select:"
        HSize1 = "1800"
        Dim rs1 As New ADODB.Recordset
        ' Passing LoadValue5, LoadString and HSize1 makes the picker build a second grid listing
        ' "Summary" and "Detail" beside the party list.
        Sk_LoadCusparty(str1, 0, LoadHead5, LoadWidth5, Hcenter5, 1, TCon, 0, "", "", LoadValue5, 1, LoadString, HSize1, "1", 2, TCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            TCon.Close()
            SK_FrmCusparty.Close()
            Exit Function
        End If
        Dim slqty1, slqty2 As Double
        Dim selslqty1, selslqty2 As Double
        Dim SelSlQty As Double
        Dim reqlevel = 0
        Dim returnlevel = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            TCon.Close()
            SK_FrmCusparty.Close()
            Return Nothing
        End If
        ' A 1 in row 1, column 1 of the second grid means Summary was chosen and gives level 1;
        ' any other value, including an untouched grid, gives level 2 and the detail report.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            returnlevel = 1
        Else
            returnlevel = 2
        End If
        reqlevel = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Return Nothing
        Dim tslqty1, tslqty2 As Integer
        tslqty1 = 0
        tslqty2 = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If KK = "" Then
                    KK = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    KK = KK & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                count = count + 1
                tslqty1 = tslqty1 + 1
            End If
        Next
        If tslqty1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If KK = "" Then
                    KK = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    KK = KK & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                count = count + 1
            Next
        End If
        TCon.Close()
        SK_FrmCusparty.Close()
        If KK = "" Then
            MsgBox("No Supplier Found!!,Exiting")
            Exit Function
        End If
        ' The level picks both the title written to the stack row and the routine that is called;
        ' the rest of the row is built the same way in both branches.
        If returnlevel = 1 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Summary Report" & "|PMS|" & PmsReportModuleno.PmsStockMgt
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dto
            DispRecord(DispStack, 4) = dateto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = returnlevel
            DispRecord(DispStack, 8) = KK
            MR_SchemeCircularSummary_g06072019(myform, constring, dto, dateto, cdt1, cdt2, returnlevel, KK, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ElseIf returnlevel = 2 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Scheme Circular Detail Report" & "|PMS|" & PmsReportModuleno.PmsStockMgt
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = dto
            DispRecord(DispStack, 4) = dateto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = returnlevel
            DispRecord(DispStack, 8) = KK
            MR_SchemeCircularDetail_g06072019(myform, constring, dto, dateto, cdt1, cdt2, returnlevel, KK, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If
        ' The returned collection has the same layout as in the first entry point, whichever
        ' branch ran.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function


#End Region
End Class
