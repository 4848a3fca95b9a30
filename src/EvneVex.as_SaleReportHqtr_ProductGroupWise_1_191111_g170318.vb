' Builds a sales grid on myform for a date range, with one row per party and three columns for
' each group named in GroupName: amount, DIS1 and DIS2. Filters are party codes, headquarter codes
' and the group list, which is separated by "|PMS|". It queries sale detail when tblfrom is 1,
' transfer-out detail when it is 2, and both combined with union all for any other value. Group
' names go in as ADODB parameters, while the dates and code lists are spliced into the SQL text.
' Each result row is added into its party's row under its group's columns, and
' AS_GetValueForBatchToPrint_191111 splits its two discount amounts. Per-party totals fill the
' last three columns, and a highlighted grand total row is added when more than one party appears.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
    Public Sub as_SaleReportHqtr_ProductGroupWise_1_191111_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal hqtrCode As String, ByVal PartyCode As String, ByVal GroupName As String, ByVal tblfrom As Integer, ByVal loginoperator As String)
        ' Any failing statement is skipped, so only the two explicit Err checks, after opening the
        ' connection and the recordset, stop the procedure.
        On Error Resume Next
        Dim mCon As New ADODB.Connection
        Err.Clear()
        mCon.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        ' Resetting rows and columns clears any earlier report before the new one is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "Sale Report Hqtr/Party Group Wise From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Sale Report Hqtr/Party Group Wise"
        myform.Show()
        Dim TotGrp As Long = 0
        ' For example, "A|PMS|B" gives two groups, and UBound is 1.
        Dim tmpGroupArray() As String = Split(GroupName, "|PMS|")
        TotGrp = UBound(tmpGroupArray) * 3
        Dim TotGrpTotal(TotGrp) As Object 'ko chhaina lage lai mat rakhamka
        With myform.MSHFlexGrid1
            ' Two name columns, three per group and three totals. For two groups that is 2 + 6 + 3
            ' = 11 columns: the groups use columns 2 to 7, and the totals use 8, 9 and 10.
            .set_Cols(2 + (UBound(tmpGroupArray) + 1) * 3 + 3)
            ' ReDim sets the upper bound to the column count, so a grid column index can be used
            ' directly in TotGrpTotal. The array sized on the earlier line is discarded.
            .Rows = 0 : ReDim TotGrpTotal(.get_Cols()) '' ye wala idhar rakhuka
            .Rows = .Rows + 1
            .set_TextMatrix(.Rows - 1, 0, "PARTY NAME")
            .set_ColWidth(0, 2500)
            .set_ColAlignment(0, 1)
            .set_TextMatrix(.Rows - 1, 1, "HQTR")
            .set_ColWidth(1, 2000)
            .set_ColAlignment(1, 1)
            Dim d As Integer, a As Integer = 2, t As String, rs As Recordset, l As String
            ' Each group takes three adjacent columns starting at a, and its header text is what
            ' data rows are later matched against.
            For d = LBound(tmpGroupArray) To UBound(tmpGroupArray)
                .set_TextMatrix(.Rows - 1, a, tmpGroupArray(d))
                .set_ColWidth(a, 2000)
                .set_ColAlignment(a, 7)
                .set_TextMatrix(.Rows - 1, a + 1, "DIS1 AMT")
                .set_ColWidth(a + 1, 1500)
                .set_ColAlignment(a + 1, 7)
                .set_TextMatrix(.Rows - 1, a + 2, "DIS2 AMT")
                .set_ColWidth(a + 2, 1500)
                .set_ColAlignment(a + 2, 7)
                a = a + 3
            Next
            .set_TextMatrix(.Rows - 1, .get_Cols() - 3, "SALE AMT")
            .set_ColWidth(.get_Cols() - 3, 2000)
            .set_ColAlignment(.get_Cols() - 3, 7)
            .set_TextMatrix(.Rows - 1, .get_Cols() - 2, "TOT DIS1")
            .set_ColWidth(.get_Cols() - 2, 1500)
            .set_ColAlignment(.get_Cols() - 2, 7)
            .set_TextMatrix(.Rows - 1, .get_Cols() - 1, "TOT DIS2")
            .set_ColWidth(.get_Cols() - 1, 1500)
            .set_ColAlignment(.get_Cols() - 1, 7)
            rs = New Recordset
            Dim tmpGrpsNames As String = ""
            ' Builds one placeholder per group, for example "?,?" for two groups, for the
            ' groupname IN list.
            For d = LBound(tmpGroupArray) To UBound(tmpGroupArray)
                If d > LBound(tmpGroupArray) Then tmpGrpsNames = tmpGrpsNames & ","
                tmpGrpsNames = tmpGrpsNames & "?"
            Next
            ' Parties without a district show as BLANK. PartyCode and hqtrCode must already be
            ' comma-separated lists that are valid inside IN (...).
            t = "SELECT party.pname, party.pcode, iif(IsNull(district.districtname),'BLANK',district.districtname) as districtname, district.districtno, " & _
                " product.groupname, saledetail.batchtoprint, SUM(saledetail.quantity * saledetail.rate) AS tAmt,sum(saledetail.discount) as disAmt" & _
                " FROM ((product INNER JOIN (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) ON product.pno1 = saledetail.pno1) " & _
                " LEFT OUTER JOIN (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict) ON sale.pcode = party.pcode)  WHERE (sale.invdate BETWEEN #" & p_Dt1 & "# AND #" & _
                 p_Dt2 & "#)  and sale.pcode in (" & PartyCode & ") and party.partydistrict in (" & hqtrCode & ") and product.[groupname] in (" & tmpGrpsNames & _
                ") GROUP BY party.pname, party.pcode, district.districtname, district.districtno, product.groupname, saledetail.batchtoprint"

            ' An empty batchtoprint is replaced by the discount percent followed by "+0", so a
            ' discountper of 5 gives "5+0".
            l = "SELECT party.pname, party.pcode, iif(IsNull(district.districtname),'BLANK',district.districtname) as districtname, district.districtno, " & _
                " product.groupname, iif(transferoutdetail.batchtoprint='',trim(str(transferoutdetail.discountper))+'+0',transferoutdetail.batchtoprint) as batchtoprint, " & _
                " SUM(transferoutdetail.quantity * transferoutdetail.rate) AS tAmt,sum(transferoutdetail.discount) as disAmt" & _
                " FROM ((product INNER JOIN (transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) ON product.pno1 = transferoutdetail.pno1)" & _
                " LEFT OUTER JOIN (district RIGHT OUTER JOIN party ON district.districtno = party.partydistrict) ON transferout.pcode = party.pcode)" & _
                " WHERE (transferout.invdate BETWEEN #" & p_Dt1 & "# AND #" & p_Dt2 & "#) and transferout.pcode in (" & PartyCode & ") and party.partydistrict in (" & hqtrCode & ") and product.[groupname] in (" & tmpGrpsNames & ") " & _
                " GROUP BY party.pname, party.pcode, district.districtname, district.districtno, product.groupname, transferoutdetail.batchtoprint, transferoutdetail.discountper"

            ' The outer query re-totals by party, group and batchtoprint. Ordering by district,
            ' then party name, keeps a party's rows together, and the row-change test below relies
            ' on that.
            If (tblfrom = 1) Then
                t = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & t & ") " & _
                    " group by pname, pcode, districtname,districtno,groupname,batchtoprint order by districtname,pname"
            ElseIf (tblfrom = 2) Then
                t = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & l & ") " & _
                    " group by pname, pcode, districtname,districtno,groupname,batchtoprint order by districtname,pname"
            Else
                ' This query holds the group placeholders twice, once in each half of the union.
                t = "Select pname, pcode, districtname,districtno,groupname,batchtoprint,sum(tAmt) as tAmt,sum(disAmt) as disAmt from ( " & t & " union all " & l & ") " & _
                    " group by pname, pcode, districtname,districtno,groupname,batchtoprint order by districtname,pname"
            End If
            Dim grpCmd As New ADODB.Command
            grpCmd.ActiveConnection = mCon
            grpCmd.CommandText = t
            Dim grpUses As Integer = 1
            ' Parameters are positional, so the group list is appended twice for the union. The
            ' first set fills the sale half and the second fills the transfer-out half.
            If (tblfrom <> 1 And tblfrom <> 2) Then grpUses = 2
            Dim grpUse As Integer
            For grpUse = 1 To grpUses
                For d = LBound(tmpGroupArray) To UBound(tmpGroupArray)
                    ' The size is at least 1, so an empty group name still gets a valid parameter
                    ' length.
                    grpCmd.Parameters.Append(grpCmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(tmpGroupArray(d))), tmpGroupArray(d)))
                Next
            Next
            Err.Clear()
            ' A static cursor is used so that RecordCount gives a real count for the test below.
            rs.Open(grpCmd, , ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If (mCon.State = 1) Then mCon.Close()
                Exit Sub
            End If
            Dim partyCode1 As Long, partyCode11 As Long
            Dim GetTotalSale As Double, TotDisc1 As Double, GetTotalSale1 As Double
            Dim TotDisc2 As Double, GetTotalSale2 As Double, GetTotalSale3 As Double
            ' With no rows, only the header row remains.
            If (rs.RecordCount > 0) Then
                partyCode1 = 0
                partyCode11 = 0
                Dim tNoBillCnt As Long = 1
                Dim tNoBill As String
                If tblfrom = 1 Then
                    tNoBill = " SALE "
                ElseIf tblfrom = 2 Then
                    tNoBill = " TRANSFEROUT "
                Else
                    tNoBill = " SALE/TRANSFEROUT "
                End If
                Do While Not rs.EOF
                    l = rs.AbsolutePosition
                    t = "SALES MAN WISE->SALE HQ - PY GROUP REPORT " & cdt1 & " To " & cdt2
                    ' A new grid row starts whenever pcode changes, and a zero partyCode11 marks
                    ' the first record. partyCode1 counts the parties, and the per-party totals
                    ' restart here.
                    If (partyCode11 = 0 Or partyCode11 <> rs.Fields("pcode").Value) Then
                        .Rows = .Rows + 1
                        tNoBillCnt = .Rows - 1
                        .set_TextMatrix(tNoBillCnt, 0, rs.Fields("pname").Value)
                        .set_TextMatrix(tNoBillCnt, 1, rs.Fields("districtname").Value)
                        partyCode11 = rs.Fields("pcode").Value
                        partyCode1 = partyCode1 + 1
                        GetTotalSale = 0 : TotDisc1 = 0 : TotDisc2 = 0
                    End If
                    ' TotalGrp bounds the loop over the group columns. ChkC1 walks the first
                    ' column of each group in steps of 3.
                    Dim TotalGrp As Double = .get_Cols() - 5, ChkC1 As Long = 2, ChkC2 As Long = 2
                    ' Both the For step and the a = a + 1 inside the loop advance a, so it moves
                    ' by 2 per pass. With 11 columns, the passes are a = 2, 4 and 6, checking
                    ' ChkC1 = 2, 5 and 8.
                    For a = 2 To TotalGrp
                        If .get_TextMatrix(0, ChkC1) = rs.Fields("groupname").Value.ToString Then
                            ' Amounts are added into what the cell already holds, and Val of an
                            ' empty cell is 0.
                            .set_TextMatrix(tNoBillCnt, ChkC1, Format(Val(.get_TextMatrix(tNoBillCnt, ChkC1)) + rs.Fields("tAmt").Value, "#0.00"))
                            ' GetTotalSale is the party's total, while GetTotalSale2 runs over all
                            ' parties for the grand total row.
                            GetTotalSale = Val(GetTotalSale) + rs.Fields("tAmt").Value : GetTotalSale2 = Val(GetTotalSale2) + rs.Fields("tAmt").Value
                            TotGrpTotal(ChkC1) = Val(TotGrpTotal(ChkC1)) + rs.Fields("tamt").Value
                            ' A non-empty result is read as two amounts separated by a colon:
                            ' index 0 goes to DIS1 and index 1 to DIS2. An empty result leaves
                            ' both discount columns unchanged.
                            Dim BtpDiscount As String = AS_GetValueForBatchToPrint_191111(rs.Fields("tAmt").Value, rs.Fields("BatchToPrint").Value, rs.Fields("disAmt").Value)
                            If (BtpDiscount <> "") Then
                                Dim btpDiscArr() As String = Split(BtpDiscount, ":", -1)
                                .set_TextMatrix(tNoBillCnt, ChkC1 + 1, Format(Val(.get_TextMatrix(tNoBillCnt, ChkC1 + 1)) + Val(btpDiscArr(0)), "#0.00")) : TotDisc1 = Val(TotDisc1) + Val(btpDiscArr(0)) : GetTotalSale1 = Val(GetTotalSale1) + Val(btpDiscArr(0)) : ChkC2 = ChkC2 + 1
                                TotGrpTotal(ChkC1 + 1) = Val(TotGrpTotal(ChkC1 + 1)) + Val(btpDiscArr(0))
                                .set_TextMatrix(tNoBillCnt, ChkC1 + 2, Format(Val(.get_TextMatrix(tNoBillCnt, ChkC1 + 2)) + Val(btpDiscArr(1)), "#0.00")) : TotDisc2 = Val(TotDisc2) + Val(btpDiscArr(1)) : GetTotalSale3 = Val(GetTotalSale3) + Val(btpDiscArr(1)) : ChkC2 = ChkC2 + 1
                                TotGrpTotal(ChkC1 + 2) = Val(TotGrpTotal(ChkC1 + 2)) + Val(btpDiscArr(1))
                                ChkC2 = ChkC2 + 1
                            End If
                            ' Only the first group whose header matches is updated.
                            Exit For 'grp
                        End If
                        ChkC1 = ChkC1 + 3
                        a = a + 1
                    Next
                    ' The party's total columns are rewritten after every record, so they end up
                    ' holding the party's full totals.
                    .set_TextMatrix(tNoBillCnt, .get_Cols() - 3, Format(Val(GetTotalSale), "#0.00"))
                    .set_TextMatrix(tNoBillCnt, .get_Cols() - 2, Format(Val(TotDisc1), "#0.00"))
                    .set_TextMatrix(tNoBillCnt, .get_Cols() - 1, Format(Val(TotDisc2), "#0.00"))
                    rs.MoveNext()
                Loop
                ' Three rows are added and the totals go on the middle one, leaving a blank row
                ' before and after it.
                If partyCode1 > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "Grand Total: " & partyCode1)
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 3, Format(Val(GetTotalSale2), "#0.00"))
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 2, Format(Val(GetTotalSale1), "#0.00"))
                    .set_TextMatrix(.Rows - 2, .get_Cols() - 1, Format(Val(GetTotalSale3), "#0.00"))
                    Dim crt2 As Integer
                    ' UBound of TotGrpTotal equals the column count, so this runs over the group
                    ' columns only. With 11 columns it covers columns 2 to 7.
                    For crt2 = 2 To UBound(TotGrpTotal) - 4
                        .set_TextMatrix(.Rows - 2, crt2, Format(Val(TotGrpTotal(crt2)), "#0.00"))
                    Next
                    ' Selecting the row and then each column in turn lets every cell of the total
                    ' row be coloured and bolded.
                    .Row = .Rows - 2
                    For crt2 = 0 To .get_Cols() - 1
                        .Col = crt2 : .CellBackColor = Color.Yellow : .CellFontBold = True
                    Next
                End If
            End If
            ' Both statements after Then belong to the If: the header row is frozen only when data
            ' rows exist.
            If .Rows > 1 Then .FixedRows = 1 : .FixedCols = 0 Else .FixedRows = 0
        End With
        ' A State of 1 means the connection is open.
        If (mCon.State = 1) Then mCon.Close()
    End Sub

End Class
