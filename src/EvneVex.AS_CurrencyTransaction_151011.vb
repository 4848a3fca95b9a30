' Builds a currency transaction report in a form's MSHFlexGrid. Each collection record becomes one
' row showing the invoice, the count of each note value received and refunded, and the amounts
' those counts make. AS_CurrencyTransaction_151011 first passes the party code text to
' PartyCodeList, which turns it into positional parameter values and a matching list of "?"
' markers. It then unions one SELECT per requested invoice type, binds the value list once for
' each unioned SELECT, and walks the ADO recordset in sort order. Running counters at type, party
' and grand level are added to on every row and written out as total rows when the next record's
' type or party differs. The form's caption and Label3 are set at the end and a user log entry is
' written.
Partial Public Class EvneVex


    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 and sets myform.Label3 and myform.Text, so myform must expose
    ''' those members. InvType is a colon-separated list of SALE, TOUT, PACK, TIN and PUR, pcode is
    ''' the party code text read by PartyCodeList, and cdt1 and cdt2 bound the invoice date range,
    ''' both ends inclusive.
    ''' </summary>
    Private Sub AS_CurrencyTransaction_151011(ByVal myform As Object, ByVal constring As String, ByVal InvType As String, ByVal pcode As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' From here on, a runtime error moves execution to the next statement. A failed query, or
        ' a detail string with too few fields, leaves cells empty or counters unchanged instead of
        ' stopping the report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim newConnection As New ADODB.Connection
        ' The connection is shared by the parameter lookup and the main command. It is closed at
        ' the end of the sub, but only when the sub runs through to the end.
        newConnection.Open(constring)

        Dim rw As Integer
        Dim i As Integer

        Dim tmpRs As New ADODB.Recordset
        Dim tmpRs2 As New ADODB.Recordset
        Dim tmpCnt As Integer

        Dim DPrint As Boolean
        Dim CPrint As Boolean
        Dim SqlInv_SALE, SqlInv_TOUT, SqlInv_PACK, SqlInv_TIN, SqlInv_PUR, tmpSql, SqlWhere, RptTitle, ssGroupLine, ss As String
        Dim tmpArr() As Object
        Dim txtsp, txttinp, txttoutp, txtpacp, txtpackp As String
        Dim tRtl, tRtl1, tRtl2, tRtl3, tRtl4, tRtl5 As Double
        Dim WCnt, C500Cnt, C100Cnt, C50Cnt, C20Cnt, C10Cnt, C5Cnt, C2Cnt, C1Cnt As Long
        Dim TWCnt, TC500Cnt, TC100Cnt, TC50Cnt, TC20Cnt, TC10Cnt, TC5Cnt, TC2Cnt, TC1Cnt As Long
        Dim GWCnt, GC500Cnt, GC100Cnt, GC50Cnt, GC20Cnt, GC10Cnt, GC5Cnt, GC2Cnt, GC1Cnt As Long
        Dim RWCnt, RC500Cnt, RC100Cnt, RC50Cnt, RC20Cnt, RC10Cnt, RC5Cnt, RC2Cnt, RC1Cnt As Long
        Dim RTWCnt, RTC500Cnt, RTC100Cnt, RTC50Cnt, RTC20Cnt, RTC10Cnt, RTC5Cnt, RTC2Cnt, RTC1Cnt As Long
        Dim RGWCnt, RGC500Cnt, RGC100Cnt, RGC50Cnt, RGC20Cnt, RGC10Cnt, RGC5Cnt, RGC2Cnt, RGC1Cnt As Long
        Dim GrandCnt As Long
        Dim tmpIterCnt As Long
        Dim RecAmtT, RecAmtP, RecAmtG, RefAmtT, RefAmtP, RefAmtG, BalAmtT, BalAmtP, BalAmtG As Double
        Dim lastName, tmpName As String
        Dim TypeCnt, PartyCnt, TypeRecCnt, PartyRecCnt As Long
        Dim tSTR, tmpTitle As String
        Dim tmpTotRec, tmpRecNo As Long
        Dim tmpNum As Double
        Dim InvTypeArr(), tmpDetArr(), tmpRefArr() As String
        Dim tmpIdx As Integer
        Dim tmpCtr As Long
        Dim tmpCandTypeName, tmpCandName As String
        Dim tmpNum1 As Double
        Dim pcodeValues As New System.Collections.Generic.List(Of Object)
        Dim pcodeList As String
        Dim tmpPartCnt As Integer
        Dim tmpCmd As ADODB.Command
        Dim tmpPart As Integer

        ' Must run before the SELECT texts are built, because pcodeList (for example "?,?") is
        ' pasted into every IN clause and pcodeValues supplies the matching values.
        pcodeList = PartyCodeList(pcode, pcodeValues)
        tmpPartCnt = 0

        With myform
            With .MSHFlexGrid1
                ' The grid has 28 columns. Setting Rows to 0 and then to 1 drops every earlier row
                ' and leaves a single header row.
                .set_Cols(28)
                .Rows = 0
                .Rows = .Rows + 1
                .FixedCols = 0

                ' Columns 0 to 4 hold the invoice number, date, party name, address and city. All
                ' of them use alignment 1, which is left-centre in the flex grid.
                .set_TextMatrix(0, 0, "INVNO")
                .set_ColWidth(0, 1500)
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)
                .set_TextMatrix(0, 1, "INV DATE")
                .set_ColWidth(1, 1100)
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)

                .set_TextMatrix(0, 2, "PARTY NAME")
                .set_ColWidth(2, 3000)
                .set_ColAlignment(2, 1)
                .set_ColAlignmentFixed(2, 1)
                .set_TextMatrix(0, 3, "ADDRESS")
                .set_ColWidth(3, 2000)
                .set_ColAlignment(3, 1)
                .set_ColAlignmentFixed(3, 1)
                .set_TextMatrix(0, 4, "CITY")
                .set_ColWidth(4, 1500)
                .set_ColAlignment(4, 1)
                .set_ColAlignmentFixed(4, 1)
                ' Columns 5 and 6 hold the invoice gross and the collected amount. Alignment 7
                ' right-aligns these numeric columns.
                .set_TextMatrix(0, 5, "GROSS")
                .set_ColWidth(5, 1400)
                .set_ColAlignment(5, 7)
                .set_ColAlignmentFixed(5, 7)
                .set_TextMatrix(0, 6, "COLL AMT")
                .set_ColWidth(6, 1400)
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)
                ' Columns 7 to 15 hold the received count for each note value, from 1000 down to
                ' 1. Only the header text, width and cell alignment are set, not the fixed-row
                ' alignment.
                .set_TextMatrix(0, 7, "1000")
                .set_ColWidth(7, 1000)
                .set_ColAlignment(7, 7)

                .set_TextMatrix(0, 8, "500")
                .set_ColWidth(8, 900)
                .set_ColAlignment(8, 7)

                .set_TextMatrix(0, 9, "100")
                .set_ColWidth(9, 800)
                .set_ColAlignment(9, 7)

                .set_TextMatrix(0, 10, "50")
                .set_ColWidth(10, 700)
                .set_ColAlignment(10, 7)

                .set_TextMatrix(0, 11, "20")
                .set_ColWidth(11, 700)
                .set_ColAlignment(11, 7)

                .set_TextMatrix(0, 12, "10")
                .set_ColWidth(12, 700)
                .set_ColAlignment(12, 7)

                .set_TextMatrix(0, 13, "5")
                .set_ColWidth(13, 600)
                .set_ColAlignment(13, 7)

                .set_TextMatrix(0, 14, "2")
                .set_ColWidth(14, 600)
                .set_ColAlignment(14, 7)

                .set_TextMatrix(0, 15, "1")
                .set_ColWidth(15, 600)
                .set_ColAlignment(15, 7)

                ' Column 16 is the received amount, worked out from the nine counts to its left.
                .set_TextMatrix(0, 16, "TOT REC")
                .set_ColWidth(16, 1300)
                .set_ColAlignment(16, 7)
                .set_ColAlignmentFixed(16, 7)

                ' Columns 17 to 25 repeat the same note values for refunded counts, in the same
                ' order as the received counts.
                .set_TextMatrix(0, 17, "1000")
                .set_ColWidth(17, 1000)
                .set_ColAlignment(17, 7)

                .set_TextMatrix(0, 18, "500")
                .set_ColWidth(18, 900)
                .set_ColAlignment(18, 7)

                .set_TextMatrix(0, 19, "100")
                .set_ColWidth(19, 800)
                .set_ColAlignment(19, 7)

                .set_TextMatrix(0, 20, "50")
                .set_ColWidth(20, 700)
                .set_ColAlignment(20, 7)

                .set_TextMatrix(0, 21, "20")
                .set_ColWidth(21, 700)
                .set_ColAlignment(21, 7)

                .set_TextMatrix(0, 22, "10")
                .set_ColWidth(22, 700)
                .set_ColAlignment(22, 7)

                .set_TextMatrix(0, 23, "5")
                .set_ColWidth(23, 600)
                .set_ColAlignment(23, 7)

                .set_TextMatrix(0, 24, "2")
                .set_ColWidth(24, 600)
                .set_ColAlignment(24, 7)

                .set_TextMatrix(0, 25, "1")
                .set_ColWidth(25, 600)
                .set_ColAlignment(25, 7)


                ' Column 26 is the refunded amount and column 27 the balance, which is the
                ' received amount minus the refunded amount.
                .set_TextMatrix(0, 26, "TOT REFUND")
                .set_ColWidth(26, 1500)
                .set_ColAlignment(26, 7)
                .set_ColAlignmentFixed(26, 7)

                .set_TextMatrix(0, 27, "BALANCE")
                .set_ColWidth(27, 1500)
                .set_ColAlignment(27, 7)
                .set_ColAlignmentFixed(27, 7)

                ' When rows are grouped by party or type, an empty row is left under the header.
                ' The first group header therefore lands on row 2, which is the row selected at
                ' the end.
                If DPrint = True Or CPrint = True Then
                    .Rows = .Rows + 1
                End If


                SqlInv_SALE = ""
                ssGroupLine = ""
                SqlInv_PACK = ""
                SqlInv_TIN = ""
                SqlInv_PUR = ""
                SqlWhere = ""
                tmpSql = ""
                txtsp = ""
                txttinp = ""
                txttoutp = ""
                txtpacp = ""

                ' PACK numbers always get this fixed literal prefix. The other four types take
                ' theirs from the parameter table.
                txtpackp = "'PACK-'+"

                ' Reads the prefix words for sale, transfer-in, transfer-out and purchase, each
                ' with a hyphen appended by the query.
                tmpSql = "Select salereportword+'-' as sP,tinreportword+'-' as tinP,toutreportword+'-' as toutP,purchasereportword+'-' as pP from parameter"
                tmpRs2 = Nothing

                tmpRs2 = New ADODB.Recordset
                tmpRs2.Open(tmpSql, newConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' Only the first row of the parameter table is used. Each word is wrapped in
                ' quotes with a trailing "+" so it can be pasted into a SELECT list as a string
                ' literal joined to the invoice number. For example, a sale word INV and invno 123
                ' give TextInvNo "INV-123". With no row, the prefixes stay empty and TextInvNo is
                ' just the number.
                If tmpRs2.RecordCount > 0 Then
                    txtsp = "'" & tmpRs2.Fields("sp").Value & "'+"
                    txttinp = "'" & tmpRs2.Fields("tinp").Value & "'+"
                    txttoutp = "'" & tmpRs2.Fields("toutp").Value & "'+"
                    txtpacp = "'" & tmpRs2.Fields("pp").Value & "'+"
                End If

                ' The lookup recordset is closed and released before the same variable is reused.
                If Not IsNothing(tmpRs2) Then
                    If tmpRs2.State = 1 Then tmpRs2.Close()
                    tmpRs2 = Nothing
                End If

                ' The WHERE clause tests sale columns, so collection detail rows with no matching
                ' sale drop out despite the RIGHT JOIN, because their Null invdate fails BETWEEN.
                ' The dates are formatted MM/dd/yyyy inside # delimiters, the date literal form of
                ' Access SQL, so the result does not depend on the machine's locale.
                SqlInv_SALE = "SELECT " & txtsp & "sale.invno as TextInvNo, sale.invno, sale.invdate, party.pname, sale.address1, sale.address2, party.city, " & _
                " party.state, sale.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                " RsCollectionDetail.detailrefund,rscollectiondetail.invtype " & _
                "FROM (sale RIGHT JOIN RsCollectionDetail ON sale.invno = RsCollectionDetail.Invno) " & _
                "LEFT JOIN party ON sale.pcode = party.pcode " & _
                "where RsCollectionDetail.invtype='SALE' and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and sale.pcode in (" & pcodeList & ")"
                ' Every per-type SELECT returns the same thirteen columns in the same order, which
                ' lets UNION line them up by position. The invtype column drives the type grouping
                ' later.
                SqlInv_TOUT = "SELECT " & txttoutp & "transferout.invno as TextInvNo, transferout.invno, transferout.invdate, party.pname, transferout.address1, transferout.address2, party.city, " & _
                 " party.state, transferout.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                 " RsCollectionDetail.detailrefund,rscollectiondetail.invtype " & _
                 "FROM (transferout RIGHT JOIN RsCollectionDetail ON transferout.invno = RsCollectionDetail.Invno) " & _
                 "LEFT JOIN party ON transferout.pcode = party.pcode " & _
                 "where RsCollectionDetail.invtype='TOUT' and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferout.pcode in (" & pcodeList & ")"

                ' PACK takes its address from the PACK row itself, as SALE and TOUT do.
                SqlInv_PACK = "SELECT " & txtpackp & "PACK.invno as TextInvNo, PACK.invno, PACK.invdate, party.pname, pack.address1, pack.address2, party.city, " & _
                    " party.state, PACK.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                    " RsCollectionDetail.detailrefund,rscollectiondetail.invtype " & _
                    "FROM (PACK RIGHT JOIN RsCollectionDetail ON PACK.invno = RsCollectionDetail.Invno) " & _
                    "LEFT JOIN party ON PACK.pcode = party.pcode " & _
                    "where RsCollectionDetail.invtype='PACK' and PACK.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and PACK.pcode in (" & pcodeList & ")"

                ' Transfer-in rows use sno and sdate, aliased to invno and invdate so they match
                ' the other SELECTs. The address comes from the party table.
                SqlInv_TIN = "SELECT " & txttinp & "transferin.sno as TextInvNo, transferin.sno as invno, transferin.sdate as invdate, party.pname, party.address1, party.address2, party.city, " & _
                " party.state, transferin.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                " RsCollectionDetail.detailrefund,rscollectiondetail.invtype " & _
                "FROM (transferin RIGHT JOIN RsCollectionDetail ON transferin.sno = RsCollectionDetail.INVNO) " & _
                "LEFT JOIN party ON transferin.pcode = party.pcode " & _
                "where RsCollectionDetail.invtype='TIN' and transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & pcodeList & ")"

                ' Purchases get the prefix read from purchasereportword (txtpacp) and are filtered
                ' on sdate like transfer-ins.
                SqlInv_PUR = "SELECT " & txtpacp & "purchase.sno as TextInvNo, purchase.sno as invno, purchase.sdate as invdate, party.pname, party.address1, party.address2, party.city, " & _
                   " party.state, purchase.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                   " RsCollectionDetail.detailrefund,rscollectiondetail.invtype " & _
                   "FROM (purchase RIGHT JOIN RsCollectionDetail ON purchase.sno = RsCollectionDetail.invno) " & _
                   "LEFT JOIN party ON purchase.pcode = party.pcode " & _
                   "where RsCollectionDetail.invtype='PUR' and purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & pcodeList & ")"

                ' For example, "SALE:PUR" gives two entries. An empty InvType gives one empty
                ' entry, which matches none of the five types.
                InvTypeArr = Split(InvType, ":")

                ' The order of entries in InvType sets the UNION order. Unknown entries are
                ' ignored. A repeated entry appends its SELECT again and still counts in
                ' tmpPartCnt, so the number of parameters stays in step with the number of "?"
                ' markers.
                For tmpIdx = LBound(InvTypeArr) To UBound(InvTypeArr) Step 1
                    If InvTypeArr(tmpIdx) = "SALE" Then
                        tmpPartCnt = tmpPartCnt + 1
                        If SqlWhere = "" Then
                            SqlWhere = SqlInv_SALE
                        Else
                            SqlWhere = SqlWhere & " union " & SqlInv_SALE
                        End If
                    End If
                    If InvTypeArr(tmpIdx) = "TOUT" Then
                        tmpPartCnt = tmpPartCnt + 1
                        If SqlWhere = "" Then
                            SqlWhere = SqlInv_TOUT
                        Else
                            SqlWhere = SqlWhere & " union " & SqlInv_TOUT
                        End If
                    End If
                    If InvTypeArr(tmpIdx) = "PACK" Then
                        tmpPartCnt = tmpPartCnt + 1
                        If SqlWhere = "" Then
                            SqlWhere = SqlInv_PACK
                        Else
                            SqlWhere = SqlWhere & " union " & SqlInv_PACK
                        End If
                    End If
                    If InvTypeArr(tmpIdx) = "TIN" Then
                        tmpPartCnt = tmpPartCnt + 1
                        If SqlWhere = "" Then
                            SqlWhere = SqlInv_TIN
                        Else
                            SqlWhere = SqlWhere & " union " & SqlInv_TIN
                        End If
                    End If
                    If InvTypeArr(tmpIdx) = "PUR" Then
                        tmpPartCnt = tmpPartCnt + 1
                        If SqlWhere = "" Then
                            SqlWhere = SqlInv_PUR
                        Else
                            SqlWhere = SqlWhere & " union " & SqlInv_PUR
                        End If
                    End If
                Next

                ' The ORDER BY matches the grouping mode. Group breaks are found by comparing
                ' neighbouring rows, so equal party names or types must be adjacent, and
                ' invdate,invno orders the rows inside each group.
                If DPrint = True And CPrint = False Then
                    ss = "select * from (" & SqlWhere & ") order by pname,invdate,invno"
                ElseIf DPrint = False And CPrint = True Then
                    ss = "select * from (" & SqlWhere & ") order by invtype,invdate,invno"
                ElseIf DPrint = True And CPrint = True Then
                    ss = "select * from (" & SqlWhere & ") order by invtype,pname,invdate,invno"
                Else
                    ss = "select * from (" & SqlWhere & ") order by invdate,invno"
                End If

                ' Every running total at every level starts from zero. The counters without a
                ' prefix are type level, the T ones party level and the G ones grand level, and
                ' the R-prefixed sets mirror them for refunds.
                tRtl = 0
                tRtl1 = 0
                tRtl2 = 0
                tRtl3 = 0
                tRtl4 = 0
                tRtl5 = 0

                WCnt = 0
                TWCnt = 0
                GWCnt = 0
                C500Cnt = 0
                TC500Cnt = 0
                GC500Cnt = 0
                C100Cnt = 0
                TC100Cnt = 0
                GC100Cnt = 0
                C50Cnt = 0
                TC50Cnt = 0
                GC50Cnt = 0
                C20Cnt = 0
                TC20Cnt = 0
                GC20Cnt = 0
                C10Cnt = 0
                TC10Cnt = 0
                GC10Cnt = 0
                C5Cnt = 0
                TC5Cnt = 0
                GC5Cnt = 0
                C2Cnt = 0
                TC2Cnt = 0
                GC2Cnt = 0
                C1Cnt = 0
                TC1Cnt = 0
                GC1Cnt = 0

                RWCnt = 0
                RTWCnt = 0
                RGWCnt = 0
                RC500Cnt = 0
                RTC500Cnt = 0
                RGC500Cnt = 0
                RC100Cnt = 0
                RTC100Cnt = 0
                RGC100Cnt = 0
                RC50Cnt = 0
                RTC50Cnt = 0
                RGC50Cnt = 0
                RC20Cnt = 0
                RTC20Cnt = 0
                RGC20Cnt = 0
                RC10Cnt = 0
                RTC10Cnt = 0
                RGC10Cnt = 0
                RC5Cnt = 0
                RTC5Cnt = 0
                RGC5Cnt = 0
                RC2Cnt = 0
                RTC2Cnt = 0
                RGC2Cnt = 0
                RC1Cnt = 0
                RTC1Cnt = 0
                RGC1Cnt = 0

                RecAmtT = 0
                RecAmtP = 0
                RecAmtG = 0
                RefAmtT = 0
                RefAmtP = 0
                RefAmtG = 0
                BalAmtT = 0
                BalAmtP = 0
                BalAmtG = 0

                lastName = ""
                tmpName = ""
                TypeCnt = 0
                PartyCnt = 0
                TypeRecCnt = 0
                PartyRecCnt = 0

                tmpRs = Nothing

                ' The query uses positional "?" markers, so parameters are bound in the order they
                ' are appended, and their names are left empty.
                tmpCmd = New ADODB.Command
                tmpCmd.ActiveConnection = newConnection
                tmpCmd.CommandText = ss
                ' Each unioned SELECT has its own IN list, so the whole value list is appended
                ' once per SELECT. For example, with InvType "SALE:PUR" and values A01 and 5, the
                ' parameters are A01, 5, A01, 5.
                For tmpPart = 1 To tmpPartCnt
                    For Each pv As Object In pcodeValues
                        If TypeOf pv Is String Then
                            ' Strings are bound as variable-length wide text, sized to their
                            ' length. Math.Max keeps the size at least 1 for an empty string.
                            tmpCmd.Parameters.Append(tmpCmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, CStr(pv).Length), pv))
                        Else
                            ' Numbers parsed by PartyCodeList are bound as doubles. Size 0 is
                            ' passed because the type has a fixed length.
                            tmpCmd.Parameters.Append(tmpCmd.CreateParameter("", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, pv))
                        End If
                    Next
                Next

                tmpRs = New ADODB.Recordset
                ' A static cursor gives a real RecordCount and AbsolutePosition, which the record
                ' count and progress logic below rely on.
                tmpRs.Open(tmpCmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                tmpIterCnt = 0
                tmpIterCnt = tmpRs.RecordCount
                ' The title reflects the grouping mode. Column 0 is widened in type-wise and
                ' ungrouped mode.
                RptTitle = "Currency Transaction Report"
                If DPrint = True And CPrint = False Then
                    RptTitle = "Currency Transaction Report (Party Wise)"
                ElseIf DPrint = False And CPrint = True Then
                    RptTitle = "Currency Transaction Report (Type Wise)"
                    myform.MSHFlexGrid1.set_ColWidth(0, 2200)
                ElseIf DPrint = True And CPrint = True Then
                    RptTitle = "Currency Transaction Report (Type/Party Wise)"
                Else
                    myform.MSHFlexGrid1.set_ColWidth(0, 2200)
                End If

                tmpTotRec = tmpIterCnt + 1
                tmpRecNo = 1
                If Val(tmpArr) > 0 Then
                    tmpRs.Close()
                End If

                tmpCtr = 0
                ' With no rows, the loop is skipped and only the header, plus the spacer row when
                ' grouping, remains.
                If tmpIterCnt > 0 Then
                    Do While Not tmpRs.EOF
                        ' AbsolutePosition is 1 on the first record, which opens the progress
                        ' display. Later records poll it through pmsProcessStatus.
                        i = tmpRs.AbsolutePosition
                        tmpRecNo = i
                        tmpTitle = "Currency Transaction Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(tmpRecNo) = 1 Then
                            tmpCnt = pmsSetProcess("Please Wait !!! Preparing Report.....", tmpTitle)
                        Else
                            ' If the poll returns True, the sub exits immediately. The grand
                            ' total, title label, user log, pmsCloseProcess and connection close
                            ' are then all skipped.
                            If pmsProcessStatus(tmpCnt, "") = True Then Exit Sub
                        End If
                        tSTR = "Gathering Information....."

                        tmpCtr = tmpCtr + 1

                        ' Type-wise mode starts a new group when invtype changes. It writes a
                        ' yellow, bold header row with the type name and clears the type-level
                        ' counters and amounts.
                        If CPrint = True And DPrint = False Then
                            If lastName = "" Or lastName <> tmpRs.Fields("invtype").Value Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, tmpRs.Fields("invtype").Value)
                                lastName = tmpRs.Fields("invtype").Value
                                TypeCnt = TypeCnt + 1
                                WCnt = 0
                                C500Cnt = 0
                                C100Cnt = 0
                                C50Cnt = 0
                                C20Cnt = 0
                                C10Cnt = 0
                                C5Cnt = 0
                                C2Cnt = 0
                                C1Cnt = 0

                                RWCnt = 0
                                RC500Cnt = 0
                                RC100Cnt = 0
                                RC50Cnt = 0
                                RC20Cnt = 0
                                RC10Cnt = 0
                                RC5Cnt = 0
                                RC2Cnt = 0
                                RC1Cnt = 0

                                RecAmtT = 0
                                TypeRecCnt = 0
                                RefAmtT = 0
                                BalAmtT = 0
                                tRtl = 0
                                RecAmtT = 0

                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                        End If
                        ' Party-wise mode does the same when pname changes and clears the
                        ' party-level (T-prefixed) counters and amounts.
                        If CPrint = False And DPrint = True Then
                            If tmpName = "" Or tmpName <> tmpRs.Fields("pname").Value Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, tmpRs.Fields("pname").Value)
                                tmpName = tmpRs.Fields("pname").Value
                                PartyCnt = PartyCnt + 1
                                TWCnt = 0
                                TC500Cnt = 0
                                TC100Cnt = 0
                                TC50Cnt = 0
                                TC20Cnt = 0
                                TC10Cnt = 0
                                TC5Cnt = 0
                                TC2Cnt = 0
                                TC1Cnt = 0

                                RTWCnt = 0
                                RTC500Cnt = 0
                                RTC100Cnt = 0
                                RTC50Cnt = 0
                                RTC20Cnt = 0
                                RTC10Cnt = 0
                                RTC5Cnt = 0
                                RTC2Cnt = 0
                                RTC1Cnt = 0

                                RecAmtP = 0
                                PartyRecCnt = 0
                                RefAmtP = 0
                                BalAmtP = 0
                                tRtl1 = 0
                                RecAmtP = 0

                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                        End If
                        ' Combined mode checks the type first, so a type header always comes
                        ' before the party header beneath it.
                        If CPrint = True And DPrint = True Then
                            If lastName = "" Or lastName <> tmpRs.Fields("invtype").Value Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, tmpRs.Fields("invtype").Value)
                                lastName = tmpRs.Fields("invtype").Value
                                TypeCnt = TypeCnt + 1
                                WCnt = 0
                                C500Cnt = 0
                                C100Cnt = 0
                                C50Cnt = 0
                                C20Cnt = 0
                                C10Cnt = 0
                                C5Cnt = 0
                                C2Cnt = 0
                                C1Cnt = 0

                                RWCnt = 0
                                RC500Cnt = 0
                                RC100Cnt = 0
                                RC50Cnt = 0
                                RC20Cnt = 0
                                RC10Cnt = 0
                                RC5Cnt = 0
                                RC2Cnt = 0
                                RC1Cnt = 0

                                RecAmtT = 0
                                TypeRecCnt = 0
                                RefAmtT = 0
                                BalAmtT = 0
                                tRtl = 0
                                RecAmtT = 0

                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                            ' The party check here looks only at the name. A party that carries on
                            ' across a type change therefore gets no new party header. Party
                            ' headers in this mode are bold but not yellow.
                            If tmpName = "" Or tmpName <> tmpRs.Fields("pname").Value Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, tmpRs.Fields("pname").Value)
                                tmpName = tmpRs.Fields("pname").Value
                                PartyCnt = PartyCnt + 1
                                TWCnt = 0
                                TC500Cnt = 0
                                TC100Cnt = 0
                                TC50Cnt = 0
                                TC20Cnt = 0
                                TC10Cnt = 0
                                TC5Cnt = 0
                                TC2Cnt = 0
                                TC1Cnt = 0

                                RTWCnt = 0
                                RTC500Cnt = 0
                                RTC100Cnt = 0
                                RTC50Cnt = 0
                                RTC20Cnt = 0
                                RTC10Cnt = 0
                                RTC5Cnt = 0
                                RTC2Cnt = 0
                                RTC1Cnt = 0

                                RecAmtP = 0
                                PartyRecCnt = 0
                                RefAmtP = 0
                                BalAmtP = 0
                                tRtl1 = 0
                                RecAmtP = 0

                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                            End If
                        End If
                        ' One detail row is added for each record.
                        .Rows = .Rows + 1

                        ' Column 0 shows the prefixed number built in the SELECT, not the raw
                        ' invno.
                        .set_TextMatrix(.Rows - 1, 0, tmpRs.Fields("TextInvNo").Value)
                        .set_TextMatrix(.Rows - 1, 1, Format(tmpRs.Fields("invdate").Value, "dd/MM/yy"))

                        .set_TextMatrix(.Rows - 1, 2, tmpRs.Fields("pname").Value)
                        ' Joins address1 and address2, adding a comma after each non-empty part.
                        ' For example, "MG Road" and "" give "MG Road,". A Null field turns into
                        ' an empty string through ToString, so it is left out too.
                        .set_TextMatrix(.Rows - 1, 3, IIf((IsDBNull(tmpRs.Fields("address1").Value.ToString) Or (tmpRs.Fields("address1").Value.ToString = "")), "", tmpRs.Fields("address1").Value.ToString & ",") & IIf((IsDBNull(tmpRs.Fields("address2").Value.ToString) Or (tmpRs.Fields("address2").Value.ToString = "")), "", tmpRs.Fields("address2").Value.ToString & ","))
                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(tmpRs.Fields("city").Value), "", tmpRs.Fields("city").Value))

                        ' Gross is added at three levels: tRtl for the type, tRtl1 for the party
                        ' and tRtl2 for the grand total. The collected amount uses tRtl3, tRtl4
                        ' and tRtl5 the same way.
                        .set_TextMatrix(.Rows - 1, 5, Format(tmpRs.Fields("gross").Value, "#0.00"))
                        tRtl = tRtl + tmpRs.Fields("gross").Value
                        tRtl1 = tRtl1 + tmpRs.Fields("gross").Value
                        tRtl2 = tRtl2 + tmpRs.Fields("gross").Value

                        .set_TextMatrix(.Rows - 1, 6, Format(tmpRs.Fields("camount").Value, "#0.00"))
                        tRtl3 = tRtl3 + tmpRs.Fields("camount").Value
                        tRtl4 = tRtl4 + tmpRs.Fields("camount").Value
                        tRtl5 = tRtl5 + tmpRs.Fields("camount").Value

                        ' The detail field holds nine space-separated counts, for the note values
                        ' 1000 down to 1. A Null detail becomes "" and splits into one empty
                        ' element. Indexes 1 to 8 then raise errors, which are skipped, so those
                        ' cells stay empty and the counters unchanged.
                        tmpDetArr = Split(Trim(IIf(IsDBNull(tmpRs.Fields("detail").Value), "", tmpRs.Fields("detail").Value)), " ")

                        .set_TextMatrix(.Rows - 1, 7, tmpDetArr(0))
                        ' Val turns each count text into a number, with non-numeric text giving 0.
                        ' Each count is added at type, party and grand level.
                        WCnt = WCnt + Val(tmpDetArr(0))
                        TWCnt = TWCnt + Val(tmpDetArr(0))
                        GWCnt = GWCnt + Val(tmpDetArr(0))

                        ' The split is on single spaces. Two spaces in a row make an empty element
                        ' and shift every later count one column to the right.
                        .set_TextMatrix(.Rows - 1, 8, tmpDetArr(1))
                        C500Cnt = C500Cnt + Val(tmpDetArr(1))
                        TC500Cnt = TC500Cnt + Val(tmpDetArr(1))
                        GC500Cnt = GC500Cnt + Val(tmpDetArr(1))

                        .set_TextMatrix(.Rows - 1, 9, tmpDetArr(2))
                        C100Cnt = C100Cnt + Val(tmpDetArr(2))
                        TC100Cnt = TC100Cnt + Val(tmpDetArr(2))
                        GC100Cnt = GC100Cnt + Val(tmpDetArr(2))

                        .set_TextMatrix(.Rows - 1, 10, tmpDetArr(3))
                        C50Cnt = C50Cnt + Val(tmpDetArr(3))
                        TC50Cnt = TC50Cnt + Val(tmpDetArr(3))
                        GC50Cnt = GC50Cnt + Val(tmpDetArr(3))

                        .set_TextMatrix(.Rows - 1, 11, tmpDetArr(4))
                        C20Cnt = C20Cnt + Val(tmpDetArr(4))
                        TC20Cnt = TC20Cnt + Val(tmpDetArr(4))
                        GC20Cnt = GC20Cnt + Val(tmpDetArr(4))

                        .set_TextMatrix(.Rows - 1, 12, tmpDetArr(5))
                        C10Cnt = C10Cnt + Val(tmpDetArr(5))
                        TC10Cnt = TC10Cnt + Val(tmpDetArr(5))
                        GC10Cnt = GC10Cnt + Val(tmpDetArr(5))

                        .set_TextMatrix(.Rows - 1, 13, tmpDetArr(6))
                        C5Cnt = C5Cnt + Val(tmpDetArr(6))
                        TC5Cnt = TC5Cnt + Val(tmpDetArr(6))
                        GC5Cnt = GC5Cnt + Val(tmpDetArr(6))

                        .set_TextMatrix(.Rows - 1, 14, tmpDetArr(7))
                        C2Cnt = C2Cnt + Val(tmpDetArr(7))
                        TC2Cnt = TC2Cnt + Val(tmpDetArr(7))
                        GC2Cnt = GC2Cnt + Val(tmpDetArr(7))

                        .set_TextMatrix(.Rows - 1, 15, tmpDetArr(8))
                        C1Cnt = C1Cnt + Val(tmpDetArr(8))
                        TC1Cnt = TC1Cnt + Val(tmpDetArr(8))
                        GC1Cnt = GC1Cnt + Val(tmpDetArr(8))

                        tmpNum = 0
                        ' For example, detail "2 1 3 0 0 5 0 0 4" gives 2000 + 500 + 300 + 50 + 4
                        ' = 2854. If any index is out of range, the whole expression fails and
                        ' tmpNum stays at the 0 set just above.
                        tmpNum = (Val(tmpDetArr(0)) * 1000) + (Val(tmpDetArr(1)) * 500) + (Val(tmpDetArr(2)) * 100) + (Val(tmpDetArr(3)) * 50) + (Val(tmpDetArr(4)) * 20) + (Val(tmpDetArr(5)) * 10) + (Val(tmpDetArr(6)) * 5) + (Val(tmpDetArr(7)) * 2) + (Val(tmpDetArr(8)) * 1)

                        .set_TextMatrix(.Rows - 1, 16, Format(tmpNum, "#0.00"))
                        RecAmtT = RecAmtT + tmpNum
                        RecAmtP = RecAmtP + tmpNum
                        RecAmtG = RecAmtG + tmpNum

                        ' A Null or empty refund field leaves columns 17 to 26 empty and adds
                        ' nothing to the refund counters or amounts.
                        If Not IsDBNull(tmpRs.Fields("detailrefund").Value) Then
                            If tmpRs.Fields("detailrefund").Value = "" Then
                                ' Jumps to the end of this If block, past all refund handling.
                                GoTo SKIP
                            End If
                            ' The refund field is parsed exactly like the detail field: nine
                            ' counts in the same order of note values.
                            tmpRefArr = Split(Trim(tmpRs.Fields("detailrefund").Value), " ")

                            .set_TextMatrix(.Rows - 1, 17, tmpRefArr(0))
                            RWCnt = RWCnt + Val(tmpRefArr(0))
                            RTWCnt = RTWCnt + Val(tmpRefArr(0))
                            RGWCnt = RGWCnt + Val(tmpRefArr(0))

                            .set_TextMatrix(.Rows - 1, 18, tmpRefArr(1))
                            RC500Cnt = RC500Cnt + Val(tmpRefArr(1))
                            RTC500Cnt = RTC500Cnt + Val(tmpRefArr(1))
                            RGC500Cnt = RGC500Cnt + Val(tmpRefArr(1))

                            .set_TextMatrix(.Rows - 1, 19, tmpRefArr(2))
                            RC100Cnt = RC100Cnt + Val(tmpRefArr(2))
                            RTC100Cnt = RTC100Cnt + Val(tmpRefArr(2))
                            RGC100Cnt = RGC100Cnt + Val(tmpRefArr(2))

                            .set_TextMatrix(.Rows - 1, 20, tmpRefArr(3))
                            RC50Cnt = RC50Cnt + Val(tmpRefArr(3))
                            RTC50Cnt = RTC50Cnt + Val(tmpRefArr(3))
                            RGC50Cnt = RGC50Cnt + Val(tmpRefArr(3))

                            .set_TextMatrix(.Rows - 1, 21, tmpRefArr(4))
                            RC20Cnt = RC20Cnt + Val(tmpRefArr(4))
                            RTC20Cnt = RTC20Cnt + Val(tmpRefArr(4))
                            RGC20Cnt = RGC20Cnt + Val(tmpRefArr(4))

                            .set_TextMatrix(.Rows - 1, 22, tmpRefArr(5))
                            RC10Cnt = RC10Cnt + Val(tmpRefArr(5))
                            RTC10Cnt = RTC10Cnt + Val(tmpRefArr(5))
                            RGC10Cnt = RGC10Cnt + Val(tmpRefArr(5))

                            .set_TextMatrix(.Rows - 1, 23, tmpRefArr(6))
                            RC5Cnt = RC5Cnt + Val(tmpRefArr(6))
                            RTC5Cnt = RTC5Cnt + Val(tmpRefArr(6))
                            RGC5Cnt = RGC5Cnt + Val(tmpRefArr(6))

                            .set_TextMatrix(.Rows - 1, 24, tmpRefArr(7))
                            RC2Cnt = RC2Cnt + Val(tmpRefArr(7))
                            RTC2Cnt = RTC2Cnt + Val(tmpRefArr(7))
                            RGC2Cnt = RGC2Cnt + Val(tmpRefArr(7))

                            .set_TextMatrix(.Rows - 1, 25, tmpRefArr(8))
                            RC1Cnt = RC1Cnt + Val(tmpRefArr(8))
                            RTC1Cnt = RTC1Cnt + Val(tmpRefArr(8))
                            RGC1Cnt = RGC1Cnt + Val(tmpRefArr(8))

                            tmpNum1 = 0
                            ' For example, refund "0 1 0 0 0 0 0 0 0" gives 500.
                            tmpNum1 = (Val(tmpRefArr(0)) * 1000) + (Val(tmpRefArr(1)) * 500) + (Val(tmpRefArr(2)) * 100) + (Val(tmpRefArr(3)) * 50) + (Val(tmpRefArr(4)) * 20) + (Val(tmpRefArr(5)) * 10) + (Val(tmpRefArr(6)) * 5) + (Val(tmpRefArr(7)) * 2) + (Val(tmpRefArr(8)) * 1)

                            .set_TextMatrix(.Rows - 1, 26, Format(tmpNum1, "#0.00"))
                            RefAmtT = RefAmtT + tmpNum1
                            RefAmtP = RefAmtP + tmpNum1
                            RefAmtG = RefAmtG + tmpNum1
SKIP:
                        End If
                        ' The balance reads back the refunded amount from column 26. When no
                        ' refund was written, the cell is empty and Val gives 0, so the balance
                        ' equals the received amount. With the examples above, 2854 - 500 = 2354.
                        .set_TextMatrix(.Rows - 1, 27, Format(tmpNum - Val(.get_TextMatrix(.Rows - 1, 26)), "#0.00"))
                        BalAmtT = BalAmtT + (tmpNum - Val(.get_TextMatrix(.Rows - 1, 26)))
                        BalAmtP = BalAmtP + (tmpNum - Val(.get_TextMatrix(.Rows - 1, 26)))
                        BalAmtG = BalAmtG + (tmpNum - Val(.get_TextMatrix(.Rows - 1, 26)))

                        ' These counts decide whether a group gets a total row, which needs more
                        ' than one record.
                        TypeRecCnt = TypeRecCnt + 1
                        PartyRecCnt = PartyRecCnt + 1
                        ' After moving on, the next record's party and type are read for the
                        ' group-break checks. At EOF both are "", so every open group closes after
                        ' the last record.
                        tmpRs.MoveNext()

                        tmpCandTypeName = ""
                        tmpCandName = ""

                        If tmpRs.EOF = True Then
                            tmpCandName = ""
                            tmpCandTypeName = ""
                        Else
                            tmpCandName = tmpRs.Fields("pname").Value
                            tmpCandTypeName = tmpRs.Fields("invtype").Value
                        End If

                        rw = 0

                        ' A type-wise total row is written only if the type had more than one
                        ' record. A type with a single record shows just its header and detail
                        ' row.
                        If CPrint = True And DPrint = False Then    '*****type wise
                            If lastName <> tmpCandTypeName Then
                                If TypeRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Type Total: " & TypeRecCnt)

                                    .set_TextMatrix(.Rows - 1, 5, Format(tRtl, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(tRtl3, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, CStr(WCnt))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(C500Cnt))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(C100Cnt))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(C50Cnt))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(C20Cnt))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(C10Cnt))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(C5Cnt))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(C2Cnt))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(C1Cnt))
                                    .set_TextMatrix(.Rows - 1, 16, Format(RecAmtT, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 17, CStr(RWCnt))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(RC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(RC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(RC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(RC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(RC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(RC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(RC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(RC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 26, Format(RefAmtT, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 27, Format(BalAmtT, "#0.00"))
                                    .Row = .Rows - 1
                                    For rw = 0 To .get_Cols - 1
                                        .Col = rw
                                        .CellFontBold = True
                                    Next
                                    rw = 0
                                End If
                            End If
                        ElseIf CPrint = False And DPrint = True Then    '********Party wise
                            ' The party-wise total follows the same rule, using the party-level
                            ' counters.
                            If tmpName <> tmpCandName Then
                                If PartyRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Party Total: " & PartyRecCnt)

                                    .set_TextMatrix(.Rows - 1, 5, Format(tRtl1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(tRtl4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, CStr(TWCnt))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(TC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(TC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(TC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(TC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(TC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(TC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(TC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(TC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 16, Format(RecAmtP, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 17, CStr(RTWCnt))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(RTC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(RTC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(RTC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(RTC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(RTC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(RTC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(RTC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(RTC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 26, Format(RefAmtP, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 27, Format(BalAmtP, "#0.00"))
                                    .Row = .Rows - 1
                                    For rw = 0 To .get_Cols - 1
                                        .Col = rw
                                        .CellFontBold = True
                                    Next
                                    rw = 0
                                End If
                            End If
                        ElseIf CPrint = True And DPrint = True Then
                            ' In combined mode the party total is written first, in italics, and
                            ' the type total after it.
                            If tmpName <> tmpCandName Then  '******tmpCandName refers party
                                If PartyRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Party Total: " & PartyRecCnt)

                                    .set_TextMatrix(.Rows - 1, 5, Format(tRtl1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(tRtl4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, CStr(TWCnt))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(TC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(TC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(TC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(TC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(TC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(TC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(TC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(TC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 16, Format(RecAmtP, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 17, CStr(RTWCnt))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(RTC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(RTC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(RTC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(RTC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(RTC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(RTC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(RTC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(RTC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 26, Format(RefAmtP, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 27, Format(BalAmtP, "#0.00"))
                                    .Row = .Rows - 1
                                    For rw = 0 To .get_Cols - 1
                                        .Col = rw
                                        .CellFontItalic = True
                                    Next
                                    rw = 0
                                End If
                            End If
                            ' In combined mode the type total depends on PartyCnt, the number of
                            ' party headers since the last type total, rather than on the record
                            ' count. After writing it, this branch clears PartyRecCnt, TypeRecCnt
                            ' and PartyCnt.
                            If lastName <> tmpCandTypeName Then
                                If PartyCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Type Total : " & TypeRecCnt)
                                    .set_TextMatrix(.Rows - 1, 5, Format(tRtl, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 6, Format(tRtl3, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, CStr(WCnt))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(C500Cnt))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(C100Cnt))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(C50Cnt))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(C20Cnt))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(C10Cnt))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(C5Cnt))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(C2Cnt))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(C1Cnt))
                                    .set_TextMatrix(.Rows - 1, 16, Format(RecAmtT, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 17, CStr(RWCnt))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(RC500Cnt))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(RC100Cnt))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(RC50Cnt))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(RC20Cnt))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(RC10Cnt))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(RC5Cnt))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(RC2Cnt))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(RC1Cnt))
                                    .set_TextMatrix(.Rows - 1, 26, Format(RefAmtT, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 27, Format(BalAmtT, "#0.00"))
                                    .Row = .Rows - 1
                                    For rw = 0 To .get_Cols - 1
                                        .Col = rw
                                        .CellFontBold = True
                                    Next
                                    rw = 0
                                    PartyRecCnt = 0
                                    TypeRecCnt = 0
                                    PartyCnt = 0
                                End If
                            End If
                        End If
                        If Val(tmpArr) > 0 Then
                            tmpRs.Close()
                        End If
                    Loop
                End If

                ' The grand total label counts groups in grouped modes and records in ungrouped
                ' mode.
                GrandCnt = 0
                If DPrint = True And CPrint = False Then
                    GrandCnt = PartyCnt
                ElseIf DPrint = False And CPrint = True Then
                    GrandCnt = TypeCnt
                ElseIf DPrint = True And CPrint = True Then
                    GrandCnt = TypeCnt
                Else
                    GrandCnt = tmpIterCnt
                End If

                ' The grand total needs a count above 1. Three rows are added and the total goes
                ' in the middle one, leaving a blank row on each side. For example, 10 rows become
                ' 13 and the total sits at index 11.
                If GrandCnt > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "G Total : " & GrandCnt)
                    .set_TextMatrix(.Rows - 2, 5, Format(tRtl2, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 6, Format(tRtl5, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 7, CStr(GWCnt))
                    .set_TextMatrix(.Rows - 2, 8, CStr(GC500Cnt))
                    .set_TextMatrix(.Rows - 2, 9, CStr(GC100Cnt))
                    .set_TextMatrix(.Rows - 2, 10, CStr(GC50Cnt))
                    .set_TextMatrix(.Rows - 2, 11, CStr(GC20Cnt))
                    .set_TextMatrix(.Rows - 2, 12, CStr(GC10Cnt))
                    .set_TextMatrix(.Rows - 2, 13, CStr(GC5Cnt))
                    .set_TextMatrix(.Rows - 2, 14, CStr(GC2Cnt))
                    .set_TextMatrix(.Rows - 2, 15, CStr(GC1Cnt))
                    .set_TextMatrix(.Rows - 2, 16, Format(RecAmtG, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 17, CStr(RGWCnt))
                    .set_TextMatrix(.Rows - 2, 18, CStr(RGC500Cnt))
                    .set_TextMatrix(.Rows - 2, 19, CStr(RGC100Cnt))
                    .set_TextMatrix(.Rows - 2, 20, CStr(RGC50Cnt))
                    .set_TextMatrix(.Rows - 2, 21, CStr(RGC20Cnt))
                    .set_TextMatrix(.Rows - 2, 22, CStr(RGC10Cnt))
                    .set_TextMatrix(.Rows - 2, 23, CStr(RGC5Cnt))
                    .set_TextMatrix(.Rows - 2, 24, CStr(RGC2Cnt))
                    .set_TextMatrix(.Rows - 2, 25, CStr(RGC1Cnt))
                    .set_TextMatrix(.Rows - 2, 26, Format(RefAmtG, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 27, Format(BalAmtG, "#0.00"))
                    .Row = .Rows - 2
                    For rw = 0 To .get_Cols - 1
                        ' The grand total row is bold and yellow in every column except 1 to 5.
                        If rw < 1 Or rw > 5 Then
                            .Col = rw
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                        End If
                    Next
                End If

                ' Row 0 is fixed so the header stays visible while scrolling.
                .FixedRows = 1
                .FixedCols = 0
                .Col = 0
                If DPrint = True Or CPrint = True Then
                    ' Party-wise modes hide the party, address, city and gross columns by giving
                    ' them zero width. Their cells still hold data.
                    If DPrint = True Then
                        .set_ColWidth(2, 0)
                        .set_ColWidth(3, 0)
                        .set_ColWidth(4, 0)
                        .set_ColWidth(5, 0)
                    End If
                    ' In grouped mode row 1 is the spacer row, so selection starts at row 2 when
                    ' it exists.
                    If .Rows > 2 Then
                        .Row = 2
                    Else
                        .Row = 1
                    End If
                Else
                    .Row = 1
                End If
            End With

            ' Replaces Label3's font with a bold copy of the same name and size.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = RptTitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "Currency Transaction Report"

            ' Logs the caption set just above and at most the first 200 characters of the label
            ' text.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' Closes the progress display opened on the first record, using the handle kept in
            ' tmpCnt.
            pmsCloseProcess(tmpCnt)
        End With

        newConnection.Close()
        tmpRs = Nothing
        tmpRs2 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Parses a comma- or whitespace-separated code list into values and returns one "?" per value.
    ''' For example, 'A''B', 12, X1 adds "A'B", 12.0 and "X1" and returns "?,?,?".
    ''' </summary>
    Private Function PartyCodeList(ByVal codes As String, ByVal values As System.Collections.Generic.List(Of Object)) As String
        Dim marks As New System.Text.StringBuilder
        Dim pos As Integer = 0
        Dim item As String
        Dim q As Char
        Dim num As Double
        Dim stopAt As Integer
        ' A Nothing input is treated like an empty string and yields "NULL".
        If codes Is Nothing Then codes = ""
        Do While pos < codes.Length
            ' Commas and whitespace between items are skipped, so leading spaces and empty items
            ' add nothing.
            If codes(pos) = ","c OrElse Char.IsWhiteSpace(codes(pos)) Then
                pos += 1
                Continue Do
            End If
            ' An item in single or double quotes runs to the matching closing quote. If the
            ' closing quote is missing, it runs to the end of the text.
            If codes(pos) = "'"c OrElse codes(pos) = """"c Then
                q = codes(pos)
                item = ""
                pos += 1
                Do While pos < codes.Length
                    If codes(pos) = q Then
                        ' A doubled quote inside the item stands for one literal quote character.
                        If pos + 1 < codes.Length AndAlso codes(pos + 1) = q Then
                            item &= q
                            pos += 2
                        Else
                            pos += 1
                            Exit Do
                        End If
                    Else
                        item &= codes(pos)
                        pos += 1
                    End If
                Loop
                ' A quoted item is always added as a string, so '12' stays the text "12" rather
                ' than a number.
                values.Add(item)
            Else
                ' An unquoted item runs to the next comma and is trimmed. Inner spaces are kept,
                ' so "AB CD" stays one item.
                stopAt = codes.IndexOf(","c, pos)
                If stopAt < 0 Then stopAt = codes.Length
                item = codes.Substring(pos, stopAt - pos).Trim()
                pos = stopAt
                ' Parsing with the invariant culture reads "1.5" the same way on every machine.
                ' NumberStyles.Float allows a sign, a decimal point and an exponent, but not a
                ' thousands separator.
                If Double.TryParse(item, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) Then
                    values.Add(num)
                Else
                    values.Add(item)
                End If
            End If
            ' One marker is appended per value added, so the count of markers always equals the
            ' count of values this call adds.
            If marks.Length > 0 Then marks.Append(",")
            marks.Append("?")
        Loop
        ' With no items, "NULL" is returned so the IN clause still parses. IN (NULL) matches no
        ' row, and no parameters are bound.
        If marks.Length = 0 Then Return "NULL"
        Return marks.ToString()
    End Function

End Class
