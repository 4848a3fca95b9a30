' Builds a comparison grid on the passed form. It has one row per code in P_TCOM and one column
' per code in P_TPROD1, and each cell holds the sale or transfer-out amount for that pair over the
' date range. SK_PartyCompReport opens its own ADODB connection and cleans both code lists through
' NumericIdList. It then loads the row and column names and, for each row-column pair, runs an
' optional credit-note query and an amount query and writes the net figure into the cell. Row
' totals fill the last column, while Col_sum gathers per-column totals for a yellow grand-total
' row at the bottom. On the first row a progress window is opened and its id is kept in processid.
' That window is closed by pmsCloseProcess, and a user-log entry is written before the connection
' closes.
Partial Public Class EvneVex
    Public Sub SK_PartyCompReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal P_TPROD1 As String, ByVal P_RTYPE As String, ByVal P_PARTY As Integer, ByVal c_party As Integer, ByVal h_cdt1 As Date, ByVal onnet As Integer, ByVal oncredit As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under this handler a statement that fails is passed over. A query that errors leaves its
        ' cell at the credit-only or zero value instead of stopping the report, and MoveFirst on
        ' an empty recordset just falls through to the EOF check.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)

        ' Both lists are pasted straight into IN (...) clauses, so only comma-separated numeric
        ' items survive. P_TCOM becomes the grid rows and P_TPROD1 the columns.
        P_TCOM = NumericIdList(P_TCOM)
        P_TPROD1 = NumericIdList(P_TPROD1)
        ' The queries wrap these dates in # delimiters themselves, so any # already in the text is
        ' removed to avoid doubled delimiters.
        p_Dt1 = p_Dt1.Replace("#", "")
        p_Dt2 = p_Dt2.Replace("#", "")

        ' AMT holds the current cell and tsum the current row total. Both start at zero and are
        ' reset after each cell and each row.
        Dim AMT As Double, tsum As Double, GTOTAL As Double, gtsum As Double
        Dim msg As String, sqlsrt As String, sqlstr1 As String, [ctype] As String


        Dim T As Double, T1 As Double
        Dim PWidth1, PWidth2, PWidth3, PWidth4, PWidth5, PWidth6, PWidth7, PWidth8, PWidth9, PWidth10 As Long
        Dim Row1, Row2, processid As Integer, Col As Integer
        Dim RsReport As New ADODB.Recordset
        Dim rs_party1 As New ADODB.Recordset, rs_product1 As New ADODB.Recordset
        Dim rs_product As ADODB.Recordset
        Dim rs_com As ADODB.Recordset, rs_com1 As ADODB.Recordset

        Dim RsSaleAmt As ADODB.Recordset, Qt As Double, SQL As String, j_cnt As Double
        Dim PartySerial As Integer, tpname As String

        Dim tqty As Double
        Dim rs_pqty As ADODB.Recordset, rs_pston As ADODB.Recordset, ston As Long

        Dim tpcode As Double
        Dim comcode As String
        Dim partycode As String
        Dim crrs As ADODB.Recordset, tcraddamt As Double
        Dim trscod As String, trsname As String, agentcode As String
        Dim cname As String

        Dim ctrnsdr As String, ctrnscode As String, crs As ADODB.Recordset, crs1 As ADODB.Recordset
        Dim pcode1 As Integer
        Dim recousu As Long
        Dim tpmqty As Double

        Dim [Type] As String
        tcraddamt = 0

        Dim tcname As String, cprtype As String
        Dim FOrm As Object
        FOrm = myform

        'Main Query

        sqlsrt = "select party.pname as pparty,PARTY.PCODE from party where pcode in (" & P_TCOM & ") order by pname"
        rs_party1 = Nothing
        rs_party1 = New ADODB.Recordset
        ' A static cursor is used so RecordCount is available for sizing the grid below.
        rs_party1.Open(sqlsrt, conn, ADODB.CursorTypeEnum.adOpenStatic)


        sqlsrt = "select party.pname as pparty,PARTY.PCODE from party where pcode in (" & P_TPROD1 & ") order by pname"
        rs_product1 = Nothing
        rs_product1 = New ADODB.Recordset
        rs_product1.Open(sqlsrt, conn, ADODB.CursorTypeEnum.adOpenStatic)


        ' Rows equals parties plus 5, which covers header row 0, blank row 1, data from row 2, a
        ' spacer row and the grand total. For example, 3 parties give 8 rows, with data in rows 2
        ' to 4 and the total in row 6. Columns equal companies plus 2, for the name column and the
        ' TOTAL column.
        FOrm.MSHFlexGrid1.Rows = rs_party1.RecordCount + 5
        myform.MSHFlexGrid1.set_Cols(rs_product1.RecordCount + 2)
        FOrm.MSHFlexGrid1.fixedRows = 1

        Dim tot_col As Integer
        tot_col = rs_product1.RecordCount + 2
        ' Col_sum is indexed by grid column from 0 to tot_col, so index companies+1 collects the
        ' sum of all row totals.
        Dim Col_sum(tot_col) As Double

        ' A letterformat of 0 shows the form and turns on the progress window below. Any other
        ' value hides the form and skips the progress checks.
        If letterformat = 0 Then FOrm.Show Else FOrm.Hide

        ' These flags only choose the column 0 header. If both are 1, the later COMPANY NAME text
        ' wins.
        If P_PARTY = 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        End If

        If c_party = 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY NAME")
        End If


        myform.MSHFlexGrid1.set_ColWidth(0, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)


        ' With no column codes there is nothing to tabulate. The recordsets and connection are
        ' closed, leaving the grid with just its first header cell.
        If rs_product1.RecordCount <= 0 Then
            If rs_party1.State = 1 Then rs_party1.Close()
            If rs_product1.State = 1 Then rs_product1.Close()
            conn.Close()
            Exit Sub
        Else
            rs_product1.MoveFirst()
        End If

        ' Column headers follow rs_product1 in name order. When the loop ends, Col is one past the
        ' last company, which is where TOTAL goes.
        Col = 1
        Do While rs_product1.EOF = False
            myform.MSHFlexGrid1.set_TextMatrix(0, Col, rs_product1.Fields("pparty").Value)
            myform.MSHFlexGrid1.set_ColWidth(Col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Col, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(Col, 7)
            rs_product1.MoveNext()
            Col = Col + 1
        Loop

        myform.MSHFlexGrid1.set_TextMatrix(0, Col, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(Col, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Col, 7)

        rs_party1.MoveFirst()
        ' Data starts at row 2, so row 1 stays blank under the fixed header.
        Row1 = 2

        If letterformat = 0 Then FOrm.Show Else FOrm.Hide
        ' The caption reads Party-Company when h_cdt1 equals cdt1 and Company-Party otherwise.
        ' Only the title text changes, not the layout.
        If h_cdt1 = cdt1 Then
            FOrm.Label3.Font = New Font(FOrm.Label3.Font.name.ToString, CSng(FOrm.Label3.Font.size), FontStyle.Bold)
            FOrm.Label3.Text = "Party-Company Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            FOrm.Label3.Font = New Font(FOrm.Label3.Font.name.ToString, CSng(FOrm.Label3.Font.size), FontStyle.Bold)
            FOrm.Label3.Text = "Company-Party Wise Product Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        FOrm.Text = "|| [ Party-Company ] Wise Comparative Analysis ||"

        Dim nRec As Long
        Dim ammsg As String
        nRec = rs_party1.RecordCount

        Do While rs_party1.EOF = False
            If letterformat = 0 Then
                Dim indRec As Integer
                Dim frcoll As Long
                indRec = CInt(rs_party1.AbsolutePosition)
                frcoll = indRec
                ammsg = "Party / Company Wise Comparative Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                ' AbsolutePosition 1 marks the first row, which opens the progress window. On
                ' later rows, a True from pmsProcessStatus closes both recordsets and the
                ' connection and ends the report with only the rows filled so far.
                If Val(frcoll) = 1 Then
                    processid = pmsSetProcess("Please Wait !!! Preparing Report.....", ammsg)
                Else
                    If pmsProcessStatus(processid, "") Then
                        If rs_party1.State = 1 Then rs_party1.Close()
                        If rs_product1.State = 1 Then rs_product1.Close()
                        conn.Close()
                        Exit Sub
                    End If
                End If
                msg = "Gathering Information....."
            End If

            ' The column recordset is rewound for every row, so each row walks the companies in
            ' the same order as the headers.
            rs_product1.MoveFirst()
            Col = 1
            Do While rs_product1.EOF = False

                myform.MSHFlexGrid1.set_TextMatrix(Row1, 0, rs_party1.Fields("pparty").Value)

                ' With P_PARTY = 1, the column code is the company and the row code is the party.
                ' Otherwise the roles swap, so the same loop serves both orientations.
                If P_PARTY = 1 Then
                    comcode = rs_product1.Fields("PCODE").Value
                    partycode = rs_party1.Fields("PCODE").Value
                Else
                    comcode = rs_party1.Fields("PCODE").Value
                    partycode = rs_product1.Fields("PCODE").Value
                End If


                'For Credit Note
                If oncredit = 1 Then
                    ' tcraddamt is reset for each cell, so the credit subtracted belongs only to
                    ' this pair. AMT is zero here, so the cell ends up as sales minus credits. For
                    ' example, sales of 500 and credits of 120 give 380.00, and tsum also takes
                    ' the -120.
                    tcraddamt = 0
                    If onnet = 1 Then
                        ' With onnet = 1, each line's taxamount is added before discounts are
                        ' subtracted. Otherwise the amount is quantity times rate1 less discount.
                        sqlstr1 = "SELECT (Sum((creditdetail.quantity*creditdetail.rate1) + creditdetail.taxamount) -Sum(creditdetail.discount)) AS AMOUNT " _
                               & "FROM (creditdetail LEFT JOIN credit ON creditdetail.creditno = credit.creditno) " _
                               & "LEFT JOIN product ON creditdetail.pno1 = product.pno1 " _
                               & "WHERE product.COMPANY= " & comcode & " AND credit.PCODE=" & partycode _
                               & " AND credit.creditdate Between #" & p_Dt1 & "# and # " & p_Dt2 & "#;"
                    Else
                        sqlstr1 = "SELECT (Sum(creditdetail.quantity*creditdetail.rate1) -Sum(creditdetail.discount)) AS AMOUNT " _
                              & "FROM (creditdetail LEFT JOIN credit ON creditdetail.creditno = credit.creditno) " _
                              & "LEFT JOIN product ON creditdetail.pno1 = product.pno1 " _
                              & "WHERE product.COMPANY= " & comcode & " AND credit.PCODE=" & partycode _
                              & " AND credit.creditdate Between #" & p_Dt1 & "# and # " & p_Dt2 & "#;"
                    End If

                    RsReport = Nothing
                    RsReport = New ADODB.Recordset
                    RsReport.Open(sqlstr1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ' Every returned row is summed, skipping the NULL that SUM yields when no
                    ' credit lines match.
                    RsReport.MoveFirst()
                    Do While Not RsReport.EOF
                        If Not IsDBNull(RsReport.Fields("AMOUNT").Value) Then
                            tcraddamt = tcraddamt + RsReport.Fields("AMOUNT").Value
                        End If
                        RsReport.MoveNext()
                    Loop
                    If RsReport.State = 1 Then RsReport.Close()
                    AMT = AMT - tcraddamt
                    tsum = tsum - tcraddamt
                End If

                If onnet = 1 Then
                    ' P_RTYPE picks the source. Distribution reads sale only, TransferOut reads
                    ' transferout only, and any other value combines both. The net branch adds
                    ' tax, while the gross branch below leaves it out.
                    If P_RTYPE = "Distribution" Then
                        sqlstr1 = "Select (sum((saledetail.quantity * saledetail.rate) + saledetail.tax ) " _
                              & "- Sum(saledetail.discount)) As AMOUNT " _
                              & "FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                              & "LEFT JOIN product ON product.pno1=saledetail.pno1)" _
                              & "WHERE PRODUCT.COMPANY = " & comcode & " AND SALE.PCODE =" & partycode _
                              & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    ElseIf P_RTYPE = "TransferOut" Then
                        sqlstr1 = "Select (sum((transferoutdetail.quantity * transferoutdetail.rate) + transferoutdetail.tax ) " _
                              & "- Sum(transferoutdetail.discount)) As AMOUNT " _
                              & "FROM ((transferoutdetail LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno)" _
                              & "LEFT JOIN product ON product.pno1=transferoutdetail.pno1)" _
                              & "WHERE PRODUCT.COMPANY = " & comcode & " AND transferout.PCODE =" & partycode _
                              & " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    Else
                        sqlstr1 = "Select (sum((saledetail.quantity * saledetail.rate) + saledetail.tax ) " _
                              & "- Sum(saledetail.discount)) As AMOUNT " _
                              & "FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                              & "LEFT JOIN product ON product.pno1=saledetail.pno1)" _
                              & "WHERE PRODUCT.COMPANY = " & comcode & " AND SALE.PCODE =" & partycode _
                              & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                        ' UNION ALL keeps both aggregate rows even when they are equal, so the
                        ' loop below adds sale and transfer-out together. A plain UNION would
                        ' merge two identical totals into one.
                        sqlstr1 = sqlstr1 & " union all " _
                             & "Select (sum((transferoutdetail.quantity * transferoutdetail.rate) + transferoutdetail.tax ) " _
                             & "- Sum(transferoutdetail.discount)) As AMOUNT " _
                             & "FROM ((transferoutdetail LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno)" _
                             & "LEFT JOIN product ON product.pno1=transferoutdetail.pno1)" _
                             & "WHERE PRODUCT.COMPANY = " & comcode & " AND transferout.PCODE =" & partycode _
                             & " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    End If
                Else
                    If P_RTYPE = "Distribution" Then
                        sqlstr1 = "Select (sum(saledetail.quantity * saledetail.rate) " _
                            & "- Sum(saledetail.discount)) As AMOUNT " _
                            & "FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                            & "LEFT JOIN product ON product.pno1=saledetail.pno1)" _
                            & "WHERE PRODUCT.COMPANY = " & comcode & " AND SALE.PCODE =" & partycode _
                            & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    ElseIf P_RTYPE = "TransferOut" Then
                        sqlstr1 = "Select (sum(transferoutdetail.quantity * transferoutdetail.rate) " _
                            & " - Sum(transferoutdetail.discount)) As AMOUNT " _
                            & "FROM ((transferoutdetail LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno)" _
                            & "LEFT JOIN product ON product.pno1=transferoutdetail.pno1)" _
                            & "WHERE PRODUCT.COMPANY = " & comcode & " AND transferout.PCODE =" & partycode _
                            & " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    Else
                        sqlstr1 = "Select (sum(saledetail.quantity * saledetail.rate) " _
                            & " - Sum(saledetail.discount)) As AMOUNT " _
                            & "FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
                            & "LEFT JOIN product ON product.pno1=saledetail.pno1)" _
                            & "WHERE PRODUCT.COMPANY = " & comcode & " AND SALE.PCODE =" & partycode _
                            & " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                        sqlstr1 = sqlstr1 & " union all " _
                            & "Select (sum(transferoutdetail.quantity * transferoutdetail.rate) " _
                            & " - Sum(transferoutdetail.discount)) As AMOUNT " _
                            & "FROM ((transferoutdetail LEFT JOIN transferout ON transferout.invno=transferoutdetail.invno)" _
                            & "LEFT JOIN product ON product.pno1=transferoutdetail.pno1)" _
                            & "WHERE PRODUCT.COMPANY = " & comcode & " AND transferout.PCODE =" & partycode _
                            & " AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    End If
                End If

                RsReport = Nothing
                RsReport = New ADODB.Recordset
                RsReport.Open(sqlstr1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                RsReport.MoveFirst()
                ' Each non-NULL AMOUNT row adds to both the cell and the row total. For example,
                ' sales of 300 and transfer-out of 200 give 500 for this cell, less any credit
                ' already subtracted.
                Do While Not RsReport.EOF
                    If Not IsDBNull(RsReport.Fields("AMOUNT").Value) Then
                        AMT = AMT + RsReport.Fields("AMOUNT").Value
                        tsum = tsum + RsReport.Fields("AMOUNT").Value
                    End If
                    RsReport.MoveNext()
                Loop


                ' The format always shows two decimals and no group separators, so 1234.5 becomes
                ' "1234.50" and 0 becomes "0.00".
                myform.MSHFlexGrid1.set_TextMatrix(Row1, Col, Format(AMT, "######0.00"))
                Col_sum(Col) = Col_sum(Col) + AMT

                ' The reset matters because the credit step for the next cell subtracts from
                ' whatever AMT still holds.
                AMT = 0

                If Not IsNothing(RsReport) Then
                    If RsReport.State = 1 Then RsReport.Close()
                    RsReport = Nothing
                End If

                Col = Col + 1
                rs_product1.MoveNext()
            Loop

            ' After the inner loop, Col points at the TOTAL column, which receives the row total.
            myform.MSHFlexGrid1.set_TextMatrix(Row1, Col, Format(tsum, "######0.00"))
            Col_sum(Col) = Col_sum(Col) + tsum
            tsum = 0

            Row1 = Row1 + 1
            rs_party1.MoveNext()
        Loop


        ' This extra step leaves one blank row between the last data row and the grand total.
        Row1 = Row1 + 1

        ' CellBackColor applies to the current Row and Col, so each cell is selected before it is
        ' coloured.
        FOrm.MSHFlexGrid1.Row = Row1
        FOrm.MSHFlexGrid1.Col = 0
        FOrm.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(Row1, 0, "GRAND TOTAL : ")


        rs_product1.MoveFirst()
        Col = 1
        Do While rs_product1.EOF = False
            FOrm.MSHFlexGrid1.Row = Row1
            FOrm.MSHFlexGrid1.Col = Col
            FOrm.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Row1, Col, Format(Col_sum(Col), "#######0.00"))

            Col = Col + 1
            rs_product1.MoveNext()
        Loop
        FOrm.MSHFlexGrid1.Row = Row1
        FOrm.MSHFlexGrid1.Col = Col
        FOrm.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Col is now the TOTAL column, and its Col_sum entry is the sum of every row total, giving
        ' the overall figure.
        myform.MSHFlexGrid1.set_TextMatrix(Row1, Col, Format(Col_sum(Col), "#########0.00"))

        If Not IsNothing(rs_party1) Then
            If rs_party1.State = 1 Then rs_party1.Close()
            rs_party1 = Nothing
        End If
        If Not IsNothing(rs_product1) Then
            If rs_product1.State = 1 Then rs_product1.Close()
            rs_product1 = Nothing
        End If

        ' Rows is at least 5 at this point, so the first branch runs and fixes one header row.
        If FOrm.MSHFlexGrid1.Rows > 1 Then
            FOrm.MSHFlexGrid1.FixedRows = 1
            FOrm.mshflexgrid1.fixedrows = 1
        Else
            FOrm.MSHFlexGrid1.Rows = FOrm.MSHFlexGrid1.Rows + 1
            FOrm.MSHFlexGrid1.FixedRows = 1
            FOrm.mshflexgrid1.fixedrows = 1
        End If

        ' Closes the progress window opened on the first data row.
        pmsCloseProcess(processid)

        ' The log entry records the form caption and at most the first 200 characters of the
        ' report title.
        WriteUserlog(FOrm.Text, Mid(CStr(FOrm.Label3.Text), 1, 200), constring, LoginOperator)
        FOrm = Nothing


        conn.Close()
        RsReport = Nothing
        rs_party1 = Nothing
        rs_product1 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Splits the input on commas and trims each item. An item is kept in its original text only if
    ''' it parses as a number with an optional leading sign and decimal point under the invariant
    ''' culture. For example, " 12, 7a ,-3" gives "12,-3". Nothing is returned as is, and input with
    ''' no numeric item yields an empty string.
    ''' </summary>
    Private Shared Function NumericIdList(ByVal ids As String) As String
        If ids Is Nothing Then Return ids
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In ids.Split(","c)
            Dim code As String = item.Trim()
            Dim n As Double
            If Double.TryParse(code, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, n) Then parts.Add(code)
        Next
        Return String.Join(",", parts.ToArray())
    End Function
End Class
