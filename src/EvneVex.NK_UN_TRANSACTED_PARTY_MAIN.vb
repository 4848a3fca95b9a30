' Part of the EvneVex class that turns a case size and a quantity into a "cases-loose" text, and
' sets up and starts the un-transacted party report. The report entry point opens one ADO
' connection and settles the report dates, using the company's financial year when no dates were
' given. It then shows the SK_FrmCusparty selection dialog and reads its three grids into an item
' type and two comma-separated code lists. It records the run in the caller's DispRecord stack,
' passes everything to NK_UN_TRANSACTED_PARTY, and closes the connection on every exit path.
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns its result as text in every branch. ReturnType 0 gives "cases-loose", 1 gives whole
    ''' cases only, and 2 gives the loose remainder only.
    ''' </summary>
    Function CaseConv_g170318(ByVal noofcase As Double, ByVal qty As Double, Optional ByVal ReturnType As Integer = 0)
        On Error Resume Next
        Dim sStr As String = ""
        Dim lngCase As Integer = 0
        ' Assigning the Double to an Integer rounds to the nearest whole number, so a case size of
        ' 12.6 becomes 13 and one of 0.4 becomes 0.
        lngCase = noofcase

        ' The quantity is stored in the return value first so the tests below work on it as a
        ' number; every branch then replaces it with a string.
        CaseConv_g170318 = qty

        'Bug 0005988: Physical Position Register-Balance Qty & Breakup Qty value in masterfile Not Matching with Current Inventory Position Report
        'extented floating operation
        If CaseConv_g170318 <> 0 And lngCase > 0 Then
            If ReturnType = 0 Then
                ' Str puts a leading space before positive numbers and LTrim removes it. For qty
                ' 25 and case size 12, Fix(25/12) = 2.
                sStr = LTrim(Str(Fix(CaseConv_g170318 / lngCase)))
                ' For qty 25 and case size 12, 25 Mod 12 = 1, giving "2-1"; qty 24 gives "2-0".
                ' Fix drops fractions, so qty 25.5 also gives "2-1".
                If Fix(CaseConv_g170318 Mod lngCase) <> 0 Then
                    sStr = sStr & "-" & LTrim(Str(Fix(CaseConv_g170318 Mod lngCase)))
                Else
                    sStr = sStr & "-0"
                End If
            ElseIf ReturnType = 1 Then
                sStr = LTrim(Str(Fix(CaseConv_g170318 / lngCase)))
            ElseIf ReturnType = 2 Then
                ' When the remainder is zero, sStr stays empty, so ReturnType 2 returns "" rather
                ' than "0".
                If Fix(CaseConv_g170318 Mod lngCase) <> 0 Then
                    sStr = LTrim(Str(Fix(CaseConv_g170318 Mod lngCase)))
                End If
            End If
            ' A ReturnType other than 0, 1 or 2 leaves sStr empty, so the result is "".
            CaseConv_g170318 = sStr
        Else
            CaseConv_g170318 = "0"

        End If

    End Function

    ''' <summary>
    ''' Collects the report's dates and selections, records the run in DispRecord, then hands off to
    ''' NK_UN_TRANSACTED_PARTY.
    ''' </summary>
    Function NK_UN_TRANSACTED_PARTY_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                        ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                         Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution carries on with the next one, including a
        ' failed connection open or query.
        On Error Resume Next
        'validating for system and user date user date is only for this report

        Dim RowCount As Object

        Dim clsClsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection serves the company query and the dialog. Each early exit closes it
        ' only when State is 1 (open).
        cn.Open(constring, "", "", -1)

        Dim rec As ADODB.Recordset

        Dim Fromdate As String
        Dim todate As String, tempstr As String
        Dim HeaderString As String
        Dim BlankString As String, HeaderAlign As String
        Dim HeaderWidth As String
        Dim HeaderString4 As String
        Dim BlankString4 As String
        Dim HeaderAlign4 As String
        Dim HeaderWidth4 As String
        Dim DispDate As String
        Dim TypeOfItem As Integer
        Dim strPartyCode As String
        Dim strBrandCode As String
        Dim ParameterWise As Integer
        Dim CountRows As Integer
        Dim Headers As String
        Dim HeaderString1 As String
        Dim HeaderString2 As String
        Dim strSuppType As String

        Dim FinYearFrom As Date

        ' Clears the target form's grid and captions before the dialog, so output from an earlier
        ' run is not left on screen.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""


        myform.Text = ""

        ' cdt1 and cdt2 are not declared in this method; the date checks and formatting below read
        ' these rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            rec = New ADODB.Recordset

            tempstr = "SELECT yearfrom, yearto,prefix From company"

            rec.Open(tempstr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing a Date to "12:00:00 AM" matches an unset Date value. Either date missing
            ' or unset switches both to the company's yearfrom/yearto. FinYearFrom is set only
            ' here, otherwise it stays unset when passed on.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rec.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rec.Fields("yearto").Value
                cdt1.AddDays(1)
                FinYearFrom = rec.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rec.Close()
            'call function for new date selection

            If Sk_CallDateDialog(constring, 0) = 5 Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If

        Else
            ' With the shared report dates, the dialog is shown only when one of them is missing
            ' or unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If cn.State = 1 Then cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Dates become month/day/year strings for the report call and for the stored record.
        Fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        'this parameter is used in next dialog
        'Bug ID:0010120
        strSuppType = "|SL|SALE, TRANSFEROUT"

        Headers = "SELECT "
        HeaderString1 = "1,1"
        HeaderString2 = "2500,1000"

        '*********************************************************************

        HeaderString = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 ORDER BY pname"
        BlankString = "COMPANY NAME,PCODE"
        HeaderAlign = "1,1"
        HeaderWidth = "3000,1000"

        HeaderString4 = "SELECT district.districtname,district.districtno FROM district ORDER BY district.districtname"
        BlankString4 = "DISTRICT NAME,DISTIRCT NO"
        HeaderAlign4 = "1,1"
        HeaderWidth4 = "3000,1000"

        DispDate = "Select Invoice Type / Company Wise Report "


        ' Shows the selection dialog with the party list (account type 2, by name) and the
        ' district list. Its form's check boxes and grids are read back below.
        Sk_LoadCusparty( _
                    strSuppType, _
                    1, _
                    Headers, HeaderString2, HeaderString1, _
                    1, cn, 0, "", _
                    "SHOW LAST INVOICE AND BALANCE OF EACH PARTY", _
                    HeaderString, 0, BlankString, HeaderWidth, HeaderAlign, _
                    1, cn, _
                    HeaderString4, 0, BlankString4, HeaderWidth4, HeaderAlign4, _
                    1, cn, _
                    "", _
                    0, _
                    "", _
                    "", _
                    "", _
                    0, _
                    Nothing, _
                    "", _
                    0, _
                    0, _
                    0, _
                    0, _
                    0, _
                    0, _
                    0, _
                    False, DispDate, "", "", False)

        ' When cbCheckReject is ticked, no selection is read and no report runs; only the final
        ' close happens.
        If SK_FrmCusparty.cbCheckReject.Checked Then 'It shoud automatically select for all company
        Else

            ' Column 1 of rows 1 and 2 holds the tick flags. Both ticked or both clear gives 3,
            ' only row 1 gives 1, and only row 2 gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                TypeOfItem = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                TypeOfItem = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                TypeOfItem = 2
            End If

            Dim ctgrid2 As Integer
            Dim ctgrid3 As Integer

            ctgrid2 = 0
            ' A grid holding only its header row offers nothing to choose, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If
            ' A 1 in column 1 marks a ticked row, and column 3 holds its code. Ticking codes 101
            ' and 105 yields "101,105".
            For RowCount = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(RowCount, 1) = 1 Then
                    If strPartyCode = "" Then
                        strPartyCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(RowCount, 3)
                    Else
                        strPartyCode = strPartyCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(RowCount, 3)
                    End If

                    CountRows = CountRows + 1
                    ctgrid2 = ctgrid2 + 1

                End If
            Next

            ' When no row is ticked, every row's code is used, so an empty selection means all.
            If ctgrid2 = 0 Then
                For RowCount = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If strPartyCode = "" Then
                        strPartyCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(RowCount, 3)
                    Else
                        strPartyCode = strPartyCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(RowCount, 3)
                    End If

                    CountRows = CountRows + 1
                Next

            End If

            ' Still empty here only if every code cell in the grid was blank.
            If strPartyCode = "" Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If

            'check if company has been selected
            ctgrid3 = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If
            ' Same rule as above for the third grid, building strBrandCode.
            For RowCount = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(RowCount, 1) = 1 Then
                    If strBrandCode = "" Then
                        strBrandCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(RowCount, 3)
                    Else
                        strBrandCode = strBrandCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(RowCount, 3)
                    End If

                    CountRows = CountRows + 1
                    ctgrid3 = ctgrid3 + 1
                End If
            Next
            If ctgrid3 = 0 Then
                For RowCount = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If strBrandCode = "" Then
                        strBrandCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(RowCount, 3)
                    Else
                        strBrandCode = strBrandCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(RowCount, 3)
                    End If

                    CountRows = CountRows + 1
                Next
            End If

            If SK_FrmCusparty.Check1.Checked = True Then
                ParameterWise = 1
            Else
                ParameterWise = 0
            End If


            ' Both lists must be non-empty before anything is recorded or run.
            If strPartyCode = "" Or strBrandCode = "" Then
                If cn.State = 1 Then cn.Close()
                Exit Function
            End If

            ' DispStack is passed ByVal, so this increment changes only the local copy; the new
            ' index goes back through retval11. DispRecord is an array, so writes to it reach the
            ' caller's array. Slot 7 is not written here.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "MOST FAST MOVING REPORT|PMS|" & 5 '- for MTD report & next no is for MAD report
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 8) = CStr(TypeOfItem)
            DispRecord(DispStack, 9) = CStr(ParameterWise)
            DispRecord(DispStack, 10) = strPartyCode
            DispRecord(DispStack, 11) = strBrandCode


            ' FinYearFrom is still an unset Date unless the company-year fallback ran.
            Call NK_UN_TRANSACTED_PARTY(myform, constring, Fromdate, todate, cdt1, cdt2, TypeOfItem, _
            ParameterWise, strPartyCode, strBrandCode, FinYearFrom, LoginOperator, RptMenuPath, _
            RptLegend, LetterFormat)

            ' Passes the new stack index and the updated record array to retval11.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            cn.Close()

        End If
        ' Covers the cbCheckReject path and any connection the inner Close left open; the State
        ' test avoids a second Close.
        If cn.State = 1 Then cn.Close()

    End Function

End Class
