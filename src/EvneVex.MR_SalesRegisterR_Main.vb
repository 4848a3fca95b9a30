' Builds a comparative sales register across several company databases, each displayed one after
' another in the caller's grid. It opens the main database and settles the date range, either from
' the company year or through a date dialog. Three pickers follow on the shared SK_FrmCusparty
' form. The first chooses companies, the second chooses bill series and report options, and the
' third chooses party codes. The series and party choices are staged as (value, file) rows in the
' main database's temp and temp1 tables, with temp333 feeding each picker. For each company it
' then writes a header row, builds an invoice-prefix filter, logs the arguments into DispRecord
' and calls SalesRegisterR. It returns retval11 holding the updated DispStack and DispRecord.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Threading.Thread
Imports System.IO
Partial Public Class EvneVex
    Public Function MR_SalesRegisterR_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' Any failing statement is skipped and execution continues with the next one, so no error
        ' here ever reaches the caller.
        On Error Resume Next
        Dim s As New clsPmsErrorLog
        Dim i As Object
        Dim j As Object
        Dim K As Object
        Dim SQLString, cdate1, cdate2, cdate33, cdate34, bstring1, bstring2, bstring3, bstring4, bstring5, bstring6, bstring7, bstring8 As String
        Dim bstring9, bstring10, bstring11, bstring12, bstring13, bstring14, bstring15, bstring16, bstring17, bstring18, bstring19, bstring20 As String
        Dim cyear, cprefix, cprevfy As String
        Dim cyearnew As String
        Dim bstrgsttype As String

        Dim cnnA As New ADODB.Connection
        cnnA.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.Cols = 0

        Dim Ccnt As Integer = 0

        Dim bflexchk As Boolean
        Dim bflexchk1 As Boolean
        Dim brflags As Integer

        Dim m As Integer, n As Integer, qty As Integer, damt As Integer, bcurr1 As Integer
        Dim dbname1(15) As String
        Dim bcompname(15) As String
        Dim bdfile, bcompnam As String
        Dim rs3 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim brpcost, brwpcost As Integer

        cdt1 = cddt1
        cdt2 = cddt2
        ' When company dates are used, an unset date means it equals CDate("12:00:00 AM"), the
        ' default Date value. In that case the range falls back to the company's yearfrom and
        ' yearto. cyearnew is filled only in that fallback branch.
        If UseReportDateUniv = False Then
            Dim rs_year As New ADODB.Recordset
            cdate34 = "SELECT yearfrom, yearto,prefix From company"
            rs_year.Open(cdate34, cnnA, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or CDate(cdt1) = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or CDate(cdt2) = CDate("12:00:00 AM") Then
                cdt1 = rs_year.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs_year.Fields("yearto").Value
                cdt1.AddDays(1)
                cyearnew = rs_year.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs_year.Close()
            ' A dialog result of 5 ends the report before any picker is shown.
            Select Case Sk_CallDateDialog(constring, 0)
                Case 5
                    Exit Function
            End Select
        Else
            If Not IsDate(cdt1) Or CDate(cdt1) = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or CDate(cdt2) = CDate("12:00:00 AM") Then
                Select Case Sk_CallDateDialog(constring, 0)
                    Case 5
                        Exit Function
                End Select
            End If

        End If
        ' Formatting happens after the dialog, so the SQL strings use the final range.
        cdate1 = Format(cdt1, "MM/dd/yyyy")
        cdate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        SQLString = "SELECT cname ,sno,dbname from CompanySub order by cname"

        ' This query only tests whether CompanySub has rows. If it is empty, Ccnt stays 0 and the
        ' "No data" exit below is taken.
        rs5.Open(SQLString, cnnA, ADODB.CursorTypeEnum.adOpenStatic)

        If rs5.RecordCount > 0 Then
            bflexchk1 = True
        Else
            bflexchk1 = False
        End If

        If bflexchk1 = True Then

            Ccnt = 0

            bstring1 = "SELECT cname ,sno,dbname from CompanySub order by cname"
            bstring2 = "1,1,1"
            bstring3 = "3700,1000,2000"

            bstring12 = "COMPANY NAME,CODE,FILE"


            ' In the picker grid, column 1 holds the tick (1 = selected), column 2 the company
            ' name and column 4 the database file name.
            Call Sk_LoadCusparty(bstring1, 0, bstring12, bstring3, bstring2, 1, cnnA, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            bflexchk = SK_FrmCusparty.cbCheckReject.Checked

            If bflexchk = True Then
                Exit Function
            End If

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If

            ' The two arrays stay parallel by index and hold up to 16 companies (indexes 0–15).
            ' Ccnt counts the filled slots.
            For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 1) = 1 Then
                    bcompname(Ccnt) = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 2))
                    dbname1(Ccnt) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 4)
                    Ccnt = Ccnt + 1

                End If

            Next

        End If

        If Ccnt = 0 Then
            MsgBox("No data... !!!")
            Exit Function
        End If
        Dim cnnB As New ADODB.Connection
        cdate33 = ""

        cdate34 = ""

        ' temp333 is the staging table for the next picker, so it is emptied before series from
        ' every chosen company are gathered.
        cnnA.Execute("delete  from temp333")


        Dim l As Object

        For l = 0 To Ccnt - 1

            bdfile = dbname1(l)
            ' An empty file name ends the gathering for the remaining companies.
            If bdfile = "" Then Exit For
            bcompnam = bcompname(l)
            cdate34 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WArea1 & "\" & bdfile & ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=" & D_pwd

            If cnnB.State = 1 Then cnnB.Close()
            cnnB.Open(cdate34)


            ' AND binds before OR here. The non-empty SERIESNAME test therefore applies only to
            ' TOUT rows, while SALE rows pass regardless.
            cdate33 = "SELECT BILLSERIES.SERIESNAME, BILLSERIES.SERIALNO,'" & Replace(bcompnam, "'", "''") & "' AS Compnay,'" & Replace(bdfile, "'", "''") & "' as DFile FROM BILLSERIES where BillType='SALE' OR BillType='TOUT' and BILLSERIES.SERIESNAME<>''"


            If rs5.State = 1 Then rs5.Close()
            rs5.Open(cdate33, cnnB, ADODB.CursorTypeEnum.adOpenStatic)

            Do While rs5.EOF = False
                ' Each series is stored with its company name and file (mfg). The file later ties
                ' a chosen series back to its company.
                cnnA.Execute("insert into temp333(dstring,dstring1,mfg) values ('" & Replace(rs5.Fields("SERIESNAME").Value & "", "'", "''") & "','" & Replace(rs5.Fields("Compnay").Value & "", "'", "''") & "','" & Replace(rs5.Fields("DFile").Value & "", "'", "''") & "')")
                rs5.MoveNext()
            Loop
        Next
        'FOR END

        cdate33 = "select dstring,dstring1,mfg from temp333"
        bstring1 = "|SL|Sale, Transferout"
        bstring9 = "SELECT TYPE"
        bstring10 = "2000"
        bstring11 = "1"
        bstring12 = "SERIES,COMPANY,FILE"
        bstring13 = "1000,3000,1000"
        bstring14 = "1,1,1"
        bstring15 = "|SL|SALE AMT, NET AMT, ON AMT"
        bstring16 = "SELECT TYPE"
        bstring17 = "2000"
        bstring18 = "1"

        SK_FrmCusparty.Close()
        ' This is the second picker. Grid1 offers the two type rows, Grid2 the series from
        ' temp333, Grid3 the three amount choices and Grid4 the multi-discount choice.
        Call Sk_LoadCusparty(bstring1, 1, "Select Type", "3000", "1", 1, cnnA, 0, "", "SHOW DAY TOTAL", cdate33, 0, bstring12, bstring13, bstring14, 1, cnnA, bstring15, 1, bstring9, bstring10, bstring11, 2, cnnA, "With Multi Discount", 1, "SELECT MULTI DISCOUNT", "3000", "1", 1, cnnA, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        bflexchk = SK_FrmCusparty.cbCheckReject.Checked

        If bflexchk = True Then
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        ' The first and second type rows set brflags and brpcost independently, so both can be 1.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            brflags = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            brpcost = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If

        cnnA.Execute("delete * from temp")


        Dim bflags As Integer
        bflags = 0

        Dim bstring6value As String
        Dim bstring7value As String

        bstring7value = ""


        ' This builds two parallel comma lists from Grid2: series names (column 2) and files
        ' (column 4). Both lists get one entry per row, so position k in each list refers to the
        ' same row.
        For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 1) = 1 Then

                If bstring6value = "" Then
                    bstring6value = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 2)
                Else
                    bstring6value = bstring6value & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 2)
                End If

                If bstring7value = "" Then
                    bstring7value = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 4)
                Else
                    bstring7value = bstring7value & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 4)
                End If
                bflags = 1
            End If
        Next

        ' If no series was ticked, every listed series is taken, which matches the behaviour of
        ' ticking all of them.
        If bflags = 0 Then
            For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If bstring6value = "" Then
                    bstring6value = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 2)
                Else
                    bstring6value = bstring6value & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 2)
                End If

                If bstring7value = "" Then
                    bstring7value = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 4)
                Else
                    bstring7value = bstring7value & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(m, 4)
                End If
            Next
        End If


        cnnA.Execute("DELETE * FROM temp")

        Dim SPLASTr As String

        SPLASTr = bstring6value

        Dim SPLitr() As String
        SPLitr = Microsoft.VisualBasic.Split(SPLASTr, ",")
        Dim SPLASTr1 As String

        SPLASTr1 = bstring7value
        Dim SPLitr1() As String
        SPLitr1 = Microsoft.VisualBasic.Split(SPLASTr1, ",")

        ' The parallel lists are paired by index. For example, "A,B" and "c1,c2" yield temp rows
        ' (A,c1) and (B,c2).
        For K = 0 To UBound(SPLitr)

            cnnA.Execute("insert into temp(dstring,dstring1) values('" & Replace(SPLitr(K), "'", "''") & "','" & Replace(SPLitr1(K), "'", "''") & "')")
        Next


        ' bcurr1 is 1 or 2 when the first or second amount row is ticked, checked in that order.
        ' Otherwise it defaults to 3.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            bcurr1 = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                bcurr1 = 2
            Else
                bcurr1 = 3
            End If
        End If

        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            brwpcost = 1
        Else
            brwpcost = 0
        End If

        ' bflexchk1 is reused here. From this point it holds the Check1 option instead of the
        ' CompanySub row test.
        If SK_FrmCusparty.Check1.Checked Then
            bflexchk1 = True
        Else
            bflexchk1 = False
        End If

        SK_FrmCusparty.Close()

        cdate33 = ""

        cnnA.Execute("delete  from temp333")


        'FOR START

        For l = 0 To Ccnt - 1

            bdfile = dbname1(l)
            bcompnam = bcompname(l)


            ' This collects, per company, the parties with accounttype 20, tagged with company and
            ' file in the same way as the series.
            cdate33 = "SELECT party.pname,party.pcode,'" & Replace(bcompnam, "'", "''") & "' AS Compnay,'" & Replace(bdfile, "'", "''") & "' as DFile FROM party WHERE party.accounttype=20"

            cdate34 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WArea1 & "\" & bdfile & ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=" & D_pwd

            If cnnB.State = 1 Then cnnB.Close()
            cnnB.Open(cdate34)

            If rs5.State = 1 Then rs5.Close()
            rs5.Open(cdate33, cnnB, ADODB.CursorTypeEnum.adOpenStatic)

            Do While rs5.EOF = False
                ' pcode is written unquoted because it goes into the numeric dlong column.
                cnnA.Execute("insert into temp333(dstring,dlong,dstring1,mfg) values ('" & Replace(rs5.Fields("pname").Value & "", "'", "''") & "'," & rs5.Fields("pcode").Value & ",'" & Replace(rs5.Fields("Compnay").Value & "", "'", "''") & "','" & Replace(rs5.Fields("DFile").Value & "", "'", "''") & "')")
                rs5.MoveNext()
            Loop
        Next

        'FOR END

        cdate33 = "select dstring,dlong,dstring1,mfg from temp333 ORDER BY dstring"
        ' This is the third picker. Its grid columns are tick (1), name (2), code (3), company (4)
        ' and file (5).
        Call Sk_LoadCusparty(cdate33, 0, "SELECT TAX,CODE,COMPANY,FILE", "2500,1000,3000,1000", "1,1,1,1", 1, cnnA, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        bflexchk = SK_FrmCusparty.cbCheckReject.Checked

        If bflexchk = True Then
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If
        bflags = 0
        Dim SPLASTR2 As String
        Dim bstring7value1 As String

        bstring7value = ""


        ' This collects the party codes (column 3) and their files (column 5) as parallel comma
        ' lists. If nothing is ticked, every row is taken.
        For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 1) = 1 Then

                If bstring7value1 = "" Then
                    bstring7value1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 3)
                Else
                    bstring7value1 = bstring7value1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 3)
                End If

                If bstring7value = "" Then
                    bstring7value = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 5)
                Else
                    bstring7value = bstring7value & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 5)
                End If
                bflags = 1
            End If
        Next

        If bflags = 0 Then
            For m = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If bstring7value1 = "" Then
                    bstring7value1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 3)
                Else
                    bstring7value1 = bstring7value1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 3)
                End If

                If bstring7value = "" Then
                    bstring7value = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 5)
                Else
                    bstring7value = bstring7value & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(m, 5)
                End If
            Next
        End If


        cnnA.Execute("DELETE * FROM temp1")


        SPLASTR2 = bstring7value1
        Dim SPLitr2() As String
        SPLitr2 = Microsoft.VisualBasic.Split(SPLASTR2, ",")
        SPLASTr1 = bstring7value
        SPLitr1 = Microsoft.VisualBasic.Split(SPLASTr1, ",")

        For K = 0 To UBound(SPLitr2)

            ' temp1 ends up with one (party code, file) row per chosen party.
            cnnA.Execute("insert into temp1(dstring,dstring1) values('" & Replace(SPLitr2(K), "'", "''") & "','" & Replace(SPLitr1(K), "'", "''") & "')")
        Next


        Dim myform1 As Object
        myform1 = myform
        ' The result grid starts with three rows, and the first company header goes into row 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.Show()
        Dim SKBACKBar As Integer = 0

        Dim CNTR As Integer
        Dim DTF As Integer
        CNTR = 2

        Dim rs1w1 As New ADODB.Recordset

        Dim rs1w2 As New ADODB.Recordset

        Dim itotal As Long
        Dim bsrlmfg As String


        For l = 0 To Ccnt - 1

            Dim bstring5value As String

            bdfile = dbname1(l)

            If rs1w1.State = 1 Then rs1w1.Close()

            ' This fetches only the series staged for the current company's file.
            rs1w1.Open("select dstring from temp where dstring1='" & Replace(bdfile, "'", "''") & "'", cnnA, ADODB.CursorTypeEnum.adOpenStatic)

            bcompnam = bcompname(l)
            myform1.MSHFlexGrid1.Row = CNTR

            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.CellFontBold = True
            myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform1.MSHFlexGrid1.TextMatrix(CNTR, 0) = bcompnam

            CNTR = CNTR + 1
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
            bstring6value = ""

            ' The chosen series become invoice-number prefixes joined by OR. For example, series A
            ' and B give " INVNO LIKE 'A%' OR INVNO LIKE 'B%' ".
            Do While rs1w1.EOF = False
                If bstring6value = "" Then
                    bstring6value = " INVNO LIKE '" & Replace(rs1w1.Fields("dstring").Value & "", "'", "''") & "%'"
                Else
                    bstring6value = bstring6value & " OR INVNO LIKE '" & Replace(rs1w1.Fields("dstring").Value & "", "'", "''") & "%' "

                End If
                rs1w1.MoveNext()
            Loop

            bsrlmfg = ""

            If rs1w2.State = 1 Then rs1w2.Close()
            rs1w2.Open("select dstring from temp1 where dstring1='" & Replace(bdfile, "'", "''") & "'", cnnA, ADODB.CursorTypeEnum.adOpenStatic)

            ' bsrlmfg is the comma list of party codes chosen for this company, passed on to
            ' SalesRegisterR.
            Do While rs1w2.EOF = False
                If bsrlmfg = "" Then
                    bsrlmfg = rs1w2.Fields("dstring").Value
                Else
                    bsrlmfg = bsrlmfg & "," & rs1w2.Fields("dstring").Value
                End If
                rs1w2.MoveNext()
            Loop

            ' itotal is the index of the grid's current last row at the point this company's
            ' report is produced.
            itotal = myform1.MSHFlexGrid1.Rows - 1

            cdate34 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WArea1 & "\" & bdfile & ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=" & D_pwd

            ' A company with no selected series gets its header row but no report. It still
            ' advances SKBACKBar and the grid rows.
            If bstring6value = "" Or IsDBNull((bstring6value)) Then

            Else

                ' Each report takes the next DispStack slot. The changes to DispRecord's elements
                ' are visible to the caller through the shared array. DispStack itself is passed
                ' ByVal, so its new value reaches the caller only through retval11.
                DispStack = DispStack + 1

                ' Slots 1–19 mirror, in order, the arguments passed to SalesRegisterR below. Slot
                ' 0 holds the fixed report tag.
                DispRecord(DispStack, 0) = "COMPARATIVE ANALYSIS SALE R|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = cdate34
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = cdate1
                DispRecord(DispStack, 6) = cdate2
                DispRecord(DispStack, 7) = CStr(brflags)
                DispRecord(DispStack, 8) = CStr(brpcost)
                DispRecord(DispStack, 9) = bstring6value
                DispRecord(DispStack, 10) = CStr(bcurr1)
                DispRecord(DispStack, 11) = CStr(bflexchk1)
                DispRecord(DispStack, 12) = CStr(brwpcost)
                DispRecord(DispStack, 13) = cyearnew
                DispRecord(DispStack, 14) = bsrlmfg
                DispRecord(DispStack, 15) = CStr(itotal)
                DispRecord(DispStack, 16) = CStr(SKBACKBar)
                DispRecord(DispStack, 17) = False
                DispRecord(DispStack, 18) = False
                DispRecord(DispStack, 19) = False
                SalesRegisterR(myform, cdate34, cdt1, cdt2, cdate1, cdate2, brflags, brpcost, bstring6value, bcurr1, bflexchk1, brwpcost, cyearnew, bsrlmfg, itotal, SKBACKBar, False, False, False, LoginOperator, "", "")
            End If

            ' SKBACKBar counts every company processed, including the skipped ones.
            SKBACKBar = SKBACKBar + 1

            ' Two rows are appended after each company. The next header goes into the second of
            ' them, leaving one blank row between companies.
            CNTR = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
            CNTR = CNTR + 1
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

        Next

        myform1 = Nothing


        If cnnA.State = 1 Then cnnA.Close()
        ' retval11 is reset, then filled with key "1" holding the new stack depth and key "2"
        ' holding the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
