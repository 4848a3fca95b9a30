' Runs a sales commission report through three chained selection dialogs and then hands the
' collected choices to a report builder. It fixes a date range from the passed dates, the company
' year or a date dialog, and formats it for the SQL date literals. Each SK_LoadCusparty call fills
' the shared SK_FrmCusparty form, and the code reads its grids straight after the call, so each
' call's results must be read before the next call clears or reloads those grids. The choices are
' turned into comma lists of codes and quoted names. They are pushed as one row onto DispRecord,
' passed to SK_SalesCoMMissionCompGroupWise_OriginalRunningWorksBeforeMOdifiedbyU16_11092020, and
' returned through retval11 along with the new stack depth.
Partial Public Class EvneVex
    Public Function SK_SalesCoMMissionCompGroupWise_MAIN_OriginalRunningWorksBeforeMOdifiedbyU16_11092020(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query, an empty recordset
        ' or an out-of-range grid cell leaves variables at their defaults instead of stopping the
        ' report.
        On Error Resume Next
        Dim RptN = New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        ' Every early Exit Function below closes this connection first, and the normal path closes
        ' it just before returning.
        CN.Open(constring)
        ' Clears the caller's grid and captions before any dialog runs, so a cancelled run leaves
        ' the form empty rather than showing an old report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        ' cdt1 and cdt2 are not declared in this method, so they are shared state. The date
        ' checks, the date formatting and the pushed record all read them from here on.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim str As String


        Dim Rst As ADODB.Recordset


        ' Without the universal report date, the company year row is opened and the date dialog is
        ' always shown. With it, the dialog is shown only when a date is missing.
        If UseReportDateUniv = False Then
            Rst = New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            Rst.Open(str, CN, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is not a date, or that equals midnight with no day part, counts as unset
            ' and is replaced from the company table's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rst!yearfrom
                cdt1.AddDays(-1)
                cdt2 = Rst!yearto
                cdt1.AddDays(+1)
                Dim FYFrom As Date
                FYFrom = Rst!yearfrom
                cdt1.AddDays(-1)
            Else

                ' Both dates were usable, so the passed values are kept as the starting range.
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            Rst.Close()
            ' A dialog result of 5 ends the report with nothing pushed and nothing returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function

        Else
            ' Here the passed dates are kept unless one of them is unset, and only then is the
            ' date dialog shown.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function
            End If
        End If


        Dim cdt67 As String
        ' The dates are built into the SQL text between # signs in month-first form. For example,
        ' 5 March 2020 becomes #03/05/2020#.
        cdt67 = Format(cdt1, "MM/dd/yyyy")

        Dim cdt77 As String
        cdt77 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim f1 As String
        Dim head1 As String

        Dim sqlSTR5 As String
        Dim sqlSTR10 As String
        Dim sqlSTR6 As String
        Dim sqlSTR7 As String
        Dim sqlSTR9 As String
        Dim sqlSTR13 As String

        Dim sqlSTR11 As String
        Dim sqlSTR4 As String
        Dim sqlSTR12 As String

        Dim valfld As String
        Dim valfld12 As String
        Dim valfld13 As String
        Dim expr14 As String

        ' Sets up the first dialog. Each grid gets a comma option list, a heading and number
        ' strings. Row 1 of each grid is the first option and row 2 the second, and that order is
        ' what the TextMatrix checks below rely on.
        sqlSTR5 = "|SL|SALE, TRANSFEROUT"
        sqlSTR10 = "SELECT TYPE"
        sqlSTR6 = "3000"

        sqlSTR7 = "1"

        sqlSTR9 = "|SL|COMPANY WISE, GROUP WISE"
        sqlSTR4 = "SELECT TYPE"
        sqlSTR12 = "3000"

        sqlSTR13 = "1"
        sqlSTR11 = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        expr14 = "SELECT TYPE"
        valfld = "3000"
        valfld12 = "1"


        Dim mstr As String

        mstr = "Select Invoice Type Report "

        ' Shows the first dialog. It has four two-option grids (invoice type, company or group,
        ' commission kind, sale or collection) and a percentage text box.
        Call SK_LoadCusparty(sqlSTR5, 1, sqlSTR10, sqlSTR6, sqlSTR7, 1, CN, 0, "COMM % ON TOTAL AMT", "", sqlSTR9, 1, f1, sqlSTR12, sqlSTR13, 2, CN, sqlSTR11, 1, expr14, valfld, valfld13, 2, CN, "|SL|ON SALE, ON COLLECTION", 1, "SELECT TYPE", valfld, valfld12, 2, CN, "", 0, 0, 0, 0, 0, 0, 0, False, mstr)

        ' The dialog's reject box cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then CN.Close() : Exit Function

        Dim x As Object
        Dim cntval As Integer
        Dim cntall As Integer
        Dim appCode As String
        Dim appCode1 As String
        Dim appCode2 As String
        Dim appCode3 As String
        Dim appCode8 As String
        Dim appCode10 As String

        Dim abc1 As Integer
        ' And binds tighter than Or, so abc1 is 3 when both invoice types or neither is ticked. It
        ' is 1 for SALE only and 2 for TRANSFEROUT only. For example, row 1 = 1 and row 2 = 0
        ' gives abc1 = 1.
        If ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) And (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1)) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0) And (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            abc1 = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                abc1 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    abc1 = 2
                End If
            End If
        End If

        ' Select Company 
        Dim abc As Integer
        ' abc is 1 for company wise and 2 for group wise, and head1 holds the matching heading. If
        ' neither row is ticked, both stay at their defaults of 0 and empty.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            abc = 1
            head1 = "COMPANY WISE "
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                abc = 2
                head1 = "GROUP WISE "
            End If
        End If

        Dim abc3 As String
        ' abc3 holds the commission kind as text, and the later branches compare against these
        ' exact strings.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            abc3 = "SALESMAN COMMISSION"
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                abc3 = "PARTY COMMISSION"
            End If
        End If

        Dim abc5 As Integer
        ' abc5 is 0 for on sale and 1 for on collection. It is only passed on to the report
        ' builder.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            abc5 = 0
        Else
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                abc5 = 1
            End If
        End If

        Dim txt03 As Double
        ' Val returns 0 for blank or non-numeric text, so a missing percentage becomes 0.
        txt03 = Val(SK_FrmCusparty.Text1.Text)

        Dim cau As ADODB.Recordset
        cau = New ADODB.Recordset

        Dim Sql_Str As String
        ' Only the first parameter row is used. If the table is empty, reading the field fails and
        ' is skipped, which leaves salespersonshow at 0 and takes the non-2 branches.
        Sql_Str = "SELECT parameter.* FROM parameter"

        cau = Nothing
        cau = New ADODB.Recordset
        cau.Open(Sql_Str, CN, ADODB.CursorTypeEnum.adOpenStatic)
        If cau.RecordCount > 0 Then cau.MoveFirst()
        Dim salespersonshow As Integer
        salespersonshow = cau!salespersonshow
        If IsNothing(cau) = False Then
            If cau.State = 1 Then cau.Close()
            cau = Nothing
        End If
        ' Party
        If abc3 = "SALESMAN COMMISSION" Then
            If salespersonshow = 2 Then
                ' Sql_Str and sqlSTR5/sqlSTR9 give the same Name and code columns, so they can be
                ' joined with UNION. Sql_Str filters on Val(Sale.Pcode) = '0' and does not limit
                ' by date.
                Sql_Str = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                sqlSTR5 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
                sqlSTR9 = "Select Distinct Party.Pname As Name,PARTY.PCODE From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"

            Else
                Sql_Str = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                sqlSTR5 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
                sqlSTR9 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"

            End If
        Else
            If abc3 = "REFBY COMMISSION" Then
                Sql_Str = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                sqlSTR5 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
                sqlSTR9 = "Select Distinct Doctor.Pname As Name,DOCTOR.SNO From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
            Else
                If abc3 = "PARTY COMMISSION" Then
                    Sql_Str = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    sqlSTR5 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
                    sqlSTR9 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"
                End If
            End If
        End If
        ' These party list queries feed the second grid whatever the commission kind.
        sqlSTR11 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
        Dim Str_1 As String
        Dim Str_2 As String

        sqlSTR13 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"

        sqlSTR4 = "Select Distinct Party.Pname As Name,PARTY.PCODE From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdt67 & "# And #" & cdt77 & "#"

        ' Chooses the sources by invoice type. For example, abc1 = 3 unions the sale and
        ' transfer-out lists, and UNION drops names found in both. For abc1 = 1 or 2, the
        ' Val(Sale.Pcode) = '0' query is added to the single type's list.
        If abc1 = 1 Then
            Str_1 = Sql_Str & " UNION " & sqlSTR5 & " Order By Name"
            Str_2 = sqlSTR11 & " UNION " & sqlSTR13 & " Order By Name"
        Else
            If abc1 = 2 Then
                Str_1 = Sql_Str & " UNION " & sqlSTR9 & " Order By Name"
                Str_2 = sqlSTR11 & " UNION " & sqlSTR4 & " Order By Name"
            Else
                If abc1 = 3 Then
                    Str_1 = sqlSTR5 & " UNION " & sqlSTR9 & " Order By Name"
                    Str_2 = sqlSTR13 & " UNION " & sqlSTR4 & " Order By Name"
                End If
            End If
        End If
        ' The first dialog's grids are cleared before the same form is reused for the second
        ' dialog.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()
        sqlSTR10 = "SELECT SALESMAN,CODE"
        expr14 = "SELECT PARTY,CODE"

        ' The group list holds only account groups that appear in the commission table, sorted by
        ' name.
        sqlSTR13 = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"


        sqlSTR4 = "SELECT GROUP,GROUP NO"
        valfld12 = "3000,1000"

        sqlSTR7 = "1,1"

        mstr = "Select SalesMan Party Wise Report"


        ' Shows the second dialog. Its grids hold the salesman or party names with codes, the
        ' parties, and the groups, plus a text box labelled as a TDS percentage.
        Call SK_LoadCusparty(Str_1, 0, sqlSTR10, "3000,1000", "1,1", 1, CN, 0, "TDS DEDUCTION %", "", Str_2, 0, f1, "3000,1000", "1,1", 1, CN, sqlSTR13, 0, sqlSTR4, valfld12, sqlSTR7, 1, CN, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mstr)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then CN.Close() : Exit Function
        cntval = 0
        ' A grid with one row has only its heading row. No data means there is no report, so the
        ' method exits.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then CN.Close() : Exit Function
        ' Column 2 holds the name and column 3 the code. Names are quoted, with any apostrophe
        ' doubled for SQL, so O'Neil becomes 'O''Neil'. Codes are joined unquoted, for example
        ' 12,15.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 1) = 1 Then
                If appCode = "" Then
                    appCode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode = appCode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                End If
                If appCode8 = "" Then
                    appCode8 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 3)
                Else
                    appCode8 = appCode8 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 3)
                End If
                cntall = cntall + 1
                cntval = cntval + 1
            End If
        Next x
        ' When no row is ticked, every listed row is used, so no selection means all.
        If cntval = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If appCode = "" Then
                    appCode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode = appCode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                End If
                If appCode8 = "" Then
                    appCode8 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 3)
                Else
                    appCode8 = appCode8 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 3)
                End If
                cntall = cntall + 1
            Next x
        End If
        cntval = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then CN.Close() : Exit Function

        ' The party names go into appCode1, quoted the same way, and later filter invoices through
        ' a PARTY name subquery.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(x, 1) = 1 Then
                If appCode1 = "" Then
                    appCode1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode1 = appCode1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(x, 2), "'", "''") & "'"
                End If
                cntall = cntall + 1
                cntval = cntval + 1
            End If
        Next x
        If cntval = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If appCode1 = "" Then
                    appCode1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode1 = appCode1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(x, 2), "'", "''") & "'"
                End If
                cntall = cntall + 1
            Next x
        End If
        cntval = 0
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then CN.Close() : Exit Function

        ' For groups, only the codes in column 3 are collected, unquoted, into appCode2.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(x, 1) = 1 Then
                If appCode2 = "" Then
                    appCode2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(x, 3)
                Else
                    appCode2 = appCode2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(x, 3)
                End If
                cntall = cntall + 1
                cntval = cntval + 1
            End If
        Next x
        If cntval = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If appCode2 = "" Then
                    appCode2 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(x, 3)
                Else
                    appCode2 = appCode2 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(x, 3)
                End If
                cntall = cntall + 1
            Next x
        End If
        ' With no salesman or party names, the IN lists below would be empty, so the report stops
        ' here.
        If appCode = "" Then CN.Close() : Exit Function
        ' Text1 is read again after the second dialog, so appCode3 holds that dialog's percentage
        ' as text. txt03 still holds the first dialog's value.
        appCode3 = Val(SK_FrmCusparty.Text1.Text)
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        ' Builds the invoice number list for the third dialog. Every branch filters by party name,
        ' by date range and by the grid 1 codes in appCode8.
        If abc3 = "SALESMAN COMMISSION" Then
            If salespersonshow = 2 Then
                If abc1 = 1 Then


                    ' With detail-line salesmen, each invoice can match once per detail line, so
                    ' DISTINCT keeps one row per invoice. The UNION form below removes duplicates
                    ' by itself.
                    Sql_Str = "SELECT DISTINCT sale.invno As INVNO FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO) WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND saleDETAIL.salespersonNO IN (" & appCode8 & ") ORDER BY SALE.INVNO"

                Else
                    If abc1 = 2 Then

                        Sql_Str = "SELECT DISTINCT transferout.invno AS INVNO FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & appCode8 & ") ORDER BY TRANSFEROUT.INVNO"
                    Else
                        Sql_Str = "SELECT sale.invno As INVNO FROM (salE LEFT JOIN SALEDETAIL ON SALEDETAIL.INVNO=SALE.INVNO) WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND saleDETAIL.salespersonNO IN (" & appCode8 & ")  UNION SELECT transferout.invno AS INVNO FROM (TRANSFEROUT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUTDETAIL.salespersonNO IN (" & appCode8 & ") ORDER BY INVNO"
                    End If
                End If
            Else
                If abc1 = 1 Then

                    Sql_Str = "SELECT sale.invno As INVNO FROM salE WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND sale.salespersonNO IN (" & appCode8 & ") ORDER BY INVNO"

                Else
                    If abc1 = 2 Then

                        Sql_Str = "SELECT transferout.invno AS INVNO FROM TRANSFEROUT WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUT.salespersonNO IN (" & appCode8 & ") ORDER BY INVNO"
                    Else
                        Sql_Str = "SELECT sale.invno As INVNO FROM salE WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND sale.salespersonNO IN (" & appCode8 & ")  UNION SELECT transferout.invno AS INVNO FROM TRANSFEROUT WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUT.salespersonNO IN (" & appCode8 & ") ORDER BY INVNO"
                    End If
                End If

            End If
        Else
            ' Any commission kind other than salesman matches the grid 1 codes against the
            ' invoice's own party code.
            If abc1 = 1 Then

                Sql_Str = "SELECT sale.invno As INVNO FROM salE WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND sale.PCODE IN (" & appCode8 & ") ORDER BY INVNO"
            Else
                If abc1 = 2 Then

                    Sql_Str = "SELECT transferout.invno AS INVNO FROM TRANSFEROUT WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUT.PCODE IN (" & appCode8 & ") ORDER BY INVNO"
                Else
                    Sql_Str = "SELECT sale.invno As INVNO FROM salE WHERE sale.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND SALE.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND sale.PCODE IN (" & appCode8 & ")  UNION SELECT transferout.invno AS INVNO FROM TRANSFEROUT WHERE TRANSFEROUT.pcode IN(SELECT PARTY.PCODE FROM PARTY WHERE party.pNAME IN(" & appCode1 & ")) AND TRANSFEROUT.INVDATE between # " & cdt67 & "# and # " & cdt77 & "# AND TRANSFEROUT.PCODE IN (" & appCode8 & ") ORDER BY INVNO"
                End If
            End If
        End If

        mstr = "Select Bill Wise Report"

        ' Shows the third dialog, which lists only bill numbers in one column.
        Call SK_LoadCusparty(Sql_Str, 0, "SELECT BILL NO", "3000", "1", 1, CN, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mstr)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then CN.Close() : Exit Function
        cntval = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then CN.Close() : Exit Function
        ' The ticked bill numbers, or all of them if none is ticked, become a quoted list in
        ' appCode10.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 1) = 1 Then
                If appCode10 = "" Then
                    appCode10 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode10 = appCode10 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                End If
                cntall = cntall + 1
                cntval = cntval + 1
            End If
        Next x
        If cntval = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If appCode10 = "" Then
                    appCode10 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                Else
                    appCode10 = appCode10 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(x, 2), "'", "''") & "'"
                End If
                cntall = cntall + 1
            Next x
        End If
        ' The selection form is closed only after all three dialogs have been read, because each
        ' stage reads its grids after the call returns.
        SK_FrmCusparty.Close()

        ' DispStack is passed by value, so the incremented depth reaches the caller only through
        ' retval11. The DispRecord array is shared with the caller and must have room for index
        ' DispStack and columns 0 to 18.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "COMMISSION REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt67
        DispRecord(DispStack, 4) = cdt77
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(abc1)
        DispRecord(DispStack, 8) = CStr(abc)
        DispRecord(DispStack, 9) = head1
        DispRecord(DispStack, 10) = abc3
        DispRecord(DispStack, 11) = CStr(txt03)
        DispRecord(DispStack, 12) = appCode
        DispRecord(DispStack, 13) = appCode1
        DispRecord(DispStack, 14) = appCode3
        DispRecord(DispStack, 15) = appCode10
        DispRecord(DispStack, 16) = CStr(abc5)
        DispRecord(DispStack, 17) = CStr(salespersonshow)
        DispRecord(DispStack, 18) = appCode2

        ' The report builder gets the same values that were just pushed, in the same order as
        ' columns 3 to 18 plus the caller's login and layout arguments.
        SK_SalesCoMMissionCompGroupWise_OriginalRunningWorksBeforeMOdifiedbyU16_11092020(myform, constring, cdt67, cdt77, cdt1, cdt2, abc1, abc, head1, abc3, txt03, appCode, appCode1, appCode3, appCode10, abc5, salespersonshow, appCode2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' retval11 is cleared first, so it returns only this run's stack depth and record array,
        ' paired with "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        CN.Close()
        Return retval11
    End Function
End Class
