' Gathers the choices for a bill-by-bill sales commission report, company or group wise, and
' passes them to one of two print routines. It first chooses between one database and several:
' rows in temp333 let the user tick other years' databases, and each ticked one gets a slot after
' the current database (slot 0) in the parallel arrays cn1, dtFrm and dtTo. The SK_FrmCusparty
' dialogs run in a fixed order, and each one's list query is built from the answers given in the
' ones before it, so that order cannot change. When extra databases are ticked, the name and bill
' lists from all of them are first copied through cn into the work tables temp, temp1 and tempptr
' of the current database, and the chosen bills go into temp3. Option Strict Off is what lets the
' code compare grid text with numbers and call members on the late-bound myform.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    ''' <summary>
    ''' Runs a chain of pick dialogs on SK_FrmCusparty: databases, options, salesmen or parties with
    ''' groups, then bills. It stores the choices in DispRecord and hands them to the print routine.
    ''' Every early Exit Function returns Nothing, so a caller must read Nothing as "no report". On
    ''' success it returns RetVal11, with the new DispStack under key "1" and DispRecord under key
    ''' "2". DispStack is passed ByVal, so that entry is the only way the caller sees the new count.
    ''' </summary>
    Public Function SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With Resume Next no failure stops the run. A failed open, query or grid read is skipped,
        ' and later steps go on with whatever the variables already held.
        On Error Resume Next
        Dim ErrLog As New clsPmsErrorLog
        ' All work tables (temp, temp1, temp3, tempptr) are written through this connection to the
        ' current database. This holds even when the rows come from other years' databases.
        Dim cn As New ADODB.Connection
        ' cn is the connection the function writes through. It carries the current database's
        ' Internalpara and party updates on the single-database path, every work-table insert, and
        ' the final bill dialog. It is also passed to each Sk_LoadCusparty call, while reads from
        ' other years go through cn1.
        cn.Open(constring)
        ' myform is late bound, so it must expose mshflexgrid1, label3 and text. Its grid and
        ' captions are reset before the run.
        myform.mshflexgrid1.rows = 0
        ' Zero rows and zero columns empty the caller's own grid, and the label and caption are
        ' blanked, so nothing from an earlier report shows while the dialogs are open.
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim I As Object
        ' K counts every row taken from the name, group and bill grids, whether it was ticked or
        ' taken because nothing was ticked. It is never reset between grids.
        Dim K As Integer

        Dim SQL As String
        Dim dt1 As Date
        ' In VB.NET both names on this line are String. They hold the range as MM/dd/yyyy text for
        ' Jet #...# literals, and each multi-year loop rebuilds them on every pass.
        Dim PdtDtFrom, PdtDtTo As String
        Dim Head As String
        Dim Head2 As String
        Dim Head3 As String
        Dim ListFor As String
        Dim ListWidth As String
        Dim bb As String
        Dim strFor As String
        Dim strWid As String
        Dim Strs As String
        Dim StrP As String
        Dim StrsWid As String
        Dim StrColl As String
        Dim StrC As String
        Dim RptTitle As String
        Dim str2sales As String
        Dim str2trans As String
        Dim strcomm1 As String
        Dim strcomm2 As String
        Dim strcomm3 As String
        Dim strcomm31 As String
        Dim SQLOthers As String
        Dim head1 As String
        Dim DumStr As String
        Dim PPcode As String
        Dim SPP As String
        Dim PrtDCompWise As String
        Dim GrShowCName As String
        Dim BillBybill As String
        Dim TdsPercent As String
        Dim CompWise As Integer
        ' Msh counts the ticked rows in the grid being read and is set back to 0 before each grid.
        ' A count that is still 0 after the ticked loop triggers the take-every-row fallback.
        Dim Msh As Integer
        Dim DefaultMsh As Integer
        Dim BillWs As Integer
        ' SalePersonno keeps parameter.salespersonshow. It picks between the SaleDETAIL form and
        ' the Sale-header form of every salesman query, and it is passed on to the print routine.
        Dim SalePersonno As Integer
        Dim MISS As String
        Dim salepercent As Double
        Dim C1 As String
        Dim C2 As String
        Dim C3 As String
        Dim StrCOmm As String
        Dim rs1 As ADODB.Recordset
        ' cn1, dtFrm and dtTo are parallel arrays. The same index gives one database's connection
        ' and its year bounds, and every ReDim below sizes all three together.
        Dim cn1() As ADODB.Connection
        Dim dtFrm() As Date
        Dim dtTo() As Date
        Dim CommonDtFrm As String
        Dim CommonDtTo As String
        Dim DbPeriod As Object
        Dim PrefbyObj As Object
        Dim PrefbyObjUsed As Object
        Dim Obj As Object
        Dim UseReferenceName As Boolean = False
        ' UseMultiYear decides only whether the database dialog is shown. UseReferenceName, set
        ' only when at least one database row is ticked, switches the lists, bill queries and
        ' print routine to their multi-year forms. If temp333 has rows but nothing is ticked, it
        ' stays False and the single-database path runs.
        Dim UseMultiYear As Boolean = False
        Dim TotDbL As Integer
        Dim Dirname As String

        ' D_pwd and WArea1 are used only in this call. It runs before temp333 is read, because the
        ' check just below chooses the path from whatever temp333 holds after it returns.
        Call preMultiYear(constring, D_pwd, WArea1)

        ' A row in temp333 after preMultiYear switches on the multi-year path. An empty table
        ' keeps the report on the current database only.
        SQL = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"

        Dim rs333 As New ADODB.Recordset
        rs333 = Nothing : rs333 = New ADODB.Recordset
        ' This query and every query below use a static cursor because ADO reports a real
        ' RecordCount for it. A forward-only cursor reports -1, and the RecordCount > 0 tests
        ' would then never pass.
        rs333.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Not rs333.EOF Then
            If rs333.RecordCount > 0 Then
                UseMultiYear = True
            Else
                UseMultiYear = False
            End If
        Else
            UseMultiYear = False
        End If

        rs333 = New ADODB.Recordset
        rs333 = Nothing : rs333 = New ADODB.Recordset
        ' The company row's yearfrom and yearto are the current database's own year and become the
        ' period of slot 0.
        rs333.Open("Select * From Company", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim SD1 As String
        Dim SD2 As String
        ' SD1 and SD2 hold the company year as day-first text only until slot 0 of dtFrm and dtTo
        ' is filled from them. Each branch below blanks them afterwards.
        SD1 = Format(rs333.Fields("yearfrom").Value, "dd/MM/yyyy")
        SD2 = Format(rs333.Fields("yearto").Value, "dd/MM/yyyy")

        If IsNothing(rs333) = False Then
            If rs333.State = 1 Then rs333.Close()
            rs333 = Nothing
        End If

        If UseMultiYear = True Then

            Head = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
            C1 = "3000,1500,1500,1,1"
            C2 = "1,1,1,1,1"

            ' The same temp333 query that switched on this path now fills the dialog, so each row
            ' offered is one temp333 row.
            SQL = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
            RptTitle = "Select Invoice Type Report"
            ' The grid puts a tick in column 1 and the temp333 fields from column 2 on. FROM YEAR
            ' therefore lands in column 3, TO YEAR in column 4, and the packing field, which is
            ' opened as a connection string, in column 6.
            Call Sk_LoadCusparty(SQL, 0, Head, C1, C2, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)
            ' Rejecting this first dialog returns before cn1 is sized or opened and before the
            ' report range is set.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function

            ' A grid with only its header row has no database to offer.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function

            ' The Else branch runs only when the grid reports no rows at all. It then falls back
            ' to the current database alone, as the non-multi-year path does.
            If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
                If Not IsDBNull(cn1) And Not IsNothing(cn1) Then
                    For I = LBound(cn1) To UBound(cn1)
                        cn1(I).Close()
                    Next
                End If
                ' Only rows with a positive tick count. TotDbL ends up as the number of extra
                ' databases. Any tick sets UseReferenceName, which later sends every list through
                ' the work tables and the printing through the MR_ routine.
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1)) > 0 Then
                        TotDbL += 1
                        UseReferenceName = True
                    End If
                Next

                ' An upper bound of TotDbL gives TotDbL + 1 slots. Slot 0 is always the current
                ' database, and slots 1 to TotDbL are the ticked ones in grid order. Two ticked
                ' rows, for example, give cn1(0) to cn1(2).
                ReDim cn1(TotDbL)
                ReDim dtFrm(TotDbL)
                ReDim dtTo(TotDbL)
                cn1(0) = New ADODB.Connection
                ' Slot 0 opens a second connection on the same constring instead of reusing cn.
                ' Reads for the current year then go through cn1(0) like those for any other year,
                ' while work-table writes stay on cn.
                cn1(0).Open(constring)
                dtFrm(0) = CDate(SD1)
                dtTo(0) = CDate(SD2)
                ' sk starts at 1 because slot 0 is already taken by the current database.
                Dim sk As Integer = 1
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1)) > 0 Then
                        Dirname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 6)
                        cn1(sk) = New ADODB.Connection
                        cn1(sk).Open(Dirname)
                        ' The grid text is converted to Date implicitly. dtFrm and dtTo are passed
                        ' on to the print routine, while the list queries below filter every
                        ' database by the same report range.
                        dtFrm(sk) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                        dtTo(sk) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 4)
                        ' sk moves on only for ticked rows, so slots 1 to TotDbL are each filled
                        ' once. With ticks on grid rows 2 and 5, row 2 goes to slot 1 and row 5 to
                        ' slot 2, and sk ends at 3.
                        sk += 1
                    End If
                Next
            Else
                ReDim dtFrm(0)
                ReDim dtTo(0)
                ReDim cn1(0)
                cn1(0) = New ADODB.Connection
                cn1(0).Open(constring)
                dtFrm(0) = CDate(SD1)
                dtTo(0) = CDate(SD2)
            End If
            SD1 = ""
            SD2 = ""
            ' The database dialog is closed once its grid has been read. From here on, everything
            ' taken from it lives in cn1, dtFrm, dtTo and UseReferenceName.
            SK_FrmCusparty.Close()

        Else
            ' Without multi-year data the only database is the current one, with the company year
            ' as its period.
            ReDim dtFrm(0)
            ReDim dtTo(0)
            ReDim cn1(0)
            cn1(0) = New ADODB.Connection
            cn1(0).Open(constring)
            dtFrm(0) = CDate(SD1)
            dtTo(0) = CDate(SD2)
            SD1 = ""
            SD2 = ""
        End If

        ' cdt1 and cdt2 are not locals. From here on the report range is read from them rather
        ' than from cddt1 and cddt2.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim DT3 As New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            ' This second read of the company row serves only the fallback range below, and DT3 is
            ' closed once the range is settled.
            DT3.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date equals midnight with no date part, so an empty end of the range falls
            ' back to the company year.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                ' The company year bounds stand in when the caller gave no range.
                cdt1 = DT3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = DT3.Fields("yearto").Value
                cdt1.AddDays(1)
                dt1 = DT3.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            DT3.Close()

            ' A return of 5 from the date dialog ends the function with no report.
            If Sk_CallDateDialog(constring, 1) = 5 Then Exit Function
        Else
            ' With the universal report date, the dialog appears only when an end of the range is
            ' missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                ' Here a full range from the caller is kept as given, with no company row read and
                ' no dialog shown.
                If Sk_CallDateDialog(constring, 1) = 5 Then Exit Function
            End If

        End If

        ' Jet reads #...# date literals month first, so the range is formatted MM/dd/yyyy whatever
        ' the machine's culture. 5 April 2020 becomes 04/05/2020.
        PdtDtFrom = Format(cdt1, "MM/dd/yyyy")
        PdtDtTo = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are ByVal, so copying the final range into them changes nothing for the
        ' caller. The range travels on through DispRecord slots 3 to 6 and the print-routine
        ' arguments.
        cddt1 = cdt1
        cddt2 = cdt2
        Dim rsui As New ADODB.Recordset
        Dim rsiS As New ADODB.Recordset
        Dim rsst As New ADODB.Recordset
        Dim UseInvDateDiffRange As Boolean = False

        ' Each list string starts with "|SL|" and offers two comma-separated choices. Row 1 of
        ' each dialog grid is the first choice and row 2 the second. The four grids cover sale or
        ' transfer-out, company or group wise, salesman or party commission, and on sale or on
        ' collection.
        str2sales = "|SL|SALE, TRANSFEROUT"
        ' Each list goes into Sk_LoadCusparty followed by a header and two column strings, in the
        ' same order as the four grids are read back below: str2sales, bb, StrCOmm, then StrColl.
        Head = "SELECT TYPE"
        ListFor = "3000"
        ListWidth = "1"

        bb = "|SL|COMPANY WISE, GROUP WISE"
        Head2 = "SELECT TYPE"
        strFor = "3000"
        strWid = "1"

        StrCOmm = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        Strs = "SELECT TYPE"
        StrP = "3000"
        C3 = "1"

        StrColl = "|SL|ON SALE, ON COLLECTION"
        C1 = "SELECT TYPE"
        C2 = "3000"
        C3 = "1"

        RptTitle = "Select Invoice Type Report "
        ' Text1 on this dialog holds the commission percentage on the sale total.
        Call Sk_LoadCusparty(str2sales, 1, Head, ListFor, ListWidth, 1, cn, 0, "COMM % ON SALE TOTAL", "", bb, 1, Head3, strFor, strWid, 2, cn, StrCOmm, 1, Strs, StrP, StrsWid, 2, cn, StrColl, 1, C1, C2, C3, 2, cn, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)

        ' A ticked cbCheckReject ends the function with no report, and the same check follows
        ' every dialog.
        If SK_FrmCusparty.cbCheckReject.Checked Then cn.Close() : Exit Function

        ' If both or neither of sale and transfer-out are ticked, the value is 3, meaning both
        ' kinds of bill. Sale alone gives 1 and transfer-out alone gives 2.
        If ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0)) Then
            DefaultMsh = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            DefaultMsh = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            DefaultMsh = 2
        End If

        ' CompWise is 1 for company wise and 2 for group wise. With neither ticked it stays 0 and
        ' head1 stays empty.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            CompWise = 1
            ' head1 goes unchanged to the print routine and into DispRecord slot 9.
            head1 = "COMPANY WISE "
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            CompWise = 2
            head1 = "GROUP WISE "
        End If

        ' With neither row ticked, MISS stays empty.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            ' MISS is compared as exact text from here on. The list queries, the bill queries and
            ' the dialog choice below all match on these two spellings.
            MISS = "SALESMAN COMMISSION"
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            MISS = "PARTY COMMISSION"
        End If

        ' BillWs is 0 for on sale and 1 for on collection, and it stays 0 when neither is ticked.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            BillWs = 0
        ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
            BillWs = 1
        End If

        ' Val turns empty or non-numeric text into 0, so no entry means 0 per cent.
        salepercent = Val(SK_FrmCusparty.Text1.Text)
        ' cn.Execute writes into RecAffected the number of rows a party update touched, and each
        ' later update overwrites the previous count.
        Dim RecAffected As Long
        Dim Msg As Object
        RecAffected = 0
        Dim RefMsgShown As Boolean = False

        ' Company-wise columns are headed by each company's Ref By (party.prefby, accounttype 2)
        ' instead of its full name. The Internalpara flag InReportUseRefbyForCompany records
        ' whether that is in use, and a missing flag row is inserted as 0.
        If CompWise = 1 Then
            ' On a single database only cn is checked. With extra databases, the loop below
            ' repeats the same steps on each slot of cn1, including slot 0, which is the current
            ' database again.
            If UseReferenceName = False Then
                SQL = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                rsui = Nothing : rsui = New ADODB.Recordset
                rsui.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' Both flags start at 0 before the read, so a failed or empty read counts as flag
                ' 0.
                PrefbyObj = 0 : PrefbyObjUsed = 0
                If Not rsui.EOF Then
                    If rsui.RecordCount > 0 Then
                        ' The flag is compared with 1 below. With Option Strict Off, a stored 1
                        ' passes that test whether it is held as a number or as text.
                        PrefbyObj = rsui.Fields("FieldValue1").Value
                    Else
                        ' An empty result and a missing row both lead to inserting a flag of 0.
                        ' PrefbyObj then stays 0 for this run, so the two checks below decide what
                        ' happens.
                        SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                        rsiS = Nothing : rsiS = New ADODB.Recordset
                        ' Opening a recordset on an INSERT or UPDATE makes ADO run the statement.
                        ' The recordset that comes back holds no rows and is simply replaced the
                        ' next time.
                        rsiS.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    End If
                Else
                    SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                    rsiS = Nothing : rsiS = New ADODB.Recordset
                    rsiS.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If

                ' A flag of 1 holds only while at least one company still has a non-empty prefby;
                ' otherwise it is treated as 0.
                If PrefbyObj = 1 Then
                    ' This query and the one in the next block test the same thing: whether at
                    ' least one company (accounttype 2) has a non-empty prefby.
                    SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                    rsui = Nothing : rsui = New ADODB.Recordset
                    rsui.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not rsui.EOF Then
                        If rsui.RecordCount > 0 Then
                        Else
                            PrefbyObj = 0
                        End If
                    Else
                        PrefbyObj = 0
                    End If
                End If

                ' If the flag is 0 but some prefby values are already filled, the flag is set to 1
                ' and the blank ones get the first six characters of the name without asking.
                ' "ABCDEFGH" becomes "ABCDEF".
                If PrefbyObj = 0 Then
                    ' Trace for a flag of 1 with every prefby blank: the block above drops the
                    ' flag to 0, this query again finds nothing, PrefbyObjUsed stays 0, and the
                    ' user is asked below.
                    SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                    rsui = Nothing : rsui = New ADODB.Recordset
                    rsui.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not rsui.EOF Then
                        If rsui.RecordCount > 0 Then
                            ' PrefbyObjUsed records that some Ref By values were already present.
                            ' That is what keeps the confirmation prompt below from appearing for
                            ' this database.
                            PrefbyObjUsed = 1
                            SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                            rsiS = Nothing : rsiS = New ADODB.Recordset
                            rsiS.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            ' Jet's mid starting at 1 keeps up to six characters, so a name
                            ' shorter than six, such as "ABC", is copied whole. Only blank or null
                            ' prefby rows are touched, so values already typed in are kept.
                            SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                            cn.Execute(SQL, RecAffected)
                            Msg = ""
                            Msg = "Ref By Field is updated successfuly with" & Chr(13) & _
                            "first six characters of company name" & Chr(13) & _
                            "If further changes needed in Ref By field," & Chr(13) & _
                            "plz change from account master."
                            Obj = ShowCustomeMsgBoxJK(Msg, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            UseInvDateDiffRange = True
                        End If
                    End If
                End If

                ' If nothing is filled and the flag is 0, the user must confirm before blanks are
                ' filled. On Cancel the flag stays 0 and party is left untouched.
                If PrefbyObjUsed = 0 And PrefbyObj = 0 Then
                    ' Obj is set to 0 first, so if the message box call fails under Resume Next,
                    ' the result is not taken as a Confirm.
                    Obj = 0
                    Msg = ""
                    Msg = "In this report we will use company name as column name." & Chr(13) & Chr(10) & _
                    "As usual company name length may exceed 10 characters." & Chr(13) & Chr(10) & _
                    "Here we will use Ref By or Pcode from account master" & Chr(13) & Chr(10) & _
                    "as company name. Kindly Confirm to put first six" & Chr(13) & Chr(10) & _
                    "characters of company name in Ref By automatically."
                    Obj = ShowCustomeMsgBoxJK(Msg, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                    ' Only a return of 1 runs the two updates. Any other return leaves
                    ' Internalpara and party unchanged for this run.
                    If Obj = 1 Then
                        SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                        rsiS = Nothing : rsiS = New ADODB.Recordset
                        rsiS.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        ' The flag is set to 1 before the party rows are filled. On the next run,
                        ' the flag then reads 1, the check above finds filled prefby values, and
                        ' neither the automatic fill nor the prompt runs again.
                        SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                        cn.Execute(SQL, RecAffected)
                        Msg = ""
                        Msg = "Ref By Field is updated successfuly." & Chr(13) & _
                        "If further changes needed in Ref By field," & Chr(13) & _
                        "plz change from account master."
                        Obj = ShowCustomeMsgBoxJK(Msg, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                        UseInvDateDiffRange = True
                    End If
                End If

                ' UseInvDateDiffRange is true whenever Ref By names are in use for this run, and
                ' it is passed to the print routine.
                If PrefbyObj = 1 Then UseInvDateDiffRange = True
            Else
                ' The same Ref By check runs against every selected database, each with its own
                ' flag and party table.
                For I = LBound(cn1) To UBound(cn1)
                    SQL = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                    rsui = Nothing : rsui = New ADODB.Recordset
                    rsui.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' PrefbyObj and PrefbyObjUsed are reset for each database, but
                    ' UseInvDateDiffRange and RefMsgShown carry across the loop. One database
                    ' using Ref By names is therefore enough to set UseInvDateDiffRange for the
                    ' whole run.
                    PrefbyObj = 0 : PrefbyObjUsed = 0
                    If Not rsui.EOF Then
                        If rsui.RecordCount > 0 Then
                            PrefbyObj = rsui.Fields("FieldValue1").Value
                        Else
                            SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                            rsiS = Nothing : rsiS = New ADODB.Recordset
                            rsiS.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        End If
                    Else
                        SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                        rsiS = Nothing : rsiS = New ADODB.Recordset
                        rsiS.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    End If

                    If PrefbyObj = 1 Then
                        SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                        rsui = Nothing : rsui = New ADODB.Recordset
                        rsui.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not rsui.EOF Then
                            If rsui.RecordCount > 0 Then
                            Else
                                PrefbyObj = 0
                            End If
                        Else
                            PrefbyObj = 0
                        End If
                    End If

                    If PrefbyObj = 0 Then
                        SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                        rsui = Nothing : rsui = New ADODB.Recordset
                        rsui.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not rsui.EOF Then
                            If rsui.RecordCount > 0 Then
                                PrefbyObjUsed = 1
                                SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                                rsiS = Nothing : rsiS = New ADODB.Recordset
                                rsiS.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                                cn1(I).Execute(SQL, RecAffected)

                                ' RefMsgShown limits the notice to one showing across all
                                ' databases.
                                If RefMsgShown = False Then
                                    Msg = ""
                                    Msg = "Ref By Field is updated successfuly with" & Chr(13) & _
                                    "first six characters of company name" & Chr(13) & _
                                    "If further changes needed in Ref By field," & Chr(13) & _
                                    "plz change from account master."
                                    Obj = ShowCustomeMsgBoxJK(Msg, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                                End If

                                UseInvDateDiffRange = True
                                ' RefMsgShown also stops the confirmation prompt for later
                                ' databases. If one database was filled automatically, a later
                                ' database with no Ref By values at all skips the prompt, keeps
                                ' Obj at 0 and stays blank.
                                RefMsgShown = True
                            End If
                        End If
                    End If

                    If PrefbyObjUsed = 0 And PrefbyObj = 0 Then
                        Obj = 0
                        Msg = ""
                        ' Once any notice has been shown, the prompt is not raised again. Obj then
                        ' stays 0, so this database's blank prefby values are left unchanged.
                        If RefMsgShown = False Then
                            Msg = "In this report we will use company name as column name." & Chr(13) & Chr(10) & _
                            "As usual company name length may exceed 10 characters." & Chr(13) & Chr(10) & _
                            "Here we will use Ref By or Pcode from account master" & Chr(13) & Chr(10) & _
                            "as company name. Kindly Confirm to put first six" & Chr(13) & Chr(10) & _
                            "characters of company name in Ref By automatically."
                            Obj = ShowCustomeMsgBoxJK(Msg, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                        End If
                        ' Three databases, none with a prefby: slot 0 shows the prompt, and
                        ' Confirm fills only slot 0. Slots 1 and 2 skip the prompt because
                        ' RefMsgShown is now set, so their blank prefby values are left as they
                        ' are.
                        If Obj = 1 Then
                            SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                            rsiS = Nothing : rsiS = New ADODB.Recordset
                            rsiS.Open(SQL, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                            cn1(I).Execute(SQL, RecAffected)
                            Msg = ""
                            Msg = "Ref By Field is updated successfuly." & Chr(13) & _
                            "If further changes needed in Ref By field," & Chr(13) & _
                            "plz change from account master."
                            Obj = ShowCustomeMsgBoxJK(Msg, "&OK", "Company Wise Salesman Commission", "", "1", enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            UseInvDateDiffRange = True
                        End If
                        ' RefMsgShown is set whether the user confirmed or cancelled, so a Cancel
                        ' in one database also skips the prompt for every later one.
                        RefMsgShown = True
                    End If

                    If PrefbyObj = 1 Then UseInvDateDiffRange = True
                Next
            End If
        End If

        ' parameter.salespersonshow decides where the salesman is stored. A value of 2 means on
        ' each SaleDETAIL line; anything else means on the Sale header.
        SQL = "SELECT parameter.* FROM parameter"
        rsui = Nothing : rsui = New ADODB.Recordset
        rsui.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' With no parameter row the field read fails and is skipped. SalePersonno then stays 0,
        ' which takes the header-level path.
        If rsui.RecordCount > 0 Then rsui.MoveFirst()
        ' Only the first parameter row is read, since MoveFirst goes there whenever any row
        ' exists.
        SalePersonno = rsui.Fields("salespersonshow").Value
        If IsNothing(rsui) = False Then
            If rsui.State = 1 Then rsui.Close()
            rsui = Nothing
        End If

        ' For a single database, the next dialog reads the salesman list (SQLOthers) and the party
        ' list (strcomm1) straight from cn.
        If UseReferenceName = False Then
            If MISS = "SALESMAN COMMISSION" Then
                If SalePersonno = 2 Then
                    ' The first half of each union lists names from bills whose Pcode evaluates to
                    ' 0, with no date limit. The second half lists names from bills whose Invdate
                    ' falls inside the range.
                    SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"

                    ' Here the salesman code is read from each SaleDETAIL line. A bill with lines
                    ' for two salesmen therefore puts both in the list, and DISTINCT keeps each
                    ' name and code pair once.
                    str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                Else
                    ' With the salesman held on the Sale header, each bill contributes at most one
                    ' salesman to the list.
                    SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"

                    str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                End If
            ElseIf MISS = "REFBY COMMISSION" Then
                SQL = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"

                str2sales = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                str2trans = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"

            ElseIf MISS = "PARTY COMMISSION" Then
                ' Party commission builds the same salesman-based SQLOthers as the header-level
                ' salesman case, but its dialog below is filled from strcomm1, not from SQLOthers.
                SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"

                str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
            End If

            ' Parties are matched on Sale.Pcode or Transferout.Pcode, which is the billed party,
            ' not the salesman field.
            StrCOmm = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"

            strcomm3 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
            strcomm31 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"

            ' DefaultMsh picks which bill tables feed the lists. UNION also drops duplicate names,
            ' so anyone found on both sales and transfers appears once.
            If DefaultMsh = 1 Then

                ' For sales only (1), the undated half from bills whose Pcode evaluates to 0 is
                ' joined to the dated sale half, and the whole list is sorted by name.
                SQLOthers = SQL + " UNION " + str2sales + " Order By Name"
                strcomm1 = StrCOmm + " UNION " + strcomm3 + " Order By Name"

            ElseIf DefaultMsh = 2 Then

                ' For transfer-outs only (2), the undated half still comes from the Sale table,
                ' while the dated half comes from Transferout.
                SQLOthers = SQL + " UNION " + str2trans + " Order By Name"
                strcomm1 = StrCOmm + " UNION " + strcomm31 + " Order By Name"

            ElseIf DefaultMsh = 3 Then

                ' When both kinds are wanted (3), the two dated halves are joined and the undated
                ' half is left out.
                SQLOthers = str2sales + " UNION " + str2trans + " Order By Name"
                strcomm1 = strcomm3 + " UNION " + strcomm31 + " Order By Name"
            End If

        Else
            ' On the multi-year path, names from every database are gathered in temp (salesmen)
            ' and temp1 (parties) in the current database. Both tables are emptied first so an
            ' earlier run's rows do not mix in.
            SQL = "delete * from temp"
            cn.Execute(SQL)
            SQL = "delete * from temp1"
            cn.Execute(SQL)
            ' The loop visits each slot of cn1, slot 0 first. Every pass adds its rows to temp and
            ' temp1 without clearing them, so both tables end up holding the names from all
            ' databases together.
            For I = LBound(cn1) To UBound(cn1)
                ' Splitting the range and rebuilding it with DateSerial gives the same dates, and
                ' every database is filtered by that one range.
                CommonDtFrm = Format(CDate(cdt1), "MM")
                ' The pieces are text, and DateSerial takes them back as numbers under Option
                ' Strict Off. 5 April 2020 splits into "04", "05" and "2020" and is rebuilt as the
                ' same day.
                Dim DayFrom As String = Format(CDate(cdt1), "dd")
                Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                CommonDtTo = Format(CDate(cdt2), "MM")
                Dim DayTo As String = Format(CDate(cdt2), "dd")
                Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                Dim ddt As Object
                Dim ddt1 As Object
                ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                ' DbPeriod labels a slot by its own year bounds. A slot running from 1 April 2020
                ' to 31 March 2021 gives "Apr 20-Mar 21" on an English culture.
                DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                ' These list queries have the same text as in the single-database branch. They are
                ' rebuilt on each pass because PdtDtFrom and PdtDtTo are reassigned at the top of
                ' the loop.
                If MISS = "SALESMAN COMMISSION" Then
                    If SalePersonno = 2 Then
                        SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                        str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                        str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    Else
                        SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                        str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                        str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    End If
                ElseIf MISS = "REFBY COMMISSION" Then
                    SQL = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    str2sales = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    str2trans = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                ElseIf MISS = "PARTY COMMISSION" Then
                    SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    str2sales = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                    str2trans = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                End If

                StrCOmm = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                strcomm3 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"
                strcomm31 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" + PdtDtFrom + "# And #" + PdtDtTo + "#"

                If DefaultMsh = 1 Then

                    SQLOthers = SQL + " UNION " + str2sales + " Order By Name"
                    strcomm1 = StrCOmm + " UNION " + strcomm3 + " Order By Name"

                ElseIf DefaultMsh = 2 Then

                    SQLOthers = SQL + " UNION " + str2trans + " Order By Name"
                    strcomm1 = StrCOmm + " UNION " + strcomm31 + " Order By Name"

                ElseIf DefaultMsh = 3 Then

                    SQLOthers = str2sales + " UNION " + str2trans + " Order By Name"
                    strcomm1 = strcomm3 + " UNION " + strcomm31 + " Order By Name"
                End If

                If MISS = "REFBY COMMISSION" Then
                    ' For the REFBY source the doctor's SNO is aliased as PCODE, so the insert
                    ' loop can read one field name.
                    strcomm2 = "SELECT DISTINCT NAME,SNO as PCODE FROM (" + SQLOthers + ")"
                    ' str2sales is reused here to hold the wrapped party query. Its earlier
                    ' sale-list text is no longer needed once SQLOthers has been built.
                    str2sales = "SELECT DISTINCT NAME,PCODE FROM (" + strcomm1 + ")"
                Else

                    ' Wrapping each union in SELECT DISTINCT NAME,PCODE gives both recordsets the
                    ' same two field names, which the insert loops below read.
                    strcomm2 = "SELECT DISTINCT NAME,PCODE FROM (" + SQLOthers + ")"
                    str2sales = "SELECT DISTINCT NAME,PCODE FROM (" + strcomm1 + ")"
                End If

                rs1 = Nothing : rs1 = New ADODB.Recordset
                rs1.Open(strcomm2, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not rs1.EOF Then
                    If rs1.RecordCount > 0 Then
                        ' Each row becomes its own INSERT, run at once through cn, so a database
                        ' returning 200 names costs 200 statements on the current database.
                        While Not rs1.EOF
                            ' Quotes in the name are doubled for the SQL literal. The code goes
                            ' through Val, so a null or non-numeric code is stored as 0.
                            SQL = "insert into temp(dstring,dlong) values('" + Replace(rs1.Fields("name").Value.ToString(), "'", "''") + "'," + Val(rs1.Fields("pcode").Value.ToString()).ToString() + ")"
                            cn.Execute(SQL)
                            rs1.MoveNext()
                        End While
                    End If
                End If

                rs1 = Nothing : rs1 = New ADODB.Recordset
                rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not rs1.EOF Then
                    If rs1.RecordCount > 0 Then
                        While Not rs1.EOF
                            ' A party "D'Souza" with code "15" is stored as ('D''Souza',15), and a
                            ' party whose code is null is stored with dlong 0.
                            SQL = "insert into temp1(dstring,dlong) values('" + Replace(rs1.Fields("name").Value.ToString(), "'", "''") + "'," + Val(rs1.Fields("pcode").Value.ToString()).ToString() + ")"
                            cn.Execute(SQL)
                            rs1.MoveNext()
                        End While
                    End If
                End If

            Next
            ' DISTINCT applies to name and code together, so one name stored under different codes
            ' in different years shows twice.
            SQLOthers = "Select Distinct dstring as Name,dlong as PCODE From temp order by dstring"
            strcomm1 = "Select Distinct dstring as Name,dlong as PCODE From temp1 order by dstring"
        End If

        ' The dialog form is reused, so its grids are cleared before the next load.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' tempptr collects the bills gathered on the multi-year path. It is emptied here so only
        ' this run's bills are listed.
        SQL = "delete * from tempptr"
        cn.Execute(SQL)

        ' Each header names two columns, matching the name and code fields that every list query
        ' returns.
        Head = "SELECT SALESMAN,CODE"
        Head2 = "SELECT PARTY,CODE"
        ' Only account groups with at least one CoMMission row are offered.
        StrC = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"

        C1 = "SELECT GROUP,GROUP NO"
        C2 = "3000,1000"
        C3 = "1,1"

        RptTitle = "Select SalesMan Party Wise Report"

        ' Party commission shows parties and groups; otherwise the dialog shows salesmen, parties
        ' and groups. In each grid, column 1 is the tick, column 2 the name and column 3 the code.
        If MISS = "PARTY COMMISSION" Then
            Call Sk_LoadCusparty(strcomm1, 0, Head2, "3000,1000", "1,1", 1, cn, 0, "TDS DEDUCTION %", "", StrC, 0, C1, C2, C3, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)
            Msh = 0
            ' A header-only grid leaves nothing to choose, so the run ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Ticked rows build DumStr, a list of quoted names for an SQL IN clause, and
                ' PPcode, a list of bare codes. Ticks on "A'B" (code 12) and "C" (code 7) give
                ' 'A''B','C' and 12,7.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                    If DumStr = "" Then
                        DumStr = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        DumStr = DumStr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If PPcode = "" Then
                        PPcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        PPcode = PPcode + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    K += 1
                    Msh = Msh + 1
                End If
            Next

            ' With nothing ticked every row is taken, so no tick means all.
            If Msh = 0 Then
                ' This fallback walks the same rows and builds the same two lists as the ticked
                ' loop, but without checking the tick column.
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If DumStr = "" Then
                        DumStr = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        DumStr = DumStr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If PPcode = "" Then
                        PPcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        PPcode = PPcode + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    K += 1
                Next
            End If

            Msh = 0
            'group
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Exit Function
            ' Group codes collect in GrShowCName for the print routine. As above, no tick means
            ' all groups.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                ' Groups go in by code only and unquoted, so ticking groups 4 and 11 gives
                ' GrShowCName "4,11".
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1) = 1 Then
                    If GrShowCName = "" Then
                        GrShowCName = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    Else
                        GrShowCName = GrShowCName & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    End If
                    K += 1
                    Msh = Msh + 1
                End If
            Next
            If Msh = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If GrShowCName = "" Then
                        GrShowCName = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    Else
                        GrShowCName = GrShowCName & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    End If
                    K += 1
                Next
            End If
        Else
            ' Here the first grid holds salesmen from SQLOthers, the second holds parties from
            ' strcomm1, and the third holds groups from StrC. Each grid has the tick, name and
            ' code layout.
            Call Sk_LoadCusparty(SQLOthers, 0, Head, "3000,1000", "1,1", 1, cn, 0, "TDS DEDUCTION %", "", strcomm1, 0, Head3, "3000,1000", "1,1", 1, cn, StrC, 0, C1, C2, C3, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)

            'salesman
            Msh = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Salesmen fill PrtDCompWise with quoted names and SPP with codes. The bill
                ' queries filter salespersonNO by SPP.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                    ' Ticking salesmen "R" (code 3) and "S" (code 9) gives PrtDCompWise 'R','S'
                    ' and SPP 3,9. With no tick, the fallback below builds the same from every
                    ' row.
                    If PrtDCompWise = "" Then
                        PrtDCompWise = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        PrtDCompWise = PrtDCompWise + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If SPP = "" Then
                        SPP = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        SPP = SPP + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    K += 1
                    Msh = Msh + 1
                End If
            Next

            If Msh = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If PrtDCompWise = "" Then
                        PrtDCompWise = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        PrtDCompWise = PrtDCompWise + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If SPP = "" Then
                        SPP = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    Else
                        SPP = SPP + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 3)
                    End If
                    K += 1
                Next
            End If

            Msh = 0

            'party
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Exit Function
            ' Parties in this branch fill the same DumStr and PPcode as in the party-commission
            ' branch.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                ' In this branch party names and codes come from the second grid, because the
                ' salesman list took the first grid of this dialog.
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1) = 1 Then
                    If DumStr = "" Then
                        DumStr = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        DumStr = DumStr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If PPcode = "" Then
                        PPcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    Else
                        PPcode = PPcode + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    End If
                    K += 1
                    Msh = Msh + 1
                End If
            Next
            If Msh = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If DumStr = "" Then
                        DumStr = "'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") + "'"
                    Else
                        DumStr = DumStr + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") + "'"
                    End If
                    If PPcode = "" Then
                        PPcode = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    Else
                        PPcode = PPcode + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 3)
                    End If
                    K += 1
                Next
            End If

            Msh = 0

            'group
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then Exit Function
            ' In this dialog the groups sit in the third grid, and their codes fill GrShowCName
            ' just as in the party-commission branch.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 1) = 1 Then
                    If GrShowCName = "" Then
                        GrShowCName = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 3)
                    Else
                        GrShowCName = GrShowCName & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 3)
                    End If
                    K += 1
                    Msh = Msh + 1
                End If
            Next
            If Msh = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If GrShowCName = "" Then
                        GrShowCName = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 3)
                    Else
                        GrShowCName = GrShowCName & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(I, 3)
                    End If
                    K += 1
                Next
            End If
        End If

        ' The reject box is checked only after all three grids have been read, so a rejection
        ' discards the name and group lists built above.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function

        ' An empty name list leaves nothing to filter bills by, so the run ends.
        If MISS = "PARTY COMMISSION" Then
            If DumStr = "" Then Exit Function
        Else
            If PrtDCompWise = "" Then Exit Function
        End If

        ' Text1 on the second dialog holds the TDS deduction percentage. Val normalises it: "2.5"
        ' stays "2.5", and blank or non-numeric text becomes "0".
        TdsPercent = CStr(Val(SK_FrmCusparty.Text1.Text))

        ' The grids are cleared again because the bill dialog reuses them.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' Bill lists always filter by party name through party.pNAME. Salesman commission also
        ' filters by the salesman codes in SPP, and party commission by the party codes in PPcode.
        If UseReferenceName = False Then
            If MISS = "SALESMAN COMMISSION" Then
                If SalePersonno = 2 Then
                    If DefaultMsh = 1 Then
                        ' DumStr holds quoted names, while SPP and PPcode are inserted bare as
                        ' numeric lists such as 3,9. Bills with no series sort as if their series
                        ' were 'A', so a blank series lands among or before series starting with
                        ' letters after A.
                        SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND saleDETAIL.salespersonNO IN (" & SPP & ") ORDER BY iif(not isnull(seriesname) and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                    ElseIf DefaultMsh = 2 Then
                        ' Transfer-out bills have no series column, so an empty SERIESNAME keeps
                        ' the same three columns the sale query returns.
                        SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SPP & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                    Else
                        ' When both kinds are listed, type 'A' marks sales and 'B' transfer-outs,
                        ' so sale bills sort ahead. Transfer-outs have no series, so an empty
                        ' SERIESNAME keeps the columns of the two halves aligned.
                        SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND saleDETAIL.salespersonNO IN (" & SPP & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                              "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SPP & ")) ORDER BY type,seriesname,CSNO,INVNO"
                    End If
                Else
                    ' With the salesman on the Sale header, the detail join is dropped, and
                    ' sale.salespersonNO or TRANSFEROUT.salespersonNO is filtered by SPP instead.
                    If DefaultMsh = 1 Then
                        SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.salespersonNO IN (" & SPP & ") ORDER BY iif(not isnull(seriesname) and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                    ElseIf DefaultMsh = 2 Then
                        ' Transfer-out bills are ordered by CSNO and bill number only, since they
                        ' carry no series.
                        SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.salespersonNO IN (" & SPP & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                    Else
                        SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.salespersonNO IN (" & SPP & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                              "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.salespersonNO IN (" & SPP & ")) ORDER BY type,seriesname,CSNO,INVNO"
                    End If
                End If
            Else
                ' Party commission filters by both the ticked names and their codes. DumStr and
                ' PPcode come from the same grid rows, so the two conditions pick out the same
                ' parties.
                If DefaultMsh = 1 Then
                    SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.PCODE IN (" & PPcode & ") ORDER BY iif(not isnull(seriesname) and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                ElseIf DefaultMsh = 2 Then
                    SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.PCODE IN (" & PPcode & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                Else
                    SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.PCODE IN (" & PPcode & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                              "SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.PCODE IN (" & PPcode & ")) ORDER BY type,seriesname,CSNO,INVNO"
                End If
            End If
        Else

            ' On the multi-year path each database's bills are copied into tempptr: ProductName
            ' holds invno, pno1 holds csno, GroupName holds seriesname and Companyname holds type.
            ' The dialog reads them back with DISTINCT, so an identical bill row found in two
            ' databases is offered once.
            If MISS = "SALESMAN COMMISSION" Then
                If SalePersonno = 2 Then
                    If DefaultMsh = 1 Then
                        ' SQL is blanked before the loop and set again only after every database
                        ' has been copied into tempptr. The bill dialog therefore reads tempptr,
                        ' not any one database's query.
                        SQL = ""
                        str2sales = ""
                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            ' Each database runs the same bill query text over the same range;
                            ' only the connection cn1(I) changes from pass to pass.
                            str2sales = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND saleDETAIL.salespersonNO IN (" & SPP & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        ' csno goes through Val before being stored as text, so a
                                        ' blank or null CSNO is stored as "0".
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                        ' The CSNO stored is Val's result turned back into text,
                                        ' so "0045" is written as "45" and "12A" as "12".
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        ' The outer DISTINCT and ORDER BY decide what the bill dialog shows: one
                        ' row per bill number, CSNO and series, ordered by series, then CSNO, then
                        ' bill number.
                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    ElseIf DefaultMsh = 2 Then
                        SQL = ""
                        str2sales = ""
                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            str2sales = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SPP & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        ' Transfer-out rows return an empty seriesname, so
                                        ' GroupName is stored as empty text for them.
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    Else
                        SQL = ""
                        str2sales = ""
                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            str2sales = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND saleDETAIL.salespersonNO IN (" & SPP & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                                 "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SPP & ")) ORDER BY type,seriesname,CSNO,INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        ' Only the mixed case (3) writes Companyname, since only
                                        ' its query returns the 'A' or 'B' type field.
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "','" + Replace(rs1.Fields("type").Value.ToString(), "'", "''") + "')"
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        ' Companyname carries the 'A' or 'B' type back out, which keeps sale bills
                        ' ahead of transfer-outs.
                        SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                    End If
                Else
                    ' With the salesman on the Sale header, these per-database bill queries drop
                    ' the detail join and filter the header's salespersonNO by SPP, just as the
                    ' single-database branch does.
                    If DefaultMsh = 1 Then
                        SQL = ""
                        str2sales = ""
                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            str2sales = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.salespersonNO IN (" & SPP & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    ElseIf DefaultMsh = 2 Then
                        SQL = ""
                        str2sales = ""

                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            str2sales = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.salespersonNO IN (" & SPP & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    Else
                        SQL = ""
                        str2sales = ""
                        For I = LBound(cn1) To UBound(cn1)
                            CommonDtFrm = Format(CDate(cdt1), "MM")
                            Dim DayFrom As String = Format(CDate(cdt1), "dd")
                            Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                            CommonDtTo = Format(CDate(cdt2), "MM")
                            Dim DayTo As String = Format(CDate(cdt2), "dd")
                            Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                            Dim ddt As Object
                            Dim ddt1 As Object
                            ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                            PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                            ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                            PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                            DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                            str2sales = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.salespersonNO IN (" & SPP & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                              "SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.salespersonNO IN (" & SPP & ")) ORDER BY type,seriesname,CSNO,INVNO"
                            rs1 = Nothing : rs1 = New ADODB.Recordset
                            rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Not rs1.EOF Then
                                If rs1.RecordCount > 0 Then
                                    While Not rs1.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "','" + Replace(rs1.Fields("type").Value.ToString(), "'", "''") + "')"
                                        cn.Execute(SQL)
                                        rs1.MoveNext()
                                    End While
                                End If
                            End If
                        Next

                        SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                    End If
                End If
            Else
                ' For party commission, the per-database queries filter each bill's own PCODE by
                ' PPcode, matching the single-database branch.
                If DefaultMsh = 1 Then
                    SQL = ""
                    str2sales = ""
                    For I = LBound(cn1) To UBound(cn1)
                        CommonDtFrm = Format(CDate(cdt1), "MM")
                        Dim DayFrom As String = Format(CDate(cdt1), "dd")
                        Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                        CommonDtTo = Format(CDate(cdt2), "MM")
                        Dim DayTo As String = Format(CDate(cdt2), "dd")
                        Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                        Dim ddt As Object
                        Dim ddt1 As Object
                        ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                        PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                        ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                        PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                        DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                        str2sales = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.PCODE IN (" & PPcode & ") ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                        rs1 = Nothing : rs1 = New ADODB.Recordset
                        rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not rs1.EOF Then
                            If rs1.RecordCount > 0 Then
                                While Not rs1.EOF
                                    SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                    cn.Execute(SQL)
                                    rs1.MoveNext()
                                End While
                            End If
                        End If
                    Next

                    SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                ElseIf DefaultMsh = 2 Then
                    SQL = ""
                    str2sales = ""
                    For I = LBound(cn1) To UBound(cn1)
                        CommonDtFrm = Format(CDate(cdt1), "MM")
                        Dim DayFrom As String = Format(CDate(cdt1), "dd")
                        Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                        CommonDtTo = Format(CDate(cdt2), "MM")
                        Dim DayTo As String = Format(CDate(cdt2), "dd")
                        Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                        Dim ddt As Object
                        Dim ddt1 As Object
                        ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                        PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                        ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                        PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                        DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                        str2sales = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.PCODE IN (" & PPcode & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                        rs1 = Nothing : rs1 = New ADODB.Recordset
                        rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not rs1.EOF Then
                            If rs1.RecordCount > 0 Then
                                While Not rs1.EOF
                                    SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "')"
                                    cn.Execute(SQL)
                                    rs1.MoveNext()
                                End While
                            End If
                        End If
                    Next

                    SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                Else
                    SQL = ""
                    str2sales = ""
                    For I = LBound(cn1) To UBound(cn1)
                        CommonDtFrm = Format(CDate(cdt1), "MM")
                        Dim DayFrom As String = Format(CDate(cdt1), "dd")
                        Dim YearFrom As String = Format(CDate(cdt1), "yyyy")
                        CommonDtTo = Format(CDate(cdt2), "MM")
                        Dim DayTo As String = Format(CDate(cdt2), "dd")
                        Dim YearTo As String = Format(CDate(cdt2), "yyyy")

                        Dim ddt As Object
                        Dim ddt1 As Object
                        ddt = DateSerial(YearFrom, CommonDtFrm, DayFrom)
                        PdtDtFrom = Format(ddt, "MM/dd/yyyy")
                        ddt1 = DateSerial(YearTo, CommonDtTo, DayTo)
                        PdtDtTo = Format(ddt1, "MM/dd/yyyy")
                        DbPeriod = Format(dtFrm(I), "MMM yy") + "-" + Format(dtTo(I), "MMM yy")

                        str2sales = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND SALE.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND sale.PCODE IN (" & PPcode & ")  ORDER BY iif(seriesname<>null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION " + _
                             "SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" + DumStr + ") AND TRANSFEROUT.INVDATE between # " + PdtDtFrom + "# and # " + PdtDtTo + "# AND TRANSFEROUT.PCODE IN (" & PPcode & ")) ORDER BY type,seriesname,CSNO,INVNO"
                        rs1 = Nothing : rs1 = New ADODB.Recordset
                        rs1.Open(str2sales, cn1(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Not rs1.EOF Then
                            If rs1.RecordCount > 0 Then
                                While Not rs1.EOF
                                    SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" + Replace(rs1.Fields("invno").Value.ToString(), "'", "''") + "','" + Val(rs1.Fields("csno").Value.ToString()).ToString() + "','" + Replace(rs1.Fields("seriesname").Value.ToString(), "'", "''") + "','" + Replace(rs1.Fields("type").Value.ToString(), "'", "''") + "')"
                                    cn.Execute(SQL)
                                    rs1.MoveNext()
                                End While
                            End If
                        End If
                    Next

                    SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName<>null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                End If
            End If
        End If

        RptTitle = "Select Bill Wise Report"

        ' The bill dialog shows the bill number in column 2, and the chosen numbers become
        ' BillBybill.
        Call Sk_LoadCusparty(SQL, 0, "SELECT BILL NO", "3000", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, RptTitle, "", "", False)
        ' Rejecting here comes after any tempptr rows were written, and those rows stay until the
        ' next run empties tempptr.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Exit Function

        Msh = 0

        ' A bill grid with only its header row means no bill matched, so the run ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        ' Ticking bills S/101 and S/102 gives 'S/101','S/102'. A bill number containing a quote,
        ' such as A'1, is written as 'A''1'.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 1) = 1 Then
                If BillBybill = "" Then
                    BillBybill = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                Else
                    BillBybill = BillBybill + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                End If
                ' On the multi-year path each chosen bill is also written to temp3 in the current
                ' database.
                If UseReferenceName = True Then
                    ' string1 gets the same quote-doubled bill number as BillBybill, one row per
                    ' chosen bill.
                    SQL = "insert into temp3(string1) values('" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "')"
                    cn.Execute(SQL)
                End If
                K += 1
                Msh = Msh + 1
            End If
        Next
        ' No tick means every listed bill, and on the multi-year path all of them go to temp3 as
        ' well.
        If Msh = 0 Then
            For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If BillBybill = "" Then
                    BillBybill = "'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                Else
                    BillBybill = BillBybill + ",'" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "'"
                End If
                If UseReferenceName = True Then
                    SQL = "insert into temp3(string1) values('" + Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(I, 2), "'", "''") + "')"
                    cn.Execute(SQL)
                End If
                K += 1
            Next
        End If
        ' The dialog is closed only after the bill grid has been read. From here on, the choices
        ' travel as strings and numbers, not through the form.
        SK_FrmCusparty.Close()

        ' DispRecord is an array, so the writes below reach the caller's array even though it is
        ' passed ByVal. Its first dimension must have room for DispStack + 1, and its second must
        ' reach index 19.
        DispStack = DispStack + 1
        ' The row keeps the form, connection, range and every choice at fixed positions, so
        ' anything that reads it back depends on this order.
        DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & 5
        ' Slot 1 keeps a reference to the caller's form object itself, and slot 2 the connection
        ' string, not an open connection.
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        ' Slots 3 and 4 keep the month-first Jet text, while slots 5 and 6 hold CStr of the same
        ' dates, whose layout follows the machine's culture.
        DispRecord(DispStack, 3) = PdtDtFrom
        DispRecord(DispStack, 4) = PdtDtTo
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' Slots 7, 8, 16 and 17 hold whole numbers turned into text with CStr, so 3 is stored as
        ' "3".
        DispRecord(DispStack, 7) = CStr(DefaultMsh)
        DispRecord(DispStack, 8) = CStr(CompWise)
        DispRecord(DispStack, 9) = head1
        DispRecord(DispStack, 10) = MISS
        ' CStr of the Double gives text such as "2.5" for 2.5, on a culture that uses a point
        ' separator, and "0" when Text1 was blank.
        DispRecord(DispStack, 11) = CStr(salepercent)
        DispRecord(DispStack, 12) = PrtDCompWise
        DispRecord(DispStack, 13) = DumStr
        DispRecord(DispStack, 14) = TdsPercent
        DispRecord(DispStack, 15) = BillBybill
        DispRecord(DispStack, 16) = CStr(BillWs)
        DispRecord(DispStack, 17) = CStr(SalePersonno)
        DispRecord(DispStack, 18) = GrShowCName
        ' Unlike the slots before it, slot 19 keeps UseInvDateDiffRange as a Boolean rather than
        ' text.
        DispRecord(DispStack, 19) = UseInvDateDiffRange
        ' Without extra databases, the SK_ routine prints from the current database. With them,
        ' the MR_ routine gets every connection in cn1 along with its period in dtFrm and dtTo.
        If UseReferenceName = False Then
            ' The single-database call still gets cn1, dtFrm and dtTo, each holding only slot 0.
            ' LoginOperator, RptMenuPath, RptLegend and LetterFormat are used nowhere else and
            ' pass straight through to either routine.
            Call SK_SalesCoMMissionCompGroupWise_BillByBill12122020(myform, constring, PdtDtFrom, PdtDtTo, cdt1, cdt2, DefaultMsh, CompWise, head1, MISS, salepercent, PrtDCompWise, DumStr, TdsPercent, BillBybill, BillWs, SalePersonno, GrShowCName, UseInvDateDiffRange, cn1, dtFrm, dtTo, UseReferenceName, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        Else
            ' cn1 reaches the MR_ routine holding slot 0 and each ticked database as opened above,
            ' with dtFrm and dtTo giving each slot's period. temp3 in the current database holds
            ' the chosen bills.
            Call MR_SalesCoMMissionCompGroupWise_BillByBill12122020(myform, constring, PdtDtFrom, PdtDtTo, cdt1, cdt2, DefaultMsh, CompWise, head1, MISS, salepercent, PrtDCompWise, DumStr, TdsPercent, BillBybill, BillWs, SalePersonno, GrShowCName, UseInvDateDiffRange, cn1, dtFrm, dtTo, UseReferenceName, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If
        ' RetVal11 is not local; it is cleared and refilled on each run. A caller holding the
        ' returned object will see it change on the next run.
        RetVal11.Clear()
        ' The brackets only escape the names. The entry under "1" holds the incremented DispStack
        ' value, and the entry under "2" holds the same array the caller passed in.
        RetVal11.Add("1", [DispStack])
        RetVal11.Add("2", [DispRecord])
        cn.Close()
        ' Assigning to the function name sets the return value, so the function returns RetVal11
        ' when End Function is reached.
        SK_SalesCoMMissionCompGroupWise_MAIN_BillByBill12122020 = RetVal11
    End Function

End Class
