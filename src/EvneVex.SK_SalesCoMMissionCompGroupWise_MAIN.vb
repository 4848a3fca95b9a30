' Collects every choice for a company-wise or group-wise sales commission report and hands them to
' one of two report builders. Each choice comes from a Sk_LoadCusparty call, whose answers are
' read from the SK_FrmCusparty grids right after it returns, so the pickers must run in order:
' years, report period, report options, people and groups, then bills. If the user ticks
' earlier-year databases listed in temp333, a connection to each is opened into conn_arr, with its
' year bounds in dt1_arr and dt2_arr. The name and bill lists from all of those databases are then
' merged into temp, temp1, tempptr and temp3 of the current database, and the pickers read the
' merged lists. The final selections become comma-separated lists for SQL IN clauses and are
' stored in DispRecord at the next stack slot. The stack depth and the record array are then
' returned through retval11.
Partial Public Class EvneVex

    ''' <summary>
    ''' This method gathers every choice for the sales commission report: the years, period, invoice
    ''' type, grouping, commission kind, people, groups and bills. It then hands them to the report
    ''' builder. An exit at any cancel point or empty list leaves Nothing as the return value.
    ''' </summary>
    Function SK_SalesCoMMissionCompGroupWise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any failing statement is passed over and execution continues with the next line. A
        ' failed Open leaves its recordset without rows, and the EOF checks below then skip it.
        On Error Resume Next
        ' T is reused as the counter of every loop below, over grid rows and over conn_arr slots
        ' alike. No loop may rely on the value an earlier loop left in it.
        Dim T As Object
        ' RefbyValue holds the InReportUseRefbyForCompany flag of the database being checked.
        ' RefbyUpdated becomes 1 when existing Ref By values let the flag be set without asking.
        ' Both are reset for each database, and together they decide whether the Confirm prompt is
        ' shown.
        Dim RefbyValue As Object
        Dim RefbyUpdated As Object
        ' MsgText holds the text of each message box and MsgResult its answer. MsgResult is reset
        ' to 0 before the Confirm prompt, so only an explicit answer of 1 leads to the Ref By
        ' update.
        Dim MsgText As Object
        Dim MsgResult As Object
        ' These date parts, with FromDt and ToDt, rebuild the report period from cdt1 and cdt2
        ' inside each per-database loop. Each pass then formats the same MM/dd/yyyy strings again.
        Dim FromMonth As Object
        Dim FromDay As Object
        Dim FromYear As Object
        Dim ToMonth As Object
        Dim ToDay As Object
        Dim ToYear As Object
        Dim FromDt As Object
        Dim ToDt As Object
        ' YearLabel is formatted per database from its own dt1_arr and dt2_arr entries as "MMM
        ' yy-MMM yy". For example, bounds of 1 April 2022 and 31 March 2023 give "Apr 22-Mar 23"
        ' under an English culture.
        Dim YearLabel As Object
        Dim obj As New clsPmsErrorLog
        ' conn stays open on the current database for the whole run and carries all temp-table
        ' work and every picker query. Every early exit hands it, together with conn_arr, to
        ' SK_CloseMultiYearConns, and a full run closes it at the end.
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' The calling form's grid and captions are emptied before any picker opens, so a run that
        ' is cancelled part-way leaves them blank.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""

        ' The numbered STR strings are reused for unrelated purposes as the run goes on: picker
        ' captions, fixed option lists, SQL fragments and selected-value lists. Each one's meaning
        ' depends on the step. For example, STR121 is first a picker title and later a
        ' date-bounded query, and STR4 starts as a column width and ends as the TDS percentage.
        Dim STR122, STR121, STR9, STR3, STR4, STR5, STR1, cldconstr As String
        Dim STR7, STR8, cmbx, STR, STR0 As String
        Dim STR211, STR2, STR121_output, STR121_input As String
        Dim STR212, STR6, STR13, STR15, STR16, STR17 As String
        Dim STR10, STR11, STR12, STR23, STR24, STR25, STR26, STR123, STR124, STRI As String
        Dim cmbx1, cmbx2 As String
        ' Both flags start False, so the single-database path is the default. chkmultiyear can
        ' only become True from rows in temp333, and chkreject only from ticks in the year picker.
        Dim chkreject As Boolean = False
        Dim chkmultiyear As Boolean = False
        ' These two flags get their starting value of False just before the steps that use them.
        ' chkprt1 is set at the option picker and chkprt just before the Ref By set-up.
        Dim chkprt As Boolean
        Dim chkprt1 As Boolean
        ' RecCount counts every name, group and bill added across all pickers. RecCount1 is reset
        ' before each grid and counts only that grid's ticked rows; when it stays 0, all rows are
        ' taken. RecCount_1 carries the on-sale or on-collection choice, and the Mfg_ integers
        ' carry the invoice type, the grouping and the salesman source.
        Dim RecCount_1, RecCount, Mfg_Cc, Mfg_Batch, Mfg_Loc As Integer
        ' RecCount7 is the number of ticked years, which sets the upper bound of the three
        ' parallel arrays. RecCount2 is the next free slot while they are filled.
        Dim RecCount2, RecCount1, RecCount7 As Integer
        ' Comm1 is the commission percentage typed in the report-options picker. It is passed to
        ' the builder as a number and stored in DispRecord as text.
        Dim Comm1 As Double
        ' Y is passed as the records-affected argument of conn.Execute in the Ref By updates.
        Dim Y As Long
        ' These recordsets are reused throughout. Before each query the code assigns Nothing and
        ' then a new Recordset, so each statement opens on a fresh object.
        Dim Print1 As ADODB.Recordset
        Dim Print2 As ADODB.Recordset
        Dim Rpt As ADODB.Recordset
        ' conn_arr, dt1_arr and dt2_arr are kept parallel: slot i of each describes the same
        ' database, giving its connection, year start and year end. Every branch below sizes all
        ' three with the same upper bound.
        Dim conn_arr() As ADODB.Connection
        Dim dt1_arr() As Date
        Dim dt2_arr() As Date
        ' strcompr is the grouping caption passed to the builder. StrColstrp is the commission
        ' kind, and it chooses which name and bill queries are built.
        Dim strcompr, strgrpr, StrColstrp As String

        ' temp333 is read right after this call. Any rows in it switch on multi-year mode.
        preMultiYear(constring, D_pwd, WArea1)

        ' The same five columns are read again as the row source of the year picker below.
        STR212 = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
        Dim chk_data As New ADODB.Recordset
        chk_data = Nothing
        chk_data = New ADODB.Recordset
        ' A static cursor is used so that RecordCount gives a real row count rather than -1.
        chk_data.Open(STR212, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Multi-year mode needs at least one row in temp333. An empty table keeps the report on
        ' the current database alone.
        If Not chk_data.EOF Then
            ' The EOF test and the RecordCount test both have to pass. A recordset that failed to
            ' open, or that holds no rows, leaves multi-year mode off.
            If chk_data.RecordCount > 0 Then
                chkmultiyear = True
            Else
                chkmultiyear = False
            End If
        Else
            chkmultiyear = False
        End If
        chk_data = New ADODB.Recordset
        chk_data = Nothing
        chk_data = New ADODB.Recordset

        ' These year bounds of the current database fill slot 0 of dt1_arr/dt2_arr in every path
        ' below.
        chk_data.Open("Select * From Company", conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Only the first Company row is read. Its year bounds are kept as dd/MM/yyyy text until
        ' they are stored in slot 0 of the date arrays.
        STR121_output = Format(chk_data.Fields("yearfrom").Value, "dd/MM/yyyy")
        STR121_input = Format(chk_data.Fields("yearto").Value, "dd/MM/yyyy")

        ' State 1 means the recordset is open. Close is called only in that state, because closing
        ' a recordset that is not open raises an error.
        If Not IsNothing(chk_data) Then
            If chk_data.State = 1 Then chk_data.Close()
            chk_data = Nothing
        End If

        If chkmultiyear = True Then
            ' The five captions line up with grid columns 2 to 6, and column 1 is the tick column.
            ' That is why the loop below reads the year bounds from columns 3 and 4 and the
            ' connection string from column 6.
            STR7 = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
            STR8 = "3000,1500,1500,1,1"
            strgrpr = "1,1,1,1,1"
            STR211 = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
            STR = "Select Invoice Type Report"
            ' The year list is read from temp333 over conn, the current database.
            Sk_LoadCusparty(STR211, 0, STR7, STR8, strgrpr, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, STR, "", "", False)

            ' A cancelled year picker ends the run before any connection in conn_arr is opened.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If

            ' Rows = 1 means the grid holds only its header row, so there is nothing to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If

            ' With at least one listed year, the ticked rows decide how many extra databases are
            ' opened.
            If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
                ' conn_arr has not been sized yet on this path, so the Not IsNothing test lets the
                ' close loop be skipped.
                If Not IsDBNull(conn_arr) And Not IsNothing(conn_arr) Then
                    For T = LBound(conn_arr) To UBound(conn_arr)
                        conn_arr(T).Close()
                    Next
                End If

                ' chkreject becomes True only when at least one other year is ticked here. From
                ' here on it selects the multi-database path: names and bills are gathered from
                ' every entry of conn_arr, and MR_SalesCoMMissionCompGroupWise builds the report.
                For T = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' Val turns the tick column's "1" into 1 and blank text into 0, so only ticked
                    ' rows are counted.
                    If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 1)) > 0 Then
                        RecCount7 = RecCount7 + 1
                        chkreject = True
                    End If
                Next

                ' ReDim takes the upper bound, so there are RecCount7 + 1 slots. Slot 0 is the
                ' current database and slots 1..RecCount7 are the ticked years. For example, two
                ' ticked years give indices 0, 1 and 2.
                ReDim conn_arr(RecCount7)
                ReDim dt1_arr(RecCount7)
                ReDim dt2_arr(RecCount7)

                ' Slot 0 is always the current database, whatever was ticked.
                conn_arr(0) = New ADODB.Connection
                ' Slot 0 gets its own connection on constring, separate from conn, so the builder
                ' can treat every slot of conn_arr alike.
                conn_arr(0).Open(constring)
                dt1_arr(0) = STR121_output
                dt2_arr(0) = STR121_input

                ' Filling starts at 1 because slot 0 is already taken.
                RecCount2 = 1

                ' This pass must tick-test rows exactly as the counting loop above does. Otherwise
                ' RecCount2 and the slots sized from RecCount7 fall out of step. Column 6 holds
                ' the connection string and columns 3 and 4 hold the year bounds.
                For T = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 1)) > 0 Then
                        cldconstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 6)
                        conn_arr(RecCount2) = New ADODB.Connection
                        ' If a connection string fails to open, On Error Resume Next passes over
                        ' the failure. That slot's later queries then return no rows, and it adds
                        ' nothing to the merged lists.
                        conn_arr(RecCount2).Open(cldconstr)
                        ' The grid text is assigned straight into the Date arrays, so the
                        ' year-bound columns must hold text that converts to a date.
                        dt1_arr(RecCount2) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                        dt2_arr(RecCount2) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 4)
                        ' After the last ticked row, RecCount2 equals RecCount7 + 1, one past the
                        ' highest filled slot.
                        RecCount2 = RecCount2 + 1
                    End If
                Next
            Else
                ' This branch sets up the same single slot as the path without multi-year data.
                ReDim dt1_arr(0)
                ReDim dt2_arr(0)
                ReDim conn_arr(0)
                conn_arr(0) = New ADODB.Connection
                conn_arr(0).Open(constring)
                dt1_arr(0) = STR121_output
                dt2_arr(0) = STR121_input
            End If
            ' These strings are cleared here and refilled with the report period after the date
            ' step.
            STR121_output = ""
            STR121_input = ""

            ' The picker form is reused for every later selection, so it is closed before the next
            ' Sk_LoadCusparty call.
            SK_FrmCusparty.Close()

        Else
            ' Even without multi-year data the arrays get one slot for the current database, so
            ' conn_arr is filled whenever the builder is called.
            ReDim dt1_arr(0)
            ReDim dt2_arr(0)
            ReDim conn_arr(0)
            conn_arr(0) = New ADODB.Connection
            conn_arr(0).Open(constring)
            dt1_arr(0) = STR121_output
            dt2_arr(0) = STR121_input
            ' The period strings are left empty here and are filled once the date step has settled
            ' cdt1 and cdt2.
            STR121_output = ""
            STR121_input = ""
        End If

        ' cdt1 and cdt2 are not local to this method. They take the caller's dates first, and the
        ' tests below decide whether those dates stand.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, missing dates fall back to the company year and the
        ' date dialog is shown in every case. When it is True, the dialog opens only if a date is
        ' missing.
        If UseReportDateUniv = False Then
            Dim rsta As New ADODB.Recordset
            STR212 = "SELECT yearfrom, yearto,prefix From company"
            ' rsta is only read when a date is missing, but it is opened on every pass through
            ' this branch and closed right after the test.
            rsta.Open(STR212, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Midnight with no date is the default Date value. It counts as "no date given", and
            ' the company's year bounds are used instead.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                ' For example, if the caller passes no dates and the company year runs from 1
                ' April 2023 to 31 March 2024, those two dates become cdt1 and cdt2.
                cdt1 = rsta.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsta.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim x_yearfrom As Date = rsta.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                ' Both dates were given, so the caller's period is kept as it is.
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsta.Close()
            ' A return of 5 from the date dialog ends the run before any temp table is cleared or
            ' filled.
            If Sk_CallDateDialog(constring, 1) = 5 Then SK_CloseMultiYearConns(conn, conn_arr) : Exit Function
        Else
            ' With UseReportDateUniv True, the dialog is skipped when both dates were supplied.
            If IsDate(cdt1) = False Or cdt1 = #12:00:00 AM# Or IsDate(cdt2) = False Or cdt2 = #12:00:00 AM# Then
                If Sk_CallDateDialog(constring, 1) = 5 Then SK_CloseMultiYearConns(conn, conn_arr) : Exit Function
            End If
        End If
        ' The period is written as MM/dd/yyyy because these strings go inside #...# date literals
        ' in the Access SQL below, which reads them month first. For example, 5 April 2023 becomes
        ' "04/05/2023". The dd/MM/yyyy strings built earlier are only used to fill dt1_arr/dt2_arr
        ' and never reach SQL.
        STR121_output = Format(cdt1, "MM/dd/yyyy")
        STR121_input = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are ByVal parameters, so these assignments change only the local copies.
        cddt1 = cdt1
        cddt2 = cdt2
        ' Each recordset gets a fresh object here before its first use in the option and Ref By
        ' steps.
        Print1 = New ADODB.Recordset
        Print2 = New ADODB.Recordset
        Rpt = New ADODB.Recordset

        chkprt1 = False
        'read bill type
        STR122 = "|SL|SALE, TRANSFEROUT"
        STR121 = "SELECT TYPE"
        STR4 = "3000"
        cmbx = "1"
        ' COMPANY WISE is row 1, which gives Mfg_Batch 1 and the Ref By set-up. GROUP WISE is row
        ' 2.
        STR123 = "|SL|COMPANY WISE, GROUP WISE"
        STR17 = "SELECT TYPE"
        STR10 = "3000"
        cmbx1 = "1"
        ' SALESMAN COMMISSION is row 1 and PARTY COMMISSION row 2 of the third grid. Their text is
        ' copied verbatim into StrColstrp, which the later string compares depend on.
        STR124 = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        STR13 = "SELECT TYPE"
        STR12 = "3000"
        cmbx2 = "1"
        ' ON SALE is row 1, which sets RecCount_1 to 0, and ON COLLECTION is row 2, which sets it
        ' to 1.
        STR23 = "|SL|ON SALE, ON COLLECTION"
        STR25 = "SELECT TYPE"
        STR26 = "3000"
        cmbx2 = "1"
        ' STR becomes the caption of the options picker and is overwritten soon after by the Ref
        ' By queries.
        STR = "Select Invoice Type Report "

        ' This picker has four grids: invoice type, company/group wise, salesman/party commission,
        ' and on sale/on collection. Text1 carries the commission percentage. The "|SL|" strings
        ' give fixed option lists instead of queries.
        Sk_LoadCusparty(STR122, 1, STR121, STR4, cmbx, 1, conn, 0, "COMM % ON SALE TOTAL", "", STR123, 1, STR5, STR10, cmbx1, 2, conn, STR124, 1, STR13, STR12, STR6, 2, conn, STR23, 1, STR25, STR26, cmbx2, 2, conn, "", 0, 0, 0, 0, 0, 0, 0, False, STR, "", "", False)
        ' Cancelling this picker ends the run before the Ref By set-up can change any data.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(conn, conn_arr) : Exit Function

        ' Ticking both invoice types, or neither, gives 3 (sale plus transfer). Ticking only row 1
        ' gives 1 (sale) and ticking only row 2 gives 2 (transfer). Every later query branches on
        ' this value.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            Mfg_Cc = 3
        Else
            ' Only one of the two rows is ticked in this branch, so exactly one of these tests
            ' holds.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                Mfg_Cc = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Mfg_Cc = 2
            End If
        End If
        ' If neither grouping row is ticked, Mfg_Batch stays 0 and strcompr stays empty. In that
        ' case the Ref By set-up is skipped.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            ' Only Mfg_Batch 1 (company wise) leads to the Ref By set-up below. Group wise skips
            ' it.
            Mfg_Batch = 1 'Company
            strcompr = "COMPANY WISE "
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            Mfg_Batch = 2 'Group
            strcompr = "GROUP WISE "
        End If
        ' If neither row is ticked, StrColstrp stays empty, so none of the name-list queries below
        ' are built. The run then ends at the STR2 check.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            ' Row 1 is tested first, so if both rows are ticked, salesman commission wins. The
            ' same holds for the grouping grid above and the sale/collection grid below.
            StrColstrp = "SALESMAN COMMISSION"
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            StrColstrp = "PARTY COMMISSION"
        End If
        ' Row 1 gives 0 and row 2 gives 1. Neither ticked leaves 0.
        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            RecCount_1 = 0 'Summary
        ElseIf SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            RecCount_1 = 1 'All
        End If

        ' Val turns non-numeric text into 0, so a blank commission percentage is passed on as 0.
        Comm1 = Val(SK_FrmCusparty.Text1.Text)
        ' Y starts at 0 before the Execute calls that may set it.
        Y = 0
        ' chkprt starts False, so the first database in the loop that needs a notice or a prompt
        ' gets one.
        chkprt = False

        ' A company-wise report uses each company's Ref By (prefby on accounttype 2 parties) as a
        ' short column name. The InternalPara flag InReportUseRefbyForCompany records whether Ref
        ' By has been set up; 1 means it is in use.
        If Mfg_Batch = 1 Then
            ' Single-database path: only the current database, through conn, is checked and
            ' updated.
            If chkreject = False Then
                STR = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                Print1 = Nothing
                Print1 = New ADODB.Recordset
                ' The flag is read over conn, so it is the current database's own setting.
                Print1.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                RefbyValue = 0
                RefbyUpdated = 0
                ' If the flag row is missing, it is inserted with value 0, so the later updates of
                ' FieldValue1 have a row to change. An empty result and a zero RecordCount both
                ' lead here.
                If Not Print1.EOF Then
                    ' A flag row that exists supplies RefbyValue. Its stored value is compared
                    ' with 1 below, so any other value counts as not set up.
                    If Print1.RecordCount > 0 Then
                        RefbyValue = Print1.Fields("FieldValue1").Value
                    Else
                        ' Opening a recordset on an INSERT runs the statement. RefbyValue stays 0,
                        ' so the steps below treat this database as not set up.
                        STR = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                        Print2 = Nothing
                        Print2 = New ADODB.Recordset
                        Print2.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If
                Else
                    ' This branch has the same effect as the one above: the row is created with 0
                    ' when the read came back empty.
                    STR = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                    Print2 = Nothing
                    Print2 = New ADODB.Recordset
                    Print2.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                End If
                ' A flag of 1 is trusted only while at least one company still has a non-empty Ref
                ' By. Otherwise it is treated as 0 so the set-up path below runs again.
                If RefbyValue = 1 Then
                    ' This query finds companies (accounttype 2) whose Ref By holds text. A single
                    ' such row is enough to keep the flag at 1.
                    STR = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                    Print1 = Nothing
                    Print1 = New ADODB.Recordset
                    Print1.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ' An empty result drops the flag back to 0, so the set-up path below runs as
                    ' if Ref By had never been configured.
                    If Not Print1.EOF Then
                        If Print1.RecordCount > 0 Then
                        Else
                            RefbyValue = 0
                        End If
                    Else
                        RefbyValue = 0
                    End If
                End If
                ' When some companies already have a Ref By, the flag is set to 1 without asking
                ' and the empty ones are filled. The fill takes the first six characters of the
                ' party name; for example, "Sunrise Traders" gives "Sunris".
                If RefbyValue = 0 Then
                    STR = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                    Print1 = Nothing
                    Print1 = New ADODB.Recordset
                    Print1.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not Print1.EOF Then
                        If Print1.RecordCount > 0 Then
                            ' Setting RefbyUpdated to 1 here keeps the Confirm prompt below from
                            ' showing, since set-up has already been done without asking.
                            RefbyUpdated = 1
                            STR = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                            Print2 = Nothing
                            Print2 = New ADODB.Recordset
                            Print2.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Only companies whose Ref By is null or empty are changed. Values
                            ' already typed in the account master are kept.
                            STR = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                            conn.Execute(STR, Y)
                            MsgText = ""
                            MsgText = "Ref By Field is updated successfuly with" & Chr(13) & "first six characters of company name" & Chr(13) & "If further changes needed in Ref By field," & Chr(13) & "plz change from account master."
                            ' This notice only informs, and its answer is not checked.
                            MsgResult = ShowCustomeMsgBoxJK(MsgText, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            ' Ref By names are now available, so the builder is told to use them.
                            chkprt1 = True
                        End If
                    End If
                End If
                ' This runs only when no company has a Ref By at all. Confirm (result 1) sets the
                ' flag and fills Ref By. Cancel leaves chkprt1 False, and that value is passed to
                ' the report builder.
                If RefbyUpdated = 0 And RefbyValue = 0 Then
                    ' MsgResult is cleared so that an answer left over from an earlier notice
                    ' cannot count as Confirm.
                    MsgResult = 0
                    MsgText = ""
                    MsgText = "In this report we will use company name as column name." & vbCrLf & "As usual company name length may exceed 10 characters." & vbCrLf & "Here we will use Ref By or Pcode from account master" & vbCrLf & "as company name. Kindly Confirm to put first six" & vbCrLf & "characters of company name in Ref By automatically."
                    ' The prompt offers two buttons, and only a result of 1 applies the update.
                    ' Any other result leaves Ref By and the flag unchanged.
                    MsgResult = ShowCustomeMsgBoxJK(MsgText, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                    ' Confirm does the same two writes as the automatic path above: it sets the
                    ' flag to 1 and fills every empty Ref By.
                    If MsgResult = 1 Then
                        STR = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                        Print2 = Nothing
                        Print2 = New ADODB.Recordset
                        Print2.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        STR = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                        conn.Execute(STR, Y)
                        MsgText = ""
                        MsgText = "Ref By Field is updated successfuly." & Chr(13) & "If further changes needed in Ref By field," & Chr(13) & "plz change from account master."
                        MsgResult = ShowCustomeMsgBoxJK(MsgText, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                        ' After a confirmed fill, the builder is told that Ref By names exist.
                        chkprt1 = True
                    End If
                End If
                ' chkprt1 tells the report builder whether Ref By names are available for the
                ' company columns.
                If RefbyValue = 1 Then
                    ' A flag that survived the non-empty check also means Ref By names exist, even
                    ' though no update ran in this call.
                    chkprt1 = True
                End If
            Else
                ' This repeats the Ref By check for every database in conn_arr. Each database
                ' keeps its own InReportUseRefbyForCompany flag and party table, so each is read
                ' and updated on its own connection.
                For T = LBound(conn_arr) To UBound(conn_arr)
                    ' The same flag row is read from each year's own InternalPara, over
                    ' conn_arr(T) rather than conn.
                    STR = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                    Print1 = Nothing
                    Print1 = New ADODB.Recordset
                    ' If a database in conn_arr failed to open, this read returns nothing, and the
                    ' insert below also has no effect there.
                    Print1.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                    RefbyValue = 0
                    RefbyUpdated = 0
                    If Not Print1.EOF Then
                        If Print1.RecordCount > 0 Then
                            ' As in the single path, only a value equal to 1 keeps the flag on for
                            ' this database.
                            RefbyValue = Print1.Fields("FieldValue1").Value
                        Else
                            STR = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                            Print2 = Nothing
                            Print2 = New ADODB.Recordset
                            Print2.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                    Else
                        STR = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                        Print2 = Nothing
                        Print2 = New ADODB.Recordset
                        Print2.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                    End If
                    ' The non-empty Ref By check runs on this database's party table, so one year
                    ' can be set up while another is not.
                    If RefbyValue = 1 Then
                        STR = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                        Print1 = Nothing
                        Print1 = New ADODB.Recordset
                        Print1.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        If Not Print1.EOF Then
                            If Print1.RecordCount > 0 Then
                            Else
                                RefbyValue = 0
                            End If
                        Else
                            RefbyValue = 0
                        End If
                    End If
                    ' A database with some Ref By values has its flag set and its empty ones
                    ' filled without a prompt.
                    If RefbyValue = 0 Then
                        STR = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                        Print1 = Nothing
                        Print1 = New ADODB.Recordset
                        Print1.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        If Not Print1.EOF Then
                            If Print1.RecordCount > 0 Then
                                ' RefbyUpdated = 1 skips the Confirm prompt for this database
                                ' only. It is reset at the top of the next pass.
                                RefbyUpdated = 1
                                STR = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                                Print2 = Nothing
                                Print2 = New ADODB.Recordset
                                Print2.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                                STR = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                                ' The fill runs on conn_arr(T), so each year's party table gets
                                ' its own six-character Ref By values.
                                conn_arr(T).Execute(STR, Y)
                                ' chkprt makes this notice appear once across all databases, even
                                ' though each database's Ref By is filled separately.
                                If chkprt = False Then
                                    MsgText = ""
                                    MsgText = "Ref By Field is updated successfuly with" & Chr(13) & "first six characters of company name" & Chr(13) & "If further changes needed in Ref By field," & Chr(13) & "plz change from account master."
                                    MsgResult = ShowCustomeMsgBoxJK(MsgText, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                                End If
                                ' chkprt1 is never set back to False inside this loop. One
                                ' database with Ref By names is enough for the builder to be told
                                ' they exist.
                                chkprt1 = True
                                chkprt = True
                            End If
                        End If
                    End If
                    ' In the loop, the Confirm/Cancel prompt is shown only while chkprt is still
                    ' False, and chkprt is set True whatever the answer. For any later database
                    ' that has no Ref By, MsgResult stays 0, so its Ref By is not filled and its
                    ' flag stays 0.
                    If RefbyUpdated = 0 And RefbyValue = 0 Then
                        MsgResult = 0
                        MsgText = ""
                        If chkprt = False Then
                            MsgText = "In this report we will use company name as column name." & vbCrLf & "As usual company name length may exceed 10 characters." & vbCrLf & "Here we will use Ref By or Pcode from account master" & vbCrLf & "as company name. Kindly Confirm to put first six" & vbCrLf & "characters of company name in Ref By automatically."
                            MsgResult = ShowCustomeMsgBoxJK(MsgText, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                        End If
                        ' MsgResult is 1 only when the prompt was shown in this pass and Confirm
                        ' was chosen.
                        If MsgResult = 1 Then
                            STR = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                            Print2 = Nothing
                            Print2 = New ADODB.Recordset
                            Print2.Open(STR, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            STR = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                            conn_arr(T).Execute(STR, Y)
                            MsgText = ""
                            MsgText = "Ref By Field is updated successfuly." & Chr(13) & "If further changes needed in Ref By field," & Chr(13) & "plz change from account master."
                            MsgResult = ShowCustomeMsgBoxJK(MsgText, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            chkprt1 = True
                        End If
                        chkprt = True
                    End If
                    ' A database whose flag stayed 1 after the check also marks Ref By names as
                    ' available.
                    If RefbyValue = 1 Then
                        chkprt1 = True
                    End If
                Next
            End If
        End If

        ' The parameter table is read over conn, so the salesman source comes from the current
        ' database even in multi-database mode.
        STR = "SELECT parameter.* FROM parameter"
        Print1 = Nothing
        Print1 = New ADODB.Recordset
        Print1.Open(STR, conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no rows, the Fields read below fails and On Error Resume Next passes over it.
        ' Mfg_Loc then keeps 0, which selects the invoice-header salesman queries.
        If Print1.RecordCount > 0 Then
            Print1.MoveFirst()
        End If

        ' The salespersonshow parameter chooses where the salesman is read from. A value of 2 uses
        ' Salespersonno on SaleDETAIL/TransferoutDETAIL joined back to the invoice. Any other
        ' value uses Salespersonno on the invoice header.
        Mfg_Loc = Print1.Fields("salespersonshow").Value

        ' Print1 is closed only if it is open, then released, before the name lists are built.
        If Not IsNothing(Print1) Then
            If Print1.State = 1 Then Print1.Close()
            Print1 = Nothing
        End If

        ' Single-database path: the name-list queries are built as text and run by the picker over
        ' conn.
        If chkreject = False Then

            ' STRI lists the people who can be picked (salesmen or parties, by Salespersonno).
            ' STR122 lists the billed parties (by invoice Pcode). The parts tagged Val(Sale.Pcode)
            ' = '0' ignore the date range.
            If StrColstrp = "SALESMAN COMMISSION" Then
                ' Mfg_Loc 2 reads the salesman from the detail lines, so an invoice whose lines
                ' name different salesmen adds each of them.
                If Mfg_Loc = 2 Then
                    ' The SaleDETAIL join gives one row per invoice line. DISTINCT collapses those
                    ' rows to one per salesman name and code.
                    STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                    ' The period strings go between #...# so the Access query reads them as date
                    ' literals, for example #04/01/2023# for 1 April 2023.
                    STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                Else
                    ' Otherwise the salesman comes from Sale.Salespersonno or
                    ' Transferout.Salespersonno on the invoice header.
                    STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                End If
            ElseIf StrColstrp = "REFBY COMMISSION" Then
                ' The REFBY COMMISSION lists use the doctor table keyed by SNO instead of party
                ' and PCODE. The later wrapper renames SNO to PCODE so the columns match.
                STR = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                STR121 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                STR123 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
            ElseIf StrColstrp = "PARTY COMMISSION" Then
                ' Party commission lists names through the same Salespersonno link as the
                ' header-based salesman lists, whatever Mfg_Loc holds.
                STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
            End If

            ' These three queries list billed parties by the invoice's own Pcode. They feed the
            ' party grid of the next picker.
            STR124 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
            STR23 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
            STR24 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"

            ' UNION drops duplicate name/code pairs. The date-free part is added only for a single
            ' invoice type; in combined mode it is left out.
            If Mfg_Cc = 1 Then 'SALE
                ' For example, with Mfg_Cc = 1, STRI is the date-free sale part UNION the dated
                ' sale part, sorted by name. Transfers are left out.
                STRI = STR + " UNION " + STR121 + " Order By Name"
                STR122 = STR124 + " UNION " + STR23 + " Order By Name"
            ElseIf Mfg_Cc = 2 Then 'transferout
                ' Mfg_Cc = 2 pairs the date-free sale part with the dated transfer part.
                STRI = STR + " UNION " + STR123 + " Order By Name"
                STR122 = STR124 + " UNION " + STR24 + " Order By Name"
            ElseIf Mfg_Cc = 3 Then 'salE+transferout
                ' Mfg_Cc = 3 unites the dated sale and transfer parts, so a name that appears in
                ' both lists once.
                STRI = STR121 + " UNION " + STR123 + " Order By Name"
                STR122 = STR23 + " UNION " + STR24 + " Order By Name"
            End If
        Else
            ' In multi-database mode, names from every year are collected in temp and temp1 of the
            ' current database. These tables are emptied first so rows from an earlier run do not
            ' show up.
            STR = "delete * from temp"
            ' The temp and temp1 tables in the current database are emptied before the
            ' per-database lists are collected into them.
            conn.Execute(STR)
            STR = "delete * from temp1"
            conn.Execute(STR)

            ' The loop starts at slot 0, so the current database's names are collected in the same
            ' way as those of the ticked years.
            For T = LBound(conn_arr) To UBound(conn_arr)
                ' Every database is queried with the same report period (cdt1 to cdt2), not with
                ' its own year bounds.
                FromMonth = Format(cdt1, "MM")
                FromDay = Format(cdt1, "dd")
                FromYear = Format(cdt1, "yyyy")
                ToMonth = Format(cdt2, "MM")
                ToDay = Format(cdt2, "dd")
                ToYear = Format(cdt2, "yyyy")
                ' DateSerial rebuilds the same dates on each pass, so every database is queried
                ' with identical period strings.
                FromDt = DateSerial(FromYear, FromMonth, FromDay)
                STR121_output = Format(FromDt, "MM/dd/yyyy")
                ToDt = DateSerial(ToYear, ToMonth, ToDay)
                STR121_input = Format(ToDt, "MM/dd/yyyy")
                YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")

                If StrColstrp = "SALESMAN COMMISSION" Then
                    If Mfg_Loc = 2 Then
                        STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                        STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                        STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    Else
                        STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                        STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                        STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    End If
                ElseIf StrColstrp = "REFBY COMMISSION" Then
                    STR = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    STR121 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    STR123 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                ElseIf StrColstrp = "PARTY COMMISSION" Then
                    STR = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    STR121 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                    STR123 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                End If

                STR124 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                STR23 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"
                STR24 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & STR121_output & "# And #" & STR121_input & "#"

                If Mfg_Cc = 1 Then 'SALE
                    STRI = STR + " UNION " + STR121 + " Order By Name"
                    STR122 = STR124 + " UNION " + STR23 + " Order By Name"
                ElseIf Mfg_Cc = 2 Then 'transferout
                    STRI = STR + " UNION " + STR123 + " Order By Name"
                    STR122 = STR124 + " UNION " + STR24 + " Order By Name"
                ElseIf Mfg_Cc = 3 Then 'salE+transferout
                    STRI = STR121 + " UNION " + STR123 + " Order By Name"
                    STR122 = STR23 + " UNION " + STR24 + " Order By Name"
                End If

                If StrColstrp = "REFBY COMMISSION" Then
                    ' The outer DISTINCT drops duplicates within one database. Duplicates across
                    ' databases are removed by the DISTINCT reads from temp and temp1 below.
                    STR15 = "SELECT DISTINCT NAME,SNO as PCODE FROM (" + STRI + ")"
                    STR25 = "SELECT DISTINCT NAME,PCODE FROM (" + STR122 + ")"
                Else
                    ' Each database's list is wrapped in one outer DISTINCT query with Name and
                    ' PCODE columns, and the result is copied row by row.
                    STR15 = "SELECT DISTINCT NAME,PCODE FROM (" + STRI + ")"
                    STR25 = "SELECT DISTINCT NAME,PCODE FROM (" + STR122 + ")"
                End If

                Print2 = Nothing
                Print2 = New ADODB.Recordset
                ' The query runs on this year's connection, but the rows are inserted through conn
                ' into the current database.
                Print2.Open(STR15, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                If Not Print2.EOF Then
                    If Print2.RecordCount > 0 Then
                        While Not Print2.EOF
                            ' Quotes in names are doubled to keep the SQL literal intact. Val
                            ' turns a non-numeric code into 0.
                            STR = "insert into temp(dstring,dlong) values('" & Replace(Print2.Fields("name").Value.ToString, "'", "''") & "'," & Val(Print2.Fields("pcode").Value.ToString) & ")"
                            ' Each name is inserted as its own statement, so a failed insert loses
                            ' only that row under On Error Resume Next.
                            conn.Execute(STR)
                            Print2.MoveNext()
                        End While
                    End If
                End If
                Print2 = Nothing
                Print2 = New ADODB.Recordset
                ' The billed-party list is read from the same database and goes into temp1.
                Print2.Open(STR25, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                If Not Print2.EOF Then
                    If Print2.RecordCount > 0 Then
                        While Not Print2.EOF
                            STR = "insert into temp1(dstring,dlong) values('" & Replace(Print2.Fields("name").Value.ToString, "'", "''") & "'," & Val(Print2.Fields("pcode").Value.ToString) & ")"
                            conn.Execute(STR)
                            Print2.MoveNext()
                        End While
                    End If
                End If
            Next
            ' From here the pickers read the merged lists over conn, not over any entry of
            ' conn_arr.
            STRI = "Select Distinct dstring as Name,dlong as PCODE From temp order by dstring"
            ' Both merged lists are read with DISTINCT, so a name and code found in several years
            ' shows up once.
            STR122 = "Select Distinct dstring as Name,dlong as PCODE From temp1 order by dstring"
        End If

        ' The four grids are cleared before the people-and-groups picker fills them again.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' tempptr receives the bill rows gathered from every database in the multi-database path.
        ' It is emptied first.
        STR = "delete * from tempptr"
        ' tempptr in the current database is emptied here.
        conn.Execute(STR)

        ' These column captions head the salesman grid and the party grid of the next picker.
        STR7 = "SELECT SALESMAN,CODE"
        STR17 = "SELECT PARTY,CODE"
        ' The INNER JOIN with CoMMission lists only account groups that have at least one
        ' commission row. This query always runs over conn.
        STR23 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        ' The group grid gets two columns, 3000 and 1000 wide. The group number lands in grid
        ' column 3, which the loops below read.
        STR25 = "SELECT GROUP,GROUP NO"
        STR26 = "3000,1000"
        cmbx2 = "1,1"
        STR = "Select SalesMan Party Wise Report"
        ' In party mode, grid 1 lists parties (names go to STR1, codes to STR9) and grid 2 lists
        ' account groups (STR3). In salesman mode, grid 1 lists salesmen (STR2/STR11), grid 2
        ' lists parties (STR1/STR9) and grid 3 lists groups (STR3).
        If StrColstrp = "PARTY COMMISSION" Then
            ' In party mode, STR122 is the billed-party list. In multi-database mode it reads the
            ' merged temp1 list over conn, while the group list still comes from the current
            ' database only.
            Sk_LoadCusparty(STR122, 0, STR5, "3000,1000", "1,1", 1, conn, 0, "TDS DEDUCTION %", "", STR23, 0, STR25, STR26, cmbx2, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, STR, "", "", False)

            RecCount1 = 0
            ' A party grid with only its header row means no party matched, and the run ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If

            ' Column 1 holds "1" for ticked rows. Column 2 holds the name and column 3 the code,
            ' and each row adds to both lists.
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                ' Column 1 holds "1" for a ticked row, column 2 the name and column 3 the code.
                ' Names are quoted with their quotes doubled; for example, A'B Traders becomes
                ' 'A''B Traders'.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 1) = 1 Then
                    If STR1 = "" Then
                        STR1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR1 = STR1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR9 = "" Then
                        ' Codes are added unquoted, so STR9 becomes a numeric IN list such as
                        ' 12,15,40.
                        STR9 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    Else
                        STR9 = STR9 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    End If
                    ' RecCount1 counts only this grid's ticks, and RecCount keeps a running total
                    ' over all grids.
                    RecCount = RecCount + 1
                    RecCount1 = RecCount1 + 1
                End If
            Next
            ' If nothing is ticked, every listed row is taken, so an empty selection means "all".
            If RecCount1 = 0 Then
                ' When nothing is ticked, every listed row is added to both lists.
                For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                    If STR1 = "" Then
                        STR1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR1 = STR1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR9 = "" Then
                        STR9 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    Else
                        STR9 = STR9 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                Next
            End If

            ' RecCount1 is reset so the group grid's "take all" test counts only its own ticks.
            RecCount1 = 0
            ' If no group is listed, the run stops before a bill query could be built with an
            ' empty group list.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 1) = 1 Then
                    If STR3 = "" Then
                        ' Group numbers come from column 3 and are joined unquoted, for example
                        ' 3,7.
                        STR3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    Else
                        STR3 = STR3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                    RecCount1 = RecCount1 + 1
                End If
            Next
            If RecCount1 = 0 Then
                For T = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If STR3 = "" Then
                        STR3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    Else
                        STR3 = STR3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                Next
            End If
        Else
            ' In salesman mode, the picker has three grids: salesmen from STRI, billed parties
            ' from STR122 and groups from STR23. All of them run over conn.
            Sk_LoadCusparty(STRI, 0, STR7, "3000,1000", "1,1", 1, conn, 0, "TDS DEDUCTION %", "", STR122, 0, STR5, "3000,1000", "1,1", 1, conn, STR23, 0, STR25, STR26, cmbx2, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, STR, "", "", False)

            RecCount1 = 0
            ' An empty salesman grid ends the run.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
            ' Salesman names go to STR2, quoted, and salesman codes to STR11, unquoted. STR11
            ' feeds the salespersonNO filters of the bill queries.
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 1) = 1 Then
                    If STR2 = "" Then
                        STR2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR2 = STR2 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR11 = "" Then
                        STR11 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    Else
                        STR11 = STR11 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                    RecCount1 = RecCount1 + 1
                End If
            Next
            ' If no salesman is ticked, all listed salesmen are taken.
            If RecCount1 = 0 Then
                For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                    If STR2 = "" Then
                        STR2 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR2 = STR2 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR11 = "" Then
                        STR11 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    Else
                        STR11 = STR11 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                Next
            End If

            RecCount1 = 0
            ' An empty party grid ends the run, since the bill queries need a party-name list.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
            ' In salesman mode the party names and codes come from the second grid, which the bill
            ' queries then filter on.
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 1) = 1 Then
                    If STR1 = "" Then
                        STR1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR1 = STR1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR9 = "" Then
                        STR9 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    Else
                        STR9 = STR9 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                    RecCount1 = RecCount1 + 1
                End If
            Next
            If RecCount1 = 0 Then
                For T = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If STR1 = "" Then
                        STR1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 2), "'", "''") & "'"
                    Else
                        STR1 = STR1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 2), "'", "''") & "'"
                    End If
                    If STR9 = "" Then
                        STR9 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    Else
                        STR9 = STR9 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                Next
            End If

            RecCount1 = 0
            ' An empty group grid ends the run here too.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
            ' Group numbers come from the third grid in salesman mode.
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid3.Rows - 1)
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(T, 1) = 1 Then
                    If STR3 = "" Then
                        STR3 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(T, 3)
                    Else
                        STR3 = STR3 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                    RecCount1 = RecCount1 + 1
                End If
            Next
            If RecCount1 = 0 Then
                For T = 1 To (SK_FrmCusparty.MSHFlexGrid3.Rows - 1)
                    If STR3 = "" Then
                        STR3 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(T, 3)
                    Else
                        STR3 = STR3 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(T, 3)
                    End If
                    RecCount = RecCount + 1
                Next
            End If
        End If

        ' A cancel on this picker ends the run after the lists have been built but before any bill
        ' query runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_CloseMultiYearConns(conn, conn_arr)
            Exit Function
        End If

        ' The bill queries put STR1 and STR2 lists into IN (...). The run stops here when the list
        ' needed for the chosen mode is empty.
        If StrColstrp = "PARTY COMMISSION" Then
            ' Party mode needs STR1. An empty list would make the IN () clause invalid.
            If STR1 = "" Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
        Else
            ' Salesman mode checks STR2, and the bill queries also use STR11, which is filled from
            ' the same grid rows.
            If STR2 = "" Then
                SK_CloseMultiYearConns(conn, conn_arr)
                Exit Function
            End If
        End If

        ' STR4 is the TDS deduction percentage from this picker. Comm1 was read from the earlier
        ' picker. Val turns blank text into 0.
        STR4 = Val(SK_FrmCusparty.Text1.Text)
        ' The grids are cleared again before the bill picker reuses them.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' STR becomes the bill picker's query, run on conn. Bills are filtered by the picked party
        ' names plus the picked salesman codes (salesman mode) or party codes (party mode), within
        ' the report period.
        If chkreject = False Then

            ' The bill query's shape depends on three choices: the commission kind, the salesman
            ' source (Mfg_Loc) and the invoice type (Mfg_Cc).
            If StrColstrp = "SALESMAN COMMISSION" Then
                ' With Mfg_Loc 2, the salesman filter applies to SaleDETAIL or TransferoutDETAIL,
                ' so a bill qualifies if any of its lines names a picked salesman.
                If Mfg_Loc = 2 Then
                    If Mfg_Cc = 1 Then 'sale
                        ' A blank or missing series name sorts as 'A'. Bills are then ordered by
                        ' CSNO and invoice number.
                        STR = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND saleDETAIL.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                    ElseIf Mfg_Cc = 2 Then 'transferout
                        ' Transfers carry no series, so the constant '' keeps the same three
                        ' columns as the sale query.
                        STR = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & STR11 & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                    Else
                        ' In combined mode, sales are tagged 'A' and transfers 'B', so sales list
                        ' ahead of transfers.
                        STR = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND saleDETAIL.salespersonNO IN (" & STR11 & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & STR11 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                    End If
                Else
                    ' Header-based salesman: the filter is Sale.salespersonNO or
                    ' Transferout.salespersonNO, and no detail join is made.
                    If Mfg_Cc = 1 Then 'sale
                        STR = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                    ElseIf Mfg_Cc = 2 Then 'transferout
                        ' The transfer bill query has the same columns as the sale version, with
                        ' an empty series.
                        STR = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.salespersonNO IN (" & STR11 & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                    Else
                        STR = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.salespersonNO IN (" & STR11 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                    End If
                End If
            Else
                ' In party mode, bills are filtered by the picked party names and also by their
                ' codes in STR9.
                If Mfg_Cc = 1 Then 'sale
                    ' STR1 and STR9 were built from the same picker rows, so the name and code
                    ' filters select the same parties.
                    STR = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.PCODE IN (" & STR9 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                ElseIf Mfg_Cc = 2 Then 'transferout
                    ' Transfers are filtered in the same way, on Transferout.PCODE.
                    STR = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.PCODE IN (" & STR9 & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                Else
                    ' The combined party query tags sales 'A' and transfers 'B', as in salesman
                    ' mode.
                    STR = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.PCODE IN (" & STR9 & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.PCODE IN (" & STR9 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                End If
            End If
        Else
            ' Each database's bills are copied into tempptr of the current database. ProductName
            ' holds the invoice number, pno1 the CSNO, GroupName the series and Companyname the
            ' A/B type. The picker then reads the merged set.
            If StrColstrp = "SALESMAN COMMISSION" Then
                ' The multi-database bill collection has the same six query shapes as above. Each
                ' one is run per database, and its rows are copied into tempptr.
                If Mfg_Loc = 2 Then
                    If Mfg_Cc = 1 Then 'sale
                        ' STR is cleared before the loop. It holds each INSERT statement in turn
                        ' and is replaced by the merged query after the loop.
                        STR = ""
                        STR121 = ""
                        ' Slot 0, the current database, is queried through its own conn_arr entry
                        ' as well.
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            ' STR122 is rebuilt on each pass with that pass's period strings, then
                            ' run on conn_arr(T).
                            STR122 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND saleDETAIL.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            ' The bills are read from this year's database and written through
                            ' conn into tempptr of the current database.
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        ' Val turns the CSNO into a number before it is quoted
                                        ' into pno1. For example, "12" is stored as '12' and a
                                        ' blank CSNO as '0'.
                                        STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        ' DISTINCT merges rows that have the same invoice number, CSNO and series
                        ' in two databases into one bill.
                        STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    ElseIf Mfg_Cc = 2 Then 'transferout
                        ' The transfer branch follows the same pattern, storing an empty series
                        ' for every bill.
                        STR = ""
                        STR121 = ""
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            ' Transfer bills are filtered by the detail-line salesman, as in the
                            ' single-database query.
                            STR122 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & STR11 & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    Else
                        ' In combined mode the A/B type is stored along with each bill.
                        STR = ""
                        STR121 = ""
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            STR122 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND saleDETAIL.salespersonNO IN (" & STR11 & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & STR11 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        ' In combined mode, the A/B type is stored in Companyname
                                        ' so the merged list can still order sales before
                                        ' transfers.
                                        STR = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "','" & Rpt.Fields("type").Value.ToString & "')"
                                        ' Each insert runs through conn, so all years' bills end
                                        ' up in the one tempptr table.
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        ' The merged list is sorted by type first, so all sales ('A') come before
                        ' all transfers ('B'), then by series, CSNO and invoice number.
                        STR = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                    End If
                Else
                    ' The header-based salesman bills are collected in the same way, with
                    ' Sale.salespersonNO or Transferout.salespersonNO as the filter.
                    If Mfg_Cc = 1 Then 'sale
                        STR = ""
                        STR121 = ""
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            ' This is the same header-based sale query as in the single-database
                            ' path, run once per connection.
                            STR122 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        ' DISTINCT again merges bills that have the same invoice number, CSNO and
                        ' series across years.
                        STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    ElseIf Mfg_Cc = 2 Then 'transferout
                        STR = ""
                        STR121 = ""
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            ' Transfer bills are filtered on the header salesman here.
                            STR122 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.salespersonNO IN (" & STR11 & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    Else
                        ' In combined header-based mode, the type column is stored in Companyname
                        ' and sorts first in the merged list.
                        STR = ""
                        STR121 = ""
                        For T = LBound(conn_arr) To UBound(conn_arr)
                            FromMonth = Format(cdt1, "MM")
                            FromDay = Format(cdt1, "dd")
                            FromYear = Format(cdt1, "yyyy")
                            ToMonth = Format(cdt2, "MM")
                            ToDay = Format(cdt2, "dd")
                            ToYear = Format(cdt2, "yyyy")
                            FromDt = DateSerial(FromYear, FromMonth, FromDay)
                            STR121_output = Format(FromDt, "MM/dd/yyyy")
                            ToDt = DateSerial(ToYear, ToMonth, ToDay)
                            STR121_input = Format(ToDt, "MM/dd/yyyy")
                            YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                            STR122 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.salespersonNO IN (" & STR11 & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.salespersonNO IN (" & STR11 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                            Rpt = Nothing
                            Rpt = New ADODB.Recordset
                            Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not Rpt.EOF Then
                                If Rpt.RecordCount > 0 Then
                                    While Not Rpt.EOF
                                        STR = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "','" & Rpt.Fields("type").Value.ToString & "')"
                                        conn.Execute(STR)
                                        Rpt.MoveNext()
                                    End While
                                End If
                            End If
                        Next
                        ' The merged combined list puts sales ahead of transfers and then orders
                        ' by series, CSNO and invoice.
                        STR = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                    End If
                End If
            Else
                ' Party-mode bills are collected per database, filtered by party names in STR1 and
                ' codes in STR9.
                If Mfg_Cc = 1 Then 'sale
                    STR = ""
                    STR121 = ""
                    For T = LBound(conn_arr) To UBound(conn_arr)
                        FromMonth = Format(cdt1, "MM")
                        FromDay = Format(cdt1, "dd")
                        FromYear = Format(cdt1, "yyyy")
                        ToMonth = Format(cdt2, "MM")
                        ToDay = Format(cdt2, "dd")
                        ToYear = Format(cdt2, "yyyy")
                        FromDt = DateSerial(FromYear, FromMonth, FromDay)
                        STR121_output = Format(FromDt, "MM/dd/yyyy")
                        ToDt = DateSerial(ToYear, ToMonth, ToDay)
                        STR121_input = Format(ToDt, "MM/dd/yyyy")
                        YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                        ' The same party filters are applied on each year's Sale table.
                        STR122 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.PCODE IN (" & STR9 & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                        Rpt = Nothing
                        Rpt = New ADODB.Recordset
                        Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        If Not Rpt.EOF Then
                            If Rpt.RecordCount > 0 Then
                                While Not Rpt.EOF
                                    STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                    conn.Execute(STR)
                                    Rpt.MoveNext()
                                End While
                            End If
                        End If
                    Next
                    STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                ElseIf Mfg_Cc = 2 Then 'transferout
                    STR = ""
                    STR121 = ""
                    For T = LBound(conn_arr) To UBound(conn_arr)
                        FromMonth = Format(cdt1, "MM")
                        FromDay = Format(cdt1, "dd")
                        FromYear = Format(cdt1, "yyyy")
                        ToMonth = Format(cdt2, "MM")
                        ToDay = Format(cdt2, "dd")
                        ToYear = Format(cdt2, "yyyy")
                        FromDt = DateSerial(FromYear, FromMonth, FromDay)
                        STR121_output = Format(FromDt, "MM/dd/yyyy")
                        ToDt = DateSerial(ToYear, ToMonth, ToDay)
                        STR121_input = Format(ToDt, "MM/dd/yyyy")
                        YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                        ' Transfer bills in party mode are filtered on Transferout.PCODE.
                        STR122 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.PCODE IN (" & STR9 & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                        Rpt = Nothing
                        Rpt = New ADODB.Recordset
                        Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        If Not Rpt.EOF Then
                            If Rpt.RecordCount > 0 Then
                                While Not Rpt.EOF
                                    STR = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "')"
                                    conn.Execute(STR)
                                    Rpt.MoveNext()
                                End While
                            End If
                        End If
                    Next
                    STR = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                Else
                    ' Combined party mode stores the A/B type so the merged list keeps sales
                    ' first.
                    STR = ""
                    STR121 = ""
                    For T = LBound(conn_arr) To UBound(conn_arr)
                        FromMonth = Format(cdt1, "MM")
                        FromDay = Format(cdt1, "dd")
                        FromYear = Format(cdt1, "yyyy")
                        ToMonth = Format(cdt2, "MM")
                        ToDay = Format(cdt2, "dd")
                        ToYear = Format(cdt2, "yyyy")
                        FromDt = DateSerial(FromYear, FromMonth, FromDay)
                        STR121_output = Format(FromDt, "MM/dd/yyyy")
                        ToDt = DateSerial(ToYear, ToMonth, ToDay)
                        STR121_input = Format(ToDt, "MM/dd/yyyy")
                        YearLabel = Format(dt1_arr(T), "MMM yy") & "-" & Format(dt2_arr(T), "MMM yy")
                        ' The same combined party query as the single-database path, run per
                        ' connection.
                        STR122 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND SALE.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND sale.PCODE IN (" & STR9 & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & STR1 & ") AND TRANSFEROUT.INVDATE between # " & STR121_output & "# and # " & STR121_input & "# AND TRANSFEROUT.PCODE IN (" & STR9 & ")) ORDER BY type,seriesname,CSNO,INVNO"
                        Rpt = Nothing
                        Rpt = New ADODB.Recordset
                        Rpt.Open(STR122, conn_arr(T), ADODB.CursorTypeEnum.adOpenStatic)
                        If Not Rpt.EOF Then
                            If Rpt.RecordCount > 0 Then
                                While Not Rpt.EOF
                                    STR = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(Rpt.Fields("invno").Value.ToString, "'", "''") & "','" & Val(Rpt.Fields("csno").Value.ToString) & "','" & Replace(Rpt.Fields("seriesname").Value.ToString, "'", "''") & "','" & Rpt.Fields("type").Value.ToString & "')"
                                    conn.Execute(STR)
                                    Rpt.MoveNext()
                                End While
                            End If
                        End If
                    Next
                    ' This final query becomes the bill picker's row source over conn.
                    STR = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                End If
            End If
        End If
        'Bill NO. data
        STR0 = "Select Bill Wise Report"
        ' STR holds the bill query built above. In the multi-database path it reads tempptr
        ' through conn.
        Sk_LoadCusparty(STR, 0, "SELECT BILL NO", "3000", "1", 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, STR0, "", "", False)
        ' Cancelling the bill picker ends the run before any bill numbers are collected or written
        ' to temp3.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_CloseMultiYearConns(conn, conn_arr) : Exit Function

        ' RecCount1 is reset so that the "take all" test counts only the bill grid's ticks.
        RecCount1 = 0
        ' Only a header row means no bills matched, and the run ends without output.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_CloseMultiYearConns(conn, conn_arr)
            Exit Function
        End If
        ' Column 2 of the bill grid holds the invoice number. Each ticked bill is quoted into
        ' STR16.
        For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
            ' For example, ticking bills S-101 and S-102 gives STR16 = 'S-101','S-102'.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 1) = 1 Then
                If STR16 = "" Then
                    STR16 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                Else
                    STR16 = STR16 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                End If
                ' In the multi-database path, each chosen bill number is also written to temp3 in
                ' the current database, in addition to the quoted list in STR16.
                If chkreject = True Then
                    STR = "insert into temp3(string1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "')"
                    conn.Execute(STR)
                End If
                ' Every added bill raises the running total in RecCount.
                RecCount = RecCount + 1
                RecCount1 = RecCount1 + 1
            End If
        Next
        ' If no bill is ticked, every listed bill is taken. In multi-database mode they all go
        ' into temp3 as well.
        If RecCount1 = 0 Then
            ' With no bill ticked, every listed invoice number is added to STR16.
            For T = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If STR16 = "" Then
                    STR16 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                Else
                    STR16 = STR16 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "'"
                End If
                ' In multi-database mode these bills are also written to temp3 through conn.
                If chkreject = True Then
                    STR = "insert into temp3(string1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(T, 2), "'", "''") & "')"
                    conn.Execute(STR)
                End If
                RecCount = RecCount + 1
            Next
        End If
        ' The picker is closed once its last grid has been read. All selections are held in the
        ' strings above from here on.
        SK_FrmCusparty.Close()
        ' DispStack is passed ByVal, so this increment is local. It reaches the caller only
        ' through retval11.
        DispStack = DispStack + 1
        ' Slots 1 and up hold the report settings in the same order as the builder's arguments
        ' below.
        DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & CStr(5)
        ' DispRecord is an array, so even though it is passed ByVal, these writes reach the
        ' caller's array. It must already have a row at index DispStack after the increment.
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        ' These are the MM/dd/yyyy period strings, as last formatted.
        DispRecord(DispStack, 3) = STR121_output
        DispRecord(DispStack, 4) = STR121_input
        ' CStr formats these dates in the current culture, unlike the fixed MM/dd/yyyy strings in
        ' slots 3 and 4.
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' The integer choices are stored as text. For example, sale plus transfer stores "3" and
        ' group wise stores "2".
        DispRecord(DispStack, 7) = CStr(Mfg_Cc)
        DispRecord(DispStack, 8) = CStr(Mfg_Batch)
        ' strcompr stays empty if no grouping row was ticked.
        DispRecord(DispStack, 9) = strcompr
        DispRecord(DispStack, 10) = StrColstrp
        DispRecord(DispStack, 11) = CStr(Comm1)
        ' STR2 holds quoted salesman names in salesman mode and stays empty in party mode. STR1
        ' holds quoted party names in both modes.
        DispRecord(DispStack, 12) = STR2
        DispRecord(DispStack, 13) = STR1
        ' STR4 is the TDS deduction percentage as text, "0" when left blank.
        DispRecord(DispStack, 14) = STR4
        ' STR16 is the quoted list of bill numbers.
        DispRecord(DispStack, 15) = STR16
        DispRecord(DispStack, 16) = CStr(RecCount_1)
        DispRecord(DispStack, 17) = CStr(Mfg_Loc)
        ' STR3 is the unquoted list of account-group numbers. chkprt1 follows it as the Ref By
        ' availability flag.
        DispRecord(DispStack, 18) = STR3
        DispRecord(DispStack, 19) = chkprt1

        ' The current-database path uses SK_SalesCoMMissionCompGroupWise. The multi-database path
        ' uses MR_SalesCoMMissionCompGroupWise, which gets the same settings along with conn_arr
        ' and the per-year bounds.
        If chkreject = False Then
            ' The single-database builder gets the same settings that were stored in DispRecord,
            ' plus the one-slot conn_arr and its year bounds.
            SK_SalesCoMMissionCompGroupWise(myform, constring, STR121_output, _
                                            STR121_input, cdt1, cdt2, Mfg_Cc, Mfg_Batch, _
                                            strcompr, StrColstrp, Comm1, STR2, _
                                            STR1, STR4, STR16, _
                                            RecCount_1, Mfg_Loc, STR3, chkprt1, conn_arr, dt1_arr, dt2_arr, chkreject, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        Else
            ' The multi-database builder gets every ticked year's connection and bounds in
            ' conn_arr, dt1_arr and dt2_arr.
            MR_SalesCoMMissionCompGroupWise(myform, constring, STR121_output,
                                            STR121_input, cdt1, cdt2, Mfg_Cc, Mfg_Batch,
                                            strcompr, StrColstrp, Comm1, STR2,
                                            STR1, STR4, STR16,
                                            RecCount_1, Mfg_Loc, STR3, chkprt1, conn_arr, dt1_arr, dt2_arr, chkreject, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If

        ' The stack depth and the record array are returned under keys "1" and "2".
        retval11.Clear()
        ' retval11 is not local to this method. It is cleared and refilled on each full run, so
        ' the caller reads only this run's values.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' conn is closed only after the report builder has returned.
        conn.Close()
        ' Only a run that gets past every picker returns retval11. Every earlier Exit Function
        ' returns before it is filled.
        Return retval11

    End Function

End Class
