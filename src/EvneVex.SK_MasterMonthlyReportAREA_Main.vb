' Builds a monthly report in the form's MSHFlexGrid1 of target, primary sales, credit notes, net
' sales, secondary sales, collections, inventory and outstandings, laid out by state, area and
' month. The function first settles the date range, then opens the shared selection dialog with
' four lists (sale type, area, month, section). It reads the ticks back from that dialog's four
' grids to build quoted IN lists and one UNION query per section. It then walks the sorted
' recordset once, adding heading, state, area and total rows while it adds or subtracts amounts
' into month columns. Running totals per state and per section are kept in two arrays indexed by
' grid column minus one.
Partial Public Class EvneVex
    ''' <summary>
    ''' Takes the form to fill, an ADO connection string, the date range and the operator.
    ''' DispStack, DispRecord and LoginOperator are not read here. There is no Return, so callers
    ''' get Nothing. The open connection tdc2 is closed on every exit path that is written out
    ''' below.
    ''' </summary>
    Function SK_MasterMonthlyReportAREA_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and the next one runs, so a missing field or a bad cell
        ' value does not end the report.
        On Error Resume Next

        ' The loop counter is late-bound, which is why grid indices below are passed through
        ' CInt(i).
        Dim i As Object
        Dim iFile As New clsPmsErrorLog
        Dim tdc2 As New ADODB.Connection

        ' Every query in this function, the dialog's lists included, runs on this one connection.
        tdc2.Open(constring)

        ' Clears the output grid, label and caption before the dialog opens, so nothing is left
        ' from an earlier run if the user cancels.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim sqlStr As String
        Dim fromdate As String
        Dim todate As String
        Dim targetAreaSql As String
        Dim reportTitle As String
        Dim selFlag As String
        Dim saleTypeWidth As String
        Dim saleTypeTitle As String
        Dim saleQry As String
        Dim areaCaptions As String
        Dim areaWidths As String
        Dim monthStr As String
        Dim monthList As String
        Dim transferQry As String
        Dim monthCaption As String
        Dim monthWidth As String
        Dim monthFlag As String
        Dim creditQry As String
        Dim itemWidth As String
        Dim itemCaption As String
        Dim creditNoteSql As String
        Dim totalCaption As String
        Dim headerText As String
        Dim primarySql As String
        Dim areaList As String
        Dim prevMonthDate As String
        Dim netSaleSql As String
        Dim secSaleSql As String
        Dim collectionSql As String
        Dim inventorySql As String
        Dim outstandingSql As String
        Dim reportSql As String
        Dim openInvSql As String
        Dim closeInvSql As String
        Dim prevMonth As String
        Dim currType As String
        Dim prevType As String
        Dim currState As String
        Dim prevState As String
        Dim currArea As String
        Dim prevArea As String
        Dim lastMonth As String

        Dim saleMode As Integer
        Dim selCount As Integer
        Dim monthCount As Integer
        Dim colNo As Integer
        Dim progressId As Integer
        Dim itemCount As Integer
        Dim typeSelected As Integer
        Dim showStateTotal As Integer
        Dim recCount As Integer
        Dim areaCount As Integer
        Dim stateCount As Integer
        Dim rowNo As Integer
        Dim monthCol As Integer
        Dim invAdded As Integer
        Dim openInvAmt As Double
        Dim totalCol As Integer
        Dim amount As Double
        Dim recPos As Integer
        Dim recPosL As Long
        Dim processTitle As String
        Dim yearStart As Date
        Dim tdr1 As New ADODB.Recordset

        ' cdt1 and cdt2 start as the passed dates and may be replaced below by the company year or
        ' the date dialog. They drive every month list and caption that follows.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim monthDate As Date
        Dim endDate As Date

        ' Without UseReportDateUniv, the company's financial year is the fallback range, and the
        ' date dialog is always shown. With it, the dialog is shown only when the passed dates are
        ' unset.
        If Not UseReportDateUniv Then
            Dim rsCompany As New ADODB.Recordset
            sqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(sqlStr, tdc2, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left at its default holds midnight of the first day, which is what
            ' CDate("12:00:00 AM") gives. So an unset cdt1 or cdt2 matches here, and the company's
            ' yearfrom and yearto are used instead.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsCompany.Fields("yearto").Value)
                cdt1.AddDays(1)
                yearStart = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' A result of 5 from the date dialog ends the report: the connection is closed and
            ' nothing is shown.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                tdc2.Close()
                Exit Function
            End If
        Else
            ' Only an unset start or end date brings up the dialog in this branch. Otherwise the
            ' passed range is used as it is.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    tdc2.Close()
                    Exit Function
                End If
            End If
        End If

        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' These three values set up the dialog's first list, the sale types. The grid code below
        ' reads row 1 of that list as sales and row 2 as transfers.
        sqlStr = "|SL|SALE,TRANSFEROUT"
        selFlag = "1"
        saleTypeWidth = "3000"
        saleTypeTitle = "SELECT SALE TYPE"
        ' The second dialog list holds every area, sorted by name, with its number. Column 2 of
        ' the area grid (the name) is what later goes into the SQL IN lists.
        saleQry = "Select areaname,areano From Area Order By Areaname"
        areaCaptions = "AREA NAME,AREA NO"
        areaWidths = "3000,1000"

        ' Builds one caption per month, starting at the first of cdt1's month and stepping a
        ' month at a time, so the month of cdt2 is always listed. For example, 1 Apr 24 to 31
        ' Mar 25 gives twelve captions, "Apr 24" to "Mar 25".
        monthDate = DateSerial(Year(cdt1), Month(cdt1), 1)
        endDate = cdt2
        Do Until monthDate > endDate
            monthStr = Format(monthDate, "MMM yy")
            If monthList = "" Then
                monthList = monthStr
            Else
                monthList = monthList & "," & monthStr
            End If
            monthDate = DateAdd("m", 1, monthDate)
        Loop

        ' The month captions built above become the dialog's third list. Each caption the user
        ' ticks later becomes a grid column header that query rows are matched to.
        transferQry = monthList
        monthCaption = "MONTH"
        monthWidth = "3500"
        monthFlag = "1"
        ' The fourth list has eight sections. Their order here is the order the loop over
        ' MSHFlexGrid4 relies on: row 1 target through row 8 outstandings.
        creditQry = "TARGET,PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        itemCaption = ""
        itemWidth = "3000"
        reportTitle = "Select Invoice Type Monthly Area Wise Report"

        ' Opens the selection dialog with the four lists and a "Show State Total" option.
        ' Everything after this line reads SK_FrmCusparty's grids and checkboxes, so the call has
        ' to come first.
        Sk_ModCusparty.Sk_LoadCusparty(sqlStr, 1, saleTypeTitle, saleTypeWidth, selFlag, 1, tdc2, 0, "", "Show State Total", saleQry, 0, areaCaptions, areaWidths, selFlag, 1, tdc2, transferQry, 1, monthCaption, monthWidth, monthFlag, 1, tdc2, creditQry, 1, itemCaption, itemWidth, selFlag, 1, tdc2, "", 0, 0, 0, 0, 0, 0, 0, True, reportTitle, "", "", False)

        Dim frm As Object
        Dim stateTotal() As Object
        Dim typeTotal() As Object
        Dim processMsg As String
        Dim recCount2 As Long

        ' A ticked reject box means the user backed out. The connection is closed and the function
        ' falls through to its end without building anything.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
            tdc2.Close()
        Else
            ' And binds tighter than Or, so this reads as both ticked or neither ticked, and
            ' either case gives mode 3 (sales and transfers together). For example, row 1 = 1 and
            ' row 2 = 0 fails this test and falls to mode 1 (sales only). Row 2 alone gives mode 2
            ' (transfers only).
            If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Or CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 0 And CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 0 Then
                saleMode = 3
            Else
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                    saleMode = 1
                Else
                    If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                        saleMode = 2
                    End If
                End If
            End If

            selCount = 0
            ' A grid holding only its header row has no areas to choose from, so the report stops
            ' here.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                tdc2.Close()
                Exit Function
            End If
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                ' Column 1 holds the tick flag. Each ticked area name has its quotes doubled and
                ' is wrapped as an SQL literal, so an area named A'B becomes 'A''B' in the IN
                ' list.
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(i), 1)) = 1 Then
                    If areaList = "" Then
                        areaList = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    Else
                        areaList = areaList & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    End If
                    itemCount = itemCount + 1
                    selCount = selCount + 1
                End If
            Next
            ' When no area is ticked, every area in the grid goes into the list, so an empty
            ' choice means all areas.
            If selCount = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If areaList = "" Then
                        areaList = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    Else
                        areaList = areaList & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    End If
                    itemCount = itemCount + 1
                Next
            End If

            ' From here on the output grid is rebuilt. Row 0 holds headers and row 1 stays blank,
            ' so appended rows start at index 2.
            frm = myform
            selCount = 0
            monthList = ""
            frm.MSHFlexGrid1.Clear()
            frm.MSHFlexGrid1.Rows = 2
            frm.MSHFlexGrid1.set_Cols(1)
            monthCount = 0
            frm.MSHFlexGrid1.set_TextMatrix(0, 0, "STATE / AREA NAME")
            frm.MSHFlexGrid1.set_ColWidth(0, 3000)
            frm.MSHFlexGrid1.set_ColAlignment(0, 1)
            frm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' With no months listed there is nothing to use as a column, so the report ends.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                tdc2.Close()
                Exit Function
            End If
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                ' Each ticked month adds one column at index colNo, the old column count, with the
                ' month caption as its header. The same caption also goes into the quoted
                ' monthList that filters every query.
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 1)) = 1 Then
                    colNo = frm.MSHFlexGrid1.get_Cols()
                    frm.MSHFlexGrid1.set_Cols(colNo + 1)
                    frm.MSHFlexGrid1.set_TextMatrix(0, colNo, Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2))
                    frm.MSHFlexGrid1.set_ColWidth(colNo, 1500)
                    frm.MSHFlexGrid1.set_ColAlignment(colNo, 7)
                    frm.MSHFlexGrid1.set_ColAlignmentFixed(colNo, 7)
                    monthCount = monthCount + 1
                    If monthList = "" Then
                        monthList = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    Else
                        monthList = monthList & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    End If
                    itemCount = itemCount + 1
                    selCount = selCount + 1
                End If
            Next
            ' As with areas, an empty month choice means every listed month gets a column.
            If selCount = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    colNo = frm.MSHFlexGrid1.get_Cols()
                    frm.MSHFlexGrid1.set_Cols(colNo + 1)
                    frm.MSHFlexGrid1.set_TextMatrix(0, colNo, Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2))
                    frm.MSHFlexGrid1.set_ColWidth(colNo, 1500)
                    frm.MSHFlexGrid1.set_ColAlignment(colNo, 7)
                    frm.MSHFlexGrid1.set_ColAlignmentFixed(colNo, 7)
                    monthCount = monthCount + 1
                    If monthList = "" Then
                        monthList = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    Else
                        monthList = monthList & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(i), 2), "'", "''") & "'"
                    End If
                    itemCount = itemCount + 1
                Next
            End If

            ' The TOTAL column is always added last, so later code finds it as get_Cols - 1.
            colNo = frm.MSHFlexGrid1.get_Cols()
            frm.MSHFlexGrid1.set_Cols(colNo + 1)
            frm.MSHFlexGrid1.set_TextMatrix(0, colNo, "TOTAL")
            frm.MSHFlexGrid1.set_ColWidth(colNo, 1500)
            frm.MSHFlexGrid1.set_ColAlignment(colNo, 7)
            frm.MSHFlexGrid1.set_ColAlignmentFixed(colNo, 7)

            ' ReDim with monthCount gives monthCount + 1 slots, one per grid column after column
            ' 0, with the TOTAL column included. For example, three months give grid columns 1 to
            ' 4 and array slots 0 to 3, and the TOTAL column 4 maps to slot 3.
            ReDim stateTotal(monthCount)
            ReDim typeTotal(monthCount)

            ' The month before the start date names the opening stock month. For example, a start
            ' of 15 Apr 24 gives 15 Mar 24 and the caption "Mar 24".
            prevMonthDate = CStr(DateAdd("m", -1, cdt1))
            prevMonth = Format(CDate(prevMonthDate), "MMM yy")

            ' Every sub-query returns the same nine columns in the same order, as UNION
            ' requires. Type3 differs in each sub-query, so UNION, which drops duplicate rows,
            ' cannot merge a sale row and a transfer row that share month, state, area and
            ' amount. Type1 numbers the section and fixes its place in the sort. Type2 tells
            ' the grid loop what to do with Amount: A adds, B subtracts, C is held as opening
            ' inventory, and D subtracts and is also carried. M matches no branch, so those rows
            ' add no amount. reportSql already holds text here, so the section chain below
            ' always joins with UNION.
            reportSql = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR TARGET' As Type,'M' As Type2,Format(target.targetmonth,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(target.targetmonth,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT JOIN " & vbCrLf & vbCrLf & _
                "targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = " & vbCrLf & vbCrLf & _
                "State.Stateno) ON target.districtno = district.districtno Where Format(target.targetmonth,'MMM YY') In (" & monthList & ") And val(district.districtno) = '0' GROUP BY " & vbCrLf & vbCrLf & _
                "target.targetmonth, State.Statename, Area.Areaname"

            ' Target value is quantity times rate summed over the target's detail lines per target
            ' month. The target's district gives its area and state.
            targetAreaSql = "SELECT '1' As Type3,'1' As Type1,'REPORT FOR TARGET' As Type,'A' As Type2,Format(target.targetmonth,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(target.targetmonth,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT JOIN " & vbCrLf & vbCrLf & _
                "targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = " & vbCrLf & vbCrLf & _
                "State.Stateno) ON target.districtno = district.districtno Where Format(target.targetmonth,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP " & vbCrLf & vbCrLf & _
                "BY target.targetmonth, State.Statename, Area.Areaname"

            ' Primary value is quantity times rate less discount for each detail line, summed per
            ' invoice month, state and area. The invoice's party district gives the area.
            saleQry = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') As " & vbCrLf & vbCrLf & _
                "Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCrLf & vbCrLf & _
                "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCrLf & vbCrLf & _
                "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Sale.Invdate,'MMM YY'), Format(Sale.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            transferQry = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf & _
                "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf & _
                "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCrLf & vbCrLf & _
                "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY " & vbCrLf & vbCrLf & _
                "Format(Transferout.Invdate,'MMM YY'), Format(Transferout.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            ' The sale-type choice decides whether primary takes sales, transfers, or both joined
            ' by UNION.
            If saleMode = 1 Then
                primarySql = saleQry
            Else
                If saleMode = 2 Then
                    primarySql = transferQry
                Else
                    If saleMode = 3 Then
                        primarySql = saleQry & " UNION " & transferQry
                    End If
                End If
            End If

            ' Credit notes sum detail amount less discount. As their own section they are positive
            ' (A) amounts.
            creditNoteSql = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCrLf & vbCrLf & _
                "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf & _
                "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Credit.Creditdate,'MMM YY'), Format(Credit.Creditdate,'yyyyMM'), State.Statename, Area.Areaname"

            saleQry = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCrLf & vbCrLf & _
                "As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCrLf & vbCrLf & _
                "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCrLf & vbCrLf & _
                "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Sale.Invdate,'MMM YY'), Format(Sale.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            transferQry = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf & _
                "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf & _
                "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCrLf & vbCrLf & _
                "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY " & vbCrLf & vbCrLf & _
                "Format(Transferout.Invdate,'MMM YY'), Format(Transferout.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            ' Inside net sale the same credit-note sum is marked B, so it is taken off. For
            ' example, 1000 of sales and 150 of credits in one month show as 850.
            creditQry = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCrLf & vbCrLf & _
                "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf & _
                "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Credit.Creditdate,'MMM YY'), Format(Credit.Creditdate,'yyyyMM'), State.Statename, Area.Areaname"

            ' Net sale is the chosen sales or transfers with credit notes joined on for
            ' subtraction.
            If saleMode = 1 Then
                netSaleSql = saleQry & " UNION " & creditQry
            Else
                If saleMode = 2 Then
                    netSaleSql = transferQry & " UNION " & creditQry
                Else
                    If saleMode = 3 Then
                        netSaleSql = saleQry & " UNION " & transferQry & " UNION " & creditQry
                    End If
                End If
            End If

            ' The secondary sale section has the same sales, transfers and credits as net sale,
            ' with type numbers 8 to 10 so its rows stay apart from net sale's under UNION.
            saleQry = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCrLf & vbCrLf & _
                "As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCrLf & vbCrLf & _
                "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCrLf & vbCrLf & _
                "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Sale.Invdate,'MMM YY'), Format(Sale.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            transferQry = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCrLf & vbCrLf & _
                "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCrLf & vbCrLf & _
                "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCrLf & vbCrLf & _
                "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY " & vbCrLf & vbCrLf & _
                "Format(Transferout.Invdate,'MMM YY'), Format(Transferout.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            creditQry = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCrLf & vbCrLf & _
                "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCrLf & vbCrLf & _
                "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(Credit.Creditdate,'MMM YY'), Format(Credit.Creditdate,'yyyyMM'), State.Statename, Area.Areaname"

            ' Opening stock filters on the one month before the start with "=", not on the month
            ' list. Its rows therefore usually carry a month that has no grid column.
            openInvSql = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf & _
                "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCrLf & vbCrLf & _
                "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'MMM YY') = '" & prevMonth & "' And Area.Areaname In (" & areaList & ") GROUP BY Format(inventory.dateofinventory,'MMM YY'), Format(inventory.dateofinventory,'yyyyMM'), State.Statename, Area.Areaname"

            ' Closing stock for each selected month is marked D, so the grid loop takes it off
            ' that month and carries it on as the next month's opening.
            closeInvSql = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf & _
                "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCrLf & vbCrLf & _
                "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(inventory.dateofinventory,'MMM YY'), Format(inventory.dateofinventory,'yyyyMM'), State.Statename, Area.Areaname"

            ' Secondary sale per month works out as opening stock plus sales less credits less
            ' closing stock, for whichever sale types were chosen.
            If saleMode = 1 Then
                secSaleSql = saleQry & " UNION " & creditQry & " UNION " & openInvSql & " UNION " & closeInvSql
            Else
                If saleMode = 2 Then
                    secSaleSql = transferQry & " UNION " & creditQry & " UNION " & openInvSql & " UNION " & closeInvSql
                Else
                    If saleMode = 3 Then
                        secSaleSql = saleQry & " UNION " & transferQry & " UNION " & creditQry & " UNION " & openInvSql & " UNION " & closeInvSql
                    End If
                End If
            End If

            ' Collection is the sum of Cramount from Moneydetail per month, linked to area through
            ' the party.
            collectionSql = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Moneydetail.mdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On " & vbCrLf & vbCrLf & _
                "Moneydetail.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCrLf & vbCrLf & _
                "Party.Partydistrict = district.districtno Where Format(Moneydetail.mdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY " & vbCrLf & vbCrLf & _
                "Format(Moneydetail.mdate,'MMM YY'), Format(Moneydetail.mdate,'yyyyMM'), State.Statename, Area.Areaname"

            ' As its own section, inventory shows each month's counted stock value as a plain
            ' positive amount.
            inventorySql = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCrLf & vbCrLf & _
                "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCrLf & vbCrLf & _
                "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCrLf & vbCrLf & _
                "(inventory.dateofinventory,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") GROUP BY Format(inventory.dateofinventory,'MMM YY'), Format(inventory.dateofinventory,'yyyyMM'), State.Statename, Area.Areaname"

            ' Outstandings use gross minus paid from the invoice header, and only for invoices not
            ' fully paid. With no detail join, each invoice is counted once.
            saleQry = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Sale.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = " & vbCrLf & vbCrLf & _
                "Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = " & vbCrLf & vbCrLf & _
                "district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM YY'), Format(Sale.Invdate,'yyyyMM'), " & vbCrLf & vbCrLf & _
                "State.Statename, Area.Areaname"

            transferQry = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCrLf & vbCrLf & _
                "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout LEFT JOIN " & vbCrLf & vbCrLf & _
                "Party On Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCrLf & vbCrLf & _
                "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & monthList & ") And Area.Areaname In (" & areaList & ") And Transferout.Gross " & vbCrLf & vbCrLf & _
                "> Transferout.Paid GROUP BY Format(Transferout.Invdate,'MMM YY'), Format(Transferout.Invdate,'yyyyMM'), State.Statename, Area.Areaname"

            If saleMode = 1 Then
                outstandingSql = saleQry
            Else
                If saleMode = 2 Then
                    outstandingSql = transferQry
                Else
                    If saleMode = 3 Then
                        outstandingSql = saleQry & " UNION " & transferQry
                    End If
                End If
            End If

            ' typeSelected turns nonzero if any section is ticked. The value 5 serves only as that
            ' flag.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(CInt(i), 1)) = 1 Then
                    typeSelected = 5
                    Exit For
                End If
            Next

            ' With nothing ticked, typeSelected stays 0 and all eight sections are joined.
            ' Otherwise only the ticked rows are. For example, ticking rows 2 and 5 adds primary
            ' and secondary sale to the query already started in reportSql.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If typeSelected = 0 Or CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(CInt(i), 1)) = 1 Then
                    If i = 1 Then
                        If reportSql = "" Then
                            reportSql = targetAreaSql
                        Else
                            reportSql = reportSql & " UNION " & targetAreaSql
                        End If
                    ElseIf i = 2 Then
                        If reportSql = "" Then
                            reportSql = primarySql
                        Else
                            reportSql = reportSql & " UNION " & primarySql
                        End If
                    ElseIf i = 3 Then
                        If reportSql = "" Then
                            reportSql = creditNoteSql
                        Else
                            reportSql = reportSql & " UNION " & creditNoteSql
                        End If
                    ElseIf i = 4 Then
                        If reportSql = "" Then
                            reportSql = netSaleSql
                        Else
                            reportSql = reportSql & " UNION " & netSaleSql
                        End If
                    ElseIf i = 5 Then
                        If reportSql = "" Then
                            reportSql = secSaleSql
                        Else
                            reportSql = reportSql & " UNION " & secSaleSql
                        End If
                    ElseIf i = 6 Then
                        If reportSql = "" Then
                            reportSql = collectionSql
                        Else
                            reportSql = reportSql & " UNION " & collectionSql
                        End If
                    ElseIf i = 7 Then
                        If reportSql = "" Then
                            reportSql = inventorySql
                        Else
                            reportSql = reportSql & " UNION " & inventorySql
                        End If
                    ElseIf i = 8 Then
                        If reportSql = "" Then
                            reportSql = outstandingSql
                        Else
                            reportSql = reportSql & " UNION " & outstandingSql
                        End If
                    End If
                End If
            Next

            ' The "Show State Total" box decides whether a bold state subtotal row is written when
            ' a state ends.
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
                showStateTotal = 1
            Else
                showStateTotal = 0
            End If

            tdr1 = Nothing
            tdr1 = New ADODB.Recordset
            ' Type1 groups rows by section, then by state and area name. Sdate as yyyyMM puts
            ' months in calendar order, which the "MMM YY" text would not (Apr would come before
            ' Jan). Type2 last means that within one month A and B rows come before D rows.
            tdr1.Open(reportSql & " Order By Type1,Area,Hqr,Sdate,Type2", tdc2, ADODB.CursorTypeEnum.adOpenStatic)
            recCount = tdr1.RecordCount
            If recCount > 0 Then
                recCount2 = tdr1.RecordCount
                Do While Not tdr1.EOF
                    ' The first record opens the progress window. Each later record polls it, and
                    ' a true result closes both recordset and connection and leaves without
                    ' showing the form.
                    recPos = tdr1.AbsolutePosition
                    recPosL = recPos
                    processTitle = "Master Monthly [STATE / AREA] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(recPosL) = 1 Then
                        progressId = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(progressId, "") Then
                            tdr1.Close()
                            tdc2.Close()
                            Exit Function
                        End If
                    End If
                    processMsg = "Gathering Information....."

                    ' A change in the section caption closes the previous section before the new
                    ' heading is written. Rows with the same caption from different Type1 values
                    ' fall under one heading.
                    currType = CStr(tdr1.Fields("Type").Value)
                    If currType <> prevType Then
                        ' The state subtotal is written only when the state that just ended had
                        ' more than one area. With a single area, its own row already shows the
                        ' same numbers.
                        If areaCount > 1 Then
                            If showStateTotal = 1 Then
                                rowNo = frm.MSHFlexGrid1.Rows
                                frm.MSHFlexGrid1.Rows = rowNo + 1
                                frm.MSHFlexGrid1.row = rowNo
                                frm.MSHFlexGrid1.col = 0
                                frm.MSHFlexGrid1.cellfontbold = True
                                frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, "STATE TOTAL : ")
                                For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                                    frm.MSHFlexGrid1.row = rowNo
                                    frm.MSHFlexGrid1.col = i
                                    frm.MSHFlexGrid1.cellfontbold = True
                                    frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, Format(Val(stateTotal(i - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        ' The section total is written only when the section had more than one
                        ' state. For example, a section covering one state with three areas gets a
                        ' state subtotal (if chosen) but no section total.
                        If stateCount > 1 Then
                            rowNo = frm.MSHFlexGrid1.Rows
                            frm.MSHFlexGrid1.Rows = rowNo + 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, totalCaption)
                            For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                                frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, Format(Val(typeTotal(i - 1)), "########0.00"))
                            Next
                        End If
                        ' Puts a blank spacer row between sections. It is skipped before the first
                        ' section, whose areaCount is still 0.
                        If areaCount > 0 Then
                            rowNo = frm.MSHFlexGrid1.Rows
                            frm.MSHFlexGrid1.Rows = rowNo + 1
                        End If
                        rowNo = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = rowNo + 1
                        ' The section heading row shows the raw caption, with its first cell
                        ' highlighted in yellow.
                        frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, tdr1.Fields("Type").Value)
                        frm.MSHFlexGrid1.Row = rowNo
                        frm.MSHFlexGrid1.Col = 0
                        frm.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' totalCaption is held until the section closes, at the next caption
                        ' change or after the loop, and labels that section's total row.
                        If tdr1.Fields("Type").Value = "REPORT FOR TARGET" Then
                            totalCaption = "TARGET TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR PRIMARY" Then
                            totalCaption = "PRIMARY TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then
                            totalCaption = "CREDIT NOTE TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR NET SALE" Then
                            totalCaption = "NET SALE TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR SEC SALE" Then
                            totalCaption = "SEC SALE TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR COLLECTION" Then
                            totalCaption = "COLLECTION TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR INVENTORY" Then
                            totalCaption = "INVENTORY TOTAL"
                        End If
                        If tdr1.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then
                            totalCaption = "OUTSTANDINGS TOTAL"
                        End If
                        currState = ""
                        prevState = ""
                        currArea = ""
                        prevArea = ""
                        areaCount = 0
                        stateCount = 0
                        ' Both arrays are zeroed across all their slots, so a new section starts
                        ' from nothing.
                        For i = LBound(stateTotal, 1) To UBound(stateTotal, 1)
                            stateTotal(i) = 0
                            typeTotal(i) = 0
                        Next
                    End If
                    prevType = CStr(tdr1.Fields("Type").Value)

                    ' An empty or null state name is compared as "UNKNOWN STATE", so all such rows
                    ' group together. The row label still shows the raw value.
                    If Not IsDBNull(tdr1.Fields("Area").Value) AndAlso tdr1.Fields("Area").Value <> "" Then
                        currState = CStr(tdr1.Fields("Area").Value)
                    Else
                        currState = "UNKNOWN STATE"
                    End If
                    ' On a new state the pending state subtotal is flushed first, then a bold
                    ' state row is added. Area tracking and stateTotal restart, while typeTotal
                    ' keeps adding across the section's states.
                    If currState <> prevState Then
                        If areaCount > 1 Then
                            If showStateTotal = 1 Then
                                rowNo = frm.MSHFlexGrid1.Rows
                                frm.MSHFlexGrid1.Rows = rowNo + 1
                                frm.MSHFlexGrid1.row = rowNo
                                frm.MSHFlexGrid1.col = 0
                                frm.MSHFlexGrid1.cellfontbold = True
                                frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, "STATE TOTAL : ")
                                For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                                    frm.MSHFlexGrid1.row = rowNo
                                    frm.MSHFlexGrid1.col = i
                                    frm.MSHFlexGrid1.cellfontbold = True
                                    frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, Format(Val(stateTotal(i - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        rowNo = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = rowNo + 1
                        frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, tdr1.Fields("Area").Value)
                        frm.MSHFlexGrid1.Row = rowNo
                        frm.MSHFlexGrid1.Col = 0
                        frm.MSHFlexGrid1.CellFontBold = True
                        currArea = ""
                        prevArea = ""
                        areaCount = 0
                        stateCount = stateCount + 1
                        For i = LBound(stateTotal, 1) To UBound(stateTotal, 1)
                            stateTotal(i) = 0
                        Next
                    End If
                    ' prevState uses the same null and empty rule as currState, so both sides of
                    ' the test match the same way.
                    If Not IsDBNull(tdr1.Fields("Area").Value) AndAlso tdr1.Fields("Area").Value <> "" Then
                        prevState = CStr(tdr1.Fields("Area").Value)
                    Else
                        prevState = "UNKNOWN STATE"
                    End If

                    If tdr1.Fields("Hqr").Value <> "" Then
                        currArea = CStr(tdr1.Fields("Hqr").Value)
                    Else
                        currArea = "UNKNOWN AREA"
                    End If
                    ' Each new area gets its own row with every value column preset to "0.00".
                    ' Months with no data then show zero, and Val reads back 0 when amounts are
                    ' added. Month lookup and the carried stock amount also restart, so stock
                    ' never moves from one area to another.
                    If currArea <> prevArea Then
                        rowNo = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = rowNo + 1
                        frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, tdr1.Fields("Hqr").Value)
                        monthStr = ""
                        lastMonth = ""
                        monthCol = 0
                        invAdded = 0
                        openInvAmt = 0
                        For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, "0.00")
                        Next
                        areaCount = areaCount + 1
                    End If
                    If tdr1.Fields("Hqr").Value <> "" Then
                        prevArea = CStr(tdr1.Fields("Hqr").Value)
                    Else
                        prevArea = "UNKNOWN AREA"
                    End If

                    ' The header search runs only when the month changes, and the matched column
                    ' is kept for following rows of that month. Case and spaces are ignored
                    ' because the SQL and VB month formats may differ in letter case.
                    monthStr = CStr(tdr1.Fields("sMonth").Value)
                    If monthStr <> lastMonth Then
                        For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                            headerText = CStr(frm.MSHFlexGrid1.get_TextMatrix(0, i))
                            If LTrim(RTrim(UCase(monthStr))) = LTrim(RTrim(UCase(headerText))) Then
                                monthCol = CInt(i)
                                Exit For
                            End If
                        Next
                    End If
                    lastMonth = CStr(tdr1.Fields("sMonth").Value)
                    ' A null sum (for example a LEFT JOIN with no detail lines) counts as 0.
                    amount = If(IsDBNull(tdr1.Fields("Amount").Value), 0, CDbl(tdr1.Fields("Amount").Value))

                    ' monthCol stays 0 while an area's rows carry a month with no grid column, as
                    ' the opening stock month usually does. Those rows go to the else branch
                    ' below.
                    If monthCol > 0 Then
                        If tdr1.Fields("Type1").Value = 5 Then
                            ' The stock carried so far (C rows, then the month before's D rows)
                            ' is added to each month column as its opening by the first
                            ' section-5 row of that month. invAdded holds the column that took it.
                            If invAdded <> monthCol Then
                                frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)) + Val(openInvAmt), "########0.00"))
                                stateTotal(monthCol - 1) = Val(stateTotal(monthCol - 1)) + Val(openInvAmt)
                                typeTotal(monthCol - 1) = Val(typeTotal(monthCol - 1)) + Val(openInvAmt)
                                totalCol = frm.MSHFlexGrid1.get_Cols - 1
                                frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)) + Val(openInvAmt), "########0.00"))
                                stateTotal(totalCol - 1) = Val(stateTotal(totalCol - 1)) + Val(openInvAmt)
                                typeTotal(totalCol - 1) = Val(typeTotal(totalCol - 1)) + Val(openInvAmt)
                                invAdded = monthCol
                                openInvAmt = 0
                            End If
                        End If
                        ' Each amount is applied three times: to the area's month cell, to that
                        ' slot in both running arrays, and to the area's TOTAL column. The cell is
                        ' written as a number and then reformatted as "########0.00". That format
                        ' has no thousands separator, which keeps the next Val readback whole
                        ' (Val("1,234.00") would give 1).
                        If tdr1.Fields("Type2").Value = "A" Then
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)) + Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)), "########0.00"))
                            stateTotal(monthCol - 1) = Val(stateTotal(monthCol - 1)) + Val(amount)
                            typeTotal(monthCol - 1) = Val(typeTotal(monthCol - 1)) + Val(amount)
                            totalCol = frm.MSHFlexGrid1.get_Cols - 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)) + Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)), "########0.00"))
                            stateTotal(totalCol - 1) = Val(stateTotal(totalCol - 1)) + Val(amount)
                            typeTotal(totalCol - 1) = Val(typeTotal(totalCol - 1)) + Val(amount)
                        ElseIf tdr1.Fields("Type2").Value = "B" Then
                            ' B rows are credit notes inside net or secondary sale, taken off the
                            ' cell, the TOTAL column and both totals.
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)) - Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)), "########0.00"))
                            stateTotal(monthCol - 1) = Val(stateTotal(monthCol - 1)) - Val(amount)
                            typeTotal(monthCol - 1) = Val(typeTotal(monthCol - 1)) - Val(amount)
                            totalCol = frm.MSHFlexGrid1.get_Cols - 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)) - Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)), "########0.00"))
                            stateTotal(totalCol - 1) = Val(stateTotal(totalCol - 1)) - Val(amount)
                            typeTotal(totalCol - 1) = Val(typeTotal(totalCol - 1)) - Val(amount)
                        ElseIf tdr1.Fields("Type2").Value = "C" Then
                            ' C rows are opening stock: held in openInvAmt and not shown until the
                            ' first section-5 row of a month adds it.
                            openInvAmt = Val(openInvAmt) + Val(amount)
                        ElseIf tdr1.Fields("Type2").Value = "D" Then
                            ' For example, with opening stock 100, April sales 500, credits 50 and
                            ' closing 120, April shows 100 + 500 - 50 - 120 = 430. May then starts
                            ' from the carried 120.
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)) - Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, monthCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, monthCol)), "########0.00"))
                            stateTotal(monthCol - 1) = Val(stateTotal(monthCol - 1)) - Val(amount)
                            typeTotal(monthCol - 1) = Val(typeTotal(monthCol - 1)) - Val(amount)
                            ' D rows take off the cell and both totals, and are also added to
                            ' openInvAmt.
                            openInvAmt = Val(openInvAmt) + Val(amount)
                            totalCol = frm.MSHFlexGrid1.get_Cols - 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)) - Val(amount))
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, totalCol, Format(Val(frm.MSHFlexGrid1.get_TextMatrix(rowNo, totalCol)), "########0.00"))
                            stateTotal(totalCol - 1) = Val(stateTotal(totalCol - 1)) - Val(amount)
                            typeTotal(totalCol - 1) = Val(typeTotal(totalCol - 1)) - Val(amount)
                        End If
                    Else
                        ' Outside a grid month, only opening stock (C) is kept, as the amount
                        ' carried into the first month. Other rows for such months add nothing.
                        If tdr1.Fields("Type2").Value = "C" Then
                            openInvAmt = Val(openInvAmt) + Val(amount)
                        End If
                    End If
                    ' The variables that hold the previous row's values persist across iterations,
                    ' so each row is compared with the one before it.
                    tdr1.MoveNext()
                Loop

                ' After the last record, the last state and the last section are closed the same
                ' way as on a change. Without this the final subtotal and total rows would not
                ' appear.
                If areaCount > 1 Then
                    If showStateTotal = 1 Then
                        rowNo = frm.MSHFlexGrid1.Rows
                        frm.MSHFlexGrid1.Rows = rowNo + 1
                        frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, "STATE TOTAL : ")
                        For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                            frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, Format(Val(stateTotal(i - 1)), "########0.00"))
                        Next
                    End If
                End If
                If stateCount > 1 Then
                    rowNo = frm.MSHFlexGrid1.Rows
                    frm.MSHFlexGrid1.Rows = rowNo + 1
                    frm.MSHFlexGrid1.set_TextMatrix(rowNo, 0, totalCaption)
                    For i = 1 To frm.MSHFlexGrid1.get_Cols - 1
                        frm.MSHFlexGrid1.set_TextMatrix(rowNo, i, Format(Val(typeTotal(i - 1)), "########0.00"))
                    Next
                End If
            End If

            ' 1 is ADO's open state, so Close is called only on a recordset that is still open.
            If Not IsNothing(tdr1) Then
                If tdr1.State = 1 Then
                    tdr1.Close()
                End If
                tdr1 = Nothing
            End If

            ' A blank row is added at the end. Only row 0 is fixed as the header, and the grid
            ' cursor is set to the first value cell.
            frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1
            frm.MSHFlexGrid1.FixedRows = 1
            frm.MSHFlexGrid1.Row = 1
            frm.MSHFlexGrid1.Col = 1
            ' Rebuilds the label font in bold with the same name and size, then shows the date
            ' range as dd/MM/yy.
            frm.Label3.Font = New Font(frm.Label3.Font.name.ToString(), CSng(frm.Label3.Font.size), FontStyle.Bold)
            frm.Label3.Text = "Master Monthly [State / Area] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            frm.Text = "|| Master Monthly [State / Area] Wise (Other Report) ||"
            frm.Show()
            ' Logs the report title and at most the first 200 characters of the label text for
            ' this user.
            SK_ModGlobal.WriteUserlog(frm.Text, Mid(CStr(frm.Label3.Text), 1, 200), "", "")
            ' The progress window opened at the first record is closed here, after the form is
            ' shown.
            SK_ModGlobal.pmsCloseProcess(progressId)
            frm = Nothing
            ' The connection is closed only after all reading is done, because the dialog and the
            ' recordset both used it.
            tdc2.Close()
            tdr1 = Nothing
            GC.Collect()
        End If
    End Function
End Class
