' Builds an order grid for the chosen dates and party codes, broken down by party, product and
' batch, with a total row per party and a grand total at the end. One grouped query returns a row
' per party, product and batch, sorted by party. A single pass over it writes the detail rows and
' keeps per-party sums, which are folded into the grand sums whenever the party changes. The form
' is shown or hidden according to letterformat. A progress window is opened on the first record
' and polled on each later one. NK_CompanyProductwise220713_Main calls it when the batch option is
' ticked, passing its comma list of party codes as P_TPROD1.
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are MM/dd/yyyy strings pasted into the query, while cdt1 and cdt2 only feed
    ''' the captions.
    ''' </summary>
    Public Sub NK_CompanyProductwise_withbtch(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are passed over, so a failed query or a null field leaves cells empty and the
        ' loop carries on.
        On Error Resume Next
        Dim pmsER As New clsPmsErrorLog
        Dim cmnSmGn As New ADODB.Connection
        cmnSmGn.Open(constring)

        ' gridRow is the next grid row to write; recPos and recNo hold the record's 1-based place
        ' and are used only to tell the first record from the rest.
        Dim gridCol As Integer, gridRow As Integer, recPos As Integer
        Dim processCaption As String, partyName As String, sqlText As String, prevParty As String
        ' The grp sums belong to the current party and are reset at each party change; the tot
        ' sums collect the folded group sums for the grand total row.
        Dim grpQty As Double, grpFree As Double, grpAmt As Double
        Dim totQty As Double, totFree As Double, totAmt As Double
        Dim grpItems As Long, totItems As Long
        Dim statusText As String
        Dim processId As Integer
        Dim recCount As Long, recNo As Long


        Dim rs As New ADODB.Recordset
        ' letterformat 0 shows the form on screen; any other value keeps it hidden while the grid
        ' is still filled.
        If letterformat = 0 Then
            CType(myform, Object).Show()
        Else
            CType(myform, Object).Hide()
        End If 'REPTPRINT
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        CType(myform, Object).Text = "Order Out Product Wise"
        myform.Label3.Text = "Order Out Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Now.Date, "dd/MM/yy")
        gridCol = 0
        ' Three rows with one fixed header means row 1 stays blank and data starts at row 2. Each
        ' written row adds one more grid row, so gridRow always has an empty row to land on.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.Cols = 5
        myform.MSHFlexGrid1.Fixedrows = 1
        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre; text columns go left
        ' and the three numeric columns go right.
        CType(myform, Object).MSHFlexGrid1.TextMatrix(0, gridCol) = "COMPANY / PRODUCT"
        myform.MSHFlexGrid1.ColWidth(gridCol) = 2500
        myform.MSHFlexGrid1.ColAlignment(gridCol) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(gridCol) = 1
        gridCol = gridCol + 1

        ' The batch column's heading comes from BatchName for this connection rather than from a
        ' fixed string.
        CType(myform, Object).MSHFlexGrid1.TextMatrix(0, gridCol) = BatchName(constring)
        CType(myform, Object).MSHFlexGrid1.ColWidth(gridCol) = 1000
        CType(myform, Object).MSHFlexGrid1.ColAlignment(gridCol) = 1
        CType(myform, Object).MSHFlexGrid1.ColAlignmentFixed(gridCol) = 1
        gridCol = gridCol + 1

        myform.MSHFlexGrid1.TextMatrix(0, gridCol) = "ITEMS"
        myform.MSHFlexGrid1.ColWidth(gridCol) = 1200
        myform.MSHFlexGrid1.ColAlignment(gridCol) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(gridCol) = 7
        gridCol = gridCol + 1

        myform.MSHFlexGrid1.TextMatrix(0, gridCol) = "FREE"
        myform.MSHFlexGrid1.ColWidth(gridCol) = 1200
        myform.MSHFlexGrid1.ColAlignment(gridCol) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(gridCol) = 7
        gridCol = gridCol + 1

        myform.MSHFlexGrid1.TextMatrix(0, gridCol) = "AMT"
        myform.MSHFlexGrid1.ColWidth(gridCol) = 1600
        myform.MSHFlexGrid1.ColAlignment(gridCol) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(gridCol) = 7
        gridCol = gridCol + 1

        ' gridCol goes back to 0 because each detail row is written starting from column 0.
        gridCol = 0

        ' Rows are grouped by party, product and batch and sorted by party first. The party-change
        ' test below relies on this, because each party's rows must be contiguous. The stock join
        ' fills batchno only when a stock row matches both product and batch; otherwise batchno is
        ' null. P_TPROD1 is pasted in as the IN list, for example 12,40.
        sqlText = "SELECT PARTY.PNAME AS PARTY,product.pname AS PRODUCT,stock.batchno,SUM(companyorderdetail.quantity) AS QTY, SUM(companyorderdetail.free)AS FREE, SUM(companyorderdetail.amount)AS AMT FROM (((companyorderdetail LEFT JOIN product ON product.pno1=companyorderdetail.pno1)LEFT JOIN companyorder ON companyorder.SNO=companyorderdetail.sno)LEFT JOIN party ON party.pcode=companyorder.pcode)left join stock on " & _
        " companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno" & _
        " WHERE companyorder.[DATE] between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND companyorder.PCODE IN (" & P_TPROD1 & ") " & _
        " GROUP BY product.pname,stock.batchno,party.pname ORDER BY party.pname,product.pname,stock.batchno"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(sqlText, cmnSmGn, ADODB.CursorTypeEnum.adOpenStatic)
        ' With no rows, only the headers are written, and there is no log entry and no progress
        ' close.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
            gridRow = 2
            recCount = rs.RecordCount
            Do While Not rs.EOF
                recPos = rs.AbsolutePosition
                recNo = recPos
                processCaption = "Order Out Product Wise Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress window and every later record polls it. A
                ' true reply closes the connection and leaves with the rows written so far and no
                ' totals.
                If Val(recNo) = 1 Then
                    processId = pmsSetProcess("Please Wait !!! Preparing Report.....", processCaption)
                Else
                    If pmsProcessStatus(processId, "") Then
                        rs.Close()
                        cmnSmGn.Close()
                        rs = Nothing
                        Exit Sub
                    End If
                End If

                statusText = "Gathering Information....."
                ' prevParty starts empty, so the first record always counts as a new party and
                ' gets a header row.
                partyName = rs.Fields("party").Value
                If partyName <> prevParty Then

                    ' A party total row is written only when the finished party had more than one
                    ' detail row; for example, rows with qty 5 and 3 give TOTAL : 2 and 8.0. A
                    ' party with a single row gets no total row, but its sums still pass into the
                    ' grand sums.
                    If grpItems > 1 Then
                        CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 0) = "TOTAL : " & Val(grpItems)
                        myform.MSHFlexGrid1.Row = gridRow
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 2) = Format(Val(grpQty), "#####0.0")
                        myform.MSHFlexGrid1.Row = gridRow
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellFontBold = True
                        CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 3) = Format(Val(grpFree), "#####0.0")
                        myform.MSHFlexGrid1.Row = gridRow
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 4) = Format(Val(grpAmt), "#####0.00")
                        myform.MSHFlexGrid1.Row = gridRow
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        gridRow = gridRow + 1
                    End If
                    ' Folding runs on every party change, including the first one when all sums
                    ' are zero, so the grand sums equal the sum of every detail row.
                    totItems = totItems + grpItems
                    grpItems = 0
                    totQty = totQty + grpQty
                    grpQty = 0
                    totFree = totFree + grpFree
                    grpFree = 0
                    totAmt = totAmt + grpAmt
                    grpAmt = 0
                    ' The party header row is bold, and only its column 0 cell is coloured yellow.
                    myform.MSHFlexGrid1.TextMatrix(gridRow, 0) = rs.Fields("party").Value
                    myform.MSHFlexGrid1.Row = gridRow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    gridRow = gridRow + 1
                End If
                prevParty = rs.Fields("party").Value
                gridCol = 0
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, gridCol) = rs.Fields("product").Value
                gridCol = gridCol + 1
                ' A null batch leaves the batch cell blank instead of writing a null into it.
                If Not IsDBNull(rs.Fields("batchno").Value) Then
                    CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, gridCol) = rs.Fields("batchno").Value
                End If
                gridCol = gridCol + 1
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, gridCol) = Format(rs.Fields("qty").Value, "####0.0")
                gridCol = gridCol + 1
                grpQty = grpQty + rs.Fields("qty").Value
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, gridCol) = Format(rs.Fields("free").Value, "#####0.0")
                gridCol = gridCol + 1
                grpFree = grpFree + rs.Fields("free").Value
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, gridCol) = Format(rs.Fields("amt").Value, "######0.00")
                gridCol = gridCol + 1
                grpAmt = grpAmt + rs.Fields("amt").Value
                ' grpItems counts the party's detail rows and is the number shown after TOTAL :.
                grpItems = grpItems + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                gridRow = gridRow + 1
                rs.MoveNext()
            Loop
            ' No party change closes the last party, so its total row and folding are done here,
            ' with the same more-than-one-row rule.
            If grpItems > 1 Then
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 0) = "TOTAL : " & Val(grpItems)
                myform.MSHFlexGrid1.Row = gridRow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 2) = Format(Val(grpQty), "#####0.0")
                myform.MSHFlexGrid1.Row = gridRow
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 3) = Format(Val(grpFree), "#####0.0")
                myform.MSHFlexGrid1.Row = gridRow
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 4) = Format(Val(grpAmt), "#####0.00")
                myform.MSHFlexGrid1.Row = gridRow
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                gridRow = gridRow + 1
            End If
            totItems = totItems + grpItems
            grpItems = 0
            totQty = totQty + grpQty
            grpQty = 0
            totFree = totFree + grpFree
            grpFree = 0
            totAmt = totAmt + grpAmt
            grpAmt = 0
            ' One blank row separates the last party from the grand total row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            gridRow = gridRow + 1
            ' totItems is the count of all detail rows. The grand total cells get a yellow
            ' background instead of bold text.
            CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 0) = "G TOTAL : " & Val(totItems)
            myform.MSHFlexGrid1.Row = gridRow
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
            CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 2) = Format(Val(totQty), "#####0.0")
            myform.MSHFlexGrid1.Row = gridRow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
            CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 3) = Format(Val(totFree), "#####0.0")
            myform.MSHFlexGrid1.Row = gridRow
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
            CType(myform, Object).MSHFlexGrid1.TextMatrix(gridRow, 4) = Format(Val(totAmt), "#####0.00")
            myform.MSHFlexGrid1.Row = gridRow
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackcolor = Color.Yellow
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            gridRow = gridRow + 1

            ' The log receives the form title and at most the first 200 characters of the caption.
            Call WriteUserlog(CType(myform, Object).Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            Call pmsCloseProcess(processId)
        End If
        ' The connection is closed on every path that reaches here, whether or not any rows were
        ' found.
        cmnSmGn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
