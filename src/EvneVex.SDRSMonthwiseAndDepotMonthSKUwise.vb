' Two entry routines each open an ADODB connection, settle a report date range, show the shared
' selection form through Sk_LoadCusparty, and turn that form's grid ticks into flags and a
' comma-separated code list. The date range lives in the shared cdt1 and cdt2 variables. It comes
' from the parameters, from the company year range, or from whatever Sk_CallDateDialog leaves
' there. Each routine stores its settings as a new DispRecord row at DispStack + 1 and then calls
' its report routine with the same values. Each returns the class-level retval11 collection, or
' Nothing when the dialog returns 5 or the form is rejected.
Option Strict Off
Option Explicit On

Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class EvneVex

    ''' <summary>
    ''' Prepares the month-wise report for a chosen list of MSR codes, or of party codes with
    ''' account type 30 when the msr table is empty, and then runs nk_SD_RS_MONTHWISE_SRRSVOL.
    ''' </summary>
    Function nk_SD_RS_MONTHWISE_SRRSVOL_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A runtime error skips the failing statement and execution carries on, so this routine
        ' never reaches a handler.
        On Error Resume Next
        Dim BrivatiaLogObj As New clsPmsErrorLog
        Dim ConobjIM As New ADODB.Connection
        ConobjIM.Open(constring)
        ' Empties the caller's grid and captions before any prompt, so a cancelled run leaves a
        ' blank form rather than the last report.
        myform.mshflexgrid1.rows = 0
        Call myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        ' The shared cdt1 and cdt2 may be replaced below by the company year or by the date
        ' dialog. They, not cddt1 and cddt2, are the range used from here on.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim returntype As String
        Dim tdate1 As Date
        Dim tdate2 As Date
        Dim SaleType As String
        Dim SaleTypeGp As String
        Dim SaleTypeKey As String
        Dim PartyGp As String
        Dim PartyKey As String
        Dim ReportTitle As String
        Dim ReportTitle1 As String
        Dim ReportCaption As String
        Dim includeST As Integer
        Dim InvDate As Date
        Dim Frec As Integer
        Dim Querystr As String
        Dim PlaceSubTot As Integer
        Dim NoOfCustGp As Integer
        Dim i As Object
        Dim rs3 As New ADODB.Recordset

        ' Without the universal report date, an unset range falls back to the company's financial
        ' year, and the date dialog is then always shown.
        If UseReportDateUniv = False Then
            Querystr = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(Querystr, ConobjIM, ADODB.CursorTypeEnum.adOpenStatic, , ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date parameter left at its default equals midnight with no date part, so this test
            ' catches a range that was never supplied.
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs3.Fields("yearto").Value
                cdt1.AddDays(1)
                ' InvDate is set only on this fallback path. Otherwise it keeps the Date default
                ' and is stored and passed on that way.
                InvDate = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs3.Close()

            ' Runs even when valid dates were passed in, so the user can still change the range. A
            ' result of 5 ends the routine with Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ConobjIM.Close()
                Return Nothing
            End If
        Else
            'if in case either cdt1 or cdt2 is blank then by selecting datachange letter....
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ConobjIM.Close()
                    Return Nothing
                End If
            End If
        End If

        ' ReportTitle carries the start and returntype the end as MM/dd/yyyy text. Both are passed
        ' on and stored alongside the Date values.
        ReportTitle = Format(cdt1, "MM/dd/yyyy")
        returntype = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        'At this point we should have valid cdt1 and cdt2!

        'Initialise the group and key variables

        Querystr = "|SL| SALE,TRANSFEROUT,|SL|INCLUDE CREDIT"


        SaleTypeGp = "1"
        SaleTypeKey = "3000"
        SaleType = "SELECT SALE TYPE"


        Dim LoadMSR As String
        LoadMSR = "select msrname,msrno from msr order by msrname"
        rs3 = Nothing
        rs3 = New ADODB.Recordset
        rs3.Open(LoadMSR, ConobjIM, ADODB.CursorTypeEnum.adOpenStatic, , ADODB.LockTypeEnum.adLockUnspecified)
        ' The recordset is opened only to count rows. When msr has rows, that count becomes
        ' NoOfCustGp. Otherwise the list query switches to parties and NoOfCustGp stays 0.
        If rs3.RecordCount > 0 Then
            NoOfCustGp = rs3.RecordCount
        Else
            LoadMSR = "SELECT party.pname, party.pcode FROM party WHERE party.accounttype=30 ORDER BY pname"
        End If

        ' Only the query text in LoadMSR is handed to the selection form, so the count recordset
        ' is closed here.
        If Not IsNothing(rs3) Then
            If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then rs3.Close()
            rs3 = Nothing
        End If

        PartyGp = "1,1"
        PartyKey = "3000,1000"

        ReportTitle1 = "SELECT MSR NAME,NO"
        ReportCaption = "Select Invoice Type / MSR Wise Report"

        'retrieve info from Cusparty form
        Call Sk_LoadCusparty(Querystr, 1, SaleType, SaleTypeKey, SaleTypeGp, 1, ConobjIM, 0, "", "VALUE ON NET AMT", LoadMSR, 0, ReportTitle1, PartyKey, PartyGp, 1, ConobjIM, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportCaption, "", "", False)
        ' A reject on the selection form ends the routine with Nothing, and the grids below are
        ' not read.
        If SK_FrmCusparty.cbCheckReject.Checked Then ConobjIM.Close() : Exit Function
        ' And binds tighter than Or, so this reads as (row 1 = 1 And row 2 = 1) Or (row 1 = 0 And
        ' row 2 = 0). For example, row 1 = 1 and row 2 = 0 give includeST = 1, and both ticked or
        ' both clear give 3.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            includeST = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            includeST = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            includeST = 2
        End If
        ' Row 3 of the first grid switches subtotals on (1) or off (0).
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            PlaceSubTot = 1
        Else
            PlaceSubTot = 0
        End If

        Dim SD1 As Integer
        Dim SkuCode As String
        Dim PIt As Integer
        Dim itr As Integer
        Dim NarrInt As Integer
        Dim NoOfCustHrcy As Integer
        SD1 = 0


        ' A grid with only its header row offers nothing to choose, so the routine exits.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then ConobjIM.Close() : Exit Function
        ' Column 1 holds the tick and column 3 the code. For example, ticked rows with codes 12
        ' and 40 yield "12,40".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If SkuCode = "" Then
                    SkuCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    SkuCode = SkuCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                PIt = PIt + 1
                SD1 = SD1 + 1
            End If
        Next i
        ' When no row is ticked, every listed code is taken, so an empty selection means all.
        If SD1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SkuCode = "" Then
                    SkuCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    SkuCode = SkuCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                PIt = PIt + 1
            Next i
        End If

        If SK_FrmCusparty.Check1.Checked Then
            NarrInt = 1
        Else
            NarrInt = 0
        End If
        ' The form is closed only after every grid and checkbox value has been read from it.
        Call SK_FrmCusparty.Close()
        ' DispStack is a local copy, so the new depth reaches the caller only through retval11.
        ' The writes into DispRecord go into the caller's array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SD-RS Mnthwise SR RS Vol Report" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = ReportTitle
        DispRecord(DispStack, 4) = returntype
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(includeST)
        DispRecord(DispStack, 8) = SkuCode
        DispRecord(DispStack, 9) = CStr(PlaceSubTot)
        DispRecord(DispStack, 10) = CStr(InvDate)
        DispRecord(DispStack, 11) = CStr(NoOfCustGp)
        DispRecord(DispStack, 12) = CStr(NarrInt)


        ' The last argument is passed as 0, not letterformat.
        Call nk_SD_RS_MONTHWISE_SRRSVOL(myform, constring, ReportTitle, returntype, cdt1, cdt2, includeST, SkuCode, PlaceSubTot, InvDate, NoOfCustGp, NarrInt, LoginOperator, RptMenuPath, RptLegend, 0)

        ' retval11 is shared and is cleared on every call, so it holds only the latest result.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ConobjIM.Close()
        Return retval11
    End Function

    ''' <summary>
    ''' Follows the same steps as the routine above, but offers a product list drawn from invoices
    ''' in the range and runs NK_SDRS_DepotMnthSKUwseValVol.
    ''' </summary>
    Function NK_SDRS_DepotMnthSKUwseValVol_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error jumps to ErrHandler, which closes the connection and returns Nothing.
        On Error GoTo ErrHandler
        Dim BrivatiaLogObj As New clsPmsErrorLog
        Dim ConobjIM As New ADODB.Connection
        ConobjIM.Open(constring)
        myform.mshflexgrid1.rows = 0
        Call myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim returntype As String
        Dim tdate1 As Date
        Dim tdate2 As Date
        Dim SaleType As String
        Dim SaleTypeGp As String
        Dim SaleTypeKey As String
        Dim PartyGp As String
        Dim PartyKey As String
        Dim ReportTitle As String
        Dim ReportTitle1 As String
        Dim ReportCaption As String
        Dim includeST As Integer
        Dim InvDate As Date
        Dim Frec As Integer
        Dim Querystr As String
        Dim PlaceSubTot As Integer
        Dim NoOfCustGp As Integer
        Dim i As Object
        Dim rs3 As New ADODB.Recordset

        ' Date handling matches the month-wise routine: company year fallback plus a forced
        ' dialog, or the dialog only for a missing date.
        If UseReportDateUniv = False Then
            Querystr = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(Querystr, ConobjIM, ADODB.CursorTypeEnum.adOpenStatic, , ADODB.LockTypeEnum.adLockUnspecified)
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs3.Fields("yearto").Value
                cdt1.AddDays(1)
                InvDate = rs3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs3.Close()

            If Sk_CallDateDialog(constring, 0) = 5 Then
                ConobjIM.Close()
                Return Nothing
            End If
        Else
            'if in case either cdt1 or cdt2 is blank then by selecting datachange letter....
            If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ConobjIM.Close()
                    Return Nothing
                End If
            End If
        End If

        ReportTitle = Format(cdt1, "MM/dd/yyyy")
        returntype = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        'At this point we should have valid cdt1 and cdt2!

        'Initialise the group and key variables

        Querystr = "|SL| SALE,TRANSFEROUT,|SL|INCLUDE CREDIT"


        SaleTypeGp = "1"
        SaleTypeKey = "3000"
        SaleType = "SELECT SALE TYPE"

        Dim LoadSKU As String
        ' The # delimiters are Jet date literals, read in month/day/year order, which matches the
        ' MM/dd/yyyy text built above. The WHERE test on the joined invoice date drops products
        ' with no matching invoice, and UNION merges the sale and transfer lists without
        ' duplicates.
        LoadSKU = "SELECT DISTINCT product.pname,product.pno1 FROM ((product LEFT JOIN saledetail ON saledetail.pno1=product.pno1)LEFT JOIN sale ON SALE.invno=saledetail.invno) WHERE SALE.INVDATE between # " & ReportTitle & "# and # " & returntype & "#   UNION SELECT DISTINCT product.pname,product.pno1 FROM ((product LEFT JOIN saledetail ON saledetail.pno1=product.pno1)LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=saledetail.invno) WHERE TRANSFEROUT.INVDATE between # " & ReportTitle & "# and # " & returntype & "# ORDER BY PRODUCT.PNAME"

        PartyGp = "1,1"
        PartyKey = "3000,1000"


        ReportTitle1 = "SELECT PRODUCT NAME,NO"
        ReportCaption = "Select Invoice Type Product Wise Report"

        'retrieve info from Cusparty form
        Call Sk_LoadCusparty(Querystr, 1, SaleType, SaleTypeKey, SaleTypeGp, 1, ConobjIM, 0, "", "VALUE ON NET AMT", LoadSKU, 0, ReportTitle1, PartyKey, PartyGp, 1, ConobjIM, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportCaption, "", "", False)

        ' This routine does not close SK_FrmCusparty on any path.
        If SK_FrmCusparty.cbCheckReject.Checked Then ConobjIM.Close() : Exit Function
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            includeST = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            includeST = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            includeST = 2
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            PlaceSubTot = 1
        Else
            PlaceSubTot = 0
        End If

        Dim SD1 As Integer
        Dim SkuCode As String
        Dim PIt As Integer
        Dim itr As Integer
        Dim NarrInt As Integer
        Dim NoOfCustHrcy As Integer
        SD1 = 0

        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then ConobjIM.Close() : Exit Function
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If SkuCode = "" Then
                    SkuCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    SkuCode = SkuCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                PIt = PIt + 1
                SD1 = SD1 + 1
            End If
        Next i
        If SD1 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SkuCode = "" Then
                    SkuCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                Else
                    SkuCode = SkuCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                End If
                PIt = PIt + 1
            Next i
        End If

        ' Extra guard: when the collected codes are all blank (column 3 empty), there is nothing
        ' to report and the routine exits.
        If SkuCode = "" Then ConobjIM.Close() : Exit Function

        If SK_FrmCusparty.Check1.Checked Then
            NarrInt = 1
        Else
            NarrInt = 0
        End If

        ' This row uses a different layout from the month-wise one. The Date values are at 3–4 and
        ' the formatted text at 5–6, while PlaceSubTot, InvDate and NarrInt are not stored.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SD-RS MONTH SR Wise Val Report" & "|PMS|" & CStr(3)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = ReportTitle
        DispRecord(DispStack, 6) = returntype
        DispRecord(DispStack, 7) = CStr(includeST)
        DispRecord(DispStack, 8) = SkuCode

        ' Unlike the month-wise routine, letterformat is passed through to the report.
        Call NK_SDRS_DepotMnthSKUwseValVol(myform, constring, ReportTitle, returntype, cdt1, cdt2, includeST, SkuCode, PlaceSubTot, InvDate, NarrInt, LoginOperator, RptMenuPath, RptLegend, letterformat)

        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ConobjIM.Close()
        Return retval11
' Reached only on a runtime error. The connection is closed only if it got as far as opening.
ErrHandler:
        If ConobjIM.State = ADODB.ObjectStateEnum.adStateOpen Then ConobjIM.Close()
        Return Nothing
    End Function

End Class
