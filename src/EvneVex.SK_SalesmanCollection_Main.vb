' Builds a salesman-wise or tax-plan-wise collection report from a chain of dialogs. It fixes the
' date range from the caller, the company year or a date dialog. A first choice dialog picks the
' report kind, and a second dialog collects the filters. Those choices are folded into
' comma-separated strings and flags, pushed as one new row onto the caller's display stack, and
' passed to SK_SalesmanCollection. The function returns a collection holding the new stack depth
' and the record array, or nothing when the user cancels.
Imports System.Collections.Specialized

Partial Public Class EvneVex
    Public Function SK_SalesmanCollection_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution carries on, so a failed query or a
        ' missing grid cell leaves variables at whatever value they already held rather than
        ' stopping the report.
        On Error Resume Next

        Dim ErrObj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim strSql As String
        Dim GrpDateMin As Date
        ' Every exit path below closes this connection before leaving, whether it is a cancel, an
        ' empty selection or the normal return.
        cn.Open(constring)


        ' The output grid and captions are cleared before any dialog opens, so a cancelled run
        ' leaves the form blank instead of showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text() = ""
        myform.text = ""

        ' cdt1 and cdt2 are not declared in this method; they carry the working range that the
        ' date dialog and the report call read.
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the flag is False, the company year supplies the default range and the date dialog
        ' always opens; in any other case the dialog opens only if a passed date is missing.
        Select Case UseReportDateUniv
            Case False
                rs = New ADODB.Recordset
                strSql = "SELECT yearfrom, yearto,prefix From company"
                rs.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic)

                ' Comparing with the midnight time string catches a date left at its default
                ' value, which is treated the same as no date at all.
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                    ' Only a missing input date is replaced; yearfrom and yearto become the range
                    ' start and end.
                    cdt1 = CDate(rs.Fields("yearfrom").Value)
                    cdt1.AddDays(-1)
                    cdt2 = CDate(rs.Fields("yearto").Value)
                    cdt1.AddDays(1)
                    GrpDateMin = CDate(rs.Fields("yearfrom").Value)
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If

                rs.Close()


                ' A return value of 5 from the date dialog ends the run, and the function returns
                ' Nothing.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Return Nothing
                End If
            Case Else
                If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        cn.Close()
                        Return Nothing

                    End If
                End If
        End Select

        Dim UseFormat As String
        Dim UseFormat1 As String
        ' Both range ends are frozen as month/day/year text here; these strings go to the report
        ' and into the stack record alongside the raw dates.
        UseFormat = Format(cdt1, "MM/dd/yyyy")
        UseFormat1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim slno As Integer
        Dim i As Integer
        Dim ShiftB As String
        Dim bol As Integer

        Dim rptTitles As String
        Dim StrSS As String
        slno = 1
        ' Offers two options, salesman wise and tax plan wise. rptTitles and title are reused as
        ' arguments to every later dialog call.
        StrSS = "|SL|SALESMAN WISE,TAX PLAN WISE"
        rptTitles = "3600"

        Dim tocode As String
        Dim title As String
        title = "1"
        tocode = ""
        Dim UseFormatW As String = "Select SalesMan OR Tax Plan Wise Report"
        Sk_LoadCusparty(StrSS, 1, tocode, rptTitles, title, 2, cn, 0, "", "", "",
                        0, "", "", "", 0, Nothing, "", 0, "", "", "",
                        0, Nothing, "", 0, "", "", "", 0,
                        Nothing, "", 0L, 0L, 0L,
                        0L, 0L, 0L, 0L, False, UseFormatW, "", "", False)

        ' A ticked reject box on the dialog form means the user cancelled, so nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        ' Row 2 is the tax plan option; if it is ticked, slno becomes 2 and selects the tax plan
        ' branch. Otherwise the salesman branch runs.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            slno = 2
        End If
        SK_FrmCusparty.Close()

        Dim taxpln1 As Boolean
        Dim halfyrly1 As Boolean
        Dim yrly1 As Boolean
        Dim SalesmanCode As String
        Dim HQtrName As String
        Dim chequebounce As String
        Dim NetShift As String

        Dim DateWise As String
        Dim DateFrom As String
        Dim SalesTaxDetails As Boolean

        Dim rptHQTRNAME As String
        Dim HQtrtitles As String
        Dim rptAS As String
        Dim titlesas As String
        Dim rptSHIFTB As String
        Dim titlesShiftB As String

        taxpln1 = True
        halfyrly1 = True
        yrly1 = True
        SalesmanCode = ""
        bol = 0
        DateFrom = ""

        ''SALESMAN NAME
        If slno = 1 Then

            ' The UNION adds a BLANK entry with code 0 to the salesman list; the district list
            ' below does the same.
            StrSS = "SELECT DISTINCT party.pname AS Salesman,party.pcode  " &
                    "FROM PARTY WHERE ACCOUNTTYPE=30 " &
                    "ORDER BY PNAME Union SELECT 'BLANK' AS SALESMANE,0 as pcode From party"

            rptTitles = "3600"
            tocode = "SalesMan Name,Code"

            ''HQTR NAME


            HQtrName = "Select DISTRICTNAME,districtno From district ORDER BY DISTRICTNAME Union SELECT 'BLANK' AS DISTRICTNAME,0 as districtno FROM DISTRICT"
            rptHQTRNAME = "3600"
            HQtrtitles = "HQtr Name,Code"


            chequebounce = "|SL|CHEQUE BOUNCE,|SL|CHEQUE RECOVERED," &
                    "|SL|CHEQUE BOUNCE (RETURN)"
            rptAS = "3600"

            ''SHIFT WISE
            ShiftB = "Select ShiftName,FromTime,ToTime From ShiftMaster order by ShiftName"
            rptSHIFTB = "3600"
            titlesShiftB = "SHIFT TIME,FROM TIME"


            UseFormatW = "Select SalesMan / HQtr Wise Report"
            ' The second dialog is loaded with the salesman, district, cheque-status and shift
            ' lists. Its grids are read back once it returns.
            Sk_LoadCusparty(StrSS, 0, tocode, rptTitles, title, 1,
                            cn, 0, "", "&Show Tax && Invoice Details", HQtrName, 0,
                            HQtrtitles, rptHQTRNAME, "1", 1, cn, chequebounce, 1, titlesas,
                            rptAS, "", 1, cn, ShiftB, 0, titlesShiftB,
                            rptSHIFTB, "1", 1, cn, "", 0L, 0L, 0L,
                            0L, 0L, 0L, 0L, False, UseFormatW, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If

            ' A grid with only its header row has nothing to choose from, so the report is
            ' abandoned.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Collects column 3 of each ticked row as a comma-separated list. For example, ticked
            ' rows with values 4 and 9 give "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If NetShift = "" Then
                        NetShift = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else    ''TEMPSHIFT STRING APPENDED WITH COMMA FOR STORING VALUES
                        NetShift &= "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    bol = 1
                End If
            Next
            ''STATUS
            If bol = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If NetShift = "" Then
                        NetShift = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        NetShift &= "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            ' bol is reset so the next grid's ticked-or-fallback test starts fresh.
            bol = 0

            '' DATE WISE
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If DateWise = "" Then
                        DateWise = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else    ''TEMPSHIFT STRING APPENDED WITH COMMA FOR STORING VALUES
                        DateWise &= "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    bol = 1
                End If
            Next
            ''STATUS
            If bol = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If DateWise = "" Then
                        DateWise = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        DateWise &= "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            bol = 0

            If SK_FrmCusparty.Check1.Checked = True Then
                SalesTaxDetails = True
            Else
                SalesTaxDetails = False
            End If

            ' Rows 1 to 3 of the third grid switch off the taxpln1, halfyrly1 and yrly1 flags when
            ' their tick cell is 0; all three start True.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 Then
                taxpln1 = False
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0 Then
                halfyrly1 = False
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 0 Then
                yrly1 = False
            End If
            DateFrom = "Salesman"

        Else
            ''TAX NAME
            StrSS = "Select taxname from taxplan where applicablefor=1 order by taxname"
            rptTitles = "3600"
            tocode = "TAX NAME"
            UseFormatW = "Select Tax Plan Wise Report"
            Sk_LoadCusparty(StrSS, 0, tocode, rptTitles, title, 1,
                            cn, 0, "", "&Show Tax && Invoice Details", "", 0,
                            "", "", "", 0, Nothing, "", 0, "",
                             "", "", 0, Nothing, "", 0, "",
                              "", "", 0, Nothing, "", 0L, 0L, 0L, 0L,
                              0L, 0L, 0L, False, UseFormatW, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If

            If SK_FrmCusparty.Check1.Checked = True Then
                SalesTaxDetails = True
            Else
                SalesTaxDetails = False
            End If

            ' Column 2 values are wrapped in single quotes. For example, ticked rows "A" and "B"
            ' give "'A','B'", with the same all-rows fallback when none are ticked.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If SalesmanCode = "" Then
                        SalesmanCode = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        SalesmanCode &= ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                    bol = 1
                End If
            Next
            ''STATUS
            If bol = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SalesmanCode = "" Then
                        SalesmanCode = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        SalesmanCode &= ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If

            DateFrom = "Tax Plan"
        End If
        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the caller learns the new depth only through the
        ' returned collection.
        DispStack = DispStack + 1
        ' Columns 1 to 14 of the new row hold the form, connection string, dates and every filter.
        ' They can be replayed later in the same order as the report arguments.
        DispRecord(DispStack, 0) = "Scheme Ledger" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = UseFormat
        DispRecord(DispStack, 4) = UseFormat1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = SalesmanCode
        DispRecord(DispStack, 8) = NetShift
        DispRecord(DispStack, 9) = DateWise
        DispRecord(DispStack, 10) = CStr(taxpln1)
        DispRecord(DispStack, 11) = CStr(halfyrly1)
        DispRecord(DispStack, 12) = CStr(yrly1)
        DispRecord(DispStack, 13) = CStr(SalesTaxDetails)
        DispRecord(DispStack, 14) = CStr(slno)

        ' The report itself runs with the assembled filters; slno tells it which branch produced
        ' them.
        SK_SalesmanCollection(myform, constring, UseFormat, UseFormat1, cdt1, cdt2, SalesmanCode,
                    NetShift, DateWise, taxpln1, halfyrly1, yrly1, SalesTaxDetails, slno, LoginOperator)
        ' retval11 is cleared before use, so earlier results do not carry over. Key "1" holds the
        ' stack depth and key "2" holds the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function
End Class
