' Builds a party-wise commission report by collecting filter choices through two rounds of the
' shared SK_FrmCusparty selection form and passing them to one of two report routines. It first
' opens its own connection, clears the caller's grid and captions, and settles the date range from
' the company year or a date dialog. The first round picks the invoice kinds, the commission head
' and the commission groups. Those picks shape UNION queries of names dated within the range, and
' the second round chooses among those names. The collected choices are then pushed as a new entry
' onto the caller's DispRecord stack and returned through retval11.
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class EvneVex

    ''' <summary>
    ''' Returns retval11 only when the report routine is reached; every early exit returns Nothing.
    ''' DispStack is ByVal, so the caller learns the new depth only from the returned entry, while
    ''' writes into the DispRecord array are made in place.
    ''' </summary>
    Public Function SK_SalesCoMMissionPartyWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal P_Qtype As Long = 0, Optional ByVal LetterFormat As Integer = 0)
        ' With this in force, a failing statement is skipped and the next one runs, so the grid
        ' row-count and empty-string checks below are what actually end the function.
        On Error Resume Next


        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' myform is late bound, so it must expose mshflexgrid1, label3 and a text property at run
        ' time.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim Y As Date
        Dim LiCtr As Integer = 0
        ' cdt1 and cdt2 are class-level fields, not locals, and are what every later step reads.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cd1 As String
        Dim xname As String
        Dim x1 As String
        Dim x2 As String
        Dim x9 As String
        Dim xformat As String
        Dim MaxTmp As Integer
        Dim TestPartyDisp1 As Integer
        Dim size_reportfooter As String
        'Condition for Restrict report data from cdt1 to cdt2
        If UseReportDateUniv = False Then
            Dim Retrsp As ADODB.Recordset
            Retrsp = New ADODB.Recordset

            cd1 = "SELECT yearfrom, yearto,prefix From company"
            Retrsp.Open(cd1, cn, ADODB.CursorTypeEnum.adOpenStatic)


            ' An unset Date equals midnight of the default date, so a parameter passed as Nothing
            ' counts as missing here and is replaced by the company yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(Retrsp.Fields.Item("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Retrsp.Fields.Item("yearto").Value)
                cdt1.AddDays(1)
                Y = CDate(Retrsp.Fields.Item("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Retrsp.Close()

            ' A dialog result of 5 ends the call with the connection closed and nothing returned.
            If (SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5) Then
                cn.Close()
                Exit Function
            End If
        Else
            ' In report-date mode the dialog is shown only when either date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If (SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5) Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim cdtcdt1 As String
        Dim cdtcdt2 As String
        Dim BuSpSlsIn As String
        Dim BuCodeTextQy As String
        Dim SlsInQy As String
        Dim SlsInCode As String
        Dim SpCodeCo As String
        Dim SpItFiQy As String
        Dim PartyCode1 As String
        Dim SpNaHeCo As String
        Dim SpCodeHeCo As String
        Dim query1 As String
        Dim query2 As String
        Dim input1 As String
        Dim input2 As String
        Dim input3 As String
        Dim Retrsp1 As ADODB.Recordset
        Dim HeadValue As String
        Dim PartyValue As String
        Dim spnatrcn1 As String
        Dim TrClick As Integer
        Dim mm As Integer

        ' The dates are written month-first because the queries below embed them between # signs
        ' as date literals, for example a start of 5 March 2021 becomes #03/05/2021#.
        cdtcdt1 = Format(cdt1, "MM/dd/yyyy")
        cdtcdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' These strings configure the first round of Sk_LoadCusparty and are passed positionally,
        ' so their meaning is fixed by that routine. The two pipe-prefixed lists give the
        ' invoice-kind options and the commission-head options, in that row order.
        input1 = "|SL|SALE, TRANSFEROUT"
        query1 = "SELECT TYPE"
        input2 = "3000"
        input3 = "1"
        HeadValue = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        query2 = "SELECT TYPE"
        PartyValue = "3000"
        PartyCode1 = "1"
        ' The third list offers only account groups that appear in the CoMMission table, sorted by
        ' group name.
        xname = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        x1 = "SELECT GROUP,GROUP NO"
        x2 = "3000,1000"
        x9 = "1,1"
        xformat = "Select Invoie Type SalesMan Group Wise Report"

        SK_ModCusparty.Sk_LoadCusparty(input1, 1, query1, input2, input3, 1, cn, 0, "", "", HeadValue, 1, SlsInQy, PartyValue, PartyCode1, 2, cn, xname, 0, x1, x2, x9, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, xformat, "", "", False)
        ' When the form comes back rejected, nothing in this branch runs and control drops to the
        ' final close, returning Nothing.
        If SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
        Else

            ' Rows 1 and 2 of the first grid hold the sale and transfer-out ticks. Ticking both or
            ' neither gives 3, and a single tick picks 1 or 2, for example 1 and 0 gives TrClick
            ' 1.
            If (SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                TrClick = 3    ' Tr and Cash Click
            Else
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    TrClick = 1  ' Tr Click
                Else
                    If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        TrClick = 2    ' Cash Click
                    End If
                End If
            End If


            ' The head is the text of the first ticked row, so row 1 wins if both are ticked. If
            ' neither is ticked, SpNaHeCo stays empty and none of the head branches below assign
            ' the name queries.
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                SpNaHeCo = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 2)
            Else
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    SpNaHeCo = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 2)
                End If
            End If
            ' A grid with only its header row means there are no groups to choose, so the function
            ' stops.
            LiCtr = 0
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Ticked group numbers from column 3 are joined unquoted, for example rows holding 4
            ' and 7 give "4,7". When nothing is ticked, the second loop takes every row, so an
            ' empty choice means all groups.
            For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mm, 1) = 1 Then
                    If spnatrcn1 = "" Then
                        spnatrcn1 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mm, 3)
                    Else
                        spnatrcn1 = spnatrcn1 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mm, 3)
                    End If
                    TestPartyDisp1 = TestPartyDisp1 + 1
                    LiCtr = LiCtr + 1
                End If
            Next
            If LiCtr = 0 Then
                For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If spnatrcn1 = "" Then
                        spnatrcn1 = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mm, 3)
                    Else
                        spnatrcn1 = spnatrcn1 & "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(mm, 3)
                    End If
                    TestPartyDisp1 = TestPartyDisp1 + 1
                Next
            End If
            Dim TestPartyDisp As Integer
            Retrsp1 = New ADODB.Recordset
            ' Only the first parameter row is read. If the table is empty, the field read fails
            ' and is skipped, leaving TestPartyDisp at 0 and selecting the header-level queries
            ' below.
            cd1 = "SELECT parameter.* FROM parameter"
            Retrsp1 = Nothing
            Retrsp1 = New ADODB.Recordset
            Retrsp1.Open(cd1, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Retrsp1.RecordCount > 0 Then
                Retrsp1.MoveFirst()
            End If
            TestPartyDisp = Retrsp1.Fields.Item("salespersonshow").Value
            ' A salespersonshow value of 2 takes the salesman from each detail line (SaleDETAIL or
            ' TransferoutDETAIL) rather than from the invoice header. This only changes the
            ' SALESMAN COMMISSION queries; the other two heads build the same text in both
            ' branches.
            If TestPartyDisp = 2 Then
                If SpNaHeCo = "SALESMAN COMMISSION" Then
                    ' Each head yields three queries, all aliasing the name column as Name so they
                    ' can be UNIONed and sorted together. cd1 lists names on sales whose party
                    ' code evaluates to zero, input1 lists names on sales in the range, and
                    ' HeadValue lists names on transfer-outs in the range.
                    cd1 = "Select Distinct Party.Pname As Name From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                    input1 = "Select Distinct Party.Pname As Name From (SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO  Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                    HeadValue = "Select Distinct Party.Pname As Name From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                Else
                    If SpNaHeCo = "REFBY COMMISSION" Then
                        cd1 = "Select Distinct Doctor.Pname As Name From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                        input1 = "Select Distinct Doctor.Pname As Name From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                        HeadValue = "Select Distinct Doctor.Pname As Name From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                    Else
                        If SpNaHeCo = "PARTY COMMISSION" Then
                            cd1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                            input1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                            HeadValue = "Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                        End If
                    End If
                End If
            Else
                If SpNaHeCo = "SALESMAN COMMISSION" Then
                    cd1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    input1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                    HeadValue = "Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                Else
                    If SpNaHeCo = "REFBY COMMISSION" Then
                        cd1 = "Select Distinct Doctor.Pname As Name From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                        input1 = "Select Distinct Doctor.Pname As Name From Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                        HeadValue = "Select Distinct Doctor.Pname As Name From Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                    Else
                        If SpNaHeCo = "PARTY COMMISSION" Then
                            cd1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                            input1 = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
                            HeadValue = "Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"


                        End If
                    End If
                End If
            End If

            ' These three mirror the head queries but always list party names, whatever head was
            ' chosen. They feed the form's second list.
            BuCodeTextQy = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
            xname = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
            SpCodeCo = "Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cdtcdt1 & "# And #" & cdtcdt2 & "#"
            ' The invoice-kind choice decides which parts are UNIONed, for example TrClick 2 joins
            ' cd1 with HeadValue only. UNION drops duplicates, so a name found on both sales and
            ' transfer-outs appears once. Any other TrClick leaves both combined queries empty.
            If TrClick = 1 Then
                BuSpSlsIn = cd1 & " UNION " & input1 & " Order By Name"
                SpItFiQy = BuCodeTextQy & " UNION " & xname & " Order By Name"
            Else
                If TrClick = 2 Then
                    BuSpSlsIn = cd1 & " UNION " & HeadValue & " Order By Name"
                    SpItFiQy = BuCodeTextQy & " UNION " & SpCodeCo & " Order By Name"
                Else
                    If TrClick = 3 Then
                        BuSpSlsIn = cd1 & " union " & input1 & " UNION " & HeadValue & " Order By Name"
                        SpItFiQy = BuCodeTextQy & " union " & xname & " UNION " & SpCodeCo & " Order By Name"
                    End If
                End If
            End If

            xformat = "Select Party Wise Report"
            ' The second round shows the head-based names first and the party names second. It
            ' reuses the first round's configuration strings with the heading "TDS DEDUCTION %".
            SK_ModCusparty.Sk_LoadCusparty(BuSpSlsIn, 0, query1, input2, input3, 1, cn, 0, "TDS DEDUCTION %", "", SpItFiQy, 0, SlsInQy, PartyValue, PartyCode1, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, xformat, "", "", False)
            ' The connection is closed before every early exit from here on.
            If SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
                cn.Close()
                Exit Function
            Else
                LiCtr = 0
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If
                ' Chosen names from column 2 are each wrapped in single quotes and comma-joined,
                ' for example 'A','B'. When nothing is ticked, every row is taken instead.
                For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 1) = 1 Then
                        If SlsInCode = "" Then
                            SlsInCode = "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2) & "'"
                        Else
                            SlsInCode = SlsInCode & "," & "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2) & "'"
                        End If
                        TestPartyDisp1 = TestPartyDisp1 + 1
                        LiCtr = LiCtr + 1
                    End If
                Next
                If LiCtr = 0 Then
                    For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SlsInCode = "" Then
                            SlsInCode = "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2) & "'"
                        Else
                            SlsInCode = SlsInCode & "," & "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mm, 2) & "'"
                        End If
                        TestPartyDisp1 = TestPartyDisp1 + 1
                    Next
                End If
                LiCtr = 0
                If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    cn.Close()
                    Exit Function
                End If
                ' The second grid is gathered the same way into SpCodeHeCo, and a grid holding
                ' only its header row also stops the function.
                For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 1) = 1 Then
                        If SpCodeHeCo = "" Then
                            SpCodeHeCo = "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 2) & "'"
                        Else
                            SpCodeHeCo = SpCodeHeCo & "," & "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 2) & "'"
                        End If
                        TestPartyDisp1 = TestPartyDisp1 + 1
                        LiCtr = LiCtr + 1
                    End If
                Next
                If LiCtr = 0 Then
                    For mm = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If SpCodeHeCo = "" Then
                            SpCodeHeCo = "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 2) & "'"
                        Else
                            SpCodeHeCo = SpCodeHeCo & "," & "'" & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mm, 2) & "'"
                        End If
                        TestPartyDisp1 = TestPartyDisp1 + 1
                    Next
                End If
                ' Even with the fallback to all rows, the list can be empty when the names
                ' themselves are blank, and the report is not run then.
                If SlsInCode = "" Then
                    cn.Close()
                    Exit Function
                End If
                ' Val reads the leading number of the text box and yields 0 for non-numeric text,
                ' for example "12abc" gives 12.
                MaxTmp = Val(SK_ModCusparty.SK_FrmCusparty.Text1.Text)
                size_reportfooter = NK_CHECK_LEVEL_DIALOG(constring)
                ' The form is closed only after all of its grids and Text1 have been read.
                SK_ModCusparty.SK_FrmCusparty.Close()
                ' SALESMAN COMMISSION goes to the SK_-prefixed report routine and every other head
                ' goes to the NK_-prefixed one. Both receive identical arguments and get identical
                ' stack entries.
                If SpNaHeCo = "SALESMAN COMMISSION" Then
                    DispStack = DispStack + 1
                    ' Slot 0 holds the entry's tag text and slots 1 to 15 repeat the arguments
                    ' handed to the report routine, in the same order. The new DispStack index
                    ' must lie within the caller's array bounds.
                    DispRecord(DispStack, 0) = "COMMISSION REPORT PRODUCT WISE" & "|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = cdtcdt1
                    DispRecord(DispStack, 4) = cdtcdt2
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)

                    DispRecord(DispStack, 7) = CStr(TrClick)
                    DispRecord(DispStack, 8) = SpNaHeCo
                    DispRecord(DispStack, 9) = SlsInCode
                    DispRecord(DispStack, 10) = SpCodeHeCo
                    DispRecord(DispStack, 11) = CStr(MaxTmp)
                    DispRecord(DispStack, 12) = CStr(P_Qtype)
                    DispRecord(DispStack, 13) = size_reportfooter
                    DispRecord(DispStack, 14) = CStr(TestPartyDisp)
                    DispRecord(DispStack, 15) = spnatrcn1
                    Call SK_SalesCoMMissionPartyWise_Original12102020(myform, constring, cdtcdt1, cdtcdt2, cdt1, cdt2, TrClick, SpNaHeCo, SlsInCode, SpCodeHeCo, MaxTmp, P_Qtype, size_reportfooter, TestPartyDisp, spnatrcn1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                Else
                    ' This entry is filled exactly like the salesman one, so a change to the slot
                    ' layout has to be made in both places.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = "COMMISSION REPORT PRODUCT WISE" & "|PMS|" & 5
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = cdtcdt1
                    DispRecord(DispStack, 4) = cdtcdt2
                    DispRecord(DispStack, 5) = CStr(cdt1)
                    DispRecord(DispStack, 6) = CStr(cdt2)

                    DispRecord(DispStack, 7) = CStr(TrClick)
                    DispRecord(DispStack, 8) = SpNaHeCo
                    DispRecord(DispStack, 9) = SlsInCode
                    DispRecord(DispStack, 10) = SpCodeHeCo
                    DispRecord(DispStack, 11) = CStr(MaxTmp)
                    DispRecord(DispStack, 12) = CStr(P_Qtype)
                    DispRecord(DispStack, 13) = size_reportfooter
                    DispRecord(DispStack, 14) = CStr(TestPartyDisp)
                    DispRecord(DispStack, 15) = spnatrcn1
                    Call NK_SalesCoMMissionPartyWise_Original12102020(myform, constring, cdtcdt1, cdtcdt2, cdt1, cdt2, TrClick, SpNaHeCo, SlsInCode, SpCodeHeCo, MaxTmp, P_Qtype, size_reportfooter, TestPartyDisp, spnatrcn1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                End If
                ' retval11 is shared state outside this method, cleared and refilled on each
                ' successful call with the pairs ("1", DispStack) and ("2", DispRecord).
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                Return retval11
            End If
        End If
        ' This point is reached only when the first-round form was rejected, and the function
        ' returns Nothing.
        cn.Close()
        Exit Function

    End Function

End Class
