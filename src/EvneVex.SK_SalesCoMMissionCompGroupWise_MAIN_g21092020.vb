' Collects the settings for a salesman or party commission report through a chain of dialogs and
' hands them to a report routine, working either on the current company's database alone or on
' several financial-year databases at once. Each dialog is produced by Sk_LoadCusparty and read
' back from the shared SK_FrmCusparty form, so each dialog's ticks are copied into local strings
' before the grids are cleared and loaded again. Choices become comma-separated IN lists built
' from grid cells, and these are spliced into Access-style SQL (#date# literals, iif, Val, Mid)
' together with the MM/dd/yyyy dates held in strfrom and strto. In multi-year mode the ConStrMul,
' DteFrom and DteTo arrays hold one connection and one year range per slot, and the temp tables on
' conn collect the chosen names, groups, bills and per-year bill rows. cdt1, cdt2 and retval11
' come from outside this method, and the dates must be settled before any query text is built,
' because every list query embeds them.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

    ''' <summary>
    ''' Walks the user through year, date, type, selection and bill dialogs, records the choices in
    ''' DispRecord and opens the commission report. Any early exit, including Cancel on a dialog,
    ''' returns Nothing. Only the full path returns retval11.
    ''' </summary>
    Public Function SK_SalesCoMMissionCompGroupWise_MAIN_g21092020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Every runtime error is skipped and execution continues with the next statement. Flow is
        ' therefore decided by the EOF, Rows and empty-string checks, not by exceptions.
        On Error Resume Next
        ' These locals are typed Object, so with Option Strict Off their comparisons are late
        ' bound. A test such as refbyFlag = 0 or msgAnswer = 1 is decided at run time against
        ' whatever type the field value or message box returned, and i indexes arrays and grids
        ' through implicit conversion.
        Dim i As Object
        Dim refbyFlag As Object
        Dim refbyFilled As Object
        Dim msgText As Object
        Dim msgAnswer As Object
        Dim GroupNoVal As Object
        Dim mm1 As Object
        Dim dd1 As Object
        Dim yy1 As Object
        Dim mm2 As Object
        Dim dd2 As Object
        Dim yy2 As Object
        Dim ADate11 As Object
        Dim ADate22 As Object
        Dim Sk_YEARTITLE As Object

        Dim retb As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        ' conn stays open for the whole method. It carries the dialog queries, the temp tables,
        ' the parameter read and the single-year Ref By check. The year-by-year reads and writes
        ' go through the separate ConStrMul connections instead.
        conn.Open(constring)

        ' myform is typed Object, so mshflexgrid1, label3 and text are resolved at run time, and
        ' the caller's form must expose those members. Its grid, label and title are emptied
        ' before any dialog appears.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""

        myform.text = ""

        Dim BHDate As Date
        Dim strfrom As String
        Dim SK_PassLine As String
        Dim strto As String
        Dim q170 As String
        Dim GroupNoList As String
        Dim Query1 As String
        Dim SQL As String
        Dim Query5 As String
        Dim q106 As String
        Dim q380 As String
        Dim q206 As String
        Dim q306 As String
        Dim Query2 As String
        Dim mygroup As String
        Dim TDSPer As String
        Dim q107 As String
        Dim q207 As String
        Dim q307 As String
        Dim Query3 As String
        Dim q108 As String
        Dim q208 As String
        Dim q308 As String
        Dim Query4 As String
        Dim PartyNames As String
        Dim q109 As String
        Dim q209 As String
        Dim companyname As String
        Dim PartyQuery As String
        Dim SalesQuery As String
        Dim SalesmanNames As String
        Dim SalesmanCodes As String
        Dim BillNos As String

        Dim selvar12 As Integer
        Dim SaleType As Integer
        Dim CompGroupType As Integer
        Dim SalesPersonShow As Integer
        Dim SelCount As Integer
        Dim RowSelCount As Integer
        Dim salesmancom_commper As Double
        Dim ArrTotYr As Integer
        Dim ArrTest As Integer
        Dim yearConStr As String
        Dim myyear As Boolean = False
        Dim MultiYear As Boolean = False

        ' This runs before temp333 is read on conn below, so the multi-year decision rests on
        ' whatever rows temp333 holds once this call returns.
        preMultiYear(constring, D_pwd, WArea1)

        ' The year dialog shows these five columns in the order of its heading list. That makes
        ' pno and barcodepno the FROM YEAR and TO YEAR columns (grid columns 3 and 4) and packing
        ' the CONSTR column (grid column 6), which are read back later.
        SQL = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"

        Dim ConStrMul() As ADODB.Connection
        Dim DteFrom() As Date
        Dim DteTo() As Date

        ' RSHAZ is reused for two reads on conn: first the temp333 row count, then the Company
        ' row.
        Dim RSHAZ As ADODB.Recordset = New ADODB.Recordset
        RSHAZ = Nothing
        RSHAZ = New ADODB.Recordset
        ' MultiYear is set only when temp333 holds at least one row. The static cursor gives a
        ' real RecordCount.
        RSHAZ.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If Not RSHAZ.EOF Then
            If RSHAZ.RecordCount > 0 Then
                MultiYear = True
            Else
                MultiYear = False
            End If
        Else
            MultiYear = False
        End If
        RSHAZ = New ADODB.Recordset
        RSHAZ = Nothing
        RSHAZ = New ADODB.Recordset
        ' Only the first Company row is used. The recordset is never moved, so a table with
        ' several rows still supplies just the row ADO opens on.
        RSHAZ.Open("Select * From Company", conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The first Company row's year range, kept as dd/MM/yyyy text until CDate turns it back
        ' into slot 0's dates.
        strfrom = Format(RSHAZ.Fields("yearfrom").Value, "dd/MM/yyyy")
        strto = Format(RSHAZ.Fields("yearto").Value, "dd/MM/yyyy")
        ' State 1 is adStateOpen. The check closes the recordset only when it actually opened.
        If (Not IsNothing(RSHAZ)) Then
            If RSHAZ.State = 1 Then
                RSHAZ.Close()
            End If
            RSHAZ = Nothing
        End If

        ' rsPara and rsTemp are reused for the Ref By, parameter and gathering steps. Each use
        ' replaces the object with a new Recordset before Open, so no cursor from an earlier step
        ' carries over.
        Dim rsPara As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim rsSpare As ADODB.Recordset
        Dim UseRefBy As Boolean
        Dim RecUpdate As Long
        Dim msgShownOnce As Boolean

        ' In multi-year mode, the first dialog lists the years from temp333. Column 1 is the tick,
        ' columns 3 and 4 hold the year range, and column 6 holds that year's connection string.
        ' Slot 0 of ConStrMul, DteFrom and DteTo is always the current company and its year. Slots
        ' 1..n are the ticked years, in grid order.
        If MultiYear = True Then

            q106 = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
            q206 = "3000,1500,1500,1,1"
            q306 = "1,1,1,1,1"
            Query1 = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
            SK_PassLine = "Select Invoice Type Report"
            ' The call returns nothing that is used here. Its results are read from the shared
            ' SK_FrmCusparty form: cbCheckReject tells whether the dialog was cancelled, and
            ' column 1 of each grid row holds the tick.
            Sk_LoadCusparty(Query1, 0, q106, q206, q306, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SK_PassLine, "", "", False)

            ' Cancel, or a grid holding only its header row, ends the method with Nothing.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            ' A grid with exactly one row has already returned above. The Else branch therefore
            ' runs only for a grid with no rows at all, and then keeps just the current company
            ' year in slot 0.
            If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
                If Not IsDBNull(ConStrMul) And Not IsNothing(ConStrMul) Then
                    For i = LBound(ConStrMul) To UBound(ConStrMul)
                        ConStrMul(i).Close()
                    Next
                End If
                ' Ticked rows are counted first so the three arrays can be sized before they are
                ' filled. With two of three years ticked, ArrTotYr is 2 and ReDim gives slots 0 to
                ' 2.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' Val reads the tick cell as a number, so any positive text counts as ticked
                    ' and an empty cell counts as not ticked. The later grids instead compare the
                    ' cell with 1.
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) > 0 Then
                        ArrTotYr = ArrTotYr + 1
                        ' myyear becomes True only when at least one year is ticked. From here on
                        ' it is myyear, not MultiYear, that picks the multi-year paths and the MR_
                        ' report routine.
                        myyear = True
                    End If
                Next
                ' With no row ticked, ArrTotYr stays 0, the arrays keep only slot 0 and myyear
                ' stays False. The run then continues exactly as a single-year report, even though
                ' the year list existed.
                ReDim ConStrMul(ArrTotYr)
                ReDim DteFrom(ArrTotYr)
                ReDim DteTo(ArrTotYr)

                ' Slot 0 always uses the caller's connection string and the company year read
                ' above.
                ConStrMul(0) = New ADODB.Connection
                ConStrMul(0).Open(constring)
                DteFrom(0) = CDate(strfrom)
                DteTo(0) = CDate(strto)
                ' ArrTest advances only on ticked rows, so the slots fill without gaps. Ticking
                ' grid rows 2 and 5 puts row 2 in slot 1 and row 5 in slot 2.
                ArrTest = 1
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) > 0 Then
                        yearConStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                        ConStrMul(ArrTest) = New ADODB.Connection
                        ConStrMul(ArrTest).Open(yearConStr)
                        ' CDate parses the grid text with the current culture's date order, so the
                        ' year range in columns 3 and 4 must be written in that order to land on
                        ' the intended days.
                        DteFrom(ArrTest) = CDate(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                        DteTo(ArrTest) = CDate(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4))
                        ArrTest = ArrTest + 1
                    End If
                Next
            Else
                ReDim DteFrom(0)
                ReDim DteTo(0)
                ReDim ConStrMul(0)
                ConStrMul(0) = New ADODB.Connection
                ConStrMul(0).Open(constring)
                DteFrom(0) = CDate(strfrom)
                DteTo(0) = CDate(strto)
            End If
            ' Cleared here because strfrom and strto are rebuilt from cdt1 and cdt2 once the dates
            ' are settled.
            strfrom = ""
            strto = ""
            ' The form is closed once the year choices are copied out. From here on the chosen
            ' years live only in ConStrMul, DteFrom, DteTo and myyear, and the form's grids are
            ' read again only after the next Sk_LoadCusparty call.
            SK_FrmCusparty.Close()
        Else
            ' Even without a year list the three arrays get slot 0. This lets every later
            ' LBound-to-UBound loop and the call to the report routine work the same way in both
            ' modes.
            ReDim DteFrom(0)
            ReDim DteTo(0)
            ReDim ConStrMul(0)
            ConStrMul(0) = New ADODB.Connection
            ConStrMul(0).Open(constring)
            DteFrom(0) = CDate(strfrom)
            DteTo(0) = CDate(strto)

            strfrom = ""
            strto = ""
        End If

        ' cdt1 and cdt2 are not declared in this method. The dates used after Sk_CallDateDialog
        ' are read back from them, so they are seeded from the caller's values first.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim RSpdd As ADODB.Recordset
        ' On this path the date dialog is always shown. The company year replaces cdt1 and cdt2
        ' beforehand only when the passed dates are missing, so valid dates from the caller are
        ' kept.
        If UseReportDateUniv = False Then
            RSpdd = New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            RSpdd.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to the empty Date value, midnight of day one, counts as not given and
            ' is replaced by the company year.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                ' cdt1 takes yearfrom and cdt2 takes yearto straight from the first company row,
                ' giving the full financial year as the fallback range.
                cdt1 = RSpdd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RSpdd.Fields("yearto").Value
                cdt1.AddDays(1)
                BHDate = RSpdd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RSpdd.Close()
            ' A result of 5 ends the method and returns Nothing.
            If Sk_CallDateDialog(constring, 1) = 5 Then
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog only appears when the passed dates are
            ' unusable.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 1) = 5 Then
                    Exit Function
                End If
            End If
        End If

        ' MM/dd/yyyy matches the month-first #...# date literals in the queries below.
        strfrom = Format(cdt1, "MM/dd/yyyy")
        strto = Format(cdt2, "MM/dd/yyyy")

        ' cddt1 and cddt2 are ByVal, so this only changes the local copies.
        cddt1 = cdt1
        cddt2 = cdt2

        rsPara = New ADODB.Recordset
        rsTemp = New ADODB.Recordset
        rsSpare = New ADODB.Recordset
        UseRefBy = False

        ' The text after |SL| is a fixed item list rather than a query. Its two items become rows
        ' 1 and 2 of their grid in the order written, and the checks below read column 1 of
        ' exactly those rows, so swapping the items here swaps their meaning.
        Query1 = "|SL|SALE, TRANSFEROUT"
        q106 = "SELECT TYPE"
        q206 = "3000"
        q306 = "1"
        Query2 = "|SL|COMPANY WISE, GROUP WISE"
        q107 = "SELECT TYPE"
        q207 = "3000"
        q307 = "1"
        Query3 = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        q108 = "SELECT TYPE"
        q208 = "3000"
        q308 = "1"
        Query4 = "|SL|ON SALE, ON COLLECTION"
        q109 = "SELECT TYPE"
        q209 = "3000"
        q308 = "1"
        SK_PassLine = "Select Invoice Type Report "
        ' Text1 is captioned COMM % ON SALE TOTAL in this dialog and read back as
        ' salesmancom_commper. The next dialog reuses the same box under the caption TDS DEDUCTION
        ' %.
        Sk_LoadCusparty(Query1, 1, q106, q206, q306, 1, conn, 0, "COMM % ON SALE TOTAL", "", Query2, 1, q107, q207, q307, 2, conn, Query3, 1, q108, q208, q308, 2, conn, Query4, 1, q109, q209, q308, 2, conn, "", 0, 0, 0, 0, 0, 0, 0, False, SK_PassLine, "", "", False)

        ' All the remaining work sits in the Else branch. On Cancel nothing else runs and the
        ' function reaches End Function, so its Object result is Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' In VB, And binds tighter than Or. Both rows ticked or neither ticked gives 3 (sale
            ' and transfer-out). Only the first row gives 1 (sale), and only the second gives 2
            ' (transfer-out).
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                SaleType = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                SaleType = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                SaleType = 2
            End If

            ' If neither row is ticked, CompGroupType stays 0 and companyname stays empty.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                ' Row 1 is tested first, so ticking both rows gives company-wise.
                CompGroupType = 1
                companyname = "COMPANY WISE "
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                CompGroupType = 2
                companyname = "GROUP WISE "
            End If
            ' mygroup is only ever set to the two values here. If neither row is ticked it stays
            ' empty, and none of the lookup branches below assigns its queries.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                ' Row 1 is checked first, so ticking both rows gives salesman commission.
                mygroup = "SALESMAN COMMISSION"
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                mygroup = "PARTY COMMISSION"
            End If
            ' selvar12 is 0 for commission on sale and 1 for commission on collection. It stays 0
            ' if neither is ticked.
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                ' Row 1 is checked first, so ticking both rows gives commission on sale.
                selvar12 = 0
            ElseIf SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                selvar12 = 1
            End If
            ' Val yields 0 for an empty or non-numeric percentage.
            salesmancom_commper = Val(SK_FrmCusparty.Text1.Text)
            RecUpdate = 0
            msgShownOnce = False

            ' Company-wise only. Ensures the InReportUseRefbyForCompany flag row exists, and that
            ' company accounts (accounttype=2) have Ref By (prefby) filled, since the report uses
            ' it as the column name. If the flag is 1, Ref By is used as is. If the flag is 0 but
            ' some prefby is already filled, the flag is set to 1 and empty ones are filled
            ' without asking. If no prefby is filled, the user must confirm first.
            If CompGroupType = 1 Then
                ' On the single-year path the check and any fill run once, on conn.
                If myyear = False Then
                    SQL = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                    rsPara = Nothing
                    rsPara = New ADODB.Recordset
                    rsPara.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    refbyFlag = 0
                    refbyFilled = 0
                    ' A missing flag row is inserted with 0, and refbyFlag stays 0 for this run.
                    If Not rsPara.EOF Then
                        If rsPara.RecordCount > 0 Then
                            ' Whatever FieldValue1 holds becomes refbyFlag. Only 0 and 1 are acted
                            ' on below, so any other stored value runs no update and leaves
                            ' UseRefBy False.
                            refbyFlag = rsPara.Fields("FieldValue1").Value
                        Else
                            SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            ' Recordset.Open is used here to run an action query. No rows come
                            ' back, and nothing is read from rsTemp afterwards.
                            rsTemp.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                    Else
                        SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                        rsTemp = Nothing
                        rsTemp = New ADODB.Recordset
                        rsTemp.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If
                    If refbyFlag = 0 Then
                        ' This asks whether any company account (accounttype=2) already has a
                        ' non-empty Ref By. A single such row is enough to turn the flag on
                        ' without asking.
                        SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                        rsPara = Nothing
                        rsPara = New ADODB.Recordset
                        rsPara.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not rsPara.EOF Then
                            If rsPara.RecordCount > 0 Then
                                refbyFilled = 1
                                SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                                ' Fills empty Ref By with the first six characters of the account
                                ' name, so "ABCDEFGH" becomes "ABCDEF".
                                SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                                ' RecUpdate receives the number of party rows ADO reports as
                                ' changed. Accounts that already had a Ref By are left as they
                                ' were, because the update only touches null or empty ones.
                                conn.Execute(SQL, RecUpdate)
                                msgText = ""
                                msgText = "Ref By Field is updated successfuly with" & vbCr & "first six characters of company name" & vbCr & "If further changes needed in Ref By field," & vbCr & "plz change from account master."
                                ' The result goes into msgAnswer, but this notice has a single OK
                                ' button, so the path continues the same way whatever it returns.
                                msgAnswer = ShowCustomeMsgBoxJK(msgText, "&OK", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                                UseRefBy = True
                            End If
                        End If
                    End If
                    ' The user is asked only when the flag was 0 and no company account had a Ref
                    ' By. refbyFilled, set just above, keeps this question from following an
                    ' automatic fill.
                    If refbyFilled = 0 And refbyFlag = 0 Then
                        msgAnswer = 0
                        msgText = ""
                        msgText = "In this report we will use company name as column name." & vbCrLf & "As usual company name length may exceed 10 characters." & vbCrLf & "Here we will use Ref By or Pcode from account master" & vbCrLf & "as company name. Kindly Confirm to put first six" & vbCrLf & "characters of company name in Ref By automatically."
                        msgAnswer = ShowCustomeMsgBoxJK(msgText, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                        ' Confirm returns 1. On Cancel the flag stays 0 and UseRefBy stays False,
                        ' so the question comes back on the next run.
                        If msgAnswer = 1 Then
                            SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            rsTemp.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
                            SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                            conn.Execute(SQL, RecUpdate)
                            msgText = ""
                            msgText = "Ref By Field is updated successfuly." & vbCr & "If further changes needed in Ref By field," & vbCr & "plz change from account master."
                            msgAnswer = ShowCustomeMsgBoxJK(msgText, "&OK", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            UseRefBy = True
                        End If
                    End If
                    ' A flag already at 1 skips all checks and prompts and simply uses Ref By. The
                    ' party table is not touched on that run.
                    If refbyFlag = 1 Then
                        UseRefBy = True
                    End If
                Else
                    ' The same Ref By check runs on every year's database, slot 0 included.
                    ' msgShownOnce limits the prompts to one across all years. After any message
                    ' has been shown, a later year that needs confirmation is not asked again.
                    ' Because msgAnswer was reset to 0, that year's Ref By is not filled either.
                    For i = LBound(ConStrMul) To UBound(ConStrMul)
                        SQL = "SELECT FieldValue1 FROM Internalpara where FieldName1='InReportUseRefbyForCompany'"
                        rsPara = Nothing
                        rsPara = New ADODB.Recordset
                        ' Each slot is checked through its own connection. Slot 0 therefore
                        ' repeats the check on the current company through ConStrMul(0) rather
                        ' than conn, and each year keeps its own InReportUseRefbyForCompany row.
                        rsPara.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                        refbyFlag = 0
                        refbyFilled = 0
                        If Not rsPara.EOF Then
                            If rsPara.RecordCount > 0 Then
                                refbyFlag = rsPara.Fields("FieldValue1").Value
                            Else
                                SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                            End If
                        Else
                            SQL = "insert into internalpara(FieldName1,FieldValue1) values('InReportUseRefbyForCompany',0)"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            rsTemp.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                        End If
                        If refbyFlag = 0 Then
                            SQL = "SELECT prefby FROM party where accounttype=2 AND prefby IS NOT NULL AND prefby<>''"
                            rsPara = Nothing
                            rsPara = New ADODB.Recordset
                            rsPara.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not rsPara.EOF Then
                                If rsPara.RecordCount > 0 Then
                                    refbyFilled = 1
                                    SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                                    rsTemp = Nothing
                                    rsTemp = New ADODB.Recordset
                                    rsTemp.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                    SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                                    ConStrMul(i).Execute(SQL, RecUpdate)
                                    ' The fill still runs for every year that needs it. Only the
                                    ' notice is limited to the first year.
                                    If msgShownOnce = False Then
                                        msgText = ""
                                        msgText = "Ref By Field is updated successfuly with" & vbCr & "first six characters of company name" & vbCr & "If further changes needed in Ref By field," & vbCr & "plz change from account master."
                                        msgAnswer = ShowCustomeMsgBoxJK(msgText, "&OK", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                                    End If
                                    UseRefBy = True
                                    msgShownOnce = True
                                End If
                            End If
                        End If
                        If refbyFilled = 0 And refbyFlag = 0 Then
                            msgAnswer = 0
                            msgText = ""
                            If msgShownOnce = False Then
                                msgText = "In this report we will use company name as column name." & vbCrLf & "As usual company name length may exceed 10 characters." & vbCrLf & "Here we will use Ref By or Pcode from account master" & vbCrLf & "as company name. Kindly Confirm to put first six" & vbCrLf & "characters of company name in Ref By automatically."
                                msgAnswer = ShowCustomeMsgBoxJK(msgText, "&Confirm,&Cancel", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                            End If
                            If msgAnswer = 1 Then
                                SQL = "update internalpara set FieldValue1=1 where FieldName1='InReportUseRefbyForCompany'"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(SQL, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                SQL = "update party set prefby=mid(party.pname,1,6) where party.accounttype=2 and (prefby is null or prefby='')"
                                ConStrMul(i).Execute(SQL, RecUpdate)
                                msgText = ""
                                msgText = "Ref By Field is updated successfuly." & vbCr & "If further changes needed in Ref By field," & vbCr & "plz change from account master."
                                msgAnswer = ShowCustomeMsgBoxJK(msgText, "&OK", "Company Wise Salesman Commission", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing)
                                UseRefBy = True
                            End If
                            msgShownOnce = True
                        End If
                        ' UseRefBy is shared by all years. One year with the flag at 1, or one
                        ' year filled, makes it True for the whole report, and nothing sets it
                        ' back to False.
                        If refbyFlag = 1 Then
                            UseRefBy = True
                        End If
                    Next
                End If
            End If

            ' Only the first parameter row is read.
            SQL = "SELECT parameter.* FROM parameter"
            rsPara = Nothing
            rsPara = New ADODB.Recordset
            rsPara.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' MoveFirst runs only when rows exist. With an empty parameter table the field read
            ' below raises an error that is skipped, leaving SalesPersonShow at 0.
            If rsPara.RecordCount > 0 Then
                rsPara.MoveFirst()
            End If
            ' Only the value 2 changes which salesman column is used below. Every other value
            ' takes the salesman from the document header.
            SalesPersonShow = rsPara.Fields("salespersonshow").Value
            If Not IsNothing(rsPara) Then
                If rsPara.State = 1 Then
                    rsPara.Close()
                End If
                rsPara = Nothing
            End If

            If mygroup = "SALESMAN COMMISSION" Then
                If SalesPersonShow = 2 Then
                    ' When salespersonshow is 2, the salesman is read from the detail lines
                    ' (SaleDETAIL.Salespersonno). Otherwise it is read from the document header.
                    SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                    ' These lookups run only on conn with the user's own date range. In multi-year
                    ' mode, then, the salesman and party lists offered come from the current
                    ' company's data alone.
                    Query1 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & strfrom & "# And #" & strto & "#"
                    Query2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & strfrom & "# And #" & strto & "#"
                Else
                    ' In the header variant the salesman comes from Sale.Salespersonno and
                    ' Transferout.Salespersonno, so each document contributes the one salesman on
                    ' its header.
                    SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    Query1 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & strfrom & "# And #" & strto & "#"
                    Query2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & strfrom & "# And #" & strto & "#"
                End If
            ElseIf mygroup = "REFBY COMMISSION" Then
                SQL = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                Query1 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & strfrom & "# And #" & strto & "#"
                Query2 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & strfrom & "# And #" & strto & "#"
            ElseIf mygroup = "PARTY COMMISSION" Then
                ' Party commission lists the account on the document header. Its Pcode lands in
                ' grid column 3 and is later used as SalesmanCodes against the PCODE columns.
                SQL = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                Query1 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & strfrom & "# And #" & strto & "#"
                Query2 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & strfrom & "# And #" & strto & "#"
            End If
            ' The party list is always built from the Pcode on the sale and transfer-out headers,
            ' whichever commission type was chosen. Query3 is the undated part, and Query4 and
            ' Query5 are the dated ones.
            Query3 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
            Query4 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & strfrom & "# And #" & strto & "#"
            Query5 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & strfrom & "# And #" & strto & "#"
            ' SaleType 1 and 2 include the undated part for documents whose party code evaluates
            ' to 0. SaleType 3 joins only the two dated lists.
            If SaleType = 1 Then
                ' UNION drops duplicate rows, so a name found in both parts is listed once, and
                ' Order By Name sorts the joined list alphabetically.
                SalesQuery = SQL & " UNION " & Query1 & " Order By Name"
                PartyQuery = Query3 & " UNION " & Query4 & " Order By Name"
            ElseIf SaleType = 2 Then
                SalesQuery = SQL & " UNION " & Query2 & " Order By Name"
                PartyQuery = Query3 & " UNION " & Query5 & " Order By Name"
            ElseIf SaleType = 3 Then
                SalesQuery = Query1 & " UNION " & Query2 & " Order By Name"
                PartyQuery = Query4 & " UNION " & Query5 & " Order By Name"
            End If

            ' The dialog grids and the temp tables on conn are emptied before new selections. In
            ' multi-year mode the selections below are stored in these tables.
            SK_FrmCusparty.MSHFlexGrid1.Clear()
            SK_FrmCusparty.MSHFlexGrid2.Clear()
            SK_FrmCusparty.MSHFlexGrid3.Clear()
            SK_FrmCusparty.MSHFlexGrid4.Clear()
            ' delete * from is the Access form of a full-table delete. All five temp tables start
            ' each run empty, so rows from an earlier run cannot reach this run's selections or
            ' bill gathering.
            SQL = "delete * from temp"
            conn.Execute(SQL)
            SQL = "delete * from temp1"
            conn.Execute(SQL)
            SQL = "delete * from temp3"
            conn.Execute(SQL)
            SQL = "delete * from temp4"
            conn.Execute(SQL)
            SQL = "delete * from tempptr"
            conn.Execute(SQL)

            q106 = "SELECT SALESMAN,CODE"
            q107 = "SELECT PARTY,CODE"
            ' Only groups that appear in CoMMission.AcGroup are offered, and DISTINCT shows a
            ' group once however many commission rows it has. groupaccno lands in grid column 3
            ' and is read back as the group number.
            Query4 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
            q109 = "SELECT GROUP,GROUP NO"
            q209 = "3000,1000"
            q308 = "1,1"
            SK_PassLine = "Select SalesMan Party Wise Report"
            ' The first grid lists salesmen (or parties for party commission), the second lists
            ' parties, and the third lists commission groups. Text1 now holds the TDS percentage.
            Sk_LoadCusparty(SalesQuery, 0, q106, "3000,1000", "1,1", 1, conn, 0, "TDS DEDUCTION %", "", PartyQuery, 0, q107, "3000,1000", "1,1", 1, conn, Query4, 0, q109, q209, q308, 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SK_PassLine, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_CloseMultiYearConns(conn, ConStrMul)
                Exit Function
            End If

            RowSelCount = 0
            ' A salesman grid holding only its header row means no candidates for the chosen type
            ' and dates, so the method ends with Nothing.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_CloseMultiYearConns(conn, ConStrMul)
                Exit Function
            End If
            ' Ticked rows are collected. If none is ticked, every row is taken, so an empty choice
            ' means all. Names go into a quoted IN list with single quotes doubled: A'B becomes
            ' 'A''B'. Codes go in unquoted, as in 12,15.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 2 holds the name and column 3 the code, following the SALESMAN,CODE
                ' headings. Ticking RAM with code 4 and O'NEIL with code 9 gives SalesmanNames
                ' 'RAM','O''NEIL' and SalesmanCodes 4,9.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If SalesmanNames = "" Then
                        SalesmanNames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        SalesmanNames = SalesmanNames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    If SalesmanCodes = "" Then
                        SalesmanCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        SalesmanCodes = SalesmanCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If myyear = True Then
                        ' In multi-year mode each chosen name is also written to temp on conn, one
                        ' row per name, escaped the same way as in the IN list.
                        SQL = "insert into temp(dstring) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    ' SelCount adds up chosen rows across the three selection grids and the bill
                    ' grid. RowSelCount counts only the current grid.
                    SelCount = SelCount + 1
                    RowSelCount = RowSelCount + 1
                End If
            Next
            If RowSelCount = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SalesmanNames = "" Then
                        SalesmanNames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        SalesmanNames = SalesmanNames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    If SalesmanCodes = "" Then
                        SalesmanCodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        SalesmanCodes = SalesmanCodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    If myyear = True Then
                        SQL = "insert into temp(dstring) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                Next
            End If

            ' RowSelCount is reset before each grid, so the take-all fallback is decided
            ' separately for salesmen, parties and groups.
            RowSelCount = 0
            ' Unlike an empty selection, a party grid with only its header row ends the method.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Exit Function
            End If
            ' Parties are read from the second grid in the same way, but only their names are
            ' kept. The codes in column 3 are not collected.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If PartyNames = "" Then
                        ' Party names are matched against party.pNAME in the bill queries, not
                        ' through codes, so two accounts with the same name both match.
                        PartyNames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        PartyNames = PartyNames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    If myyear = True Then
                        ' In multi-year mode temp1 receives the chosen party names, in dstring1.
                        SQL = "insert into temp1(dstring1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                    RowSelCount = RowSelCount + 1
                End If
            Next
            If RowSelCount = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If PartyNames = "" Then
                        PartyNames = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        PartyNames = PartyNames & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    If myyear = True Then
                        SQL = "insert into temp1(dstring1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                Next
            End If

            RowSelCount = 0
            ' A group grid with only its header row, meaning no group has commission rows, also
            ' ends the method with Nothing.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                Exit Function
            End If
            ' Groups are collected by number only. GroupNoList is passed to the report routine and
            ' stored in DispRecord, but none of the bill queries here filter on it.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If GroupNoList = "" Then
                        ' Group numbers are taken as cell text without quotes, so ticking groups 3
                        ' and 7 gives GroupNoList 3,7.
                        GroupNoList = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        GroupNoList = GroupNoList & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    If myyear = True Then
                        GroupNoVal = 0
                        ' Group numbers are stored as numbers through Val, so a non-numeric cell
                        ' becomes 0.
                        GroupNoVal = Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3).ToString())
                        SQL = "insert into temp4(double1) values(" & GroupNoVal & ")"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                    RowSelCount = RowSelCount + 1
                End If
            Next
            If RowSelCount = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If GroupNoList = "" Then
                        GroupNoList = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        GroupNoList = GroupNoList & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    If myyear = True Then
                        GroupNoVal = 0
                        GroupNoVal = Val(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3).ToString())
                        SQL = "insert into temp4(double1) values(" & GroupNoVal & ")"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                Next
            End If

            ' Nothing to report without at least one salesman or party name.
            If SalesmanNames = "" Then
                Exit Function
            End If
            ' TDSPer keeps the Val result as text, so an empty box gives "0".
            TDSPer = Val(SK_FrmCusparty.Text1.Text)
            ' The grids are emptied before the bill dialog, so none of the salesman, party or
            ' group rows carry over into it.
            SK_FrmCusparty.MSHFlexGrid1.Clear()
            SK_FrmCusparty.MSHFlexGrid2.Clear()
            SK_FrmCusparty.MSHFlexGrid3.Clear()
            SK_FrmCusparty.MSHFlexGrid4.Clear()

            ' A single year builds the bill list query directly. Multiple years first gather bills
            ' into tempptr and then select from it.
            If myyear = False Then
                ' Single-year bill queries run on conn. SalesmanCodes filters the salesman column
                ' on the detail line or on the header, matching the column used to build the
                ' salesman list.
                If mygroup = "SALESMAN COMMISSION" Then
                    If SalesPersonShow = 2 Then
                        If SaleType = 1 Then
                            ' A bill qualifies when its party name is in PartyNames, its date lies
                            ' between strfrom and strto inclusive, and its detail salesman code is
                            ' in SalesmanCodes. The iif sorts bills with no series as series 'A':
                            ' with series '', 'A' and 'B', the blank and 'A' bills come together
                            ' before 'B', then by CSNO and INVNO.
                            SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND saleDETAIL.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                        ElseIf SaleType = 2 Then
                            ' Transfer-outs carry no series. '' as SERIESNAME keeps the same three
                            ' columns as the sale query, which the bill dialog and the type-3
                            ' UNION rely on.
                            SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                        Else
                            ' With SaleType 3, sale rows are tagged 'A' and transfer-out rows 'B'.
                            ' Ordering on type lists all sales before transfers.
                            SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND saleDETAIL.salespersonNO IN (" & SalesmanCodes & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                        End If
                    Else
                        ' In the header variant of the single-year queries there is no detail
                        ' join. The salesman filter is on sale.salespersonNO and
                        ' TRANSFEROUT.salespersonNO.
                        If SaleType = 1 Then
                            SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                        ElseIf SaleType = 2 Then
                            SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.salespersonNO IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                        Else
                            SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.salespersonNO IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                        End If
                    End If
                Else
                    ' For party commission the first grid listed parties by Pcode, so
                    ' SalesmanCodes holds party codes here and filters on PCODE.
                    If SaleType = 1 Then
                        SQL = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.PCODE IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                    ElseIf SaleType = 2 Then
                        SQL = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.PCODE IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                    Else
                        SQL = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.PCODE IN (" & SalesmanCodes & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.PCODE IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                    End If
                End If
            Else
                If mygroup = "SALESMAN COMMISSION" Then
                    ' In multi-year mode the same query shapes as the single-year ones run once
                    ' per slot, each against that slot's own year window and connection.
                    If SalesPersonShow = 2 Then
                        If SaleType = 1 Then
                            SQL = ""
                            Query1 = ""
                            ' tempptr was emptied before the selection dialog, so after this loop
                            ' it holds only this run's bills, gathered from slot 0 through the
                            ' last ticked year.
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                ' Each year keeps the day and month the user chose, but takes its
                                ' year from that slot's own range. For example, a choice of
                                ' 15/05/2022 to 20/02/2023 with a slot running 01/04/2020 to
                                ' 31/03/2021 gives 05/15/2020 to 02/20/2021. DateSerial rolls an
                                ' impossible day forward, so 29 Feb in a non-leap year becomes 1
                                ' Mar.
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ' DateSerial builds the date from numbers, so the result does not
                                ' depend on culture. The text is then formatted month first for
                                ' the query.
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                ' For a slot running 01/04/2020 to 31/03/2021 the title works out
                                ' as Apr 20-Mar 21.
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                ' The names and codes chosen from the current company's lists are
                                ' used unchanged against each year's database.
                                Query1 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND saleDETAIL.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                ' Each year's query runs on that year's own connection, but the
                                ' rows go into tempptr on conn. tempptr therefore collects bills
                                ' from every selected year in one table. The bill number goes in
                                ' ProductName, Val of csno in pno1, and seriesname in GroupName.
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            ' ToString turns a null field into an empty string.
                                            ' Val then makes an empty csno 0 and 12A into 12, and
                                            ' an empty or null seriesname is stored as ''.
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            ' DISTINCT merges bill rows that repeat. They repeat when the detail
                            ' join returns one row per detail line, or when the same bill number
                            ' comes from more than one year.
                            SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                        ElseIf SaleType = 2 Then
                            SQL = ""
                            Query1 = ""
                            ' This is the same per-year gather as the sale case, but for
                            ' transfer-outs. Their SERIESNAME is '', so every row stored in
                            ' tempptr here has an empty GroupName.
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                Query1 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,TRANSFEROUT.INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                        Else
                            SQL = ""
                            Query1 = ""
                            ' Each year returns its sales and transfer-outs in one query, so one
                            ' pass per slot fills tempptr with both kinds.
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                Query1 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO)left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND saleDETAIL.salespersonNO IN (" & SalesmanCodes & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            ' Companyname carries the 'A'/'B' type tag, so the
                                            ' merged list keeps sales ahead of transfers.
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "','" & rsTemp.Fields("type").Value.ToString() & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            ' DISTINCT here includes Type, so the same bill number tagged A and B
                            ' stays as two rows.
                            SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                        End If
                    Else
                        ' The header variant follows the same per-year gathering but filters on
                        ' the header's salespersonNO, so no detail join is needed.
                        If SaleType = 1 Then
                            SQL = ""
                            Query1 = ""
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                Query1 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                        ElseIf SaleType = 2 Then
                            SQL = ""
                            Query1 = ""
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                Query1 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.salespersonNO IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                        Else
                            SQL = ""
                            Query1 = ""
                            For i = LBound(ConStrMul) To UBound(ConStrMul)
                                mm1 = Format(cdt1, "MM")
                                dd1 = Format(cdt1, "dd")
                                yy1 = Format(DteFrom(i), "yyyy")
                                mm2 = Format(cdt2, "MM")
                                dd2 = Format(cdt2, "dd")
                                yy2 = Format(DteTo(i), "yyyy")
                                ADate11 = DateSerial(yy1, mm1, dd1)
                                strfrom = Format(ADate11, "MM/dd/yyyy")
                                ADate22 = DateSerial(yy2, mm2, dd2)
                                strto = Format(ADate22, "MM/dd/yyyy")
                                Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                                Query1 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.salespersonNO IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.salespersonNO IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                                rsTemp = Nothing
                                rsTemp = New ADODB.Recordset
                                rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                                If Not rsTemp.EOF Then
                                    If rsTemp.RecordCount > 0 Then
                                        Do While Not rsTemp.EOF
                                            SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "','" & rsTemp.Fields("type").Value.ToString() & "')"
                                            conn.Execute(SQL)
                                            rsTemp.MoveNext()
                                        Loop
                                    End If
                                End If
                            Next
                            SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                        End If
                    End If
                Else
                    ' In the party-commission variant, SalesmanCodes holds the party codes from
                    ' the first grid and filters sale.PCODE or TRANSFEROUT.PCODE in each year's
                    ' database.
                    If SaleType = 1 Then
                        SQL = ""
                        Query1 = ""
                        For i = LBound(ConStrMul) To UBound(ConStrMul)
                            mm1 = Format(cdt1, "MM")
                            dd1 = Format(cdt1, "dd")
                            yy1 = Format(DteFrom(i), "yyyy")
                            mm2 = Format(cdt2, "MM")
                            dd2 = Format(cdt2, "dd")
                            yy2 = Format(DteTo(i), "yyyy")
                            ADate11 = DateSerial(yy1, mm1, dd1)
                            strfrom = Format(ADate11, "MM/dd/yyyy")
                            ADate22 = DateSerial(yy2, mm2, dd2)
                            strto = Format(ADate22, "MM/dd/yyyy")
                            Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                            Query1 = "SELECT sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.PCODE IN (" & SalesmanCodes & ") ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,INVNO"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not rsTemp.EOF Then
                                If rsTemp.RecordCount > 0 Then
                                    Do While Not rsTemp.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                        conn.Execute(SQL)
                                        rsTemp.MoveNext()
                                    Loop
                                End If
                            End If
                        Next
                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    ElseIf SaleType = 2 Then
                        SQL = ""
                        Query1 = ""
                        For i = LBound(ConStrMul) To UBound(ConStrMul)
                            mm1 = Format(cdt1, "MM")
                            dd1 = Format(cdt1, "dd")
                            yy1 = Format(DteFrom(i), "yyyy")
                            mm2 = Format(cdt2, "MM")
                            dd2 = Format(cdt2, "dd")
                            yy2 = Format(DteTo(i), "yyyy")
                            ADate11 = DateSerial(yy1, mm1, dd1)
                            strfrom = Format(ADate11, "MM/dd/yyyy")
                            ADate22 = DateSerial(yy2, mm2, dd2)
                            strto = Format(ADate22, "MM/dd/yyyy")
                            Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                            Query1 = "SELECT transferout.invno AS INVNO,transferout.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.PCODE IN (" & SalesmanCodes & ") ORDER BY TRANSFEROUT.CSNO,INVNO"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not rsTemp.EOF Then
                                If rsTemp.RecordCount > 0 Then
                                    Do While Not rsTemp.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "')"
                                        conn.Execute(SQL)
                                        rsTemp.MoveNext()
                                    Loop
                                End If
                            End If
                        Next
                        SQL = "select distinct  INVNO, CSNO,seriesname from(Select ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY seriesname,csno,invno"
                    Else
                        SQL = ""
                        Query1 = ""
                        For i = LBound(ConStrMul) To UBound(ConStrMul)
                            mm1 = Format(cdt1, "MM")
                            dd1 = Format(cdt1, "dd")
                            yy1 = Format(DteFrom(i), "yyyy")
                            mm2 = Format(cdt2, "MM")
                            dd2 = Format(cdt2, "dd")
                            yy2 = Format(DteTo(i), "yyyy")
                            ADate11 = DateSerial(yy1, mm1, dd1)
                            strfrom = Format(ADate11, "MM/dd/yyyy")
                            ADate22 = DateSerial(yy2, mm2, dd2)
                            strto = Format(ADate22, "MM/dd/yyyy")
                            Sk_YEARTITLE = Format(DteFrom(i), "MMM yy") & "-" & Format(DteTo(i), "MMM yy")
                            Query1 = "Select INVNO,CSNO,SERIESNAME,TYPE from(SELECT 'A' as type,sale.invno As INVNO,sale.CSNO,sale.seriesname FROM salE left join party on sale.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND SALE.INVDATE between # " & strfrom & "# and # " & strto & "# AND sale.PCODE IN (" & SalesmanCodes & ")  ORDER BY iif(seriesname is not null and seriesname<>'',seriesname,'A' ),sale.CSNO,SALE.INVNO UNION SELECT 'B' as type,transferout.invno AS INVNO,TRANSFEROUT.CSNO,'' as SERIESNAME FROM TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode WHERE party.pNAME IN(" & PartyNames & ") AND TRANSFEROUT.INVDATE between # " & strfrom & "# and # " & strto & "# AND TRANSFEROUT.PCODE IN (" & SalesmanCodes & ")) ORDER BY type,seriesname,CSNO,INVNO"
                            rsTemp = Nothing
                            rsTemp = New ADODB.Recordset
                            rsTemp.Open(Query1, ConStrMul(i), ADODB.CursorTypeEnum.adOpenStatic)
                            If Not rsTemp.EOF Then
                                If rsTemp.RecordCount > 0 Then
                                    Do While Not rsTemp.EOF
                                        SQL = "insert into tempptr(ProductName,pno1,GroupName,Companyname) values('" & Replace(rsTemp.Fields("invno").Value.ToString(), "'", "''") & "','" & Val(rsTemp.Fields("csno").Value.ToString()) & "','" & Replace(rsTemp.Fields("seriesname").Value.ToString(), "'", "''") & "','" & rsTemp.Fields("type").Value.ToString() & "')"
                                        conn.Execute(SQL)
                                        rsTemp.MoveNext()
                                    Loop
                                End If
                            End If
                        Next
                        SQL = "select distinct INVNO, CSNO,seriesname,Type from(Select Companyname as Type,ProductName as INVNO,pno1 as CSNO,GroupName as seriesname from tempptr ORDER BY Companyname,iif(GroupName is not null and GroupName<>'',GroupName,'A' ),pno1,ProductName) ORDER BY type,seriesname,csno,invno"
                    End If
                End If
            End If

            ' The bill list follows the same rule: ticked rows, or all rows when none is ticked.
            SK_PassLine = "Select Bill Wise Report"
            ' The bill dialog lists the rows of the SQL built above. The bill number sits in grid
            ' column 2, which is the only column read back.
            Sk_LoadCusparty(SQL, 0, "SELECT BILL NO", "3000", "1", 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SK_PassLine, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Exit Function
            End If

            RowSelCount = 0
            ' A bill grid with only its header row means no bill matched the chosen salesmen,
            ' parties and dates, so the method ends with Nothing.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If BillNos = "" Then
                        ' Two chosen bills S/1 and S/2 give BillNos 'S/1','S/2'.
                        BillNos = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        BillNos = BillNos & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    ' In multi-year mode the chosen bill numbers are also stored in temp3.
                    If myyear = True Then
                        SQL = "insert into temp3(string1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                    RowSelCount = RowSelCount + 1
                End If
            Next
            If RowSelCount = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If BillNos = "" Then
                        BillNos = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        BillNos = BillNos & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                    End If
                    If myyear = True Then
                        SQL = "insert into temp3(string1) values('" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "')"
                        conn.Execute(SQL)
                    End If
                    SelCount = SelCount + 1
                Next
            End If
            ' The dialog form is closed after the last selection is copied out. Nothing below
            ' reads SK_FrmCusparty.
            SK_FrmCusparty.Close()

            ' DispStack is ByVal, so the new depth reaches the caller only through retval11.
            ' DispRecord is an array, so writes to it are visible to the caller.
            DispStack = DispStack + 1
            ' & 5 concatenates, so slot 0 holds COMMISSION REPORT|PMS|5. DispRecord needs a row at
            ' the new DispStack and columns 0 to 19. An out-of-range write raises an error that On
            ' Error Resume Next skips, leaving that entry unwritten.
            DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            ' constring is the caller's own connection string, not any year's. The year
            ' connections reach the report routine only through the call below, not through
            ' DispRecord.
            DispRecord(DispStack, 2) = constring
            ' In multi-year mode strfrom and strto hold the window of the last year slot
            ' processed.
            DispRecord(DispStack, 3) = strfrom
            DispRecord(DispStack, 4) = strto
            ' cdt1 and cdt2 are stored as CStr text in the current culture, while slots 3 and 4
            ' hold the MM/dd/yyyy strings used in the SQL.
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(SaleType)
            DispRecord(DispStack, 8) = CStr(CompGroupType)
            DispRecord(DispStack, 9) = companyname
            DispRecord(DispStack, 10) = mygroup
            DispRecord(DispStack, 11) = CStr(salesmancom_commper)
            DispRecord(DispStack, 12) = SalesmanNames
            DispRecord(DispStack, 13) = PartyNames
            DispRecord(DispStack, 14) = TDSPer
            DispRecord(DispStack, 15) = BillNos
            DispRecord(DispStack, 16) = CStr(selvar12)
            DispRecord(DispStack, 17) = CStr(SalesPersonShow)
            DispRecord(DispStack, 18) = GroupNoList
            ' UseRefBy is stored as a Boolean, unlike the other choices, which go in as text.
            DispRecord(DispStack, 19) = UseRefBy

            ' The single-year path goes to the SK_ routine and the multi-year path to the MR_
            ' routine. Both receive the year connections and ranges.
            If myyear = False Then
                ' Both routines get the same argument list, so the choices recorded in DispRecord
                ' are exactly those the report is drawn with.
                SK_SalesCoMMissionCompGroupWise_g21092020(myform, constring, strfrom, strto, cdt1, cdt2, SaleType, CompGroupType, companyname, mygroup, salesmancom_commper, SalesmanNames, PartyNames, TDSPer, BillNos, selvar12, SalesPersonShow, GroupNoList, UseRefBy, ConStrMul, DteFrom, DteTo, myyear, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            Else
                MR_SalesCoMMissionCompGroupWise_g21092020(myform, constring, strfrom, strto, cdt1, cdt2, SaleType, CompGroupType, companyname, mygroup, salesmancom_commper, SalesmanNames, PartyNames, TDSPer, BillNos, selvar12, SalesPersonShow, GroupNoList, UseRefBy, ConStrMul, DteFrom, DteTo, myyear, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If

            ' retval11 is not declared in this method. It is cleared and refilled with key "1" for
            ' the stack depth and key "2" for the records.
            retval11.Clear()
            ' DispStack went up by one, so a caller that passed 2 gets 3 under key 1, and the same
            ' DispRecord array under key 2.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            ' conn is closed only on this full path, after the report routine returns.
            conn.Close()
            Return retval11
        End If

    End Function

End Class
