' Builds an expense report in the grid of the passed form, with one column per expense account and
' subtotal rows for a four-level grouping of sale type, state, salesman and month. The column
' headers come from a first query: the debit-side parties of journal and voucher entries in the
' chosen months whose credit side is a party of account type 30. The report rows come from a
' second query that merges journal and voucher sums and orders them by the nesting that groupType
' selects. A single pass over that ordered recordset adds a header row whenever a key changes,
' puts each amount under the column whose header matches its expense party, and keeps four running
' total arrays indexed by grid column. Totals are written as each group closes and again after the
' last record, followed by a grand total, and then the run is logged and the progress window is
' closed.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

#Region "MRExpenseReportSaleType_State_SalesManWise"
    ''' <summary>
    ''' mName, asSaleTypeName, asStateName and asSMName are item lists handed to Rpt_Items, and each
    ''' one fills one kind of IN clause in the queries. cdt1 and cdt2 appear only in the progress
    ''' title. groupType chooses the order of the third and fourth grouping levels.
    ''' </summary>
    Public Sub as_ExpenseReport_SaleType_State_SalesManWise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupType As Integer, ByVal asSMName As String, ByVal asSMCode As String, ByVal asStateName As String, ByVal asStateCode As String, ByVal asSaleTypeName As String, ByVal asSaleTypeCode As String, ByVal mName As String, ByVal adt As Date, ByVal Loginoperator As String)
        ' Under Resume Next a failed query or grid call does not stop the sub, so later steps run
        ' against whatever state the grid and recordset were left in.
        On Error Resume Next
        Dim u As Object
        Dim i As Object
        Dim objErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rst As New ADODB.Recordset

        Dim strCR, strSR, strSMName, strSMCode, strGroup_Selection, strGroup_OrderBy, strPayComSqlCr As String
        Dim Cnt1 As Long
        Dim Opr_amt As Double
        Dim ctr As Long
        Dim flg40 As Integer
        Dim recPos As Integer
        Dim rptSaleType, rptState, rptSmName, rptMonth As String
        Dim Saletype, State, Party As String
        Dim RowBreak As Long
        Dim RptCol As Long
        Dim mTitle, str As String
        Dim lngPos As Long
        Dim cnt As Long
        Dim RowMnth, RowSM, RowState, RowSaleType As Long
        Dim m1 As Long
        Dim tempAmount As Double
        Dim str1, strParty As String

        With myform
            ' Three rows with no columns clear the previous report, and one fixed row keeps the
            ' header in view.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(0)
            .MSHFlexGrid1.Fixedrows = 1
            .Text = "Expense Report (Sale Type/State/Salesman/Month Wise)"

            ' The bold font reuses Label3's current face and size and changes only the style.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = ("Expense Report (Sale Type/State/Salesman/Month Wise)")

            If u = 0 Then
                myform.show()
            Else
                myform.hide()
            End If

            ' The month test compares the upper-cased 'MMM yy' text of mdate with the chosen month
            ' items, so each calendar month is either wholly in or wholly out. UNION drops a party
            ' that appears in both the journal half and the voucher half, so each party gets one
            ' column.
            strCR = "SELECT distinct party.pname,party.pcode FROM (((journal INNER JOIN journaldetail AS CRParty ON journal.mno = CRParty.mno) " & _
                "INNER JOIN journaldetail AS DRParty ON journal.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) " & _
                      "INNER JOIN party ON DRParty.pcode = party.pcode WHERE CRParty.acctype='Cr' and  (((DRParty.acctype)='Dr') AND ((SMParty.accounttype)=30)) " & _
                         "and ucase(format(journal.mdate,'MMM yy')) in (" & Rpt_Marks(Rpt_Items(mName)) & ") union " & _
                             " SELECT distinct party.pname,party.pcode FROM (((voucher INNER JOIN voucherdetail AS CRParty ON voucher.mno = CRParty.mno) " & _
                              "INNER JOIN voucherdetail AS DRParty ON voucher.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) " & _
                               "INNER JOIN party ON DRParty.pcode = party.pcode WHERE  DRParty.acctype='Dr' and  (((CRParty.acctype)='Cr') AND ((SMParty.accounttype)=30)) " & _
                                  "and ucase(format(voucher.mdate,'MMM yy')) in (" & Rpt_Marks(Rpt_Items(mName)) & ")"

            cnt = 0
            rst = Nothing
            rst = New ADODB.Recordset
            ' Rpt_Items(mName) is passed twice, once for each of the two month IN lists that
            ' Rpt_Marks built into the text, in the order they appear. Open gets no connection
            ' argument, so the connection comes from what Rpt_CmdT builds on cn.
            rst.Open(Rpt_CmdT(cn, strCR, Rpt_Items(mName), Rpt_Items(mName)), , ADODB.CursorTypeEnum.adOpenStatic)
            cnt = rst.RecordCount

            ' Each array runs from 0 to cnt+1, so index i lines up with grid column i, and the
            ' total loops use only 1 to cnt, the expense columns. With 3 header parties the grid
            ' has 5 columns, UBound is 4, and the loops run m1 from 1 to 3.
            Dim SaleTypeTotal(cnt + 1) As Object
            Dim StateTotal(cnt + 1) As Object
            Dim PartyGDTotal(cnt + 1) As Object
            Dim GrandTotal(cnt + 1) As Object
            RowMnth = 0
            RowSM = 0
            RowState = 0
            RowSaleType = 0
            strSMName = ""
            strSMCode = ""
            RptCol = 0

            ' Column 0 holds the group labels, columns 1 to cnt hold the party names in recordset
            ' order, and the last column holds the row TOTAL. Rows drops to 2, so row 1 stays
            ' empty and report rows are appended from row 2 onward.
            If cnt > 0 Then
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(1 + cnt + 1)
                .MSHFlexGrid1.set_TextMatrix(0, RptCol, "SALE TYPE/STATE/SALESMAN/MONTH")
                .MSHFlexGrid1.set_ColWidth(RptCol, 3000)
                .MSHFlexGrid1.set_ColAlignment(RptCol, 1)
                While Not rst.EOF
                    RptCol = RptCol + 1
                    .MSHFlexGrid1.set_TextMatrix(0, RptCol, rst.Fields("pname").Value)
                    .MSHFlexGrid1.set_ColWidth(RptCol, 2000)
                    .MSHFlexGrid1.set_ColAlignment(RptCol, 7)
                    If strSMName = "" Then
                        strSMName = "'" & rst.Fields("pname").Value & "'"
                        strSMCode = rst.Fields("pcode").Value
                    Else
                        strSMName = strSMName & ",'" & rst.Fields("pname").Value & "'"
                        strSMCode = strSMCode & "," & rst.Fields("pcode").Value
                    End If
                    rst.MoveNext()
                End While
                RptCol = RptCol + 1
                .MSHFlexGrid1.set_TextMatrix(0, RptCol, "TOTAL")
                .MSHFlexGrid1.set_ColWidth(RptCol, 1500)
                .MSHFlexGrid1.set_ColAlignment(RptCol, 7)
            End If

            If Not IsNothing(rst) Then
                If rst.State = 1 Then rst.Close()
                rst = Nothing
            End If

            strCR = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, " & _
                        "val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, " & _
                            "sum(JournalDetailCRSide.cramount) as ExpAmount  FROM ((((((((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = " & _
                                  "JournalDetailDRSide.mno) LEFT JOIN party AS DRParty ON JournalDetailDRSide.pcode = DRParty.pcode) LEFT JOIN district ON " & _
                                   "DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno" & _
                                        " = state.stateno) INNER JOIN journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN " & _
                                               "party AS ExpenseAccountParty ON JournalDetailCRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN PartyDetail ON " & _
                                                  "DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno WHERE " & _
                                                        "(((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND " & _
                                                                "((DRParty.accounttype)=30)) and " & _
                                                                   "ucase(format(journal.mdate,'MMM yy')) in (" & mName & ") and " & _
                                                                       "saletype.saletype in (" & asSaleTypeName & ") and " & _
                                                                           " state.statename in (" & asStateName & ") and " & _
                                                                               "drparty.pname in (" & asSMName & ") " & _
                                                                                   " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), " & _
                                                                                      "val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), " & _
                                                                                        "ExpenseAccountParty.pname"

            ' Despite its alias, DRParty is joined on the credit-side detail's pcode, so it is the
            ' credited account-type-30 party, and the debited party becomes ExpenseParty, the same
            ' split used to pick the headers. Sale type comes through PartyDetail and state
            ' through district and area. A salesman with no linked sale type or state gives NULL
            ' there, which no IN list matches, so that salesman's rows are left out.
            strCR = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, " & _
                        "val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, " & _
                            "ExpenseAccountParty.pname AS ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount  " & _
                                "FROM (((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = JournalDetailDRSide.mno) INNER JOIN " & _
                                   "journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN party AS ExpenseAccountParty ON " & _
                                     "JournalDetailDRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN (((((party AS DRParty LEFT JOIN district ON " & _
                                         "DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON " & _
                                               "area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON " & _
                                                  "PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode " & _
                                                      "WHERE (((JournalDetailCRSide.acctype)='Cr') AND " & _
                                                          "((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and " & _
                                                             "ucase(format(journal.mdate,'MMM yy')) in (" & Rpt_Marks(Rpt_Items(mName)) & ") and " & _
                                                                "saletype.saletype in (" & Rpt_Marks(Rpt_Items(asSaleTypeName)) & ") and" & _
                                                                   "  state.statename in (" & Rpt_Marks(Rpt_Items(asStateName)) & ") and" & _
                                                                      " drparty.pname in (" & Rpt_Marks(Rpt_Items(asSMName)) & ") " & _
                                                                          " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), " & _
                                                                             "val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), " & _
                                                                                  "ExpenseAccountParty.pname"

            ' This is the same query over voucher and voucherdetail. It reuses the journal aliases
            ' so that both halves yield identical column names and can be unioned.
            strSR = "SELECT Saletype.Saletype, state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(voucher.mdate,'MMM yy') as MName, " & _
                        "val(format(voucher.mdate,'MM')) as MOnthNo,val(format(voucher.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS" & _
                            " ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount  FROM (((voucher LEFT JOIN voucherdetail AS JournalDetailDRSide ON" & _
                                " voucher.mno = JournalDetailDRSide.mno) INNER JOIN voucherdetail AS JournalDetailCRSide ON voucher.mno = JournalDetailCRSide.mno)" & _
                                   " LEFT JOIN (((((party AS DRParty LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON" & _
                                       " district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = " & _
                                           "PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode)" & _
                                               " LEFT JOIN party AS ExpenseAccountParty ON JournalDetailDRSide.pcode = ExpenseAccountParty.pcode WHERE " & _
                                                   "(((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND " & _
                                                       "((DRParty.accounttype)=30)) and ucase(format(voucher.mdate,'MMM yy')) in (" & Rpt_Marks(Rpt_Items(mName)) & ") and " & _
                                                          "saletype.saletype in (" & Rpt_Marks(Rpt_Items(asSaleTypeName)) & ") and" & _
                                                               "  state.statename in (" & Rpt_Marks(Rpt_Items(asStateName)) & ") and" & _
                                                                    " drparty.pname in (" & Rpt_Marks(Rpt_Items(asSMName)) & ") " & _
                                                                         " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(voucher.mdate,'MMM yy'), " & _
                                                                             "val(format(voucher.mdate,'MM')),val(format(voucher.mdate,'yyyy')), " & _
                                                                                  "ExpenseAccountParty.pname"

            ctr = 0

            ' groupType 1 nests month under salesman, and groupType 2 nests salesman under month.
            ' Party labels the third-level total row, so it reads Salesman Total or Month Total.
            ' Only 1 and 2 set the select list, order and labels. The ORDER BY follows the same
            ' nesting, which the single pass below depends on: a key that came back later would
            ' open a second header for the same group.
            If groupType = 1 Then
                strGroup_Selection = "Select saletype as FirstGroup,StateName as SecondGroup,SMName as ThirdGroup,MName as FourthGroup "
                strGroup_OrderBy = " Order by saletype,statename,smname,monthno,yearno"
                Saletype = "Sale Type"
                State = "State"
                Party = "Salesman"
            ElseIf groupType = 2 Then
                strGroup_Selection = "Select saletype as FirstGroup,StateName as SecondGroup,MName as ThirdGroup ,SMName as FourthGroup"
                strGroup_OrderBy = " Order by saletype,statename,monthno,yearno,smname"
                Saletype = "Sale Type"
                State = "State"
                Party = "Month"
            End If

            ' UNION ALL keeps a journal row and a voucher row that carry equal values, where a
            ' plain UNION would merge them and lose one amount. The outer GROUP BY then sums both
            ' sources into one amount per group and expense party. It also renames the grouping
            ' columns FirstGroup to FourthGroup, so the loop reads them the same way whichever
            ' order groupType chose.
            strPayComSqlCr = strGroup_Selection & ", smcode,monthno,yearno,ExpenseParty,sum(ExpAmount) as Amt from (" & strCR & " union all " & strSR & ") " & _
                " group by saletype,statename,smname,smcode,mname,monthno,yearno, ExpenseParty " & strGroup_OrderBy

            rst = Nothing
            rst = New ADODB.Recordset

            ' The eight lists follow the IN clauses in text order: month, sale type, state and
            ' salesman for the journal half, then the same four for the voucher half.
            rst.Open(Rpt_CmdT(cn, strPayComSqlCr, Rpt_Items(mName), Rpt_Items(asSaleTypeName), Rpt_Items(asStateName), Rpt_Items(asSMName), Rpt_Items(mName), Rpt_Items(asSaleTypeName), Rpt_Items(asStateName), Rpt_Items(asSMName)), , ADODB.CursorTypeEnum.adOpenStatic)
            ctr = rst.RecordCount

            If ctr > 0 Then
                rptSaleType = ""
                rptState = ""
                rptSmName = ""
                rptMonth = ""

                RowBreak = 0
                m1 = 0
                ' A freshly opened recordset sits on record 1, so this normally opens the progress
                ' window through pmsSetProcess. flg40 is the handle that is closed at the end.
                recPos = rst.AbsolutePosition
                lngPos = recPos
                ' The progress title carries the date range in dd/MM/yy form.
                mTitle = "Expense Report (Sale Type/State/Salesman/Month Wise)" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(lngPos) = 1 Then
                    flg40 = pmsSetProcess("Please Wait !!! Preparing Report.....", mTitle)
                Else
                    If pmsProcessStatus(flg40, "") Then Exit Sub
                End If
                str = "Gathering Information....."
                Cnt1 = 0
                Opr_amt = 0

                ' Each record is handled as a control break on the ordered rows. When a key
                ' changes at some level, the totals of that level and every level below it are
                ' written and reset, and a header row for the new key is added. The record's
                ' amount is then placed on its fourth-level row.
                Do While Not rst.EOF
                    ' A new sale type closes the open third-level, state and sale type groups,
                    ' innermost first. A total row is written only when its group had more than
                    ' one child row. A salesman with a single month row gets no Salesman Total,
                    ' because that row already shows the same sums.
                    If rptSaleType = "" Or rptSaleType <> rst.Fields("FirstGroup").Value Then
                        If RowMnth > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Party & " Total")
                            Opr_amt = 0
                            ' m1 covers only the expense columns. The row total is summed from the
                            ' formatted cells, so it matches the two-decimal figures shown.
                            For m1 = 1 To UBound(PartyGDTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(PartyGDTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            ' The last column is TOTAL, so get_Cols - 1 addresses it whatever the
                            ' number of parties.
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))
                        End If

                        If RowSM > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, State & " Total")
                            Opr_amt = 0
                            For m1 = 1 To UBound(StateTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(StateTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))

                            ' Setting Row and Col selects one cell at a time, so every cell of the
                            ' total row is styled separately.
                            For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.Col = m1
                                .MSHFlexGrid1.Row = RowBreak
                                .MSHFlexGrid1.CellFontItalic = True
                            Next
                        End If

                        If RowState > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Saletype & " Total ")
                            Opr_amt = 0
                            For m1 = 1 To UBound(SaleTypeTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(SaleTypeTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))

                            For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.Col = m1
                                .MSHFlexGrid1.Row = RowBreak
                                .MSHFlexGrid1.CellFontBold = True
                            Next
                        End If

                        ' All three arrays and counters are reset here. The state and third-level
                        ' blocks also run for this record, because their keys were just cleared,
                        ' but they find counters of 0 and so write no second copy of the totals
                        ' just written.
                        For i = 1 To UBound(PartyGDTotal) - 1
                            PartyGDTotal(i) = 0
                        Next

                        For i = 1 To UBound(StateTotal) - 1
                            StateTotal(i) = 0
                        Next

                        For i = 1 To UBound(SaleTypeTotal) - 1
                            SaleTypeTotal(i) = 0
                        Next

                        RowMnth = 0
                        RowSM = 0
                        RowState = 0
                        rptState = ""
                        rptSmName = ""
                        rptMonth = ""

                        ' Only column 0 of the sale type header row is coloured, because the Row
                        ' and Col pair selects a single cell.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        RowBreak = .MSHFlexGrid1.Rows - 1

                        .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, rst.Fields("FirstGroup").Value)
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.CellFontBold = True
                        rptSaleType = rst.Fields("FirstGroup").Value
                        RowSaleType = RowSaleType + 1
                    End If

                    ' A new state closes the third-level and state groups but leaves the sale type
                    ' totals running.
                    If rptState = "" Or rptState <> rst.Fields("SecondGroup").Value Then
                        If RowMnth > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Party & " Total")
                            Opr_amt = 0
                            For m1 = 1 To UBound(PartyGDTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(PartyGDTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))
                        End If

                        If RowSM > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, State & " Total")
                            Opr_amt = 0
                            For m1 = 1 To UBound(StateTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(StateTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))

                            For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                                .MSHFlexGrid1.Col = m1
                                .MSHFlexGrid1.Row = RowBreak
                                .MSHFlexGrid1.CellFontItalic = True
                            Next
                        End If

                        For i = 1 To UBound(PartyGDTotal) - 1
                            PartyGDTotal(i) = 0
                        Next

                        For i = 1 To UBound(StateTotal) - 1
                            StateTotal(i) = 0
                        Next

                        RowMnth = 0
                        RowSM = 0
                        rptSmName = ""
                        rptMonth = ""

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        RowBreak = .MSHFlexGrid1.Rows - 1

                        .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, rst.Fields("SecondGroup").Value)
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontItalic = True
                        .MSHFlexGrid1.CellFontBold = True
                        rptState = rst.Fields("SecondGroup").Value
                        RowState = RowState + 1
                    End If

                    ' A new third-level key closes only the third-level group, which is a salesman
                    ' in groupType 1 and a month in groupType 2.
                    If rptSmName = "" Or rptSmName <> rst.Fields("ThirdGroup").Value Then
                        If RowMnth > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            RowBreak = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Party & " Total")
                            Opr_amt = 0
                            For m1 = 1 To UBound(PartyGDTotal) - 1
                                .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(PartyGDTotal(m1)), "#######0.00"))
                                Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                            Next m1

                            .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))
                        End If

                        For i = 1 To UBound(PartyGDTotal) - 1
                            PartyGDTotal(i) = 0
                        Next

                        RowMnth = 0
                        rptMonth = ""

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        RowBreak = .MSHFlexGrid1.Rows - 1

                        .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, rst.Fields("ThirdGroup").Value)
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        rptSmName = rst.Fields("ThirdGroup").Value
                        RowSM = RowSM + 1
                    End If

                    With .MSHFlexGrid1
                        ' Records for the same fourth-level key arrive one after another, one per
                        ' expense party. They share one row and fill different columns, because
                        ' RowBreak still points at the row added for the first of them.
                        If rptMonth = "" Or rptMonth <> rst.Fields("FourthGroup").Value Then
                            .Rows = .Rows + 1
                            RowBreak = .Rows - 1
                            RowMnth = RowMnth + 1
                            Opr_amt = 0
                        End If

                        .set_TextMatrix(RowBreak, 0, rst.Fields("FourthGroup").Value)
                        rptMonth = rst.Fields("FourthGroup").Value
                        tempAmount = 0
                        strParty = ""

                        tempAmount = rst.Fields("Amt").Value
                        ' Assigning the formatted text to a Double rounds the amount to two
                        ' places. With Amt 150.456 the cell shows 150.46, and 150.46 is what the
                        ' row TOTAL adds.
                        Opr_amt = Format(tempAmount, "#######0.00")
                        strParty = rst.Fields("ExpenseParty").Value

                        ' The column is found by comparing header text with the expense party
                        ' name, and the first match wins. An amount whose party has no header
                        ' column is neither shown nor totalled. Every level's array adds the same
                        ' displayed value, so the subtotals and the grand total agree with the
                        ' cells.
                        For i = 1 To .get_Cols - 1
                            If .get_TextMatrix(0, i) = strParty Then
                                .set_TextMatrix(RowBreak, i, Format(tempAmount, "#######0.00"))
                                .set_TextMatrix(RowBreak, .get_Cols - 1, Format((Val(.get_TextMatrix(RowBreak, .get_Cols - 1)) + Val(Format(Opr_amt, "#######0.00"))), "#######0.00"))
                                SaleTypeTotal(i) = Val(SaleTypeTotal(i)) + Val(.get_TextMatrix(RowBreak, i))
                                StateTotal(i) = Val(StateTotal(i)) + Val(.get_TextMatrix(RowBreak, i))
                                PartyGDTotal(i) = Val(PartyGDTotal(i)) + Val(.get_TextMatrix(RowBreak, i))
                                GrandTotal(i) = Val(GrandTotal(i)) + Val(.get_TextMatrix(RowBreak, i))

                                Exit For
                            End If
                        Next
                    End With

                    str1 = rptSaleType & " - " & rptState & "-" & rptSmName & "-" & rptMonth
                    Cnt1 = Cnt1 + 1
                    rst.MoveNext()
                Loop

                ' After the last record the groups still open are closed in the same
                ' innermost-first order, under the same more-than-one-child rule.
                If RowMnth > 1 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    RowBreak = .MSHFlexGrid1.Rows - 1
                    .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Party & " Total")
                    Opr_amt = 0
                    For m1 = 1 To UBound(PartyGDTotal) - 1
                        .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(PartyGDTotal(m1)), "#######0.00"))
                        Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                    Next m1

                    .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))
                End If

                If RowSM > 1 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    RowBreak = .MSHFlexGrid1.Rows - 1
                    .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, State & " Total")
                    Opr_amt = 0
                    For m1 = 1 To UBound(StateTotal) - 1
                        .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(StateTotal(m1)), "#######0.00"))
                        Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                    Next m1

                    .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))

                    For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.Col = m1
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.CellFontItalic = True
                    Next
                End If

                If RowState > 1 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    RowBreak = .MSHFlexGrid1.Rows - 1
                    .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, Saletype & " Total")
                    Opr_amt = 0
                    For m1 = 1 To UBound(SaleTypeTotal) - 1
                        .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(SaleTypeTotal(m1)), "#######0.00"))
                        Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                    Next m1

                    .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))

                    For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.Col = m1
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.CellFontBold = True
                    Next
                End If

                ' GrandTotal is never reset, so it covers the whole run. It is shown only when
                ' there was more than one sale type. Three rows are added and the total goes in
                ' the middle one, leaving a blank row above and below: with 20 rows the total
                ' lands in row 21.
                If RowSaleType > 1 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                    RowBreak = .MSHFlexGrid1.Rows - 2
                    .MSHFlexGrid1.set_TextMatrix(RowBreak, 0, "G Total : ")
                    Opr_amt = 0
                    For m1 = 1 To UBound(GrandTotal) - 1
                        .MSHFlexGrid1.set_TextMatrix(RowBreak, m1, Format(Val(GrandTotal(m1)), "#######0.00"))
                        Opr_amt = Opr_amt + Val(.MSHFlexGrid1.get_TextMatrix(RowBreak, m1))
                    Next m1

                    .MSHFlexGrid1.set_TextMatrix(RowBreak, .MSHFlexGrid1.get_Cols - 1, Format(Opr_amt, "#######0.00"))
                    For m1 = 0 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.Col = m1
                        .MSHFlexGrid1.Row = RowBreak
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    Next
                End If

                ' Row 2 is the first appended report row. One fixed column keeps the labels in
                ' view while scrolling across the party columns.
                .MSHFlexGrid1.Row = 2
                .MSHFlexGrid1.Col = 1
                .MSHFlexGrid1.FixedCols = 1
            Else
                ' With no matching rows the grid shrinks to a header and one empty row in a single
                ' narrow column.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.set_Cols(1)
                .MSHFlexGrid1.set_ColWidth(0, 1000)
                .MSHFlexGrid1.Row = 1
            End If

            ' The log entry records the form title and at most the first 200 characters of Label3.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)

            pmsCloseProcess(flg40)
        End With
        cn.Close()
        rst = Nothing
        ' GC.Collect asks the runtime to reclaim the released recordset wrapper now rather than
        ' later.
        GC.Collect()

    End Sub 'MRExpenseReportSaleType/State/SalesManWise

#End Region

End Class
