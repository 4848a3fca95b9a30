' Builds a headquarters, level and party wise sale report. It opens an ADODB connection and
' settles the report period in the shared cdt1 and cdt2 fields, from the company's financial year
' or a date dialog. It then shows SK_FrmCusparty so the user can pick the invoice type, the levels
' and the headquarters, and turns the ticks in its grids into an option number and quoted comma
' lists. The choices are pushed onto the display stack, Sk_HQRLevelPartySale_280510 produces the
' report, and the shared retval11 collection returns the stack to the caller.
Option Strict Off
Option Explicit On
Imports ADODB
Imports EvneVex.SK_ModGlobal
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11, holding the new stack depth and record array, or Nothing when the user
    ''' cancels a dialog or a grid has no rows.
    ''' </summary>
    Public Function Sk_HQRLevelPartySale_280510_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Any failing step, such as a failed connection or query, is passed over and the next line
        ' runs.
        On Error Resume Next
        Dim i As Object
        Dim errLog As clsPmsErrorLog
        errLog = New clsPmsErrorLog

        Dim conn As ADODB.Connection, rs As ADODB.Recordset
        Dim yearStart As Date
        Dim fromDate, formTitle, strQuery, hqList, levelSql, levelHeads, levelWidths, hqSql, hqHeads, hqWidths, levelList, selFlag, saleTitle, gridWidth, toDate As String
        Dim hqrOption, selCount, takenCount As Integer

        conn = New ADODB.Connection
        conn.Open(constring)

        ' Empties the target grid and captions so that nothing from an earlier report stays on
        ' screen.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "" : myform.Text = ""

        ' cdt1 and cdt2 are shared fields, and the date dialog and the report read them as well as
        ' this method.
        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the universal report date, the company's financial year is read first to supply
        ' default dates.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            strQuery = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strQuery, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date holding no value formats as "12:00:00 AM", so a date equal to that string
            ' counts as not supplied.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value) : cdt1.AddDays(1)
                yearStart = CDate(rs.Fields("yearfrom").Value) : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return of 5 from the date dialog stops the run, and cdt1 and cdt2 are read again
            ' only after this point.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        fromDate = Format(cdt1, "MM/dd/yyyy")
        toDate = Format(cdt2, "MM/dd/yyyy")

        ' These parameters are ByVal, so the assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2

        ' The pipe-delimited text is the fixed source for the first list on the selection form,
        ' which is shown with saleTitle and gridWidth.
        strQuery = "|SL|SALE,TRANSFEROUT"
        selFlag = "1" : gridWidth = "3000" : '///FOR T CODE

        '////FOR ENABLING CHANGE IN PARTY TYPE LIST

        saleTitle = "SELECT SALE TYPE"
        levelSql = "Select Sname,sno From ProdLevel4 Order By Sname"
        levelHeads = "LEBEL,NO"
        levelWidths = "3000,1000"

        hqSql = "Select districtname,districtno From district Order By districtname"
        hqHeads = "HQtr Name,HQtr No"
        hqWidths = "3000,1000"

        formTitle = "Select Invoice Type / Lebel / HQtr Wise Report"
        ' The arguments come in groups, one for each list: the level query with its heads and
        ' widths, then the headquarters query with its own.
        Call Sk_LoadCusparty(strQuery, 1, saleTitle, gridWidth, selFlag, 1, conn, 0, "", "", levelSql, 0, levelHeads, levelWidths, selFlag, 1, conn, hqSql, 0, hqHeads, hqWidths, selFlag, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, formTitle, "", "", False)


        ' Rows 1 and 2 of column 1 hold the tick flags for the two choices. Both ticked or both
        ' clear gives 3, only row 1 gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            hqrOption = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            hqrOption = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            hqrOption = 2
        End If

        takenCount = 0
        ' A grid with one row holds only its header, so there is nothing to choose and the run
        ' ends.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            conn.Close()
            Exit Function
        Else
            ' Ticked rows have 1 in column 1. Their column 2 text is quoted with inner quotes
            ' doubled, so O'Neil becomes 'O''Neil', and the items are joined by commas, e.g.
            ' 'A','B'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If levelList = "" Then
                        levelList = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") + "'"
                    Else
                        levelList = levelList & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    selCount = selCount + 1 : takenCount = takenCount + 1
                End If
            Next i
        End If
        '///FIND THE NO OF PARY TYPES TAKEN
        If takenCount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If levelList = "" Then
                    levelList = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") + "'"
                Else
                    levelList = levelList & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                selCount = selCount + 1
            Next i
        End If




        takenCount = 0
        ' Builds the headquarters list the same way, and an empty choice again means all rows.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            SK_FrmCusparty.Close()
            conn.Close()
            Exit Function
        Else
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If hqList = "" Then
                        hqList = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    Else
                        hqList = hqList & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    End If
                    selCount = selCount + 1 : takenCount = takenCount + 1
                End If
            Next i
        End If


        '///FIND THE NO OF PARY TYPES TAKEN
        If takenCount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If hqList = "" Then
                    hqList = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                Else
                    hqList = hqList & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                End If
                selCount = selCount + 1
            Next i
        End If


        ' The form is closed only after both grids are read, because the lists come from them.
        SK_FrmCusparty.Close()
        '///ADD RECORDS TO DISPLAYSTACK
        ''ADDING RECORD TO DISPSTACK TO DISPLAY THE LISTING OF REPORTS TAKEN,DATES AND MORE IMPORTANT CRETERIA

        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQtr/LEVEL/PARTY WISE SALE REPORT|PMS|" & 5
        'FROM AND TO DATE
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromDate
        DispRecord(DispStack, 4) = toDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        'HQR OPTION 1,2,3=BOTH
        DispRecord(DispStack, 7) = CStr(hqrOption)
        'LEVELS LIST
        DispRecord(DispStack, 8) = levelList
        'HQTR LIST
        DispRecord(DispStack, 9) = hqList
        ' Runs the report with the settled period, the option and the two quoted lists.
        Call Sk_HQRLevelPartySale_280510(myform, constring, fromDate, toDate, cdt1, cdt2, hqrOption, levelList, hqList, LoginOperator, RptMenuPath, RptLegend, LetterFormat)


        ' retval11 is shared, so it is cleared before key "1" gets the stack depth and key "2"
        ' gets the record array.
        retval11.Clear()

        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        conn.Close()
        Return retval11


    End Function


End Class
