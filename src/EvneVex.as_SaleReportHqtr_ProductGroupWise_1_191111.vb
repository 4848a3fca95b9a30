' Builds the head-office, party and product-group sale report into the form's grid from the
' selection that the Main methods collect. One query sums sale or transfer-out detail amounts and
' discounts per party, district, group and batch, and the rows are then folded into one grid row
' per party. Each selected group gets an amount column and two discount columns, and three total
' columns close each row. A grand-total row is added when more than one party is listed, and the
' run is written to the user log.
Imports ADODB
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are the month-first date strings placed inside the # literals, while cdt1
    ''' and cdt2 are only shown in the caption. hqtrCode and PartyCode are comma lists, GroupName is
    ''' a "|PMS|" list, and tblfrom picks sale (1), transfer-out (2) or both (any other value).
    ''' </summary>
    Public Sub as_SaleReportHqtr_ProductGroupWise_1_191111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal hqtrCode As String, ByVal PartyCode As String, ByVal GroupName As String, ByVal tblfrom As Integer, ByVal loginoperator As String)
        ' A failing statement is skipped and the next one runs, so a bad field value leaves that
        ' cell or total unchanged rather than stopping the report.
        On Error Resume Next
        Dim pmsErrorlog As New clsPmsErrorLog
        Dim cnloc As Connection
        cnloc = New Connection
        cnloc.Open(constring)
        Dim nRec As Long
        Dim iCount As Integer, status As Integer 'iCount is counter and status used in set process
        Dim Text As String, Passmsg As String
        Dim partyCount As Long, lastPcode As Long, rowNo As Long
        Dim totpartyAmt As Double, lastCountDis1 As Double, lastcountdis2 As Double, totcountGrtotal As Double, totcountGrtotalDis1 As Double, totcountGrtotalDis2 As Double
        Dim strBatch As String, tsql As String, tsql1 As String, strPrdGrp As String
        Dim tRs As ADODB.Recordset
        tRs = New ADODB.Recordset
        With myform
            .Label3.Font = New Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Sale HQtr Party Group Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = " || SALE-HQ-PY Group Wise (Special Report) ||"
            .Show() : Dim iCol1 As Long, iCol As Integer
            Dim colGrpPara() As Object
            iCol1 = 0 : Dim arrGrp() As String = Split(GroupName, "|PMS|")
            iCol1 = (UBound(arrGrp) * 3)
            ReDim colGrpPara(iCol1)
            With .MSHFlexGrid1
                .Cols = 2 + (UBound(arrGrp) + 1) * 3 + 3
                ' colGrpPara is resized to Cols + 1 slots, so it is indexed by grid column and
                ' holds the running column totals for the grand-total row.
                .Rows = 0 : ReDim colGrpPara(.Cols)
                .Rows = .Rows + 1
                ' Row 0 is the header. The group-name cells in it are later matched against each
                ' record's groupname to find that record's columns.
                .TextMatrix(.Rows - 1, 0) = "PARTY NAME" : .ColWidth(0) = 2500 : .ColAlignment(0) = 1 : .ColAlignmentFixed(0) = 1
                .TextMatrix(.Rows - 1, 1) = "HQtr" : .ColWidth(1) = 2000 : .ColAlignment(1) = 1 : .ColAlignmentFixed(1) = 1

                iCol = 2
                ' Each group takes three columns: amount, DISC1 and DISC2. With groups A and B,
                ' Cols is 2 + 6 + 3 = 11, so A uses 2 to 4, B uses 5 to 7, and the totals use 8 to
                ' 10.
                For iGrp As Integer = LBound(arrGrp) To UBound(arrGrp)
                    .TextMatrix(.Rows - 1, iCol) = arrGrp(iGrp) : .ColWidth(iCol) = 1300 : .ColAlignment(iCol) = 7 : .ColAlignmentFixed(iCol) = 7
                    .TextMatrix(.Rows - 1, iCol + 1) = "DISC1 AMT" : .ColWidth(iCol + 1) = 1500 : .ColAlignment(iCol + 1) = 7 : .ColAlignmentFixed(iCol + 1) = 7
                    .TextMatrix(.Rows - 1, iCol + 2) = "DISC2 AMT" : .ColWidth(iCol + 2) = 1500 : .ColAlignment(iCol + 2) = 7 : .ColAlignmentFixed(iCol + 2) = 7
                    iCol = iCol + 3
                Next
                .TextMatrix(.Rows - 1, .Cols - 3) = "SALE AMT" : .ColWidth(.Cols - 3) = 1500 : .ColAlignment(.Cols - 3) = 7 : .ColAlignmentFixed(.Cols - 3) = 7
                .TextMatrix(.Rows - 1, .Cols - 2) = "TOT DISC1" : .ColWidth(.Cols - 2) = 1500 : .ColAlignment(.Cols - 2) = 7 : .ColAlignmentFixed(.Cols - 2) = 7
                .TextMatrix(.Rows - 1, .Cols - 1) = "TOT DISC2" : .ColWidth(.Cols - 1) = 1500 : .ColAlignment(.Cols - 1) = 7 : .ColAlignmentFixed(.Cols - 1) = 7
                ' This adds an empty row 1, so the first party lands on row 2.
                .Rows = .Rows + 1
                ' Quotes are doubled and the separator is turned into "','". For example,
                ' "A|PMS|B's" becomes 'A','B''s' for the IN list.
                strPrdGrp = "'" & Replace(Replace(GroupName, "'", "''"), "|PMS|", "','") & "'"
                ' PartyCode and hqtrCode go straight into IN lists. The Main method stops before
                ' calling here when either list is empty.
                tsql = "SELECT party.pname, party.pcode, iif(IsNull(district.districtname),'BLANK',district.districtname) as districtname, district.districtno, " & _
                " product.groupname, saledetail.batchtoprint, SUM(saledetail.quantity * saledetail.rate) AS tAmt," & _
                "sum(saledetail.discount) as disAmt, sum(saledetail.discount1Amt) as discount1Amt,sum(saledetail.discount2Amt) as discount2Amt,sum(saledetail.discount3Amt) as discount3Amt,sum(saledetail.discount4Amt) as discount4Amt" & _
                " FROM ((product INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON product.pno1 = saledetail.pno1) LEFT OUTER JOIN (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict) ON sale.pcode = party.pcode) " & _
                " WHERE (sale.invdate BETWEEN #" & p_Dt1 & "# AND #" & p_Dt2 & "#) " & _
                " and sale.pcode in (" & PartyCode & ")" & " and party.partydistrict in (" & hqtrCode & ") " & " and product.[groupname] in (" & strPrdGrp & ")" & _
                " GROUP BY party.pname, party.pcode, district.districtname, district.districtno, product.groupname, saledetail.batchtoprint"
                ' A transfer line with an empty batchtoprint gets its discount percent with "+0"
                ' appended, so 10 gives "10+0". It then has the same rate+margin shape as sale
                ' batches.
                tsql1 = "SELECT party.pname, party.pcode, iif(IsNull(district.districtname),'BLANK',district.districtname) as districtname, district.districtno, " & _
                    " product.groupname, iif(transferoutdetail.batchtoprint='',trim(str(transferoutdetail.discountper))+'+0',transferoutdetail.batchtoprint) as batchtoprint, " & _
                " SUM(transferoutdetail.quantity * transferoutdetail.rate) AS tAmt,sum(transferoutdetail.discount) as disAmt, sum(transferoutdetail.discount1Amt) as discount1Amt,sum(transferoutdetail.discount2Amt) as discount2Amt,sum(transferoutdetail.discount3Amt) as discount3Amt,sum(transferoutdetail.discount4Amt) as discount4Amt" & _
                " FROM ((product INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
                " ON product.pno1 = transferoutdetail.pno1) LEFT OUTER JOIN (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict)" & _
                " ON transferout.pcode = party.pcode) WHERE (transferout.invdate BETWEEN #" & p_Dt1 & "# AND #" & _
                p_Dt2 & "#) and transferout.pcode in (" & PartyCode & ") " & _
                "and party.partydistrict in " & _
                " (" & hqtrCode & ") and product.[groupname] in (" & strPrdGrp & ")" & _
                " " & _
                " GROUP BY party.pname, party.pcode, district.districtname, district.districtno, product.groupname, transferoutdetail.batchtoprint, transferoutdetail.discountper"
                ' The outer query regroups the chosen source and orders by district, then party
                ' name, so all rows of a party arrive together.
                If tblfrom = 1 Then
                    tsql = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & tsql & ") " & _
                    " group by pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt order by districtname,pname"
                ElseIf tblfrom = 2 Then
                    tsql = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & tsql1 & ") " & _
                   " group by pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt order by districtname,pname"
                Else
                    tsql = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & tsql & " union all " & tsql1 & ") " & _
                    " group by pname, pcode, districtname,districtno,groupname,batchtoprint,discount1Amt,discount2Amt,discount3Amt,discount4Amt order by districtname,pname"
                End If
                tRs = Nothing : tRs = New ADODB.Recordset
                ' A static cursor is used so that RecordCount is known before the loop starts.
                tRs.Open(tsql, cnloc, CursorTypeEnum.adOpenStatic)
                If tRs.RecordCount > 0 Then
                    partyCount = 0 : lastPcode = 0 : rowNo = 1
                    If tblfrom = 1 Then
                        strBatch = " SALE "
                    ElseIf tblfrom = 2 Then
                        strBatch = " TRANSFEROUT "
                    Else
                        strBatch = " SALE/TRANSFEROUT "
                    End If
                    Do While Not tRs.EOF
                        iCount = (tRs.AbsolutePosition)
                        nRec = iCount
                        Text = "SALE HQtr Party Group Report From : " & _
                                Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                        ' The progress window is opened on the first record. After that, a true
                        ' result from pmsProcessStatus closes everything and exits without a grand
                        ' total.
                        If Val(nRec) = 1 Then
                            status = pmsSetProcess("Please Wait !!! Preparing Report.....", Text)
                        ElseIf pmsProcessStatus(status) Then
                            tRs.Close() : tRs = Nothing : cnloc.Close()
                            Exit Sub
                        End If
                        Passmsg = "Gathering Information....." 'setting passing of messege
                        Dim colAt As Integer, grpCol As Long, colNo As Long
                        ' A new grid row starts whenever pcode changes. At that point the
                        ' per-party totals are reset.
                        If lastPcode = 0 Or lastPcode <> tRs.Fields("pcode").Value Then
                            .Rows = .Rows + 1 : rowNo = .Rows - 1
                            .TextMatrix(rowNo, 0) = tRs.Fields("pname").Value
                            .TextMatrix(rowNo, 1) = tRs.Fields("districtname").Value
                            lastPcode = tRs.Fields("pcode").Value : partyCount = partyCount + 1
                            totpartyAmt = 0 : lastCountDis1 = 0 : lastcountdis2 = 0
                        End If
                        ' colAt advances by two per pass (the explicit step plus Next) while
                        ' grpCol advances by three. With 11 columns, the passes check header
                        ' columns 2, 5 and 8.
                        grpCol = 2 : colNo = 2
                        For colAt = 2 To .Cols - 5
                            If .TextMatrix(0, grpCol) = tRs.Fields("groupname").Value.ToString Then
                                ' Amounts are added to the cell's current value, because one party
                                ' and group can arrive as several rows, one for each batch or
                                ' discount combination.
                                .TextMatrix(rowNo, grpCol) = Format(Val(.TextMatrix(rowNo, grpCol)) + tRs.Fields("tAmt").Value, "#0.00")
                                totpartyAmt = Val(totpartyAmt) + tRs.Fields("tAmt").Value
                                totcountGrtotal = Val(totcountGrtotal) + tRs.Fields("tAmt").Value
                                colGrpPara(grpCol) = Val(colGrpPara(grpCol)) + tRs.Fields("tamt").Value

                                Dim gstr As String = AS_GetValueForBatchToPrint_191111(tRs.Fields("tAmt").Value, tRs.Fields("BatchToPrint").Value, tRs.Fields("disAmt").Value)
                                Dim a1(0 To 4) As String
                                ' Only discount1Amt and discount2Amt are shown. They go to the
                                ' DISC1 and DISC2 columns next to the group amount.
                                a1(0) = tRs.Fields("discount1Amt").Value : a1(1) = tRs.Fields("discount2Amt").Value
                                a1(2) = tRs.Fields("discount3Amt").Value : a1(3) = tRs.Fields("discount4Amt").Value

                                .TextMatrix(rowNo, grpCol + 1) = Format(Val(.TextMatrix(rowNo, grpCol + 1)) + Val(a1(0)), "#0.00")
                                lastCountDis1 = Val(lastCountDis1) + Val(a1(0))
                                totcountGrtotalDis1 = Val(totcountGrtotalDis1) + Val(a1(0))
                                colNo = colNo + 1
                                colGrpPara(grpCol + 1) = Val(colGrpPara(grpCol + 1)) + Val(a1(0))

                                .TextMatrix(rowNo, grpCol + 2) = Format(Val(.TextMatrix(rowNo, grpCol + 2)) + Val(a1(1)), "#0.00")
                                lastcountdis2 = Val(lastcountdis2) + Val(a1(1))
                                totcountGrtotalDis2 = Val(totcountGrtotalDis2) + Val(a1(1))
                                colNo = colNo + 1
                                colGrpPara(grpCol + 2) = Val(colGrpPara(grpCol + 2)) + Val(a1(1))

                                colNo = colNo + 1
                                Exit For
                            End If
                            grpCol = grpCol + 3
                            colAt = colAt + 1
                        Next
                        ' The party totals are rewritten after every record, so the last record of
                        ' the party leaves the final sums.
                        .TextMatrix(rowNo, .Cols - 3) = Format(Val(totpartyAmt), "#0.00")
                        .TextMatrix(rowNo, .Cols - 2) = Format(Val(lastCountDis1), "#0.00")
                        .TextMatrix(rowNo, .Cols - 1) = Format(Val(lastcountdis2), "#0.00")
                        tRs.MoveNext()
                    Loop
                    ' A single party gets no grand-total row. Three rows are added, and the middle
                    ' one holds the totals, with blank rows around it.
                    If partyCount > 1 Then
                        .Rows = .Rows + 3
                        .TextMatrix(.Rows - 2, 0) = "G TOTAL : " & partyCount
                        .TextMatrix(.Rows - 2, .Cols - 3) = Format(Val(totcountGrtotal), "#0.00")
                        .TextMatrix(.Rows - 2, .Cols - 2) = Format(Val(totcountGrtotalDis1), "#0.00")
                        .TextMatrix(.Rows - 2, .Cols - 1) = Format(Val(totcountGrtotalDis2), "#0.00")
                        Dim iTot As Integer
                        ' UBound(colGrpPara) equals Cols, so this covers columns 2 to Cols - 4,
                        ' which is every group column. With 11 columns that is 2 to 7.
                        For iTot = 2 To UBound(colGrpPara) - 4
                            .TextMatrix(.Rows - 2, iTot) = Format(Val(colGrpPara(iTot)), "#0.00")
                        Next
                        ' Setting Row and then each Col selects every cell of the grand-total row
                        ' in turn, so all of them get a yellow background and bold text.
                        .Row = .Rows - 2
                        For iTot = 0 To .Cols - 1
                            .Col = iTot : .CellBackColor = Drawing.Color.Yellow : .CellFontBold = True
                        Next
                    End If
                End If
                ' The header row is fixed only when the grid has more than one row.
                If .Rows > 1 Then .FixedRows = 1 Else .FixedRows = 0
            End With
            ' The log entry keeps the form caption and at most the first 200 characters of the
            ' label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)
            pmsCloseProcess(status)
            If IsNothing(tRs) = False Then
                If tRs.State = 1 Then tRs.Close()
                tRs = Nothing
            End If
        End With
        cnloc.Close() : tRs = Nothing
        GC.Collect()
    End Sub

End Class
