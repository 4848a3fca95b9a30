' Builds a product-wise "top party" sales report into the flex grid on the passed form. It
' composes SQL over sale and/or transfer-out detail rows, filtered by the given product codes and
' date range, and totals the net amount per product, party and district. Rows come back sorted by
' product, with the highest net first, and a single pass writes product headings, party rows,
' per-product subtotals and a grand total into the grid. It then sets the form caption and title
' label, writes a user log entry, and closes the progress indicator opened at the start.
Partial Public Class EvneVex
    Private Sub MR_productwisetopreport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal Item1Code As String, ByVal tblType As Long, ByVal groupType As Long, ByVal isGroup As Boolean, ByVal FromTbl As Long, ByVal Record As Long, ByVal Item1Name As String, ByVal LoginOperator As String)
        ' Any failing statement, such as the connection, a query or a field read, is skipped and
        ' execution moves on, so the grid, title and log are still written after a failure.
        On Error Resume Next
        Dim clsErObj As New clsPmsErrorLog
        Dim connection As New ADODB.Connection
        connection.Open(constring)

        Dim cnt As Integer
        Dim chkCounter As Integer
        Dim partyCount As Integer

        Dim processTitle As String
        Dim rptTitle As String = ""
        Dim productName As String
        Dim productWiseString As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset


        Dim tempSrNo As Integer
        Dim tempNetAmt As Double
        Dim tempNetAmt1 As Double
        Dim tempNetAmt2 As Double

        Dim tempRecordQty As Long
        Dim tempRecordQty1 As Long
        Dim tempRecordQty2 As Long

        Dim TempQueryString As String
        Dim TempQueryString1 As String
        Dim TempQueryString2 As String

        Dim tempSQLString1 As String
        Dim Q3 As String
        Dim Q4 As String

        Dim SortField As String

        Dim ShowGroupTextCaption As String
        Dim CoNameHead As Object = myform.MSHFlexGrid1

        ' Resetting Rows to 0 and then 1 discards any earlier report; row 0 becomes the header and
        ' is made fixed near the end. Alignment 1 is left-centre and 7 is right-centre in the flex
        ' grid alignment enumeration.
        CoNameHead.set_Cols(3)
        CoNameHead.Rows = 0
        CoNameHead.Rows = CoNameHead.Rows + 1
        CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 0, "PARTY")
        CoNameHead.set_ColWidth(0, 4500)
        CoNameHead.set_ColAlignment(0, 1)
        CoNameHead.set_ColAlignmentFixed(0, 1)
        CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 1, "HQtr NAME")
        CoNameHead.set_ColWidth(1, 1500)
        CoNameHead.set_ColAlignment(1, 1)
        CoNameHead.set_ColAlignmentFixed(1, 1)
        CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 2, "NET SALE")
        CoNameHead.set_ColWidth(2, 1500)
        CoNameHead.set_ColAlignment(2, 7)
        CoNameHead.set_ColAlignmentFixed(2, 7)
        ' The grouped layout gets an extra blank row; the final cursor placement moves to row 2 to
        ' match it.
        If isGroup = True Then
            CoNameHead.Rows = CoNameHead.Rows + 1
        End If

        If cnt = 0 Then
            processTitle = "Top Party Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The handle returned here must be passed to pmsCloseProcess at the end to dismiss the
            ' same progress indicator.
            chkCounter = pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
        End If
        If tblType = 4 Then
            ' Each detail line's net is quantity*rate-discount, summed per product, party and
            ' district; for example qty 10, rate 5, discount 3 gives 47. The LEFT JOINs keep
            ' invoices whose party or district has no match, which is why HqtrName may be Null.
            ' Dates are #-delimited literals in month/day/year order.
            Q3 = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, Sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS NetAmt2 FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON saledetail.pno1 = [product].[pno1] where saledetail.pno1 in (" & Item1Code & ") and sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname"
            ' Uses the same column names and order as the sale query, so the two can be combined
            ' with UNION ALL.
            Q4 = "SELECT [product].[pname] AS GroupName, party.pname AS CustName, district.districtname AS HqtrName, Sum((transferoutdetail.quantity*transferoutdetail.rate)-transferoutdetail.discount) AS NetAmt2 FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1] where transferoutdetail.pno1 in (" & Item1Code & ") and transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# GROUP BY [product].[pname], party.pname, district.districtname"
            rptTitle = "Product Wise"
        End If

        tempSrNo = 0
        rptTitle = rptTitle & " Top Party Analysis"
        ' Despite its name, this is a GROUP BY for the outer query. It merges a party that appears
        ' in both sale and transfer-out data into one row per product.
        SortField = " Group By GroupName,CustName,HqtrName "
        ShowGroupTextCaption = " Order by GroupName,netamt DESC"
        productWiseString = " "
        If FromTbl = 1 Then
            TempQueryString = "Select " & productWiseString & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & Q3 & ")" & SortField
            TempQueryString1 = "Select distinct groupname from (" & Q3 & ")"
            rptTitle = rptTitle & " (Sale)"
        ElseIf FromTbl = 2 Then
            TempQueryString = "Select " & productWiseString & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & Q4 & ")" & SortField
            TempQueryString1 = "Select distinct groupname from (" & Q4 & ")"
            rptTitle = rptTitle & " (Tout)"
        Else
            TempQueryString = "Select " & productWiseString & " GroupName,custname,hqtrname,sum(netamt2) as netamt from (" & Q3 & " union all " & Q4 & ")" & SortField
            TempQueryString1 = "Select distinct groupname from (" & Q3 & " union all " & Q4 & ")"
            rptTitle = rptTitle & " (Sale/Tout)"
        End If
        ' Despite its name, this is the ORDER BY. Records arrive grouped by product with the
        ' largest net first, and the loop's change-of-product detection depends on that grouping.
        TempQueryString2 = "select * from (" & TempQueryString & ") " & ShowGroupTextCaption

        ''Getting Group Distinct Names ////////////
        If isGroup = True Then
            TempQueryString1 = "Select distinct groupname from (" & TempQueryString & ")"
            rptTitle = rptTitle & " [Grouped]"
        End If
        rptTitle = rptTitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")


        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount returns the real count rather than -1.
        rs.Open(TempQueryString2, connection, ADODB.CursorTypeEnum.adOpenStatic)

        tempNetAmt = 0
        tempNetAmt1 = 0
        tempRecordQty = 0
        tempRecordQty1 = 0
        tempRecordQty2 = 0
        Dim strArrayItem As Object() = Split(Item1Name, ",")
        If Not isGroup Then
            If rs.RecordCount > 0 Then
                Dim prcode As String = ""
                ' Control-break loop: tempSQLString1 holds the previous product name. The first
                ' record differs from it, so it always opens a product heading.
                While rs.EOF = False
                    If tblType = 4 Then
                        productName = rs.Fields("GroupName").Value
                        If productName <> tempSQLString1 Then
                            ' A subtotal is written only when the product just closed had more
                            ' than one party. For example, three parties give "TOTAL PARTY:3" with
                            ' their summed net; a single party gets no total row.
                            If tempSrNo > 1 Then

                                'Party Level SubTotal
                                CoNameHead.Rows = CoNameHead.Rows + 1
                                CoNameHead.row = CoNameHead.Rows - 1
                                CoNameHead.col = 0
                                CoNameHead.cellFontBold = True
                                CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 0, "TOTAL PARTY:" & CStr(Val(tempSrNo)))
                                CoNameHead.row = CoNameHead.Rows - 1
                                CoNameHead.col = 2
                                CoNameHead.cellFontBold = True
                                CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 2, Format(tempNetAmt2, "#0.00"))
                            End If
                            ' The closed product's party count is added to the grand count before
                            ' the counters reset. Rows+2 leaves a blank spacer and then a yellow
                            ' heading row holding the new product name.
                            partyCount = partyCount + tempSrNo
                            tempSrNo = 0
                            tempNetAmt2 = 0
                            CoNameHead.Rows = CoNameHead.Rows + 2
                            CoNameHead.row = CoNameHead.Rows - 1
                            CoNameHead.col = 0
                            CoNameHead.cellBackColor = Color.Yellow
                            CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 0, rs.Fields("GroupName").Value)
                        End If
                        tempSQLString1 = rs.Fields("GroupName").Value
                    End If
                    CoNameHead.Rows = CoNameHead.Rows + 1
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 0, rs.Fields("custname").Value)

                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 1, IIf(IsDBNull(rs.Fields("hqtrname").Value), "", rs.Fields("hqtrname").Value))
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 2, Format(rs.Fields("netamt").Value, "#0.00"))

                    ' tempNetAmt and tempNetAmt1 run across all records, and tempNetAmt1 feeds the
                    ' grand total. tempNetAmt2 is per product and is cleared at each product
                    ' break.
                    tempNetAmt = Val(tempNetAmt) + rs.Fields("netamt").Value
                    tempNetAmt1 = Val(tempNetAmt1) + rs.Fields("netamt").Value
                    tempNetAmt2 = tempNetAmt2 + Val(rs.Fields("netamt").Value.ToString)
                    tempRecordQty1 = tempRecordQty1 + 1
                    tempRecordQty = tempRecordQty + 1
                    tempSrNo = tempSrNo + 1

                    rs.MoveNext()
                End While
                ' The last product has no following break, so its parties and subtotal are handled
                ' after the loop.
                partyCount = partyCount + tempSrNo
                'Party Level SubTotal
                If tempSrNo > 1 Then
                    CoNameHead.Rows = CoNameHead.Rows + 1
                    CoNameHead.row = CoNameHead.Rows - 1
                    CoNameHead.col = 0
                    CoNameHead.cellFontBold = True
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 0, "TOTAL PARTY:" & CStr(Val(tempSrNo)))
                    CoNameHead.row = CoNameHead.Rows - 1
                    CoNameHead.col = 2
                    CoNameHead.cellFontBold = True
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 1, 2, Format(tempNetAmt2, "#0.00"))
                End If
                ' With 5 rows before this step, Rows becomes 8. The total goes in row 6, leaving
                ' row 5 as a spacer and row 7 blank. It is shown only when more than one record
                ' was listed.
                If tempRecordQty > 1 Then
                    'Grand Total
                    CoNameHead.Rows = CoNameHead.Rows + 3
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 2, 0, "GRAND TOTAL : " & CStr(partyCount))
                    CoNameHead.set_TextMatrix(CoNameHead.Rows - 2, 2, Format(Val(tempNetAmt1), "#0.00"))

                    CoNameHead.Row = CoNameHead.Rows - 2
                    CoNameHead.Col = 0
                    CoNameHead.CellFontBold = True
                    CoNameHead.CellBackColor = Color.Yellow
                    CoNameHead.Col = 2
                    CoNameHead.CellFontBold = True
                    CoNameHead.CellBackColor = Color.Yellow
                End If
            End If

        End If

        ' With no data rows, one row is added so that setting FixedRows to 1 still leaves a
        ' non-fixed row, as the grid requires.
        If tempRecordQty = 0 Then
            CoNameHead.Rows = CoNameHead.Rows + 1
        End If
        CoNameHead.FixedRows = 1
        CoNameHead.Col = 0
        If isGroup = True Then
            CoNameHead.Row = 2
        Else
            CoNameHead.Row = 1
        End If
        CoNameHead = Nothing
        With myform
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Top Party Analysis (Special Report) ||"
            .Label3.Text = rptTitle
        End With

        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' The title is cut to its first 200 characters for the log entry.
        WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(chkCounter)


        connection.Close()
        rs = Nothing
        ' Requests a full garbage collection after the connection and recordset references are
        ' released.
        GC.Collect()
    End Sub

End Class
