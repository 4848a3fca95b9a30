' Builds a return-to-supplier report in the form's grid, grouping products under each selected
' supplier account and showing how much of each product was returned in the date range. For every
' party picked by code, a product list is read from debit notes whose product belongs to that
' party. Each product then triggers separate sum queries for statuses F, B and E, a running total,
' and a replacement query. The replacement source depends on qtype: purchases plus transfers in,
' purchases only, or transfers in only. A progress window opens on the first party and is polled
' on each later one, letting the user stop the report.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are placed between # marks in every query and must be date text the database
    ''' reads; cdt1 and cdt2 only feed the captions. p_tprod is a comma-separated list of party
    ''' codes placed in an IN list. Each party's pcode and each product's PNO1 are placed into later
    ''' queries the same way.
    ''' </summary>
    Public Sub NK_PRODUCT_WISE_RETURN_SUPPLIER(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal p_tprod As String, ByVal IN_CLUDERETURN As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim ERRFILE As New clsPmsErrorLog
        Dim cn As Connection
        cn = New Connection
        cn.Open(constring)
        Dim tupd As Double, trmk As String, ts As String, msg As Integer, cnt As Long

        Dim rolrs As New ADODB.Recordset
        Dim party As String
        Dim partyrs As New ADODB.Recordset
        Dim productrs As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim myboundary As Integer
        Dim msgmsg As String
        Dim coltot(6) As Double

        myform.MSHFlexGrid1.Rows = 2
        ' The eight columns hold product number, name, the three return quantities, their total,
        ' the replacement quantity and the balance left after replacement.
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Return To Supplier Product Wise"
        myform.Label3.Text = "Return To Supplier Product Wise From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        Dim colCntr As Integer
        'Field Headings
        colCntr = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "PNO1") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 1) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1000) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 1)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "PRODUCT NAME") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 1) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 3000) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 1)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "SALES RETURN") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1600) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "BREAKAGE") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1600) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "EXPIRY") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1500) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "TOTAL") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1600) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "P RPL") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1500) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, colCntr, "BALANCE ") : myform.MSHFlexGrid1.set_ColAlignment(colCntr, 7) : myform.MSHFlexGrid1.set_ColWidth(colCntr, 1600) : myform.MSHFlexGrid1.set_ColAlignmentFixed(colCntr, 7)
        colCntr = colCntr + 1



        Dim rowcntr As Integer
        rowcntr = 0

        ' Row 0 is the heading and row 1 stays blank, so the first party heading lands on row 2.
        ' Each later line first moves rowcntr on and adds a grid row, which keeps rowcntr inside
        ' the grid.
        rowcntr = rowcntr + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' A code in p_tprod that is not a type 2 account is dropped here, so it gets no block in
        ' the grid.
        party = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 AND party.pcode in(" & p_tprod & ") ORDER BY party.pname"
        partyrs = Nothing
        partyrs = New ADODB.Recordset
        ' A static cursor gives a usable RecordCount and AbsolutePosition, which the empty check
        ' and the first-party test rely on.
        partyrs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If partyrs.RecordCount > 0 Then
            While Not partyrs.EOF
                msg = partyrs.AbsolutePosition
                cnt = msg
                msgmsg = "Return to Supplier Product Wise From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                ' Position 1 opens the progress window and keeps its handle in myboundary. On
                ' later parties, a True status closes the party recordset and connection and ends
                ' the report without showing the form or writing the user log.
                If Val(cnt) = 1 Then
                    myboundary = pmsSetProcess("Please Wait !!! Preparing Report.....", msgmsg)
                Else
                    If pmsProcessStatus(myboundary, "") Then
                        If partyrs.State = 1 Then partyrs.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                ts = "Gathering Information....."
                ' The right joins start from the debit detail rows, but the filter on
                ' product.company keeps only lines whose product belongs to the current party.
                ' DISTINCT lists each such product once, however many notes it appears on.
                party = "select distinct product.pname,product.pno1 " & _
                        "from (product RIGHT JOIN DEBITDETAIL ON DEBITDETAIL.PNO1=PRODUCT.PNO1)" & _
                        "RIGHT JOIN DEBIT ON DEBIT.CREDITNO=DEBITDETAIL.CREDITNO " & _
                        "where product.company in (" & partyrs.Fields("pcode").Value & ") " & _
                        "AND DEBIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                        "order by product.pname"
                productrs = Nothing
                productrs = New ADODB.Recordset
                productrs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The yellow party heading in the name column is written only when the party has
                ' at least one product, so parties with no returns in the range leave nothing in
                ' the grid.
                If productrs.RecordCount > 0 Then
                    rowcntr = rowcntr + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = rowcntr
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(rowcntr, 1, partyrs.Fields("PNAME").Value)
                End If
                Do While Not productrs.EOF
                    ' tupd and colCntr restart for each product, so the TOTAL column sums only
                    ' this product's F, B and E quantities.
                    tupd = 0
                    colCntr = 0
                    rowcntr = rowcntr + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, productrs.Fields("PNO1").Value)
                    colCntr = colCntr + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, productrs.Fields("PNAME").Value)
                    colCntr = colCntr + 1

                    'itemwise grouping
                    party = "select sum(debitdetail.quantity+debitdetail.quantityfree) as qty " & _
                            "from (debitdetail left join debit on debit.creditno=debitdetail.creditno) " & _
                            "where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ") and status='F'"
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' Each sum adds quantity and free quantity. When no F line exists the sum is
                    ' Null and this cell shows an empty string, while the B and E columns below
                    ' show "0.00" and "0" in that case. A Null adds nothing to tupd.
                    myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, rs.Fields("QTY").Value.ToString) : colCntr = colCntr + 1
                    If Not IsDBNull(rs.Fields("QTY").Value) Then
                        tupd = tupd + rs.Fields("QTY").Value
                    End If

                    ' Each sum recordset is closed and released before the next query reuses rs.
                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                    End If

                    party = "select sum(debitdetail.quantity+debitdetail.quantityfree) as qty " & _
                            "from (debitdetail left join debit on debit.creditno=debitdetail.creditno) " & _
                            "where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ") and status='B'"
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not IsDBNull(rs.Fields("QTY").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, rs.Fields("QTY").Value) : colCntr = colCntr + 1
                        tupd = tupd + rs.Fields("QTY").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, "0.00") : colCntr = colCntr + 1
                    End If

                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                    End If

                    party = "select sum(debitdetail.quantity+debitdetail.quantityfree) as qty " & _
                            "from (debitdetail left join debit on debit.creditno=debitdetail.creditno) " & _
                            "where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                            "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ") and status='E'"
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not IsDBNull(rs.Fields("QTY").Value) Then
                        tupd = tupd + rs.Fields("QTY").Value
                        ' E quantities are formatted with two decimals; the F and B columns show
                        ' the database value as returned.
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, VB.Format(rs.Fields("QTY").Value, "########0.00")) : colCntr = colCntr + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, "0") : colCntr = colCntr + 1
                    End If

                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                    End If

                    ' For example, F 10, B 2 and no E lines give a TOTAL of "12.00", with the
                    ' expiry cell showing "0".
                    myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, VB.Format(tupd, "########0.00"))
                    colCntr = colCntr + 1

                    ' table check
                    If qtype = 1 Then
                        ts = "SELECT SUM(purchasedetail.qtyrepl) AS QTY1 FROM (purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno) " & _
                             "where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                             "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ")"
                        trmk = "SELECT SUM(TRANSFERINdetail.qtyrepl) AS QTY1 FROM (TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) " & _
                               "where TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                               "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ") "
                        party = "SELECT SUM(QTY1) AS QTY FROM (" & ts & " UNION ALL " & trmk & ")"
                    ElseIf qtype = 2 Then
                        party = "SELECT SUM(purchasedetail.qtyrepl) AS QTY FROM (purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno) " & _
                             "where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                             "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ")"
                    ElseIf qtype = 3 Then
                        party = "SELECT SUM(TRANSFERINdetail.qtyrepl) AS QTY FROM (TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) " & _
                               "where TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                               "AND PNO1 IN (" & productrs.Fields("PNO1").Value & ")"
                    End If
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(party, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' BALANCE is the returned total less the replacement; continuing the example,
                    ' a replacement of 5 shows P RPL 5 and BALANCE 7. With no replacement lines, P
                    ' RPL shows "0" and BALANCE equals the total.
                    If Not IsDBNull(rs.Fields("QTY").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, rs.Fields("QTY").Value) : colCntr = colCntr + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, tupd - rs.Fields("QTY").Value) : colCntr = colCntr + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, "0") : colCntr = colCntr + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rowcntr, colCntr, tupd)
                    End If

                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                    End If
                    productrs.MoveNext()
                Loop
                ' The product recordset is closed after each party so a fresh one can be opened
                ' for the next.
                If Not IsNothing(productrs) Then
                    If productrs.State = 1 Then productrs.Close()
                    productrs = Nothing
                End If
                partyrs.MoveNext()
            End While
        End If
        If Not IsNothing(partyrs) Then
            If partyrs.State = 1 Then partyrs.Close()
            partyrs = Nothing
        End If

        ' The form is shown only after all rows are written, and the progress window is closed
        ' after that.
        myform.Show()
        pmsCloseProcess(myboundary)
        ' The log call reads the form caption and label, so it must come before myform is set to
        ' Nothing. That assignment clears only this method's copy, as the parameter is passed
        ' ByVal.
        WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform = Nothing
        cn.Close()
        rolrs = Nothing
        partyrs = Nothing
        rs = Nothing
        productrs = Nothing
        GC.Collect()
    End Sub


End Class
