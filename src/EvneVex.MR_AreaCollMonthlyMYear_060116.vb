' Builds an area-wise monthly collection grid across several yearly databases: one ADODB
' connection per year in M_Con, with its date range in M_ConCdt1 and M_ConCdt2. The months from
' cdt1 to cdt2 are first turned into one column per matching month of each database. Credit
' amounts from moneydetail are then summed per party and month from every connection into rows
' that carry hidden area, HQtr, state and key columns. The rows are sorted on the key and
' duplicate party rows are merged. A second pass then inserts area, HQtr and state headings with
' subtotal rows and a grand total, and the hidden columns are finally cut off.
Option Strict Off
Option Explicit On

Partial Public Class EvneVex
    ''' <summary>
    ''' When P_TState is not blank, it is spliced into an IN list of area names and must already be
    ''' quoted and comma-separated. P_NarrationP1 becomes the form caption, and P_NarrationP is
    ''' overwritten with the progress text.
    ''' </summary>
    Public Sub MR_AreaCollMonthlyMYear_060116(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_TState As Object, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal loginoperator As String)
        ' No step checks Err, so a failing statement is skipped and the report carries on with
        ' whatever state it left.
        On Error Resume Next
        Dim I As Object
        Dim I1 As Object
        Dim p_ObjErrorLog As New clsPmsErrorLog

        Dim LocalCon As ADODB.Connection
        LocalCon = New ADODB.Connection
        LocalCon.Open(constring)
        Dim MyRs As ADODB.Recordset
        MyRs = New ADODB.Recordset

        Dim p_FromDate As Date
        Dim p_ToDate As Date
        Dim p_FromDate1 As Date
        Dim p_ToDate1 As Date

        Dim p_MonthNo As Object
        Dim p_MonthNo1 As Object
        Dim p_Vmonth As String
        Dim p_Vmonth1 As String
        Dim P_Month As String
        Dim p_SMonth As String

        Dim P_Area As String
        Dim P_Area1 As String
        Dim P_HQtr As String
        Dim P_HQtr1 As String
        Dim p_StateName As String
        Dim p_PrevState As String
        Dim p_EmpName As String

        Dim P_Temp_Str As String
        Dim P_Temp_Col As String
        Dim p_Key As String
        Dim p_PrevKey As String

        Dim j As Object
        Dim p_Str As Object
        Dim p_GTot As Object
        Dim p_Data() As Object
        Dim p_SubTot() As Object
        Dim P_Tot() As Object

        Dim P_IntCount As Integer
        Dim p_Count As Integer
        Dim P_Cnt As Integer
        Dim p_col As Integer
        Dim p_Count8 As Integer
        Dim p_Count2 As Integer
        Dim p_col1 As Integer
        Dim p_Row As Integer
        Dim p_Dup As Integer
        Dim p_LastRow As Integer
        Dim p_Rows As Integer
        Dim p_Cols As Integer
        Dim p_HqCnt As Integer
        Dim p_StateCnt As Integer
        Dim p_PartyCnt As Integer

        Dim P_NetSale1 As Double
        Dim p_Total As Double

        Dim p_ProgOld As Integer
        Dim P_Skip As Integer

        ' P_Skip keeps its default of 0 in this routine, so the form is shown here and the
        ' progress display below is started.
        If P_Skip = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.text = "Area Wise Monthly Collection Report(Multi Year)"

        myform.text = P_NarrationP1

        With myform
            ' Walks one month at a time from cdt1 to cdt2 and, for each one, looks in every
            ' database's range for a month with the same month number.
            p_FromDate = Format(cdt1, "dd/MM/yyyy")
            p_ToDate = Format(cdt2, "dd/MM/yyyy")
            While p_FromDate <= p_ToDate
                p_MonthNo = Format(p_FromDate, "MM")
                p_Vmonth = ""
                ' Each connection adds at most one column per month: its scan stops at the first
                ' date with a matching month number, and the end of its range is exclusive.
                For I = LBound(M_Con) To UBound(M_Con)
                    p_FromDate1 = M_ConCdt1(I)
                    p_Vmonth = ""
                    p_ToDate1 = M_ConCdt2(I)
                    While p_FromDate1 < p_ToDate1
                        p_MonthNo1 = Format(p_FromDate1, "MM")
                        If Val(p_MonthNo) = Val(p_MonthNo1) Then
                            p_Vmonth = Format(p_FromDate1, "MMM yy")
                            Exit While
                        End If

                        p_FromDate1 = DateAdd("m", 1, p_FromDate1)
                    End While
                    ' p_Vmonth1 collects the headings separated by $ for the grid, and P_Month
                    ' holds the same names quoted for the SQL IN list. Example: April and May with
                    ' two one-year databases give April of the first year, April of the second,
                    ' then May of each, so each month's years sit side by side.
                    If p_Vmonth <> "" Then
                        If p_Vmonth1 = "" Then
                            p_Vmonth1 = p_Vmonth
                        Else
                            p_Vmonth1 = p_Vmonth1 & "$" & p_Vmonth
                        End If
                        If P_Month = "" Then
                            P_Month = "'" & p_Vmonth & "'"
                        Else
                            P_Month = P_Month & ",'" & p_Vmonth & "'"
                        End If
                    End If
                Next
                p_FromDate = DateAdd("m", 1, p_FromDate)
            End While
            ' j keeps the headings in the order built above; month columns start at grid column 1,
            ' after PARTY NAME.
            j = Split(p_Vmonth1, "$")
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            p_Total = 0
            For I = LBound(j) To UBound(j)
                p_Str = j(I)
                p_col = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(p_col + 1)
                .MSHFlexGrid1.set_TextMatrix(0, p_col, UCase(p_Str))
                .MSHFlexGrid1.set_ColWidth(p_col, 2000)
                .MSHFlexGrid1.set_ColAlignment(p_col, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(p_col, 7)
                .MSHFlexGrid1.set_ColData(p_col, 10)
            Next
            ' After the months come TOTAL and four more columns holding area, HQtr, state and the
            ' area+HQtr+state+party key. These drive sorting and grouping and are removed at the
            ' end.
            p_col = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(p_col + 5)
            .MSHFlexGrid1.set_TextMatrix(0, p_col, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(p_col, 1900)
            .MSHFlexGrid1.set_ColAlignment(p_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(p_col, 7)
            .MSHFlexGrid1.set_ColWidth(p_col + 1, 3000)
            .MSHFlexGrid1.set_ColWidth(p_col + 2, 3000)
            .MSHFlexGrid1.set_ColWidth(p_col + 3, 3000)
            .MSHFlexGrid1.set_ColWidth(p_col + 4, 6000)
            If P_Skip = 0 Then
                P_NarrationP = "MultiYear Collection State Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                p_ProgOld = pmsSetProcess("Please Wait !!! Preparing Report.....", P_NarrationP)
            End If
            ' Each connection is queried in turn and rows are appended to the same grid, so a
            ' party found in several databases gets several rows that are merged later.
            For I = LBound(M_Con) To UBound(M_Con)

                MyRs = Nothing
                MyRs = New ADODB.Recordset
                ' A non-blank P_TState limits the result to those area names. Both forms sum only
                ' positive credit amounts and group by party and date, so one party can return
                ' several rows in a month.
                If LTrim(RTrim(P_TState)) <> "" Then

                    MyRs.Open("SELECT state.statename As State, area.areaname As area, district.districtname As Hqr, party.pname As Party,Moneydetail.mdate As Sdate, Format(Moneydetail.mdate,'MMM YY') As Smonth,Sum(moneydetail.cramount) AS Coll FROM moneydetail LEFT JOIN (((party LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) ON moneydetail.pcode = party.pcode" _
                    & " Where area.areaname In (" & P_TState & ") And Format(Moneydetail.mdate,'MMM YY') In (" & P_Month & ") And moneydetail.cramount > (0)" _
                    & " GROUP BY area.areaname,state.statename, " _
                    & " district.districtname, party.pname,Moneydetail.mdate Order BY area.areaname,state.statename, " _
                    & " district.districtname, party.pname,Moneydetail.mdate", M_Con(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Else
                    MyRs.Open("SELECT state.statename As State, area.areaname As area, district.districtname As Hqr, party.pname As Party,Moneydetail.mdate As Sdate, Format(Moneydetail.mdate,'MMM YY') As Smonth,Sum(moneydetail.cramount) AS Coll FROM moneydetail LEFT JOIN (((party LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) ON moneydetail.pcode = party.pcode" _
                    & " Where Format(Moneydetail.mdate,'MMM YY') In (" & P_Month & ") And moneydetail.cramount > (0)" _
                    & " GROUP BY area.areaname,state.statename, " _
                    & " district.districtname, party.pname,Moneydetail.mdate Order BY area.areaname,state.statename, " _
                    & " district.districtname, party.pname,Moneydetail.mdate", M_Con(I), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                End If
                ' The static cursor gives a usable RecordCount; a connection with no rows adds
                ' nothing.
                P_IntCount = MyRs.RecordCount
                If P_IntCount > 0 Then
                    While Not MyRs.EOF
                        ' Null names are replaced with BLANK labels so the key and the hidden
                        ' columns always hold text.
                        If IsDBNull(MyRs.Fields("Area").Value) = False Then
                            P_Area = MyRs.Fields("Area").Value
                        Else
                            P_Area = "BLANK AREA"
                        End If

                        If IsDBNull(MyRs.Fields("HQR").Value) = False Then
                            P_HQtr = MyRs.Fields("HQR").Value
                        Else
                            P_HQtr = "BLANK HQR"
                        End If

                        If IsDBNull(MyRs.Fields("State").Value) = False Then
                            p_StateName = MyRs.Fields("State").Value
                        Else
                            p_StateName = "BLANK STATE"
                        End If

                        If IsDBNull(MyRs.Fields("Party").Value) = False Then
                            p_EmpName = MyRs.Fields("Party").Value
                        Else
                            p_EmpName = "BLANK PARTY"
                        End If

                        ' A new grid row starts whenever the key differs from the previous
                        ' record's, and P_Temp_Col carries that key across connections too. The
                        ' month and TOTAL cells start at 0.00 so later additions can use Val on
                        ' them.
                        P_Temp_Str = P_Area & P_HQtr & p_StateName & p_EmpName
                        If P_Temp_Str <> P_Temp_Col Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, MyRs.Fields("Party").Value)
                            For I1 = 1 To .MSHFlexGrid1.get_Cols() - 5
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, I1, "0.00")
                            Next
                        End If
                        P_Temp_Col = P_Temp_Str
                        p_SMonth = MyRs.Fields("Smonth").Value
                        If IsDBNull(MyRs.Fields("Coll").Value) = False Then
                            ' Coll is rounded to two decimals through Format; a null sum counts as
                            ' 0.
                            P_NetSale1 = Format(MyRs.Fields("Coll").Value, "########0.00")
                        Else
                            P_NetSale1 = 0.0#
                        End If

                        ' Finds the column whose heading matches Smonth regardless of case, since
                        ' the headings were upper-cased and the query returns 'MMM YY'.
                        For I1 = 1 To .MSHFlexGrid1.get_Cols() - 1
                            If UCase(p_SMonth) = UCase(.MSHFlexGrid1.get_TextMatrix(0, I1)) Then
                                p_Count = I1
                                Exit For
                            End If
                        Next
                        ' The amount is added to the month cell, then re-formatted to two
                        ' decimals.
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Val(.MSHFlexGrid1.get_TextMatrix(P_Cnt, p_Count)) + Val(P_NetSale1))
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(.MSHFlexGrid1.get_TextMatrix(P_Cnt, p_Count)), "########0.00"))
                        ' p_Count8 is the TOTAL column, five from the end, and the four after it
                        ' get area, HQtr, state and the key. These hidden cells are rewritten on
                        ' every record.
                        p_Count8 = .MSHFlexGrid1.get_Cols() - 5
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8, Val(.MSHFlexGrid1.get_TextMatrix(P_Cnt, p_Count8)) + Val(P_NetSale1))
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8, Format(Val(.MSHFlexGrid1.get_TextMatrix(P_Cnt, p_Count8)), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8 + 1, P_Area)
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8 + 2, P_HQtr)
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8 + 3, p_StateName)
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count8 + 4, P_Area & P_HQtr & p_StateName & p_EmpName)
                        MyRs.MoveNext()
                    End While
                End If

                If Not IsNothing(MyRs) Then
                    If MyRs.State = 1 Then MyRs.Close()
                    MyRs = Nothing
                End If
            Next
            ' Sorting on the last column, the key, brings together the rows of the same area,
            ' HQtr, state and party.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Col = .MSHFlexGrid1.get_Cols() - 1
            .MSHFlexGrid1.Sort = 1
            p_LastRow = .MSHFlexGrid1.Rows - 1
            p_Cols = .MSHFlexGrid1.get_Cols() - 1

            ' p_Data, p_SubTot, P_Tot and p_GTot hold running per-column sums for area, HQtr,
            ' state and the whole report, indexed by grid column.
            ReDim p_Data(p_Cols)
            ReDim p_SubTot(p_Cols)
            ReDim P_Tot(p_Cols)
            ReDim p_GTot(p_Cols)

            ' Runs bottom-up so a row removed below does not disturb the rows still to visit. It
            ' merges duplicate keys and counts into p_col1 the heading, total and blank rows the
            ' next pass will insert, using the same group-change rules.
            For I = p_LastRow To 2 Step -1
                ' In both passes p_Count8 is the key column, the last one, and area, HQtr and
                ' state sit 3, 2 and 1 columns before it.
                p_Count8 = .MSHFlexGrid1.get_Cols() - 1
                P_Area = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 3)
                ' On an area change it counts one row each for a pending STATE, HQtr and AREA
                ' total, a blank spacer and the new area heading, matching what the next pass
                ' inserts.
                If P_Area <> P_Area1 Then
                    If p_PartyCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    If p_StateCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    If p_HqCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    If p_HqCnt > 0 Then
                        p_col1 = p_col1 + 1
                    End If
                    p_col1 = p_col1 + 1
                    p_HqCnt = 0
                    p_StateCnt = 0
                    p_PartyCnt = 0
                    p_StateName = ""
                    p_PrevState = ""
                    P_HQtr = ""
                    P_HQtr1 = ""
                End If

                P_Area1 = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 3)
                P_HQtr = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 2)
                If P_HQtr <> P_HQtr1 Then
                    If p_PartyCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    If p_StateCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    If p_StateCnt > 0 Then
                        p_col1 = p_col1 + 1
                    End If
                    p_col1 = p_col1 + 1
                    p_HqCnt = p_HqCnt + 1
                    p_StateCnt = 0
                    p_StateName = ""
                    p_PrevState = ""
                End If
                P_HQtr1 = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 2)
                p_StateName = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 1)
                If p_StateName <> p_PrevState Then
                    If p_PartyCnt > 1 Then
                        p_col1 = p_col1 + 1
                    End If
                    p_col1 = p_col1 + 1
                    p_StateCnt = p_StateCnt + 1
                    p_PartyCnt = 0
                End If
                p_PrevState = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 1)
                p_Key = .MSHFlexGrid1.get_TextMatrix(I, p_Count8)
                ' p_Row marks the bottom row of a run of equal keys. p_Dup is 0 on that row and 5
                ' afterwards, so only the rows above it are merged.
                If p_Key <> p_PrevKey Then
                    p_Row = I
                    p_Dup = 0
                    p_Count2 = p_Count2 + 1
                    p_PartyCnt = p_PartyCnt + 1
                End If
                p_PrevKey = .MSHFlexGrid1.get_TextMatrix(I, p_Count8)
                ' Adds this row's month and TOTAL cells into p_Row, then moves this row to the
                ' bottom and drops it by shrinking Rows. p_Row goes down by one because the
                ' removed row stood above it. Example: three rows for one party holding 100, 50
                ' and 25 end as one row holding 175.
                If p_Dup > 0 Then
                    For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 5
                        .MSHFlexGrid1.set_TextMatrix(p_Row, p_Count, Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count)) + Val(.MSHFlexGrid1.get_TextMatrix(I, p_Count)))
                        .MSHFlexGrid1.set_TextMatrix(p_Row, p_Count, Format(Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count)), "########0.00"))
                    Next
                    .MSHFlexGrid1.set_RowPosition(I, .MSHFlexGrid1.Rows - 1)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
                    p_Row = p_Row - 1
                End If
                p_Dup = 5
            Next
            ' Counts the totals still pending for the last state, HQtr and area.
            If p_PartyCnt > 1 Then
                p_col1 = p_col1 + 1
            End If
            If p_StateCnt > 1 Then
                p_col1 = p_col1 + 1
            End If
            If p_HqCnt > 1 Then
                p_col1 = p_col1 + 1
            End If
            ' The For loop below fixes its upper bound on entry, so blank rows for every planned
            ' insertion are added first. That lets the loop still reach the last data row after
            ' insertions push it down.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + p_col1
            p_Rows = .MSHFlexGrid1.Rows - 1
            p_StateName = ""
            p_PrevState = ""
            P_HQtr = ""
            P_HQtr1 = ""
            P_Area = ""
            P_Area1 = ""
            p_Count2 = 0
            p_HqCnt = 0
            p_StateCnt = 0
            p_PartyCnt = 0

            ' Second pass, top-down; rows with a blank key, the spare rows, are skipped. Each
            ' heading or total row is appended at the end and moved up to p_Row with
            ' set_RowPosition, which pushes the current data row down, and p_Row follows it.
            For I = 2 To p_Rows - 1
                p_Count8 = .MSHFlexGrid1.get_Cols() - 1
                If LTrim(RTrim(.MSHFlexGrid1.get_TextMatrix(I, p_Count8))) <> "" Then
                    P_Area = .MSHFlexGrid1.get_TextMatrix(I, p_Count8 - 3)
                    p_Row = I
                    ' A new area first closes the finished groups: STATE TOTAL from P_Tot if the
                    ' state had more than one party, HQtr TOTAL from p_SubTot if the HQtr had more
                    ' than one state, and AREA TOTAL from p_Data if the area had more than one
                    ' HQtr. A blank spacer and the highlighted area heading follow, and all three
                    ' sums restart.
                    If P_Area <> P_Area1 Then
                        If p_PartyCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "STATE TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(P_Tot(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        If p_StateCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "HQtr TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_SubTot(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        If p_HqCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "AREA TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_Data(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        If p_HqCnt > 0 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        P_Cnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = P_Cnt + 1
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "AREA : " & P_Area)
                        .MSHFlexGrid1.Row = P_Cnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                        p_Row = p_Row + 1
                        p_HqCnt = 0
                        p_StateCnt = 0
                        p_PartyCnt = 0
                        p_StateName = ""
                        p_PrevState = ""
                        P_HQtr = ""
                        P_HQtr1 = ""
                        For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 1
                            p_SubTot(p_Count) = 0
                            P_Tot(p_Count) = 0
                            p_Data(p_Count) = 0
                        Next
                    End If

                    ' Group fields are read from p_Row because the data row has moved there after
                    ' any inserted rows.
                    P_Area1 = .MSHFlexGrid1.get_TextMatrix(p_Row, p_Count8 - 3)
                    P_HQtr = .MSHFlexGrid1.get_TextMatrix(p_Row, p_Count8 - 2)
                    ' An HQtr change within an area closes the state and HQtr groups the same way,
                    ' adds a spacer if any state was seen, then a bold HQtr heading. p_SubTot and
                    ' P_Tot restart while p_Data keeps running for the area.
                    If P_HQtr <> P_HQtr1 Then
                        If p_PartyCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "STATE TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(P_Tot(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        If p_StateCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "HQtr TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_SubTot(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        If p_StateCnt > 0 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        P_Cnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = P_Cnt + 1
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "HQtr : " & P_HQtr)
                        .MSHFlexGrid1.Row = P_Cnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                        p_Row = p_Row + 1
                        p_HqCnt = p_HqCnt + 1
                        p_StateCnt = 0
                        p_PartyCnt = 0
                        p_StateName = ""
                        p_PrevState = ""
                        For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 1
                            p_SubTot(p_Count) = 0
                            P_Tot(p_Count) = 0
                        Next
                    End If

                    P_HQtr1 = .MSHFlexGrid1.get_TextMatrix(p_Row, p_Count8 - 2)
                    p_StateName = .MSHFlexGrid1.get_TextMatrix(p_Row, p_Count8 - 1)
                    ' A state change writes the state total if the state had more than one party,
                    ' then adds a bold state heading and restarts P_Tot.
                    If p_StateName <> p_PrevState Then
                        If p_PartyCnt > 1 Then
                            P_Cnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = P_Cnt + 1
                            .MSHFlexGrid1.row = P_Cnt
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "STATE TOTAL")
                            For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                                .MSHFlexGrid1.row = P_Cnt
                                .MSHFlexGrid1.col = p_Count
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(P_Tot(p_Count)), "########0.00"))
                            Next
                            .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                            p_Row = p_Row + 1
                        End If
                        P_Cnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = P_Cnt + 1
                        .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "STATE : " & p_StateName)
                        .MSHFlexGrid1.Row = P_Cnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_RowPosition(P_Cnt, p_Row)
                        p_Row = p_Row + 1
                        p_StateCnt = p_StateCnt + 1
                        p_PartyCnt = 0
                        For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 1
                            P_Tot(p_Count) = 0
                        Next
                    End If
                    p_PrevState = .MSHFlexGrid1.get_TextMatrix(p_Row, p_Count8 - 1)

                    ' Every data row feeds all four running sums, so each level's total is the sum
                    ' of the party rows beneath it.
                    For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 1
                        p_GTot(p_Count) = Val(p_GTot(p_Count)) + Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count))
                        p_Data(p_Count) = Val(p_Data(p_Count)) + Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count))
                        p_SubTot(p_Count) = Val(p_SubTot(p_Count)) + Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count))
                        P_Tot(p_Count) = Val(P_Tot(p_Count)) + Val(.MSHFlexGrid1.get_TextMatrix(p_Row, p_Count))
                    Next
                    p_PartyCnt = p_PartyCnt + 1
                    ' Jumps the loop to the data row's new position, so the next iteration starts
                    ' just after it rather than on a row pushed down by insertions.
                    I = p_Row
                End If
            Next
            ' Closes the last state, HQtr and area by appending their totals at the bottom, under
            ' the same more-than-one rules.
            If p_PartyCnt > 1 Then
                P_Cnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = P_Cnt + 1
                .MSHFlexGrid1.row = P_Cnt
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "STATE TOTAL")
                For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                    .MSHFlexGrid1.row = P_Cnt
                    .MSHFlexGrid1.col = p_Count
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(P_Tot(p_Count)), "########0.00"))
                Next
            End If
            If p_StateCnt > 1 Then
                P_Cnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = P_Cnt + 1
                .MSHFlexGrid1.row = P_Cnt
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "HQtr TOTAL")
                For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                    .MSHFlexGrid1.row = P_Cnt
                    .MSHFlexGrid1.col = p_Count
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_SubTot(p_Count)), "########0.00"))
                Next
            End If
            If p_HqCnt > 1 Then
                P_Cnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = P_Cnt + 1
                .MSHFlexGrid1.row = P_Cnt
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellfontbold = True
                .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "AREA TOTAL")
                For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                    .MSHFlexGrid1.row = P_Cnt
                    .MSHFlexGrid1.col = p_Count
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_Data(p_Count)), "########0.00"))
                Next
            End If
            ' p_Row is above 1 once any data row has been visited; a blank row and then the
            ' highlighted G TOTAL row from p_GTot are added.
            If p_Row > 1 Then
                P_Cnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = P_Cnt + 1
                P_Cnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = P_Cnt + 1
                .MSHFlexGrid1.row = P_Cnt
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(P_Cnt, 0, "G TOTAL : ")
                For p_Count = 1 To .MSHFlexGrid1.get_Cols() - 3
                    .MSHFlexGrid1.row = P_Cnt
                    .MSHFlexGrid1.col = p_Count
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(P_Cnt, p_Count, Format(Val(p_GTot(p_Count)), "########0.00"))
                Next
            End If
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            ' Dropping the last four columns removes the hidden area, HQtr, state and key columns,
            ' leaving party, months and TOTAL.
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 4)
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
            ' Logs the caption and the first 200 characters of the heading for loginoperator, then
            ' closes the progress display started earlier.
            Call WriteUserlog(myform.Text, Mid((myform.Label3.Text), 1, 200), constring, loginoperator)
            Call pmsCloseProcess(p_ProgOld)
        End With
        ' LocalCon is closed only if still open (State 1); the connections in M_Con are left as
        ' they are.
        If LocalCon.State = 1 Then
            LocalCon.Close()
        End If
        MyRs = Nothing

        System.GC.Collect()
    End Sub
End Class
