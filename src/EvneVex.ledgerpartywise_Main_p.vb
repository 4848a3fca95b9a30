' Builds a party ledger report in five stages: it settles a date range, shows a party picker
' filled from the party and group-account tables, sets up the report grid on myform in one of two
' layouts, and then, for each chosen party, adds yellow heading rows and calls a ledger renderer
' chosen from the party's group name or code. Each renderer gets the formatted and Date ranges,
' the party code, the connection string and the current Lineno, and its return value is stored
' back in Lineno. Before each renderer call, one row of DispRecord is filled with that call's
' arguments and DispStack is advanced, so the caller gets a list it can use to replay the same
' calls. If no picker row is ticked, every party listed in the picker is rendered instead. The
' report stops early, returning Nothing, when the date dialog returns 5, the picker's reject box
' is ticked or the picker lists no party.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound through Object and must expose MSHFlexGrid1 and Show. DispRecord needs
    ''' at least eleven columns (0 to 10) and one free row past the incoming DispStack for each
    ''' party rendered. It is an array, so the rows written here reach the caller. DispStack is
    ''' passed ByVal, so its advanced count goes back only through the returned retval11.
    ''' </summary>
    Function ledgerpartywise_Main_p(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As Object, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Any statement that fails is skipped and the next one runs, and no error reaches the
        ' caller. For example, a failed company query leaves cdt1 and cdt2 as they were, and a
        ' picker cell that will not convert to Integer leaves doll at its previous value.
        On Error Resume Next

        Dim k As New clsPmsErrorLog, c As Integer, c1 As Integer, c2 As Integer
        Dim sHeader As String, sWidth As String, sAlign As String, sSection As String
        Dim SqlStr As String
        Dim chk1 As Integer
        Dim doll As Integer
        Dim srno As Integer
        ' Lineno is the grid row being written. Before each heading row it is set again from the
        ' grid's Rows count, and it is handed to every renderer.
        Dim Lineno As Integer
        ' NRow starts at 0 and stays 0 only if no picker row was ticked; that zero is what selects
        ' the fallback pass over every party.
        Dim NRow As Integer
        Dim td As Date
        Dim partyStr As String = ""
        Dim sdt1 As String, sdt2 As String
        Dim bdt1 As Date, bdt2 As Date

        Dim ADOCn As New ADODB.Connection

        ' The connection string is also stored in ADOStrcnn, a member not declared in this method.
        ' ADOCn serves the company queries and is passed to the picker load.
        ADOStrcnn = constring
        ADOCn.Open(constring)

        ' Setting rows and columns to zero drops any earlier report from the grid before this
        ' run's layout is chosen. A rejected picker therefore leaves the grid empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        Dim rsRdate As New ADODB.Recordset

        Dim rsCompanyDate As New ADODB.Recordset
        rsCompanyDate = Nothing
        rsCompanyDate = New ADODB.Recordset
        rsCompanyDate.Open("select * from company", ADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        cdt1 = rsCompanyDate.Fields("yearfrom").Value
        cdt2 = rsCompanyDate.Fields("yearto").Value
        rsCompanyDate.Close()

        ' headarray is used from index 1 on. The heading loops read headarray(c + 1) for grid
        ' column c, so index 0 is never shown.
        Dim headarray(15) As String

        ' cdt1 and cdt2 are not declared here, so the working range is held in shared state. Every
        ' later step reads it again, including after the date dialog.
        cdt1 = cddt1
        cdt2 = cddt2

        ' With UseReportDateUniv False, the company year is the fallback range and the date dialog
        ' is shown every time. With it True, the passed dates stand, and the dialog appears only
        ' when one of them is missing.
        If UseReportDateUniv = False Then
            Dim rsCompanyYear As New ADODB.Recordset
            ' prefix is selected, but only yearfrom and yearto are read from this query.
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsCompanyYear.Open(SqlStr, ADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A value equal to bare midnight with no date part, which is what an unassigned Date
            ' holds, is treated like a non-date. VB's Or evaluates all four tests. If either end
            ' fails, both ends are taken from the company year, not just the missing one.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompanyYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompanyYear.Fields("yearto").Value
                cdt1.AddDays(1)
                td = rsCompanyYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompanyYear.Close()

            ' A dialog result of 5 ends the report before the picker is loaded or the grid is laid
            ' out.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ADOCn.Close()
                Exit Function
            End If

        Else
            ' In this mode there is no company-year fallback, so the dialog is the only way a
            ' missing date gets supplied.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ADOCn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The strings are built after any dialog call, from whatever cdt1 and cdt2 hold at that
        ' point. Month comes first, then day, then the four-digit year, and the slash prints as
        ' the culture's date separator under .NET formatting. The strings go to the renderers and
        ' to DispRecord slots 2 and 3.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' bdt1 and bdt2 carry the same range as Date values. They go to the renderers and,
        ' converted to text, to DispRecord slots 4 and 5.
        bdt1 = cdt1
        bdt2 = cdt2



        ' The picker source lists every party with its address, city, group name, code and cstno,
        ' sorted by party name. The left join keeps parties whose accounttype matches no
        ' groupaccount row, and their group name comes back null.
        sSection = "SELECT PARTY.PNAME AS PNAME,party.address1 as address,party.city as city,groupaccount.groupname,PARTY.PCODE AS PCODE ,party.cstno FROM (PARTY left join groupaccount on groupaccount.groupaccno=party.accounttype) ORDER BY party.pname"

        ' The header, alignment and width lists are comma-separated and match the six selected
        ' columns one to one, so a column added to the query needs an entry in all three.
        sHeader = "Party Name, Address, City,Account Type, Pcode,Cstno "

        sAlign = "1,1,1,1,1,1"

        sWidth = "3700,2000,1500,2000,1000,1000"
        ' SqlStr holds a plain text label here, not a query, and is passed into the picker call.
        SqlStr = "Select Party With Product Detail"
        ' Everything after this call reads the picker form SK_FrmCusparty: its reject box, Check1
        ' and its grid rows. This call therefore has to run before any of those reads.
        Call Sk_LoadCusparty(sSection, 0, sHeader, sWidth, sAlign, 1, ADOCn, 1, "", "WITH PRODUCT DETAIL", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, SqlStr, "", "", False)


        ' Ticking the reject box ends the report with the grid still cleared to zero rows and
        ' columns.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then ADOCn.Close() : Exit Function

        ' Check1 picks the layout. Ticked gives the 13-column product-detail grid with three
        ' heading rows per party; unticked gives the 10-column grid with one heading row. chk1
        ' also chooses between the _withp and _p renderer in every branch below.
        If SK_FrmCusparty.Check1.Checked = True Then
            chk1 = 1
        Else
            chk1 = 0
        End If

        If chk1 = 1 Then
            ' Two rows with one fixed row give row 0 for headings and a blank row 1. Heading rows
            ' are appended at the current Rows count, so party output starts at row 2.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(13)

            myform.MSHFlexGrid1.Fixedrows = 1
            ' The form is shown before any party is rendered, and rows are added to its visible
            ' grid afterwards.
            myform.Show()


            headarray(1) = "SNO"
            headarray(2) = "DATE"
            headarray(3) = "PARTICULAR / SALESMAN "
            headarray(4) = "NO"
            headarray(5) = "PRODUCT NAME"
            headarray(6) = "QTY"
            headarray(7) = "RATE"
            headarray(8) = "DEBIT AMT"
            headarray(9) = "CREDIT AMT"
            headarray(10) = "BALANCE"
            headarray(11) = "NARRATION"
            headarray(12) = "ADJUSTMENT"
            headarray(13) = "DD/CH DETAILS"

            ' The loop runs c from 0 to 12, covering all 13 columns. Column c gets headarray(c +
            ' 1) and a provisional width of 1500, which the fixed widths below then replace.
            c = 0
            Do
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_TextMatrix(0, c, headarray(c + 1))
                c = c + 1
            Loop While c <= 12

            ' In the flex grid's alignment settings, 1 is left-centre and 7 is right-centre.
            ' Columns 5 to 9 (quantity, rate, debit, credit and balance) are right-aligned so
            ' figures line up, and each column's fixed heading cell gets the same setting as its
            ' data cells.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            myform.MSHFlexGrid1.set_ColAlignment(4, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            myform.MSHFlexGrid1.set_ColAlignment(7, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            myform.MSHFlexGrid1.set_ColAlignment(8, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            myform.MSHFlexGrid1.set_ColAlignment(10, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            myform.MSHFlexGrid1.set_ColAlignment(11, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)


            ' Every column from 0 to 12 gets its final width here. Particulars (column 2) and
            ' narration (column 10) are given the most room.
            myform.MSHFlexGrid1.set_ColWidth(0, 1200)
            myform.MSHFlexGrid1.set_ColWidth(1, 1200)
            myform.MSHFlexGrid1.set_ColWidth(2, 4000)
            myform.MSHFlexGrid1.set_ColWidth(3, 1500)
            myform.MSHFlexGrid1.set_ColWidth(4, 2500)
            myform.MSHFlexGrid1.set_ColWidth(5, 1500)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_ColWidth(7, 1800)
            myform.MSHFlexGrid1.set_ColWidth(8, 1800)
            myform.MSHFlexGrid1.set_ColWidth(9, 1800)
            myform.MSHFlexGrid1.set_ColWidth(10, 3000)
            myform.MSHFlexGrid1.set_ColWidth(11, 2500)
            myform.MSHFlexGrid1.set_ColWidth(12, 2500)

        Else

            ' The plain layout uses ten columns; its row and fixed-row setup matches the
            ' product-detail branch.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(10)

            myform.MSHFlexGrid1.Fixedrows = 1
            myform.Show()


            headarray(1) = "DATE"
            headarray(2) = "SALESMAN / PARTY / PARTICULAR"
            headarray(3) = "NO"
            headarray(4) = "DEBIT AMT"
            headarray(5) = "CREDIT AMT"
            headarray(6) = "BALANCE"
            headarray(7) = "NARRATION"
            headarray(8) = "ADJUSTMENT"
            headarray(9) = "DD/CH DETAILS"
            headarray(10) = "DETAILS"

            ' The loop runs c from 0 to 9, so the headings DATE through DETAILS land in columns 0
            ' to 9, each with a provisional width of 1500.
            c = 0
            Do
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_TextMatrix(0, c, headarray(c + 1))
                c = c + 1
            Loop While c <= 9

            ' Only debit, credit and balance (columns 3 to 5) are right-aligned here; columns 0 to
            ' 2 and 6 to 8 are left-aligned.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            myform.MSHFlexGrid1.set_ColAlignment(6, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            myform.MSHFlexGrid1.set_ColAlignment(8, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            ' Columns 0 to 8 get final widths. Column 9, DETAILS, keeps the 1500 set in the
            ' heading loop.
            myform.MSHFlexGrid1.set_ColWidth(0, 1100)
            myform.MSHFlexGrid1.set_ColWidth(1, 4000)
            myform.MSHFlexGrid1.set_ColWidth(2, 1500)
            myform.MSHFlexGrid1.set_ColWidth(3, 1500)
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)
            myform.MSHFlexGrid1.set_ColWidth(5, 2000)
            myform.MSHFlexGrid1.set_ColWidth(6, 3000)
            myform.MSHFlexGrid1.set_ColWidth(7, 3000)
            myform.MSHFlexGrid1.set_ColWidth(8, 3500)
        End If

        ' A picker grid holding only its heading row lists no parties, so nothing is rendered and
        ' neither pass runs.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ADOCn.Close()
            Exit Function
        End If
        srno = 1

        Dim parr As String
        parr = myform.Label3.Text
        ' Picker rows are visited from 1, because row 0 is the picker's heading. In this pass only
        ' rows whose column 1 reads 1 are rendered; the cell text is compared with the number 1
        ' through VB's loose conversion.
        For c2 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            srno = c2
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 1) = 1 Then

                ' The picker columns read here are 2, 3, 5, 6 and 7. They line up with name,
                ' address, group name, PCODE and cstno if the grid holds the query's six columns
                ' from column 2 on. Column 6 is converted to Integer and passed on as doll.
                doll = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6)

                If chk1 <> 1 Then
                    ' One heading row is added for the plain layout. With the grid at 2 rows,
                    ' Lineno becomes 2, the grid grows to 3 rows, the party name goes into column
                    ' 1 of row 2, and Lineno ends at 3.
                    Lineno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    ' CellBackColor paints the cell at the current Row and Col, so both must be
                    ' set before the colour is applied.
                    myform.MSHFlexGrid1.Row = Lineno
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(Lineno, 1, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 2))
                    Lineno = Lineno + 1
                End If

                If chk1 = 1 Then

                    ' The product-detail layout stacks three yellow rows in column 2, holding
                    ' picker columns 2, 3 and 7. Starting from 2 rows, they fill rows 2, 3 and 4,
                    ' and Lineno ends at 5.
                    Lineno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    myform.MSHFlexGrid1.Row = Lineno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(Lineno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 2))
                    Lineno = Lineno + 1

                    Lineno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    myform.MSHFlexGrid1.Row = Lineno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(Lineno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 3))
                    Lineno = Lineno + 1

                    Lineno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    myform.MSHFlexGrid1.Row = Lineno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(Lineno, 2, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 7))
                    Lineno = Lineno + 1
                End If
                ' NRow rises twice for each rendered party. Only its zero or non-zero state is
                ' tested after the loop.
                NRow = NRow + 1

                'woth alag report stack enter

                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "PURCHASE" Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "SALE" Then

                    ' This branch is taken when picker column 5 reads PURCHASE or SALE. The group
                    ' name is tested before the code in column 6, so a party in one of these
                    ' groups, or in DUTIES & TAXES, uses that group's renderer whatever its code.
                    ' Only parties in other groups fall through to the code tests.
                    If chk1 = 1 Then

                        ' DispStack is advanced before the writes, so an incoming count of 3 puts
                        ' this entry in row 4. Slot 0 holds a pipe-joined tag, 1 the form, 2 and 3
                        ' the formatted range, 4 and 5 the Date range as text, 6 the party code, 7
                        ' the connection string, 8 the start row, and 9 and 10 cdt1 and cdt2 as
                        ' text.
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        ' Slot 8 records Lineno before the renderer runs, which is the first row
                        ' after this party's heading rows.
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        ' The renderer's return value is stored in Lineno. The next party's
                        ' heading is placed from the grid's Rows count, though, not from Lineno,
                        ' so where the following party starts depends on how many rows the grid
                        ' has after this call.
                        Lineno = VLedger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        ' The plain-layout entry is written with the same eleven slots and the
                        ' same tag in slot 0 as the product-detail one, so the tag does not tell
                        ' the two layouts apart; only the renderer differs.
                        Lineno = VLedger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)


                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "DUTIES & TAXES" Then

                    ' Parties whose group reads DUTIES & TAXES use the V2 renderers. The match is
                    ' exact text, including the ampersand and spacing.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V2Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V2Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If


                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "8" Then

                    ' This branch is reached only when the group is none of the three names above,
                    ' and code 8 selects the V3 renderers. The code is compared as text, so a cell
                    ' such as 08 or one with spaces would not match.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V3Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V3Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "9" Then

                    ' Code 9 selects the V4 renderers, under the same exact-text comparison.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V4Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V4Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If


                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "10" Then

                    ' Code 10 selects the V5 renderers. As an exact text match, it does not catch
                    ' 1 or 100.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V5Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V5Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "4" Then

                    ' Code 4 selects the V6 renderers. Because each code test is an exact text
                    ' match, at most one of 8, 9, 10 and 4 can hold for a given party.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V6Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V6Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                Else

                    ' Any party not matched by the group or code tests uses LedgerWithP in the
                    ' product-detail layout or ledger_p in the plain one.
                    If chk1 = 1 Then

                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = LedgerWithP(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)

                    End If

                End If

                c1 = c1 + 1
                NRow = NRow + 1
            End If
        Next c2

        ' NRow is still 0 only when no picker row was ticked. In that case every listed party is
        ' rendered, using the same dispatch as the ticked pass.
        If NRow = 0 Then
            ' Column 1 is not checked in this pass, so every picker row from 1 to the last gets a
            ' heading and a ledger.
            For c2 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partyStr = "" Then
                    partyStr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 3)
                Else
                    partyStr = partyStr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 3)
                End If

                ' doll is read before the heading row is added, as in the ticked pass, so the code
                ' and the heading come from the same picker row.
                doll = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6)

                ' This pass writes a single yellow heading row in column 1 whichever layout chk1
                ' chose. In the product-detail layout the name therefore sits under the DATE
                ' heading rather than in a three-row block in column 2.
                Lineno = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = Lineno
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Lineno, 1, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 2))

                Lineno = Lineno + 1

                ' NRow rises once per party here, but it is no longer tested after this point.
                NRow = NRow + 1

                ' The dispatch order matches the ticked pass: group name in column 5 first, then
                ' the code in column 6.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "PURCHASE" Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "SALE" Then

                    If chk1 = 1 Then
                        ' This entry has the same eleven slots as in the ticked pass. Slot 8 holds
                        ' the row just under the single heading row.
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        ' As in the ticked pass, the next party's heading is placed from the
                        ' grid's Rows count rather than from this returned Lineno.
                        Lineno = VLedger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = VLedger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 5) = "DUTIES & TAXES" Then

                    ' DUTIES & TAXES parties use the V2 renderers in this pass too.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V2Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V2Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "8" Then

                    ' Code 8 uses the V3 renderers, again only after none of the three group names
                    ' matched.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V3Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V3Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "9" Then

                    ' Code 9 uses the V4 renderers.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V4Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V4Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "10" Then

                    ' Code 10 uses the V5 renderers.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V5Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V5Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(c2, 6) = "4" Then

                    ' Code 4 uses the V6 renderers.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = V6Ledger_withp(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = V6Ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If
                Else

                    ' Every remaining party uses LedgerWithP or ledger_p, chosen by chk1.
                    If chk1 = 1 Then
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)

                        Lineno = LedgerWithP(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    Else
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Ledger With Prod Detail" & "|" & "PMS" & "|" & 9
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = sdt1
                        DispRecord(DispStack, 3) = sdt2
                        DispRecord(DispStack, 4) = CStr(bdt1)
                        DispRecord(DispStack, 5) = CStr(bdt2)
                        DispRecord(DispStack, 6) = CStr(doll)
                        DispRecord(DispStack, 7) = constring
                        DispRecord(DispStack, 8) = CStr(Lineno)
                        DispRecord(DispStack, 9) = CStr(cdt1)
                        DispRecord(DispStack, 10) = CStr(cdt2)
                        Lineno = ledger_p(myform, sdt1, sdt2, bdt1, bdt2, doll, constring, Lineno)
                    End If

                End If

                c1 = c1 + 1
            Next c2

        End If

        ' The picker form is closed here, after both passes have finished reading its grid and
        ' check boxes.
        SK_FrmCusparty.Close()
        ' retval11 is not declared in this method. It is cleared so that only this run's results
        ' remain, then given the final DispStack count under 1 and the DispRecord array under 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The connection opened at the start is closed here and on each early exit.
        ADOCn.Close()

        ' Only this path returns retval11; each early exit leaves the function's result as
        ' Nothing.
        Return retval11
    End Function

End Class
