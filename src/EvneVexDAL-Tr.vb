' Builds a product-wise scheme ledger inside a grid on a form supplied by the caller. For each
' product over a date range it shows sold, free and replacement quantities and values, plus four
' discount tiers. One grouped query over sale lines yields one row per product. For each product
' that moved any stock, a second query walks that product's individual sale lines to split its
' discount into tiers. Running totals from both loops fill a yellow total row placed below the
' last product line, and the finished report is written to the user log.
Imports ADODB
Imports System.Math
Imports stdformat

Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3 and Text, because it is used late-bound. P_TCOM is
    ''' pasted straight into an SQL IN list, so it must already be a comma-separated list in SQL
    ''' syntax. p_Dt1 and p_Dt2 are placed between # delimiters as date literals, so they must
    ''' already be date text the database accepts. cdt1 and cdt2 only feed the captions.
    ''' </summary>
    Public Sub FreeRplDiscountReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, _
                 ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, _
                 ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                 Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Every runtime error is skipped and execution resumes at the next statement. A failed
        ' query or a bad field value therefore leaves cells blank or totals short instead of
        ' stopping the report.
        On Error Resume Next
        Dim actlog As New clsPmsErrorLog
        Dim MainConn As New ADODB.Connection
        Dim SqlStr As String
        Dim rssum As New ADODB.Recordset
        Dim parsec As New ADODB.Recordset
        Dim rsmain As New ADODB.Recordset
        Dim cc As Object
        ' This one connection serves both the per-product summary query and the nested per-product
        ' detail queries. It is closed only at the end, or on the cancel path.
        MainConn.Open(constring)
        With myform
            Dim sname(25) As String
            Dim c As Double
            Dim sql As String
            Dim a, b As Double
            Dim g, gg, ggg, h, hh, hhh, j, jj, jjj As Double
            Dim l, ll, lll As Double
            Dim m, mmm, o As Long
            Dim mm As Double, n As Integer
            Dim mtotal, rc As Double
            Dim g1, aaa, bbb, ccc, ddd, cdiscount As Double
            Dim Total11, Total12, Total13, Total14, Total15 As Double
            Dim coltotal1, coltotal As Double
            Dim pp As Integer, col2 As Double
            cc = myform
            pp = 0
            g = 0
            rc = 0
            c = 0
            Total15 = 0
            jjj = 0
            ' Index 0 is left unused. Heading sname(k) goes to grid column k-1, so column 0 is PNO
            ' and column 14 is TOTAL DISC.
            sname(1) = "PNO"
            sname(2) = "PRODUCT NAME"
            sname(3) = "QTY"
            sname(4) = "AMT"
            sname(5) = "FREE"
            sname(6) = "AMT"
            sname(7) = "RPL"
            sname(8) = "AMT"

            sname(9) = "DISC 1 AMT"
            sname(10) = "DISC 2 AMT"
            sname(11) = "DISC 3 AMT"
            sname(12) = "DISC 4 AMT"
            sname(13) = "T Prod DISC"
            sname(14) = "DISC(Rs)"
            sname(15) = "TOTAL DISC"
            ' Only LetterFormat 0 makes the grid visible on screen. Any other value still fills
            ' the grid fully while the form stays hidden.
            If LetterFormat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' The row count set here is provisional; it is reset to RecordCount + 6 once the
            ' summary query has run.
            .MSHFlexGrid1.Rows = 5
            .MSHFlexGrid1.set_Cols(15)
            .MSHFlexGrid1.Fixedrows = 1
            For pp = 1 To 15
                .MSHFlexGrid1.set_TextMatrix(0, pp - 1, sname(pp))
            Next
            .MSHFlexGrid1.set_ColWidth(0, 800)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 800)
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColWidth(4, 800)
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColWidth(6, 800)
            .MSHFlexGrid1.set_ColWidth(7, 1000)
            .MSHFlexGrid1.set_ColWidth(8, 1500)

            .MSHFlexGrid1.set_ColWidth(9, 1500)

            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)

            .MSHFlexGrid1.set_ColWidth(14, 1500)

            ' In the flex grid alignment constants, 1 is left-centre and 7 is right-centre. Code
            ' and name columns read left, and every numeric column reads right, for both data and
            ' header cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(13, 7)

            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(14, 7)

            .Text = "|| Scheme Ledger(Product Wise) Special Report ||"

            ' A new bold Font is built from the label's current face and size, keeping the face
            ' and making only the weight bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString, CSng(.Label3.Font.size), FontStyle.Bold)
            .Label3.Text = "Scheme Ledger Product Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            coltotal1 = 0
            col2 = 0
            pp = 1
            ' The query groups sale lines by product, summing quantity, free quantity and
            ' replacement quantity, each alongside its value at the line rate. sssdiS1 adds
            ' discountrs and disfornet; it is read back later as sssdis1, which works because
            ' field names are not case-sensitive. Only products of the listed companies within the
            ' date range are included.
            SqlStr = "select PRODUCT.PNAME,PRODUCT.PNO1," & _
                    "sum(quantity) as ss,sum(quantity*rate) as ssamt," & _
                    "sum(freequantity) as ssfree,sum(freequantity*rate) as ssfreers," & _
                    "sum(repqty) as ssrepl,sum(repqty*rate) as ssreplrs," & _
                   "sum(discount) as sssdis,sum(discountrs+disfornet) as sssdiS1" & _
                 " from ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" & _
                 "LEFT JOIN product ON product.pno1=saledetail.pno1)" & _
                 "WHERE PRODUCT.COMPANY IN(" & P_TCOM & ")" & _
                 " AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#" & _
                 "  GROUP BY pname, product.pno1 ORDER BY product.pname"


            parsec = Nothing
            parsec = New ADODB.Recordset

            parsec.Open(SqlStr, MainConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Each product takes at most one grid row from row 1 onward. The total row lands at
            ' most at RecordCount + 3, so six spare rows are always enough.
            .MSHFlexGrid1.Rows = parsec.RecordCount + 6
            parsec.MoveFirst()

            Dim RecCount As Long
            RecCount = parsec.RecordCount
            Dim nCntHandle As Integer

            ' AbsolutePosition is 1 on the first record. That record opens the progress dialog and
            ' keeps its handle, and every later record polls that handle instead.
            Do While Not parsec.EOF
                n = parsec.AbsolutePosition
                Dim nMsg As String
                Dim nStatus As String

                Dim ntot As Long
                ntot = n
                nMsg = "Scheme Ledger Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(ntot) = 1 Then
                    nCntHandle = pmsSetProcess("Please Wait !!! Preparing Report.....", nMsg)
                Else
                    ' When the status call returns True, the recordset and connection are closed
                    ' and the sub leaves at once. Rows already filled stay in the grid, and no
                    ' total row is written.
                    If pmsProcessStatus(nCntHandle, "") Then
                        parsec.Close()
                        MainConn.Close()
                        Exit Sub
                    End If
                End If
                nStatus = "Gathering Information....."

                ' A product gets a grid row only if at least one of sold, free or replacement
                ' quantity is non-null and positive. Products with no movement are skipped without
                ' using up a row number.
                If (Not IsDBNull(parsec.Fields("ss").Value) AndAlso parsec.Fields("ss").Value > 0) Or _
                                (Not IsDBNull(parsec.Fields("ssfree").Value) AndAlso parsec.Fields("ssfree").Value > 0) Or _
                                   (Not IsDBNull(parsec.Fields("ssrepl").Value) AndAlso parsec.Fields("ssrepl").Value > 0) Then
                    .MSHFlexGrid1.set_TextMatrix(pp, 0, parsec.Fields("pno1").Value)
                    .MSHFlexGrid1.set_TextMatrix(pp, 1, parsec.Fields("pname").Value)

                    ' Each null sum shows as zero and is kept out of its running total. g, mm,
                    ' jjj, l, hh and ll carry the column totals for columns 2 to 7.
                    If Not IsDBNull(parsec.Fields("ss").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 2, parsec.Fields("ss").Value)
                        g = g + parsec.Fields("ss").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 2, "0.00")
                    End If
                    If Not IsDBNull(parsec.Fields("ssamt").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 3, Format(parsec.Fields("ssamt").Value, "########0.00"))
                        mm = mm + parsec.Fields("ssamt").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 3, "0.00")
                    End If
                    If Not IsDBNull(parsec.Fields("ssfree").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 4, parsec.Fields("ssfree").Value)
                        jjj = jjj + parsec.Fields("ssfree").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 4, 0)
                    End If
                    ggg = 0
                    If Not IsDBNull(parsec.Fields("ssfreers").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 5, Format(parsec.Fields("ssfreers").Value, "########0.00"))
                        l = l + parsec.Fields("ssfreers").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 5, "0.00")
                    End If
                    If Not IsDBNull(parsec.Fields("ssrepl").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 6, parsec.Fields("ssrepl").Value)
                        hh = hh + parsec.Fields("ssrepl").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 6, 0)
                    End If
                    If Not IsDBNull(parsec.Fields("ssreplrs").Value) Then
                        .MSHFlexGrid1.set_TextMatrix(pp, 7, Format(parsec.Fields("ssreplrs").Value, "########0.00"))
                        ll = ll + parsec.Fields("ssreplrs").Value
                    Else
                        .MSHFlexGrid1.set_TextMatrix(pp, 7, "0.00")
                    End If

                    ' aaa, bbb, ccc and ddd collect this product's tier 1 to 4 discount. a
                    ' collects their combined sum; all five are reset for each product.
                    gg = 0
                    a = 0
                    aaa = 0
                    bbb = 0
                    ccc = 0
                    ddd = 0
                    ' This detail query filters by product number and invoice date only, not by
                    ' company. It reads the stored tier amounts along with the line's overall
                    ' discount.
                    SqlStr = "SELECT discount1Amt,discount2Amt,discount3Amt,discount4Amt," & _
                   " saledetail.amount,saledetail.batchtoprint,saledetail.discountrs," & _
                   "saledetail.disfornet,saledetail.discount " & _
                   " FROM saledetail left JOIN sale ON sale.invno=saledetail.invno WHERE sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                    "AND saledetail.pno1= " & parsec.Fields("PNO1").Value & ""
                    rssum = Nothing
                    rssum = New ADODB.Recordset
                    rssum.Open(SqlStr, MainConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    If rssum.RecordCount > 0 Then
                        rssum.MoveFirst()
                        Do While Not rssum.EOF
                            g1 = 0
                            ' A positive discount1Amt is taken as the tier 1 amount as it stands.
                            If rssum.Fields("discount1Amt").Value > 0 Then
                                aaa = aaa + rssum.Fields("discount1Amt").Value
                                g1 = CDbl(rssum.Fields("discount1Amt").Value)
                            Else
                                ' Otherwise tier 1 is what is left of the line's discount after
                                ' tiers 2 to 4. For example, discount 10 with tiers 2, 1 and 0
                                ' gives cdiscount 3, so 7 goes to tier 1.
                                cdiscount = 0
                                cdiscount = rssum.Fields("discount2Amt").Value + rssum.Fields("discount3Amt").Value + _
                                         rssum.Fields("discount4Amt").Value
                                aaa = aaa + (rssum.Fields("discount").Value - cdiscount)
                                g1 = rssum.Fields("discount").Value - cdiscount
                            End If
                            bbb = bbb + rssum.Fields("discount2Amt").Value
                            ccc = ccc + rssum.Fields("discount3Amt").Value
                            ddd = ddd + rssum.Fields("discount4Amt").Value

                            ' Because g1 is whichever tier 1 value was chosen, a always equals aaa
                            ' + bbb + ccc + ddd. In the example above the line adds 7 + 2 + 1 + 0
                            ' = 10 to a.
                            a = a + (g1 + rssum.Fields("discount2Amt").Value + rssum.Fields("discount3Amt").Value + rssum.Fields("discount4Amt").Value)
                            rssum.MoveNext()
                        Loop
                    End If
                    ' The detail recordset is closed and released for each product before the next
                    ' product's query reopens it.
                    If Not IsNothing(rssum) Then
                        If rssum.State = ADODB.ObjectStateEnum.adStateOpen Then
                            rssum.Close()
                        End If
                        rssum = Nothing
                    End If

                    .MSHFlexGrid1.set_TextMatrix(pp, 8, Format(aaa, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(pp, 9, Format(bbb, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(pp, 10, Format(ccc, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(pp, 11, Format(ddd, "########0.00"))

                    Total11 = Total11 + aaa
                    Total12 = Total12 + bbb
                    Total13 = Total13 + ccc
                    Total14 = Total14 + ddd

                    ' Total15 is a per-row scratch value: the four tier sums here, plus the
                    ' summary discount added below.
                    Total15 = Total15 + (aaa + bbb + ccc + ddd)

                    .MSHFlexGrid1.set_TextMatrix(pp, 12, Format(a, "########0.00"))
                    ' Adding the formatted string converts it back to a number. The column 12
                    ' total is therefore the sum of values rounded to two places, matching what
                    ' the cells show.
                    coltotal1 = coltotal1 + Format(a, "########0.00")
                    ' Column 13 comes from the grouped query, not the detail loop. It is the
                    ' product's total discountrs plus disfornet.
                    .MSHFlexGrid1.set_TextMatrix(pp, 13, Format(parsec.Fields("sssdis1").Value, "########0.00"))
                    Total15 = Total15 + parsec.Fields("sssdis1").Value
                    col2 = col2 + Format(parsec.Fields("sssdis1").Value, "########0.00")
                    ' Column 14 equals column 12 plus column 13. For example, tiers summing to 10
                    ' with a column 13 value of 4.5 show 14.50.
                    .MSHFlexGrid1.set_TextMatrix(pp, 14, Format(Val(Total15), "########0.00"))
                    coltotal = coltotal + Total15
                    ' The reset here keeps one product's total from leaking into the next row. pp
                    ' then advances only for rows actually written.
                    Total15 = 0
                    pp = pp + 1
                End If
                parsec.MoveNext()
            Loop
            ' The summary recordset is released once every product has been processed.
            If Not IsNothing(parsec) Then
                If parsec.State = ADODB.ObjectStateEnum.adStateOpen Then
                    parsec.Close()
                End If
                parsec = Nothing
            End If
            ' pp is now the first unused row, so the total row sits two rows lower, leaving two
            ' blank rows as a gap. Every total cell is selected first so its background can be
            ' coloured yellow.
            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' pp - 1 is the number of products written. With three product rows, pp is 4, the
            ' totals go on row 6, and the label reads "TOTAL : 3".
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 1, "TOTAL : " + LTrim(RTrim(Str(pp - 1))))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The sold quantity total uses the empty format string, so it shows in general number
            ' form. The free and replacement quantity totals use one decimal place.
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 2, Format(g, ""))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 3, Format(mm, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 4, Format(jjj, "########0.0"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 5, Format(l, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 6, Format(hh, "########0.0"))
            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 7, Format(ll, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 8
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 8, Format(Total11, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 9
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 9, Format(Total12, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 10, Format(Total13, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 11, Format(Total14, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 12
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 12, Format(coltotal1, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 13
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 13, Format(col2, "########0.00"))

            .MSHFlexGrid1.Row = pp + 2
            .MSHFlexGrid1.Col = 14
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(pp + 2, 14, Format(coltotal, "########0.00"))
            ' Removing one spare row still leaves the total row inside the grid, since it sits at
            ' least three rows above the old end.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
            pp = pp - 1

            ' The report caption and at most the first 200 characters of the heading label are
            ' logged against the operator. The progress dialog is then closed with the handle from
            ' the first record. If no rows came back, that handle is still 0.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(nCntHandle)
        End With
        ' The connection is closed and the recordset variables are released before a garbage
        ' collection is forced.
        cc = Nothing
        MainConn.Close()
        rssum = Nothing
        parsec = Nothing
        rsmain = Nothing
        GC.Collect()
    End Sub
End Class
