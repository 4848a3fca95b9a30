' Builds a bill-by-bill salesman report in a form's flex grid from ADO queries, and turns
' comma-separated code lists into SQL IN lists for those queries. The report method reads the
' multidiscount mode to size the discount columns and adds one column per footer party, then
' writes a header row. It runs one grouped query over sales, transfers out or both, and walks its
' rows in salesman order. For each bill it writes a row, adds to per-salesman and whole-report
' totals, and fills each party column with credit minus debit from two footer recordsets. Subtotal
' rows come when the salesman changes and after the last bill, followed by a grand total, the form
' caption and label, and a user-log entry. The multidiscount branches in the header, bill rows and
' total rows must stay alike, or figures fall under the wrong headings.
Partial Public Class EvneVex
    ''' <summary>
    ''' Fills the form's grid with one row per bill from cdt1 to cdt2 for the listed salesmen and HQ
    ''' codes. Rows are grouped under a heading per salesman, with salesman subtotals and a grand
    ''' total, and the run is written to the user log. SaleManCode and hqtrCode are comma-separated
    ''' code lists.
    ''' </summary>
    Sub AS_PrepairReport_041211(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal SaleManCode As String, ByVal hqtrCode As String, ByVal tblfrom As Long, ByVal isGroup As Boolean, ByVal loginoperator As String)
        ' Under On Error Resume Next a failing statement is skipped and the run goes on. A failing
        ' query or cell write does not stop the report; later statements run on whatever state is
        ' left.
        On Error Resume Next
        Dim mErrorlog As New clsPmsErrorLog
        Dim pms_Cnn As New ADODB.Connection
        ' Every recordset below is opened on this one connection. It is closed only after the
        ' grid, label and log are done, so it stays open across the whole bill loop.
        pms_Cnn.Open(constring)
        ' Each plain SaleManTotal figure covers the current salesman only and is zeroed when a new
        ' salesman starts.
        Dim OSaleManTotal As Double
        Dim DisSaleManTotal As Double
        Dim ASaleManTotal As Double
        Dim BSaleManTotal As Double
        Dim CSaleManTotal As Double
        Dim TaxSaleManTotal As Double
        Dim CashDiscSaleManTotal As Double
        Dim RoundedOffSaleManTotal As Double
        Dim GrossSaleManTotal As Double
        Dim OtherDiscSaleManTotal As Double
        ' Each Param figure mirrors a plain SaleManTotal figure but is never zeroed inside the
        ' loop, so it runs over every bill and feeds the grand total row.
        Dim ParamOSaleManTotal As Double
        Dim ParamDisSaleManTotal As Double
        Dim ParamASaleManTotal As Double
        Dim ParamBSaleManTotal As Double
        Dim ParamCSaleManTotal As Double
        Dim ParamTaxSaleManTotal As Double
        Dim ParamCashDiscSaleManTotal As Double
        Dim ParamRoundedOffSaleManTotal As Double
        Dim ParamGrossSaleManTotal As Double
        Dim ParamOtherDiscSaleManTotal As Double
        ' RowIndex counts salesman groups, SMTCounter counts bills in the current group, and
        ' RowCounter counts records read from the main recordset.
        Dim RowIndex As Long
        Dim SMTCounter As Long
        Dim RowCounter As Long
        Dim str1 As String, SMName As String
        ' Cramt, dramt and rowplusminus hold one party's credit, debit and net on the current
        ' bill. Ftotal holds the split figure being written into a total row.
        Dim Ftotal As Double, Cramt As Double, dramt As Double, rowplusminus As Double
        Dim nCol As Integer
        Dim IsDataExit As Boolean
        Dim ttitle As String
        ' PresentRowCount takes the value returned by pmsSetProcess and is passed back to
        ' pmsProcessStatus and pmsCloseProcess.
        Dim PresentRowCount As Integer
        Dim presentTime As Integer
        Dim Steps As Integer
        Dim RowCount As Long
        Dim str3 As String
        Dim ColIndex As Integer
        Dim str As String, str4 As String, str6 As String, str7 As String
        Dim dd14 As String, dd12 As String
        Dim I As Long
        ' Every recordset is opened with a static cursor, so RecordCount and AbsolutePosition give
        ' real values and Filter can be set and cleared repeatedly on the same data.
        Dim rs5 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rssep As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim frm As Object
        ' billnocolumntext builds the form label. totbillno is how many leading characters of
        ' invno are skipped when bills are sorted by number.
        Dim billnocolumntext As String, sql16 As String, totbillno As Long
        ' frm is typed as Object, so MSHFlexGrid1, Label3 and the other members are resolved late,
        ' at run time. myform must expose them or the calls fail and are skipped under Resume
        ' Next.
        frm = myform
        billnocolumntext = ""
        With frm.MSHFlexGrid1
            ' Only multidiscount is read here. rs4 stays open until after the grand total, because
            ' the header, every bill row and every total row check its mode again.
            str1 = "Select multidiscount from parameter"

            rs4 = Nothing
            rs4 = New ADODB.Recordset
            rs4.Open(str1, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim spiltcolumn As String
            ' Split columns come from every party named in footerdetail, with no date or salesman
            ' limit. A party therefore gets a column even when none of the reported bills carry an
            ' amount for it.
            spiltcolumn = "select distinct party.pname,party.pcode from footerdetail left outer join party on footerdetail.pcode=party.pcode order by party.pname"
            rssep = Nothing
            rssep = New ADODB.Recordset
            rssep.Open(spiltcolumn, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Dim DiscTotal() As Object, SplitSMtotal1() As Object, SplitSMtotal2() As Object
            Dim RsSplitrecordcount As Long
            ' With a static cursor this is the number of distinct footer parties. It sizes the
            ' split arrays and the column count before the heading loop reads the rows.
            RsSplitrecordcount = rssep.RecordCount
            ' ReDim takes the upper bound, so each array has RsSplitrecordcount + 1 slots. The
            ' loops use indexes 0 to RsSplitrecordcount - 1.
            ReDim DiscTotal(RsSplitrecordcount)
            ReDim SplitSMtotal1(RsSplitrecordcount)
            ReDim SplitSMtotal2(RsSplitrecordcount)
            ' The column count follows the multidiscount mode of the first parameter row: 0 shows
            ' no discount columns, -1 or 2 show two, 3 shows three and 4 shows four. With mode 3
            ' and three split parties that is 10 + 3 + 4 = 17 columns. With no parameter row the
            ' count is the one used for two discount columns.
            If rs4.RecordCount > 0 Then
                ' A multidiscount value outside 0, -1, 2, 3 and 4 matches no branch, so set_Cols
                ' is not called and the grid keeps the column count it already had.
                If rs4.Fields("multidiscount").Value <> 0 Then
                    If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                        ' The grid always has 11 fixed columns: the five leading ones, OTHER DISC,
                        ' TAX, CASH DISC, R OFF, GROSS AMT and REMARKS. 10 + splits + 3 is
                        ' therefore those 11, the split columns and two discount columns.
                        .set_Cols(10 + RsSplitrecordcount + 3)
                    ElseIf rs4.Fields("multidiscount").Value = 3 Then
                        .set_Cols(10 + RsSplitrecordcount + 4)
                    ElseIf rs4.Fields("multidiscount").Value = 4 Then
                        .set_Cols(10 + RsSplitrecordcount + 5)
                    End If
                Else
                    ' In mode 0, 10 + splits + 1 leaves room for the 11 fixed columns and the
                    ' split columns only, with no discount columns.
                    .set_Cols(10 + RsSplitrecordcount + 1)
                End If
            Else
                .set_Cols(10 + RsSplitrecordcount + 3)
            End If

            ' Setting Rows to 0 clears any earlier report before the header row is built.
            .Rows = 0
            ' The header is row 0. Each set_TextMatrix below uses .Rows - 1, which is 0 here.
            .Rows = .Rows + 1

            ColIndex = 0
            ' Every column is set up the same way: heading text in row 0, a width, and the same
            ' alignment for body and fixed cells. Alignment 1 is used for text columns and 7 for
            ' amount columns.
            .set_TextMatrix(.Rows - 1, ColIndex, "SALESMAN / DATE")
            .set_ColWidth(ColIndex, 2000)
            .set_ColAlignment(ColIndex, 1)
            .set_ColAlignmentFixed(ColIndex, 1)

            ColIndex = ColIndex + 1
            .set_TextMatrix(.Rows - 1, ColIndex, "BILL NO")
            .set_ColWidth(ColIndex, 1300)
            .set_ColAlignment(ColIndex, 1)
            .set_ColAlignmentFixed(ColIndex, 1)

            ColIndex = ColIndex + 1
            .set_TextMatrix(.Rows - 1, ColIndex, "PARTY NAME")
            .set_ColWidth(ColIndex, 2000)
            .set_ColAlignment(ColIndex, 1)
            .set_ColAlignmentFixed(ColIndex, 1)

            ColIndex = ColIndex + 1
            .set_TextMatrix(.Rows - 1, ColIndex, "HQtr NAME")
            .set_ColWidth(ColIndex, 1500)
            .set_ColAlignment(ColIndex, 1)
            .set_ColAlignmentFixed(ColIndex, 1)

            ColIndex = ColIndex + 1
            .set_TextMatrix(.Rows - 1, ColIndex, "SALE AMT")
            .set_ColWidth(ColIndex, 1300)
            .set_ColAlignment(ColIndex, 7)
            .set_ColAlignmentFixed(ColIndex, 7)

            ' ColIndex now points at the first discount column. Each branch below leaves it one
            ' past its last discount heading, so OTHER DISC follows straight after.
            ColIndex = ColIndex + 1

            ' These branches must match the set_Cols branches above. If a heading is added without
            ' its column, the heading loop runs into the split and end columns.
            If rs4.RecordCount > 0 Then
                If rs4.Fields("multidiscount").Value <> 0 Then
                    If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC1 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)

                        ColIndex = ColIndex + 1
                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC2 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1
                    ElseIf rs4.Fields("multidiscount").Value = 3 Then
                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC1 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1

                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC2 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1

                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC3 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1
                    ElseIf rs4.Fields("multidiscount").Value = 4 Then
                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC1 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1

                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC2 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1

                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC3 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1

                        .set_TextMatrix(.Rows - 1, ColIndex, "DISC4 AMT")
                        .set_ColWidth(ColIndex, 1300)
                        .set_ColAlignment(ColIndex, 7)
                        .set_ColAlignmentFixed(ColIndex, 7)
                        ColIndex = ColIndex + 1
                    End If
                End If
            End If
            ' OTHER DISC, TAX and CASH DISC are placed through ColIndex, so they shift right by
            ' the number of discount columns the mode adds.
            .set_TextMatrix(.Rows - 1, ColIndex, "OTHER DISC")
            .set_ColWidth(ColIndex, 1300)
            .set_ColAlignment(ColIndex, 7)
            .set_ColAlignmentFixed(ColIndex, 7)

            ColIndex = ColIndex + 1

            .set_TextMatrix(.Rows - 1, ColIndex, "TAX")
            .set_ColWidth(ColIndex, 1200)
            .set_ColAlignment(ColIndex, 7)
            .set_ColAlignmentFixed(ColIndex, 7)
            ColIndex = ColIndex + 1

            .set_TextMatrix(.Rows - 1, ColIndex, "CASH DISC")
            .set_ColWidth(ColIndex, 1300)
            .set_ColAlignment(ColIndex, 7)
            .set_ColAlignmentFixed(ColIndex, 7)

            ColIndex = ColIndex + 1
            ' SplitCol keeps the index of the first party column for the bill and total rows,
            ' while sepcr moves right as the headings are written. In mode 3 SplitCol is 5 + 3 + 3
            ' = 11.
            Dim sepcr As Integer, SplitCol As Integer
            sepcr = ColIndex
            SplitCol = ColIndex
            ' One header column is added per distinct party in footerdetail, in name order.
            ' RsSplitrecordcount, read before this loop, is the number of these columns.
            Do Until rssep.EOF
                ' The headings follow the recordset's name order. The bill loop later reads these
                ' row 0 cells back to pick each party, so the heading order is the order in which
                ' split figures are filled.
                .set_TextMatrix(.Rows - 1, sepcr, rssep.Fields("pname").Value.ToString)
                .set_ColWidth(sepcr, 1500)
                .set_ColAlignment(sepcr, 7)
                .set_ColAlignmentFixed(sepcr, 7)
                sepcr = sepcr + 1
                rssep.MoveNext()
            Loop
            ' rssep is reused for several queries. It is closed when open (State 1) and released
            ' before the next reuse.
            If IsNothing(rssep) = False Then
                If rssep.State = 1 Then rssep.Close()
                rssep = Nothing
            End If

            ' The last three columns are addressed from the end of the grid, so they stay last
            ' whatever the number of discount and split columns.
            .set_TextMatrix(.Rows - 1, .get_Cols - 3, "R OFF")
            .set_ColWidth(.get_Cols - 3, 1000)
            .set_ColAlignment(.get_Cols - 3, 7)
            .set_ColAlignmentFixed(.get_Cols - 3, 7)

            .set_TextMatrix(.Rows - 1, .get_Cols - 2, "GROSS AMT")
            .set_ColWidth(.get_Cols - 2, 1500)
            .set_ColAlignment(.get_Cols - 2, 7)
            .set_ColAlignmentFixed(.get_Cols - 2, 7)

            .set_TextMatrix(.Rows - 1, .get_Cols - 1, "REMARKS")
            .set_ColWidth(.get_Cols - 1, 2500)
            .set_ColAlignment(.get_Cols - 1, 1)
            .set_ColAlignmentFixed(.get_Cols - 1, 1)


            ' Row 1 is left empty, and the first salesman heading goes to row 2. The cursor is
            ' placed on row 2 at the end.
            .Rows = .Rows + 1
            Dim TChar As String, SChar As String
            ' These defaults apply when the parameter table has no rows or holds nulls.
            TChar = "TOUT-"
            SChar = "SALE-"
            rssep = Nothing
            rssep = New ADODB.Recordset
            ' Only the first parameter row supplies the report words.
            rssep.Open("Select * from parameter", pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rssep.RecordCount > 0 Then
                ' The report words from the parameter table get a trailing hyphen; a null keeps
                ' the default.
                TChar = IIf(IsDBNull(rssep.Fields("ToutReportWord").Value), "TOUT-", rssep.Fields("ToutReportWord").Value & "-")
                SChar = IIf(IsDBNull(rssep.Fields("SaleReportWord").Value), "SALE-", rssep.Fields("SaleReportWord").Value & "-")
            End If

            ' A blank word falls back to the default.
            If Trim(TChar) = "" Then TChar = "TOUT-"
            If Trim(TChar) = "" Then SChar = "SALE-"
            If IsNothing(rssep) = False Then
                If rssep.State = 1 Then rssep.Close()
                rssep = Nothing
            End If

            ' Both code lists pass through SqlQuotedInList before they are placed in the IN clauses.
            Dim SaleManList As String = SqlQuotedInList(SaleManCode)
            Dim hqtrList As String = SqlQuotedInList(hqtrCode)
            ' Dates go in as #...# literals written month first. BETWEEN includes both end dates.
            dd14 = "SELECT SalesMan.pname AS SMName, sale.invdate, sale.invno, party.pname, district.districtname, Sum(saledetail.quantity*saledetail.rate) AS SaleAmt, sum(saledetail.discountrs+saledetail.disfornet) as ODis,sale.prodwisetax as tax, sale.cashdiscount, sale.roundedoff, sale.gross, sale.remarks,'" & SChar & "' AS TTYPE ,SUM(SALEDETAIL.discount1Amt) as Dis1Amt,SUM(SALEDETAIL.discount2Amt) as Dis2Amt,SUM(SALEDETAIL.discount3Amt) as Dis3Amt,SUM(SALEDETAIL.discount4Amt) as Dis4Amt FROM ((district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON party.pcode = sale.pcode) LEFT JOIN party AS SalesMan ON sale.salespersonno = SalesMan.pcode where sale.salespersonno in (" & SaleManList & ") and party.partydistrict in (" & hqtrList & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SalesMan.pname, sale.invdate, sale.invno, party.pname, district.districtname, saledetail.tax, sale.cashdiscount, sale.roundedoff, sale.gross, sale.remarks, saledetail.batchtoprint, saledetail.discountper,sale.prodwisetax "
            ' The transfer-out query returns the same columns in the same order over the
            ' transferout tables, so UNION ALL can stack it under the sale query. Only the prefix
            ' in TTYPE tells the two apart.
            dd12 = "SELECT SalesMan.pname AS SMName, transferout.invdate, transferout.invno, party.pname, district.districtname, Sum(transferoutdetail.quantity*transferoutdetail.rate) AS SaleAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis, transferout.prodwisetax as tax, transferout.cashdiscount, transferout.roundedoff, transferout.gross, transferout.remarks,'" & TChar & "' AS TTYPE ,SUM(TransferoutDETAIL.discount1Amt) as Dis1Amt,SUM(TransferoutDETAIL.discount2Amt) as Dis2Amt,SUM(TransferoutDETAIL.discount3Amt) as Dis3Amt,SUM(TransferoutDETAIL.discount4Amt) as Dis4Amt FROM ((district RIGHT JOIN party ON district.districtno = party.partydistrict) RIGHT JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON party.pcode = transferout.pcode) LEFT JOIN party AS SalesMan ON transferout.salespersonno = SalesMan.pcode where transferout.salespersonno in (" & SaleManList & ") and party.partydistrict in (" & hqtrList & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY SalesMan.pname, transferout.invdate, transferout.invno, party.pname, district.districtname, transferoutdetail.tax, transferout.cashdiscount, transferout.roundedoff, transferout.gross, transferout.remarks, transferoutdetail.batchtoprint, transferoutdetail.discountper,transferout.prodwisetax "
            sql16 = "Select len(SeriesName) as tot from billseries"

            rssep = Nothing
            rssep = New ADODB.Recordset
            ' Len in the SQL returns a number, so the first row's value can be assigned straight
            ' to the Long totbillno.
            rssep.Open(sql16, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rssep.RecordCount > 0 Then
                ' Only the first billseries row is read. The length of its series name is how many
                ' leading characters are stripped from invno for sorting; with no row, nothing is
                ' stripped.
                totbillno = rssep.Fields(0).Value
            Else
                totbillno = 0
            End If
            If IsNothing(rssep) = False Then
                If rssep.State = 1 Then rssep.Close()
                rssep = Nothing
            End If
            ' The branch below appends a tag naming the bill types covered. The text then goes
            ' into Label3 with the date range.
            billnocolumntext = "Bill SalesMan Wise Sales Report"
            ' A tblfrom of 1 reports sales, 2 reports transfers out, and any other value reports
            ' both through UNION ALL. str4 holds the footerdetail types that match the choice.
            If tblfrom = 1 Then
                str4 = "'SALE'"
                ' The inner query gives several rows per bill, because it also groups by detail
                ' tax, batch and discount percent. This outer query sums them back to one row per
                ' bill. BillNo drops the first totbillno characters of invno and takes the numeric
                ' rest, so bills sort by number: with series name "AB", "AB105" gives 105 and
                ' sorts after "AB99".
                str = "Select IIF(smname IS NULL,'BLANK',smname) as smname,ttype,invdate,invno,val(mid(invno," & totbillno + 1 & ",len(invno))) as BillNo, pname,districtname,cashdiscount,roundedoff,gross,remarks,sum(SaleAmt) as SaleAmt,sum(odis) as odis,Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt, Sum(Dis3Amt) as Dis3Amt, Sum(Dis4Amt) as Dis4Amt from (" & dd14 & ") group by smname,invdate,invno,pname,districtname,cashdiscount,roundedoff,gross,remarks,ttype,tax order by smname, val(mid(invno," & totbillno + 1 & ",len(invno))),pname"
                billnocolumntext = billnocolumntext & " [Sale] "
            ElseIf tblfrom = 2 Then
                ' This is the same outer query as in the sales branch, wrapped around the
                ' transfer-out query.
                str = "Select IIF(smname IS NULL,'BLANK',smname) as smname,ttype,invdate,invno,val(mid(invno," & totbillno + 1 & ",len(invno))) as BillNo, pname,districtname,cashdiscount,roundedoff,gross,remarks,sum(SaleAmt) as SaleAmt,sum(odis) as odis,Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt, Sum(Dis3Amt) as Dis3Amt, Sum(Dis4Amt) as Dis4Amt from (" & dd12 & ") group by smname,invdate,invno,pname,districtname,cashdiscount,roundedoff,gross,remarks,ttype,tax order by smname, val(mid(invno," & totbillno + 1 & ",len(invno))),pname"
                str4 = "'TOUT'"
                billnocolumntext = billnocolumntext & " [Tout] "
            Else
                ' Because the outer query also groups by ttype, a sale and a transfer with the
                ' same invno stay as two rows, as long as the two report words differ.
                str = "Select IIF(smname IS NULL,'BLANK',smname) as smname,ttype,invdate,invno,val(mid(invno," & totbillno + 1 & ",len(invno))) as BillNo, pname,districtname,cashdiscount,roundedoff,gross,remarks,sum(SaleAmt) as SaleAmt,sum(odis) as odis,Tax, Sum(Dis1Amt) as Dis1Amt,Sum(Dis2Amt) as Dis2Amt, Sum(Dis3Amt) as Dis3Amt, Sum(Dis4Amt) as Dis4Amt from (" & dd14 & " union all " & dd12 & ") group by smname,invdate,invno,pname,districtname,cashdiscount,roundedoff,gross,remarks,ttype,tax order by smname, val(mid(invno," & totbillno + 1 & ",len(invno))),pname"
                str4 = "'SALE','TOUT'"
                billnocolumntext = billnocolumntext & " [Sale / Tout] "
            End If
            billnocolumntext = billnocolumntext
            ' Credits and debits go into separate recordsets, each keeping only amounts above
            ' zero, summed per party, bill and type. A party may appear in either one or in both.
            str7 = "SELECT party.pname, Footerdetail.mno, sum(Footerdetail.Cramount) as CRAmt,Footerdetail.type FROM Footerdetail INNER JOIN party ON Footerdetail.pcode = party.pcode where footeRdetail.type in(" & str4 & ") AND FOOTERDETAIL.CRAMOUNT>0 group by party.pname, Footerdetail.mno,Footerdetail.type"
            str6 = "SELECT party.pname, Footerdetail.mno, sum(Footerdetail.dramount) as DRAmt,Footerdetail.type FROM Footerdetail INNER JOIN party ON Footerdetail.pcode = party.pcode where footeRdetail.type in(" & str4 & ") AND FOOTERDETAIL.DRAMOUNT>0 group by party.pname, Footerdetail.mno,Footerdetail.type"
            rs5 = Nothing
            rs5 = New ADODB.Recordset
            ' rs5 is ordered by salesman name, then bill number, then party. All of one salesman's
            ' bills are therefore adjacent, and the loop treats a change in smname as the end of
            ' that salesman's group.
            rs5.Open(str, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            rs9 = Nothing
            rs9 = New ADODB.Recordset
            rs9.Open(str7, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            rs8 = Nothing
            rs8 = New ADODB.Recordset
            rs8.Open(str6, pms_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Every total starts at zero before the first bill. The group-change branch zeroes
            ' only the plain figures again, never the Param ones.
            OSaleManTotal = 0
            DisSaleManTotal = 0
            ASaleManTotal = 0
            BSaleManTotal = 0
            CSaleManTotal = 0
            TaxSaleManTotal = 0
            CashDiscSaleManTotal = 0
            RoundedOffSaleManTotal = 0
            GrossSaleManTotal = 0
            OtherDiscSaleManTotal = 0
            ParamOSaleManTotal = 0
            ParamDisSaleManTotal = 0
            ParamASaleManTotal = 0
            ParamBSaleManTotal = 0
            ParamCSaleManTotal = 0
            ParamTaxSaleManTotal = 0
            ParamCashDiscSaleManTotal = 0
            ParamRoundedOffSaleManTotal = 0
            ParamGrossSaleManTotal = 0
            ParamOtherDiscSaleManTotal = 0

            ' SMName starts empty so the first record is recognised as the start of a group.
            RowIndex = 0
            SMTCounter = 0
            RowCounter = 0
            SMName = ""
            RowCount = rs5.RecordCount
            Do While rs5.EOF = False
                RowCounter = RowCounter + 1
                ' AbsolutePosition is 1 on the first record of a non-empty static recordset. That
                ' is how the first pass, which opens the progress window, is detected.
                presentTime = rs5.AbsolutePosition
                Steps = presentTime
                ' ttitle is only passed on when the progress window opens on the first record.
                ttitle = "Bill SalesMan Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The progress window opens on the first record. On every later record, a True
                ' from pmsProcessStatus ends the run at once. The grid keeps the rows written so
                ' far, and the title update, log entry and process close below are not reached.
                If Val(Steps) = 1 Then
                    PresentRowCount = pmsSetProcess("Please Wait !!! Preparing Report.....", ttitle)
                Else
                    If pmsProcessStatus(PresentRowCount, "") = True Then Exit Sub
                End If
                str3 = "Gathering Information....."
                ' smname is never null here because the query maps a missing salesman to 'BLANK'.
                ' An empty SMName marks the first record, which starts a group without a subtotal
                ' before it.
                If SMName = "" Or SMName <> rs5.Fields("smname").Value Then
                    ' This branch writes the finished salesman's subtotal before the new heading
                    ' row. The totals are zeroed only after it, so this order must be kept.
                    If SMName <> "" Then
                        ' A salesman with a single bill gets no subtotal row. The number in the
                        ' label is the count of that salesman's bills.
                        If SMTCounter > 1 Then
                            .Rows = .Rows + 1
                            ColIndex = 0
                            .set_TextMatrix(.Rows - 1, ColIndex, "SM TOTAL : " & SMTCounter)

                            ' The jump to index 4, SALE AMT, leaves BILL NO, PARTY NAME and HQtr
                            ' NAME blank on the total row.
                            ColIndex = ColIndex + 4
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(OSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            ' The same multidiscount branches as the header pick which discount
                            ' totals are written, so each total lands under its own heading.
                            If rs4.RecordCount > 0 Then
                                If rs4.Fields("multidiscount").Value <> 0 Then
                                    If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                    ElseIf rs4.Fields("multidiscount").Value = 3 Then
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(BSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                    ElseIf rs4.Fields("multidiscount").Value = 4 Then
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(BSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                        .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(CSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                    End If
                                End If
                            Else
                                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            End If
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(OtherDiscSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(TaxSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            ' CASH DISC is the last column placed through ColIndex. The party
                            ' columns after it are filled from SplitSMtotal1 below.
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(CashDiscSaleManTotal), "#0.00"))
                            ' R OFF and GROSS AMT are addressed from the grid's end, the same way
                            ' as in the header.
                            .set_TextMatrix(.Rows - 1, .get_Cols - 3, Format(Val(RoundedOffSaleManTotal), "#0.00"))
                            .set_TextMatrix(.Rows - 1, .get_Cols - 2, Format(Val(GrossSaleManTotal), "#0.00"))

                            If rs4.RecordCount > 0 Then
                                If rs4.Fields("multidiscount").Value <> 0 Then
                                    If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                                        nCol = 0
                                    ElseIf rs4.Fields("multidiscount").Value = 3 Then
                                        nCol = 1
                                    ElseIf rs4.Fields("multidiscount").Value = 4 Then
                                        nCol = 2
                                    End If
                                End If
                            Else
                                nCol = 0
                            End If

                            ' Each party column of the subtotal row gets the salesman's summed net
                            ' for that party, written as two decimals.
                            For nCol = 0 To RsSplitrecordcount - 1
                                If IsDBNull(SplitSMtotal1(nCol)) = True Then
                                    Ftotal = 0
                                Else
                                    Ftotal = Val(SplitSMtotal1(nCol))
                                End If
                                .set_TextMatrix(.Rows - 1, nCol + SplitCol, Format(Ftotal, "#0.00"))
                            Next nCol
                            nCol = 0
                            ' CellFontBold acts on the current cell only. Row is set once, and Col
                            ' is stepped across every column to bold the whole subtotal row.
                            .Row = .Rows - 1
                            For nCol = 0 To .get_Cols - 1
                                .Col = nCol
                                .CellFontBold = True
                            Next nCol
                        End If
                    End If
                    ' Each salesman gets a heading row with only the name in column 0. Their bills
                    ' follow on the rows below.
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, rs5.Fields("SMNAME").Value)
                    SMName = rs5.Fields("smname").Value
                    ' RowIndex goes up once per group. The grand total uses it to decide whether
                    ' it is shown and what number its label carries.
                    RowIndex = RowIndex + 1
                    SMTCounter = 0
                    OSaleManTotal = 0
                    DisSaleManTotal = 0
                    ASaleManTotal = 0
                    BSaleManTotal = 0
                    CSaleManTotal = 0
                    TaxSaleManTotal = 0
                    CashDiscSaleManTotal = 0
                    RoundedOffSaleManTotal = 0
                    GrossSaleManTotal = 0
                    OtherDiscSaleManTotal = 0

                    ' Only the name cell of the heading row is coloured and bolded, because Row
                    ' and Col point at that one cell.
                    .Row = .Rows - 1
                    .Col = 0
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    ' ReDim without Preserve empties the per-salesman split totals. It must stay
                    ' after the previous salesman's subtotal row, which reads them.
                    ReDim SplitSMtotal1(RsSplitrecordcount)

                End If
                ' Every record of rs5 adds one bill row, after any subtotal and heading rows this
                ' record caused.
                .Rows = .Rows + 1
                ColIndex = 0
                ' The date is shown day first, unlike the month-first literals used in the SQL.
                .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("invdate").Value, "dd/MM/yy")) : ColIndex = ColIndex + 1
                ' The bill number cell is the type prefix followed by invno, so "SALE-" and "105"
                ' show as "SALE-105".
                .set_TextMatrix(.Rows - 1, ColIndex, rs5.Fields("ttype").Value & rs5.Fields("invno").Value) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 1, ColIndex, rs5.Fields("pname").Value) : ColIndex = ColIndex + 1
                ' A party with no matching district row shows a blank HQ name.
                .set_TextMatrix(.Rows - 1, ColIndex, IIf(IsDBNull(rs5.Fields("districtname").Value) = True, "", rs5.Fields("districtname").Value)) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("saleamt").Value, "#0.00")) : ColIndex = ColIndex + 1


                ' Each amount is rounded to two decimals through Format before it is added, so
                ' totals equal the sum of the figures shown: 12.347 shows and adds as 12.35.
                OSaleManTotal = OSaleManTotal + Val(Format(rs5.Fields("saleamt").Value, "#0.00"))
                ParamOSaleManTotal = ParamOSaleManTotal + Val(Format(rs5.Fields("saleamt").Value, "#0.00"))

                ' In mode 0 no discount cells are written, and ColIndex moves straight to OTHER
                ' DISC.
                If rs4.RecordCount > 0 Then
                    If rs4.Fields("multidiscount").Value <> 0 Then
                        If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis1amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis2amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 3 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis1amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis2amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis3amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 4 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis1amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis2amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis3amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis4amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                        End If
                    End If
                Else
                    .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis1amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                    .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("dis2amt").Value, "#0.00")) : ColIndex = ColIndex + 1
                End If

                ' All four discount totals build up whatever the discount mode; only those that
                ' have a column are printed.
                DisSaleManTotal = DisSaleManTotal + Val(Format(rs5.Fields("dis1amt").Value, "#0.00"))
                ParamDisSaleManTotal = ParamDisSaleManTotal + Val(Format(rs5.Fields("dis1amt").Value, "#0.00"))
                ASaleManTotal = ASaleManTotal + Val(Format(rs5.Fields("dis2amt").Value, "#0.00"))
                ParamASaleManTotal = ParamASaleManTotal + Val(Format(rs5.Fields("dis2amt").Value, "#0.00"))
                BSaleManTotal = BSaleManTotal + Val(Format(rs5.Fields("dis3amt").Value, "#0.00"))
                ParamBSaleManTotal = ParamBSaleManTotal + Val(Format(rs5.Fields("dis3amt").Value, "#0.00"))
                CSaleManTotal = CSaleManTotal + Val(Format(rs5.Fields("dis4amt").Value, "#0.00"))
                ParamCSaleManTotal = ParamCSaleManTotal + Val(Format(rs5.Fields("dis4amt").Value, "#0.00"))

                ' OTHER DISC follows the discount cells, whatever their number.
                .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("odis").Value, "#0.00")) : ColIndex = ColIndex + 1
                OtherDiscSaleManTotal = OtherDiscSaleManTotal + Val(Format(rs5.Fields("odis").Value, "#0.00"))
                ParamOtherDiscSaleManTotal = ParamOtherDiscSaleManTotal + Val(Format(rs5.Fields("odis").Value, "#0.00"))
                .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("tax").Value, "#0.00")) : ColIndex = ColIndex + 1
                TaxSaleManTotal = TaxSaleManTotal + Val(Format(rs5.Fields("tax").Value, "#0.00"))
                ParamTaxSaleManTotal = ParamTaxSaleManTotal + Val(Format(rs5.Fields("tax").Value, "#0.00"))
                ' ColIndex is not moved after CASH DISC. The split cells use SplitCol instead, and
                ' the last three cells are addressed from the grid's end.
                .set_TextMatrix(.Rows - 1, ColIndex, Format(rs5.Fields("cashdiscount").Value, "#0.00"))
                CashDiscSaleManTotal = CashDiscSaleManTotal + Val(Format(rs5.Fields("cashdiscount").Value, "#0.00"))
                ParamCashDiscSaleManTotal = ParamCashDiscSaleManTotal + Val(Format(rs5.Fields("cashdiscount").Value, "#0.00"))

                .set_TextMatrix(.Rows - 1, .get_Cols - 3, Format(rs5.Fields("roundedoff").Value, "#0.00"))
                RoundedOffSaleManTotal = RoundedOffSaleManTotal + Val(Format(rs5.Fields("roundedoff").Value, "#0.00"))
                ParamRoundedOffSaleManTotal = ParamRoundedOffSaleManTotal + Val(Format(rs5.Fields("roundedoff").Value, "#0.00"))

                .set_TextMatrix(.Rows - 1, .get_Cols - 2, Format(rs5.Fields("gross").Value, "#0.00"))
                GrossSaleManTotal = GrossSaleManTotal + Val(Format(rs5.Fields("gross").Value, "#0.00"))
                ParamGrossSaleManTotal = ParamGrossSaleManTotal + Val(Format(rs5.Fields("gross").Value, "#0.00"))

                ' A null remark shows as a blank cell.
                .set_TextMatrix(.Rows - 1, .get_Cols - 1, IIf(IsDBNull(rs5.Fields("remarks").Value) = True, "", rs5.Fields("remarks").Value))
                ' SMTCounter goes up after the row is written. The subtotal test and its label use
                ' this bill count.
                SMTCounter = SMTCounter + 1

                IsDataExit = False

                ' Footer rows are matched by bill number and by the first four characters of the
                ' type prefix. A configured report word must therefore start with the four letters
                ' footerdetail.type holds, such as SALE or TOUT, or no split amounts appear.
                rs9.Filter = " mno='" & rs5.Fields("invno").Value & "' and type='" & Left(rs5.Fields("ttype").Value, 4) & "'"
                rs8.Filter = " mno='" & rs5.Fields("invno").Value & "' and type='" & Left(rs5.Fields("ttype").Value, 4) & "'"

                rs10 = rs9

                ' This only tests whether the bill has any credit or debit footer row. Both
                ' filters are then cleared so the per-party loop below can set its own.
                If rs9.RecordCount > 0 Then
                    IsDataExit = True
                    rs9.Filter = ""
                    rs8.Filter = ""

                Else
                    If rs8.RecordCount > 0 Then
                        IsDataExit = True
                        rs9.Filter = ""
                        rs8.Filter = ""
                    End If
                End If

                If IsDataExit = True Then
                    ' The loop runs once per split column. The party name is read back from the
                    ' row 0 heading, because rssep is closed by now. Quotes in the name are
                    ' doubled for the Filter string, so a heading A'B filters as pname='A''B'.
                    For I = 0 To RsSplitrecordcount - 1
                        rs9.Filter = " mno='" & rs5.Fields("invno").Value & "' and type='" & Left(rs5.Fields("ttype").Value, 4) & "' and pname='" & Replace(Trim(.get_TextMatrix(0, I + SplitCol)), "'", "''") & "'"
                        rs8.Filter = " mno='" & rs5.Fields("invno").Value & "' and type='" & Left(rs5.Fields("ttype").Value, 4) & "' and pname='" & Replace(Trim(.get_TextMatrix(0, I + SplitCol)), "'", "''") & "'"
                        ' rs11 and rs12 refer to the same recordset objects as rs9 and rs8, so the
                        ' filters just set apply to them.
                        rs11 = rs9
                        rs12 = rs8
                        Cramt = 0
                        dramt = 0
                        rowplusminus = 0
                        ' The footer queries already group by party name, bill and type, so a
                        ' filter on all three matches at most one row. That row's sum is read
                        ' directly, and no match leaves the amount at 0.
                        If rs11.RecordCount > 0 Then Cramt = rs11.Fields("cramt").Value
                        If rs12.RecordCount > 0 Then dramt = rs12.Fields("dramt").Value
                        ' Each split cell is the party's credit minus its debit on this bill:
                        ' credit 500 and debit 120 show 380.00. A party with neither shows 0.00.
                        rowplusminus = Cramt - dramt
                        ' Split amounts are written from the first party column on.
                        .set_TextMatrix(.Rows - 1, I + SplitCol, Format(Val(rowplusminus), "#0.00"))

                        ' SplitSMtotal1 holds the current salesman's split totals and is emptied
                        ' when the salesman changes. SplitSMtotal2 runs over the whole report and
                        ' feeds the grand total row.
                        SplitSMtotal1(I) = Val(SplitSMtotal1(I) + (rowplusminus))
                        SplitSMtotal2(I) = Val(SplitSMtotal2(I) + (rowplusminus))
                        ' Both filters are cleared after each party, so no party's filter carries
                        ' into the next step.
                        rs9.Filter = ""
                        rs8.Filter = ""

                    Next I
                End If
                ' The split cells and totals are finished for this bill before the cursor moves
                ' on, because the filters above read rs5's current invno and ttype.
                rs5.MoveNext()
            Loop


            ' No salesman change follows the last group, so its subtotal is written here after the
            ' loop. The layout and the one-bill rule match the subtotal written inside the loop.
            If SMTCounter > 1 Then
                .Rows = .Rows + 1
                ColIndex = 0
                .set_TextMatrix(.Rows - 1, ColIndex, "SM TOTAL : " & SMTCounter)
                .Row = .Rows - 1
                .Col = ColIndex
                .CellFontBold = True
                ' As in the loop's subtotal, the first amount goes under SALE AMT at index 4.
                ColIndex = ColIndex + 4
                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(OSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                If rs4.RecordCount > 0 Then
                    If rs4.Fields("multidiscount").Value <> 0 Then
                        If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 3 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(BSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 4 Then
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(BSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(CSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        End If
                    End If
                Else
                    .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(DisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                    .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(ASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                End If
                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(OtherDiscSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(TaxSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 1, ColIndex, Format(Val(CashDiscSaleManTotal), "#0.00"))
                .set_TextMatrix(.Rows - 1, .get_Cols - 3, Format(Val(RoundedOffSaleManTotal), "#0.00"))
                .set_TextMatrix(.Rows - 1, .get_Cols - 2, Format(Val(GrossSaleManTotal), "#0.00"))

                nCol = 0
                ' The last salesman's split totals come from SplitSMtotal1, which has not been
                ' emptied since that salesman's heading row.
                For nCol = 0 To RsSplitrecordcount - 1
                    Ftotal = 0
                    If IsDBNull(SplitSMtotal1(nCol)) = True Then
                        Ftotal = 0
                    Else
                        Ftotal = Val(SplitSMtotal1(nCol))
                    End If
                    .set_TextMatrix(.Rows - 1, nCol + SplitCol, Format(Ftotal, "#0.00"))
                Next nCol
                nCol = 0
                .Row = .Rows - 1
                For nCol = 0 To .get_Cols - 1
                    .Col = nCol
                    .CellFontBold = True
                Next nCol
            End If
            ' The grand total appears only when more than one salesman was listed, and its label
            ' counts salesmen, not bills. Three rows are added so the total sits on the middle one
            ' with a blank row on each side.
            If RowIndex > 1 Then
                ' The total goes on .Rows - 2, the middle of the three new rows.
                .Rows = .Rows + 3
                ColIndex = 0
                ' The label shows RowIndex, the number of salesman groups. For example, three
                ' salesmen give "GRAND TOTAL : 3".
                .set_TextMatrix(.Rows - 2, ColIndex, "GRAND TOTAL : " & RowIndex)
                ColIndex = ColIndex + 4
                ' The grand total row reads only the Param figures and SplitSMtotal2, which build
                ' up over every bill and are never reset.
                .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamOSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                If rs4.RecordCount > 0 Then
                    If rs4.Fields("multidiscount").Value <> 0 Then
                        If rs4.Fields("multidiscount").Value = -1 Or rs4.Fields("multidiscount").Value = 2 Then
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamDisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 3 Then
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamDisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamBSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        ElseIf rs4.Fields("multidiscount").Value = 4 Then
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamDisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamBSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                            .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamCSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                        End If
                    End If
                Else
                    .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamDisSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                    .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamASaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                End If
                .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamOtherDiscSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamTaxSaleManTotal), "#0.00")) : ColIndex = ColIndex + 1
                .set_TextMatrix(.Rows - 2, ColIndex, Format(Val(ParamCashDiscSaleManTotal), "#0.00"))
                .set_TextMatrix(.Rows - 2, .get_Cols - 3, Format(Val(ParamRoundedOffSaleManTotal), "#0.00"))
                .set_TextMatrix(.Rows - 2, .get_Cols - 2, Format(Val(ParamGrossSaleManTotal), "#0.00"))

                nCol = 0
                ' SplitSMtotal2 is never emptied, so each party column here is that party's net
                ' over every bill in the report.
                For nCol = 0 To RsSplitrecordcount - 1
                    Ftotal = 0
                    If IsDBNull(SplitSMtotal2(nCol)) = True Then
                        Ftotal = 0
                    Else
                        Ftotal = Val(SplitSMtotal2(nCol))
                    End If
                    .set_TextMatrix(.Rows - 2, nCol + SplitCol, Format(Ftotal, "#0.00"))
                Next nCol
                nCol = 0
                ' Every cell of the grand total row is made bold and yellow, one cell at a time. A
                ' salesman heading colours only its first cell.
                .Row = .Rows - 2
                For nCol = 0 To .get_Cols - 1
                    .Col = nCol
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                Next nCol
            End If
            ' Only the header row is fixed, so the headings stay in view while scrolling.
            .FixedRows = 1
            .set_ColAlignmentFixed(0, 1)
            ' The current cell is set to row 2, column 1. With a salesman heading there, that is
            ' its empty BILL NO cell.
            .Col = 1
            .Row = 2
        End With
        ' rs4 is released only here, because the grand total block was its last reader.
        If IsNothing(rs4) = False Then
            If rs4.State = 1 Then rs4.Close()
            rs4 = Nothing
        End If
        ' A new Font keeps the label's family and size and only adds bold.
        frm.Label3.Font = New Font(frm.Label3.Font.name.ToString, frm.Label3.Font.size, FontStyle.Bold)
        ' The label joins the report name, the bill-type tag chosen earlier, and the date range
        ' written day first.
        frm.Label3.Text = billnocolumntext & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        frm.Text = "|| Bill SalesMan Wise Sales Specail Report ||"
        ' The log gets the window caption and at most the first 200 characters of the label.
        WriteUserlog(frm.Text, Mid(frm.Label3.Text, 1, 200), constring, loginoperator)
        ' When rs5 has no records, pmsSetProcess is never called, so PresentRowCount still holds 0
        ' when it is passed here.
        pmsCloseProcess(PresentRowCount)
        frm = Nothing
        ' The connection closes after every recordset's last use.
        pms_Cnn.Close()
        rs5 = Nothing
        rs9 = Nothing
        rs8 = Nothing
        rs4 = Nothing
        rssep = Nothing
        rs11 = Nothing
        rs12 = Nothing
        rs10 = Nothing

        ' Forcing a collection lets the .NET runtime release the dropped ADO wrapper objects now
        ' rather than at some later collection.
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into the body of an SQL IN clause. Quoted items may hold '' for
    ''' a quote and are written back quoted, with quotes doubled. Unquoted items must be plain
    ''' numbers. For example, "'A''B', 12" gives "'A''B',12". Nothing or a blank string gives "".
    ''' </summary>
    Private Function SqlQuotedInList(ByVal list As String) As String
        ' items gathers the finished item texts. They are joined with commas only at the end.
        Dim items As New System.Collections.Generic.List(Of String)
        ' pos is the scan position. Each pass of the outer loop reads one item and the comma after
        ' it.
        Dim pos As Integer = 0
        ' A list of Nothing returns an empty string before any scanning starts.
        If list Is Nothing Then Return ""
        Do While pos < list.Length
            ' Leading spaces before an item are skipped.
            Do While pos < list.Length AndAlso Char.IsWhiteSpace(list(pos))
                pos += 1
            Loop
            ' Only whitespace remains, as in a blank list or after a trailing comma, so the scan
            ' ends without adding an item.
            If pos >= list.Length Then Exit Do
            ' A leading quote starts a quoted item. Any other character starts an unquoted item
            ' that runs to the next comma.
            If list(pos) = "'"c Then
                Dim value As New System.Text.StringBuilder
                Dim closed As Boolean = False
                ' The opening quote is skipped, and the characters up to the closing quote are
                ' collected.
                pos += 1
                Do While pos < list.Length
                    If list(pos) = "'"c Then
                        ' Two quotes in a row stand for one literal quote: 'X''Y' collects X'Y and
                        ' steps past both quote marks.
                        If pos + 1 < list.Length AndAlso list(pos + 1) = "'"c Then
                            value.Append("'"c)
                            pos += 2
                        Else
                            ' A single quote closes the item, and the scan moves past it.
                            pos += 1
                            closed = True
                            Exit Do
                        End If
                    Else
                        value.Append(list(pos))
                        pos += 1
                    End If
                Loop
                ' An unclosed quote throws ArgumentException.
                If Not closed Then Throw New ArgumentException("Unterminated value in code list.")
                ' The collected value is quoted again with its inner quotes doubled: X'Y becomes
                ' 'X''Y', and Q7 becomes 'Q7'.
                items.Add("'" & value.ToString().Replace("'", "''") & "'")
                ' Spaces after the closing quote are skipped before the check for a comma.
                Do While pos < list.Length AndAlso Char.IsWhiteSpace(list(pos))
                    pos += 1
                Loop
                ' After a quoted item only spaces may come before the next comma; other text
                ' throws.
                If pos < list.Length AndAlso list(pos) <> ","c Then Throw New ArgumentException("Invalid value in code list.")
            Else
                ' An unquoted item ends at the next comma, or at the end of the string when no
                ' comma follows.
                Dim nextComma As Integer = list.IndexOf(","c, pos)
                If nextComma < 0 Then nextComma = list.Length
                ' Trim removes spaces around the token, so " 12 " becomes 12.
                Dim token As String = list.Substring(pos, nextComma - pos).Trim()
                ' "12", "-3" and "4.50" pass, while "1e3", "abc" or an empty item, as in "1,,2" or
                ' ",1", throw.
                If Not System.Text.RegularExpressions.Regex.IsMatch(token, "^-?\d+(\.\d+)?$") Then Throw New ArgumentException("Invalid value in code list.")
                ' A number is added as written, without quotes.
                items.Add(token)
                ' pos now sits on the ending comma, or at the end of the string. The step below
                ' moves past it.
                pos = nextComma
            End If
            ' This steps over the comma that ends the item, so a single trailing comma adds
            ' nothing.
            If pos < list.Length Then pos += 1
        Loop
        ' The items are joined with single commas, and the input's spacing is dropped: " 3 , 4 "
        ' returns "3,4".
        Return String.Join(",", items.ToArray())
    End Function


End Class
