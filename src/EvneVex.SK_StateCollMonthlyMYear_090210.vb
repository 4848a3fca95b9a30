' Builds a multi-year, party-wise collection grid on the passed form, with one column per month
' label and the figures spread across several databases. It first pairs each month of the
' requested period with the matching month inside each connection's own date range, producing "MMM
' yy" labels that become both grid headers and an SQL filter. Each connection in M_Con is then
' queried for positive credit amounts grouped by state, area, district and party, and the amounts
' are summed into one row per party. Four helper columns hold the state, area and HQ names and a
' combined sort key. The grid is sorted on that key, and duplicate party rows from different
' connections are merged. State, area and HQ headings and subtotals are then inserted, a grand
' total is added, the helper columns are dropped, and the form is shown.
Partial Public Class EvneVex

    ''' <summary>
    ''' M_Con, M_ConCdt1 and M_ConCdt2 are read with the same index, so they must be parallel arrays
    ''' with matching bounds. P_TState is pasted straight into an SQL IN list, and P_NarrationP1
    ''' becomes the form caption.
    ''' </summary>
    Public Sub SK_StateCollMonthlyMYear_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_TState As Object, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal loginoperator As String)

        ' Any failing statement is skipped and the next one runs. A failed query or grid call can
        ' therefore leave a partly built grid on screen instead of raising an error.
        On Error Resume Next

        Dim idx As Object, colIdx As Object
        Dim err As New clsPmsErrorLog
        Dim MthCon As New ADODB.Connection
        ' This connection is opened from constring but all report queries go through M_Con; it is
        ' only closed at the end.
        MthCon.Open(constring)
        Dim RsMon As New ADODB.Recordset
        Dim tdate As Date, tdate1 As Date, conDt1 As Date, ConDt2 As Date
        Dim myFilterMonth As String, P_CdtWhere As String, mstate As String, marea As String, v_Field As String
        Dim Mc1 As Object, v_tmonth As Object, v_month As Object, myMonth As Object
        Dim myRecordCount As Integer, Scol3 As Integer, rowpos2 As Integer, Scol As Integer
        Dim mhqr As String, mparty As String
        Dim pcapprate As Double, y As Double
        Dim step1 As Integer, errFlag As Integer
        Dim marea1 As String, mstate1 As String
        Dim Sno1 As Integer, Sno2 As Integer
        Dim multi As String, multi1 As String, tpc As String, tpc1 As String, mhqr1 As String, tmon As String
        Dim sk2 As Integer, Sno As Integer, totr As Integer, CsI As Integer, NoXi As Integer, totpc As Integer
        Dim TSno As Integer, sk1 As Integer, Mcol As Integer, Scol1 As Integer
        Dim myform1 As Object

        myform1 = myform
        ' Formatting with a date-only pattern and converting the text back to Date drops any time
        ' of day. The text is parsed in the current culture's date order.
        tdate = Format(cdt1, "dd/MM/yyyy")
        tdate1 = Format(cdt2, "dd/MM/yyyy")
        ' Steps one month at a time from the start month to the end month. Each step contributes
        ' at most one label per connection.
        While tdate <= tdate1
            myMonth = Format(tdate, "MM") : myFilterMonth = ""
            For idx = LBound(M_Con) To UBound(M_Con)
                conDt1 = M_ConCdt1(idx) : ConDt2 = M_ConCdt2(idx) : myFilterMonth = ""

                ' Months are matched by month number only, so the year in the label comes from the
                ' connection's range. Example: for April, a connection covering Apr 2019–Mar 2020
                ' yields "Apr 19" and one covering Apr 2020–Mar 2021 yields "Apr 20".
                While conDt1 < ConDt2
                    Mc1 = Format(conDt1, "MM")
                    If Val(myMonth) = Val(Mc1) Then
                        myFilterMonth = Format(conDt1, "MMM yy") : Exit While
                    End If
                    conDt1 = DateAdd("m", 1, conDt1)
                End While
                ' Each label goes into two lists: the "$"-separated header list and the quoted,
                ' comma-separated IN list. Continuing the example, the IN list reads 'Apr 19','Apr
                ' 20'.
                If myFilterMonth <> "" Then
                    If v_Field = "" Then
                        v_Field = myFilterMonth
                    Else
                        v_Field = v_Field + "$" + myFilterMonth
                    End If
                    If P_CdtWhere = "" Then
                        P_CdtWhere = "'" & myFilterMonth & "'"
                    Else
                        P_CdtWhere = P_CdtWhere & ",'" & myFilterMonth & "'"
                    End If
                End If
            Next
            tdate = DateAdd("m", 1, tdate)
        End While
        v_month = Split(v_Field, "$", , CompareMethod.Binary)

        ' The grid starts with a header row plus one empty row 1. Row 1 keeps an empty key column,
        ' and the later passes begin at row 2.
        myform1.MSHFlexGrid1.Clear() : myform1.MSHFlexGrid1.Rows = 2 : myform1.MSHFlexGrid1.set_Cols(1)
        myform1.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME") : myform1.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform1.MSHFlexGrid1.set_ColAlignment(0, 1) : myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        y = 0
        ' Month headers are stored upper-cased, and rows are later matched to columns by comparing
        ' upper-cased month text.
        For idx = LBound(v_month) To UBound(v_month)
            v_tmonth = v_month(idx) : Scol = myform1.MSHFlexGrid1.get_Cols
            myform1.MSHFlexGrid1.set_Cols(Scol + 1)
            myform1.MSHFlexGrid1.set_TextMatrix(0, Scol, UCase(v_tmonth))
            myform1.MSHFlexGrid1.set_ColWidth(Scol, 2000) : myform1.MSHFlexGrid1.set_ColAlignment(Scol, 7)
            myform1.MSHFlexGrid1.set_ColAlignmentFixed(Scol, 7)
            myform1.MSHFlexGrid1.set_ColData(Scol, 10)
        Next
        ' After the month columns come TOTAL and four helper columns: state, area and HQ names,
        ' and the concatenated key. The last of these is always Cols - 1, which the later passes
        ' count back from.
        Scol = myform1.MSHFlexGrid1.get_Cols
        myform1.MSHFlexGrid1.set_Cols(Scol + 5)
        myform1.MSHFlexGrid1.set_TextMatrix(0, Scol, "TOTAL")
        myform1.MSHFlexGrid1.set_ColWidth(Scol, 1900)
        myform1.MSHFlexGrid1.set_ColAlignment(Scol, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(Scol, 7)
        myform1.MSHFlexGrid1.set_ColWidth(Scol + 1, 3000)
        myform1.MSHFlexGrid1.set_ColWidth(Scol + 2, 3000)
        myform1.MSHFlexGrid1.set_ColWidth(Scol + 3, 3000)
        myform1.MSHFlexGrid1.set_ColWidth(Scol + 4, 6000)
        ' Opens the progress window with the narration; the handle in step1 is closed by
        ' pmsCloseProcess at the end.
        If errFlag = 0 Then
            P_NarrationP = "MultiYear Collection State Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            step1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", P_NarrationP)
        End If
        ' Each connection is queried in turn. Rows from every database are added to the same grid,
        ' so a party present in several databases first gets several rows.
        For idx = LBound(M_Con) To UBound(M_Con)
            RsMon = Nothing
            RsMon = New ADODB.Recordset
            ' P_TState is inserted as raw SQL text, so it must already be a list of quoted state
            ' names such as 'A','B'.
            If LTrim(RTrim(P_TState)) <> "" Then
                RsMon.Open("SELECT state.statename As State, area.areaname As area, district.districtname As Hqr, party.pname As Party," & _
                           "Moneydetail.mdate As Sdate, Format(Moneydetail.mdate,'MMM YY') As Smonth," & _
                           "Sum(moneydetail.cramount) AS Coll FROM moneydetail LEFT JOIN (((party LEFT JOIN district ON " & _
                           "party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano)" & _
                           " LEFT JOIN state ON area.stateno = state.stateno) ON moneydetail.pcode = party.pcode " & _
                           "Where State.Statename In (" & P_TState & ") And Format(Moneydetail.mdate,'MMM YY') In (" & _
                           P_CdtWhere & ") And moneydetail.cramount > (0) " & _
                           "GROUP BY state.statename, area.areaname, district.districtname, party.pname,Moneydetail.mdate " & _
                           "Order BY state.statename, area.areaname, district.districtname, party.pname,Moneydetail.mdate", M_Con(idx), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                RsMon.Open("SELECT state.statename As State, area.areaname As area, district.districtname As Hqr, party.pname As Party," & _
                           "Moneydetail.mdate As Sdate, Format(Moneydetail.mdate,'MMM YY') As Smonth," & _
                           "Sum(moneydetail.cramount) AS Coll FROM moneydetail LEFT JOIN (((party LEFT JOIN district ON " & _
                           "party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano)" & _
                           " LEFT JOIN state ON area.stateno = state.stateno) ON moneydetail.pcode = party.pcode " & _
                           "Where Format(Moneydetail.mdate,'MMM YY') In (" & _
                           P_CdtWhere & ") And moneydetail.cramount > (0) " & _
                           "GROUP BY state.statename, area.areaname, district.districtname, party.pname,Moneydetail.mdate " & _
                           "Order BY state.statename, area.areaname, district.districtname, party.pname,Moneydetail.mdate", M_Con(idx), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If
            ' The static cursor gives a usable RecordCount; with zero rows this connection adds
            ' nothing.
            myRecordCount = RsMon.RecordCount
            If myRecordCount > 0 Then
                While Not RsMon.EOF
                    ' Null names from the LEFT JOINs become BLANK placeholders, so the key and the
                    ' later headings never contain empty parts.
                    If Not IsDBNull(RsMon.Fields("State").Value) Then
                        mstate = RsMon.Fields("State").Value
                    Else
                        mstate = "BLANK STATE"
                    End If

                    If Not IsDBNull(RsMon.Fields("Area").Value) Then
                        marea = RsMon.Fields("Area").Value
                    Else
                        marea = "BLANK AREA"
                    End If

                    If Not IsDBNull(RsMon.Fields("HQR").Value) Then
                        mhqr = RsMon.Fields("HQR").Value
                    Else
                        mhqr = "BLANK HQR"
                    End If

                    If Not IsDBNull(RsMon.Fields("Party").Value) Then
                        mparty = RsMon.Fields("Party").Value
                    Else
                        mparty = "BLANK PARTY"
                    End If
                    multi = mstate & marea & mhqr & mparty
                    ' A new grid row starts only when the key differs from the previous record.
                    ' multi1 is not reset between connections, so the same party coming from a
                    ' second database gets its own row, which the merge pass below folds back in.
                    If multi <> multi1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, RsMon.Fields("Party").Value)
                        ' Month and TOTAL cells (columns 1 to Cols - 5) start at "0.00" so that
                        ' Val can add to them.
                        For colIdx = 1 To myform1.MSHFlexGrid1.get_Cols - 5
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, colIdx, "0.00")
                        Next
                    End If
                    multi1 = multi
                    tmon = RsMon.Fields("Smonth").Value
                    If Not IsDBNull(RsMon.Fields("Coll").Value) Then
                        pcapprate = Format(RsMon.Fields("Coll").Value, "########0.00")
                    Else
                        pcapprate = 0
                    End If
                    ' Finds the month column by header text. If no header matches, Scol3 keeps its
                    ' previous value.
                    For colIdx = 1 To myform1.MSHFlexGrid1.get_Cols - 1
                        If UCase(tmon) = UCase(myform1.MSHFlexGrid1.get_TextMatrix(0, colIdx)) Then Scol3 = colIdx : Exit For
                    Next
                    ' Several dated records for one party and month add into the same cell, which
                    ' is then reformatted to two decimals.
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Val(myform1.MSHFlexGrid1.get_TextMatrix(rowpos2, Scol3)) + Val(pcapprate))
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(rowpos2, Scol3)), "########0.00"))
                    ' Cols - 5 is the TOTAL column, so every amount also adds to the party's row
                    ' total.
                    Scol1 = myform1.MSHFlexGrid1.get_Cols - 5
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1, Val(myform1.MSHFlexGrid1.get_TextMatrix(rowpos2, Scol1)) + Val(pcapprate))
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(rowpos2, Scol1)), "########0.00"))
                    ' The helper columns are rewritten on every record. They drive the grouping
                    ' passes below.
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1 + 1, mstate)
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1 + 2, marea)
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1 + 3, mhqr)
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol1 + 4, mstate & marea & mhqr & mparty)
                    RsMon.MoveNext()
                End While
            End If
            ' State 1 means open. The recordset is closed before the next connection's query
            ' reuses the variable.
            If Not IsNothing(RsMon) Then
                If RsMon.State = 1 Then RsMon.Close()
                RsMon = Nothing
            End If
        Next

        ' Sorting on the key column puts rows in state, area, HQ and party order and makes
        ' duplicate party rows adjacent.
        myform1.MSHFlexGrid1.FixedRows = 1
        myform1.MSHFlexGrid1.Col = myform1.MSHFlexGrid1.get_Cols - 1 : myform1.MSHFlexGrid1.Sort = 1

        ' Each sum array is sized to the column count, so it can be indexed by grid column number.
        sk2 = myform1.MSHFlexGrid1.Rows - 1 : sk1 = myform1.MSHFlexGrid1.get_Cols - 1
        Dim cursum1(sk1) As Object, cursum11(sk1) As Object, cursum2(sk1) As Object
        Dim v_IRow As Object = New Object(sk1) {}
        ' Walks upward from the last row. It merges duplicate party rows and counts in totr how
        ' many heading and total rows the next pass will insert.
        For idx = sk2 To 2 Step -1
            Mcol = myform1.MSHFlexGrid1.get_Cols - 1
            mstate = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 3)
            ' A state change reserves rows for each pending total: HQ if more than one party, area
            ' if more than one HQ, state if more than one area. It also reserves a blank row and
            ' the state heading, matching what the insertion pass emits.
            If mstate <> mstate1 Then
                If Sno > 1 Then
                    totr = totr + 1
                End If
                If Sno1 > 1 Then
                    totr = totr + 1
                End If
                If Sno2 > 1 Then
                    totr = totr + 1
                End If
                If Sno2 > 0 Then
                    totr = totr + 1
                End If
                totr = totr + 1
                Sno2 = 0 : Sno1 = 0 : Sno = 0 : mhqr = "" : mhqr1 = "" : marea = "" : marea1 = ""
            End If
            mstate1 = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 3)
            marea = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 2)
            If marea <> marea1 Then
                If Sno > 1 Then
                    totr = totr + 1
                End If
                If Sno1 > 1 Then
                    totr = totr + 1
                End If
                If Sno1 > 0 Then
                    totr = totr + 1
                End If
                totr = totr + 1
                Sno2 = Sno2 + 1 : Sno1 = 0 : mhqr = "" : mhqr1 = ""
            End If
            marea1 = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 2)
            mhqr = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 1)
            If mhqr <> mhqr1 Then
                If Sno > 1 Then
                    totr = totr + 1
                End If
                totr = totr + 1
                Sno1 = Sno1 + 1 : Sno = 0
            End If
            mhqr1 = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 1)
            tpc = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol)
            ' CsI marks the first row met (the lowest) of a run of equal keys; later rows of that
            ' run are folded into it.
            If tpc <> tpc1 Then
                CsI = idx
                NoXi = 0
                totpc = totpc + 1
                Sno = Sno + 1
            End If
            tpc1 = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol)
            ' Example: rows 5 and 6 share a key. At idx 6, CsI is 6. At idx 5, row 5's amounts are
            ' added into row 6, row 5 is moved to the end and cut off, and CsI becomes 5 because
            ' the merged row shifted up.
            If NoXi > 0 Then
                For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 5
                    myform1.MSHFlexGrid1.set_TextMatrix(CsI, Scol3, Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3)) + Val(myform1.MSHFlexGrid1.get_TextMatrix(idx, Scol3)))
                    myform1.MSHFlexGrid1.set_TextMatrix(CsI, Scol3, Format(Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3)), "########0.00"))
                Next
                myform1.MSHFlexGrid1.set_RowPosition(idx, myform1.MSHFlexGrid1.Rows - 1) : myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows - 1
                CsI = CsI - 1
            End If
            NoXi = 5
        Next

        If Sno > 1 Then
            totr = totr + 1
        End If
        If Sno1 > 1 Then
            totr = totr + 1
        End If
        If Sno2 > 1 Then
            totr = totr + 1
        End If

        ' The blank rows added here raise TSno. This lets the fixed bound of the next loop still
        ' reach data rows that inserted headings and totals push downward.
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + totr
        TSno = myform1.MSHFlexGrid1.Rows - 1
        mhqr = "" : mhqr1 = "" : marea = "" : marea1 = "" : mstate = "" : mstate1 = ""
        totpc = 0 : Sno2 = 0 : Sno1 = 0 : Sno = 0
        ' Walks top down, inserting headings and subtotals before each data row. Example: state S,
        ' area A, HQ H1 with parties P1 and P2, and HQ H2 with P3 gives: STATE: S, AREA : A, HQtr
        ' : H1, P1, P2, HQtr TOTAL, HQtr : H2, P3, then AREA TOTAL after the loop.
        For idx = 2 To TSno - 1
            Mcol = myform1.MSHFlexGrid1.get_Cols - 1
            ' Rows with an empty key column are skipped, whether inserted headings, totals or
            ' blank padding.
            If LTrim(RTrim(myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol))) <> "" Then
                mstate = myform1.MSHFlexGrid1.get_TextMatrix(idx, Mcol - 3)
                CsI = idx
                ' On a state change, the previous group's pending HQ, area and state totals are
                ' written first. Each is written only when it covers more than one child.
                If mstate <> mstate1 Then
                    If Sno > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "HQtr TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum2(Scol3)), "########0.00"))
                        Next
                        ' The new row is appended and then moved to CsI, which pushes the data row
                        ' down one. Adding 1 to CsI keeps it pointing at the data row.
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    If Sno1 > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "AREA TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum11(Scol3)), "########0.00"))
                        Next
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    If Sno2 > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "STATE TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum1(Scol3)), "########0.00"))
                        Next
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    ' A blank separator precedes every state heading except the first, since Sno2
                    ' is 0 until an area has been seen.
                    If Sno2 > 0 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    rowpos2 = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "STATE: " & mstate)
                    myform1.MSHFlexGrid1.Row = rowpos2
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                    CsI = CsI + 1
                    ' Counters and all three subtotal arrays restart for the new state. The grand
                    ' total in v_IRow is kept.
                    Sno2 = 0 : Sno1 = 0 : Sno = 0 : mhqr = "" : mhqr1 = "" : marea = "" : marea1 = ""
                    For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 1
                        cursum11(Scol3) = 0 : cursum2(Scol3) = 0 : cursum1(Scol3) = 0
                    Next
                End If
                ' Reads from CsI, not idx, because insertions have moved the data row down.
                mstate1 = myform1.MSHFlexGrid1.get_TextMatrix(CsI, Mcol - 3)
                marea = myform1.MSHFlexGrid1.get_TextMatrix(CsI, Mcol - 2)
                ' An area change flushes the pending HQ and area totals, adds a separator after
                ' the first HQ, then the area heading, and resets the area and HQ sums.
                If marea <> marea1 Then
                    If Sno > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "HQtr TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum2(Scol3)), "########0.00"))
                        Next
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    If Sno1 > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "AREA TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum11(Scol3)), "########0.00"))
                        Next
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    If Sno1 > 0 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    rowpos2 = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "AREA : " & marea)
                    myform1.MSHFlexGrid1.Row = rowpos2
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellFontBold = True
                    myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                    CsI = CsI + 1
                    Sno2 = Sno2 + 1 : Sno1 = 0 : Sno = 0 : mhqr = "" : mhqr1 = ""
                    For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 1
                        cursum11(Scol3) = 0 : cursum2(Scol3) = 0
                    Next
                End If
                marea1 = myform1.MSHFlexGrid1.get_TextMatrix(CsI, Mcol - 2)
                mhqr = myform1.MSHFlexGrid1.get_TextMatrix(CsI, Mcol - 1)
                ' An HQ change flushes the previous HQ total when it had more than one party, then
                ' inserts the HQ heading and resets the HQ sums.
                If mhqr <> mhqr1 Then
                    If Sno > 1 Then
                        rowpos2 = myform1.MSHFlexGrid1.Rows
                        myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                        myform1.MSHFlexGrid1.row = rowpos2
                        myform1.MSHFlexGrid1.col = 0
                        myform1.MSHFlexGrid1.cellfontbold = True
                        myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "HQtr TOTAL")
                        For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                            myform1.MSHFlexGrid1.row = rowpos2
                            myform1.MSHFlexGrid1.col = Scol3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum2(Scol3)), "########0.00"))
                        Next
                        myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                        CsI = CsI + 1
                    End If
                    rowpos2 = myform1.MSHFlexGrid1.Rows
                    myform1.MSHFlexGrid1.Rows = rowpos2 + 1
                    myform1.MSHFlexGrid1.row = rowpos2
                    myform1.MSHFlexGrid1.col = 0
                    myform1.MSHFlexGrid1.cellfontbold = True
                    myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "HQtr : " & mhqr)
                    myform1.MSHFlexGrid1.set_RowPosition(rowpos2, CsI)
                    CsI = CsI + 1
                    Sno1 = Sno1 + 1 : Sno = 0
                    For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 1
                        cursum2(Scol3) = 0
                    Next
                End If
                mhqr1 = myform1.MSHFlexGrid1.get_TextMatrix(CsI, Mcol - 1)
                ' Each data row is added once into the grand, state, area and HQ sums.
                For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 1
                    v_IRow(Scol3) = Val(v_IRow(Scol3)) + Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3))
                    cursum1(Scol3) = Val(cursum1(Scol3)) + Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3))
                    cursum11(Scol3) = Val(cursum11(Scol3)) + Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3))
                    cursum2(Scol3) = Val(cursum2(Scol3)) + Val(myform1.MSHFlexGrid1.get_TextMatrix(CsI, Scol3))
                Next
                Sno = Sno + 1
                ' Setting idx to CsI makes the loop resume just after this data row, skipping the
                ' rows inserted above it.
                idx = CsI
            End If
        Next

        ' The last group's totals are appended at the end of the grid, since no later change
        ' triggers them inside the loop.
        If Sno > 1 Then
            rowpos2 = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = rowpos2 + 1
            myform1.MSHFlexGrid1.row = rowpos2
            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.cellfontbold = True
            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "HQtr TOTAL")
            For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                myform1.MSHFlexGrid1.row = rowpos2
                myform1.MSHFlexGrid1.col = Scol3
                myform1.MSHFlexGrid1.cellfontbold = True
                myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum2(Scol3)), "########0.00"))
            Next
        End If
        If Sno1 > 1 Then
            rowpos2 = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = rowpos2 + 1
            myform1.MSHFlexGrid1.row = rowpos2
            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.cellfontbold = True
            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "AREA TOTAL")
            For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                myform1.MSHFlexGrid1.row = rowpos2
                myform1.MSHFlexGrid1.col = Scol3
                myform1.MSHFlexGrid1.cellfontbold = True
                myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum11(Scol3)), "########0.00"))
            Next
        End If
        If Sno2 > 1 Then
            rowpos2 = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = rowpos2 + 1
            myform1.MSHFlexGrid1.row = rowpos2
            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.cellfontbold = True
            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "STATE TOTAL")
            For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                myform1.MSHFlexGrid1.row = rowpos2
                myform1.MSHFlexGrid1.col = Scol3
                myform1.MSHFlexGrid1.cellfontbold = True
                myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(cursum1(Scol3)), "########0.00"))
            Next
        End If
        ' CsI above 1 means at least one data row was placed. The grand total goes in the second
        ' of two appended rows, so a blank row separates it.
        If CsI > 1 Then
            rowpos2 = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = rowpos2 + 1
            rowpos2 = myform1.MSHFlexGrid1.Rows
            myform1.MSHFlexGrid1.Rows = rowpos2 + 1
            myform1.MSHFlexGrid1.row = rowpos2
            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
            myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, 0, "G TOTAL : ")
            For Scol3 = 1 To myform1.MSHFlexGrid1.get_Cols - 3
                myform1.MSHFlexGrid1.row = rowpos2
                myform1.MSHFlexGrid1.col = Scol3
                myform1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform1.MSHFlexGrid1.set_TextMatrix(rowpos2, Scol3, Format(Val(v_IRow(Scol3)), "########0.00"))
            Next
        End If

        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        myform1.MSHFlexGrid1.FixedRows = 1
        ' Removing four columns drops the state, area, HQ and key helper columns, leaving the
        ' months and TOTAL.
        myform1.MSHFlexGrid1.set_Cols(myform1.MSHFlexGrid1.get_Cols - 4)
        myform1.MSHFlexGrid1.Row = 1 : myform1.MSHFlexGrid1.Col = 1
        myform1.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.name.ToString, myform1.Label3.Font.size, FontStyle.Bold)
        myform1.Label3.text = "State Wise Monthly Collection Report(Multi Year)"
        myform1.text = P_NarrationP1
        myform1.Show()
        ' Logs the caption and at most the first 200 characters of the report title.
        SK_ModGlobal.WriteUserlog(myform.text, Mid(myform.Label3.text, 1, 200), "", "")
        SK_ModGlobal.pmsCloseProcess(step1)
        myform1 = Nothing
        If MthCon.State = 1 Then MthCon.Close()
        RsMon = Nothing
        GC.Collect()
    End Sub


End Class
