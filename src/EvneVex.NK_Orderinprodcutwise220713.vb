' Builds a sale-order summary in the form's grid, with one line per party and product showing
' summed quantity, free quantity and amount for the given date range and party codes. The query
' returns rows sorted by party, then product. A single pass over them writes a yellow party
' heading whenever the party changes, then the product lines beneath it. Running sums p5 to p7
' hold the current party; they are written as a bold TOTAL row when that party had more than one
' product, then folded into p8 to p10 for the final G TOTAL row. A progress window opens on the
' first record and is polled on each later one, so the user can stop the report part way.
Partial Public Class EvneVex
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted between # marks in the query, so they must already be date text
    ''' the database reads; cdt1 and cdt2 only feed the captions. P_TPROD1 is pasted into an IN list
    ''' and must be a comma-separated list of party codes, such as "7,9,12". A letterformat of 0
    ''' shows the form, and any other value hides it.
    ''' </summary>
    Sub NK_Orderinprodcutwise220713(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim objErr As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim rsmain As New ADODB.Recordset
        Dim d1 As Date
        Dim ct As String

        Dim pprn As Integer
        Dim ff As Integer
        Dim rowno As Integer
        Dim sum1 As String
        Dim tp As String
        Dim cp As String
        Dim p5 As Double
        Dim p6 As Double
        Dim p7 As Double
        Dim p8 As Double
        Dim p9 As Double
        Dim p10 As Double
        Dim p11 As Long
        Dim p12 As Long
        Dim df20 As Integer
        Dim status As String
        Dim SqlStrTemp, PartyOld As String

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "Sale Order Product Wise [Special Other Report]"
        myform.Label3.Text = "Sale Order Product Wise" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Now.Date, "dd/MM/yy")
        ' Row 0 is the heading and row 1 stays blank, so data starts at row 2. Every written line
        ' adds one more row, so a spare row always exists at rowno.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.Fixedrows = 1

        ff = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, ff, "PARTY / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(ff, 2800)
        myform.MSHFlexGrid1.set_ColAlignment(ff, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ff, 1)

        ff = ff + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ff, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(ff, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(ff, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ff, 7)

        ff = ff + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ff, "FREE")
        myform.MSHFlexGrid1.set_ColWidth(ff, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(ff, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ff, 7)

        ff = ff + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ff, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(ff, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ff, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ff, 7)


        ff = ff + 1

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ff = 0
        SqlStrTemp = "SELECT PARTY.PNAME AS PARTY,product.pname AS PRODUCT," _
                     & "SUM(OrderIndetail.quantity) AS QTY, SUM(OrderIndetail.free)AS FREE, " _
                     & "SUM(OrderIndetail.amount)AS AMT FROM " _
                     & "((OrderIndetail LEFT JOIN product ON product.pno1=OrderIndetail.pno1)" _
                     & "LEFT JOIN OrderIn ON OrderIn.SNO=OrderIndetail.sno)" _
                     & "LEFT JOIN party ON party.pcode=OrderIn.pcode WHERE " _
                     & "ORDERIN.[DATE] between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND " _
                     & "ORDERIN.PCODE IN (" & P_TPROD1 & ") " _
                     & " GROUP BY product.pname,party.pname ORDER BY party.pname,product.pname"

        rsmain = Nothing
        rsmain = New ADODB.Recordset
        ' A static cursor gives real values for RecordCount and AbsolutePosition, which the empty
        ' check and the progress logic below rely on.
        rsmain.Open(SqlStrTemp, cn, ADODB.CursorTypeEnum.adOpenStatic)

        Dim i As Integer
        Dim O As Integer
        Dim RecNo, MaxRec As Long
        Dim PMS_Msg As String
        Dim ProcessMsg As String
        Dim NewParty As String

        ' With no matching orders the grid keeps only its headings, but the user log is still
        ' written and the connection closed below.
        If rsmain.RecordCount > 0 Then
            rsmain.MoveFirst()
            rowno = 2
            p12 = rsmain.RecordCount
            Do While Not rsmain.EOF
                ' AbsolutePosition is 1-based, so position 1 opens the progress window and keeps
                ' its handle in i for the status checks on every later record.
                O = rsmain.AbsolutePosition
                RecNo = O
                ProcessMsg = "Sale Order Product Wise" & " Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(RecNo) = 1 Then
                    i = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessMsg)
                Else
                    ' A True status ends the report at once: the recordset and connection are
                    ' closed, and no totals or user log are written.
                    If pmsProcessStatus(i, "") = True Then
                        rsmain.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                PMS_Msg = "Gathering Information....."

                NewParty = rsmain.Fields("party").Value

                ' PartyOld starts empty, so the first record always opens a heading. Because the
                ' query groups and sorts by party name, each name's rows arrive together and the
                ' name heads one block.
                If NewParty <> PartyOld Then
                    ' A subtotal row appears only for a party with two or more products; a party
                    ' with one product gets none, since its single line already shows its sums.
                    If MaxRec > 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "TOTAL : " & Val(MaxRec))
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, Format(Val(p5), "#####0.0"))
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 2, Format(Val(p6), "#####0.0"))
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 3, Format(Val(p7), "#####0.00"))
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.CellFontBold = True

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        rowno = rowno + 1
                    End If
                    ' Folding into the grand totals happens for every party, with or without a
                    ' subtotal row. For example, party A with quantities 10 and 5 shows TOTAL : 2
                    ' with 15.0, and party B with a single 3 shows no subtotal. The grand row then
                    ' reads G TOTAL : 3 with 18.0.
                    p11 = p11 + MaxRec
                    MaxRec = 0
                    p8 = p8 + p5
                    p5 = 0
                    p9 = p9 + p6
                    p6 = 0
                    p10 = p10 + p7
                    p7 = 0
                    myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, rsmain.Fields("party").Value)
                    ' Row and col select the cell that CellFontBold and CellBackColor then act on,
                    ' so they are set before each style change.
                    myform.MSHFlexGrid1.Row = rowno
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rowno = rowno + 1
                End If
                PartyOld = rsmain.Fields("party").Value
                ff = 0
                myform.MSHFlexGrid1.set_TextMatrix(rowno, ff, rsmain.Fields("product").Value)
                ff = ff + 1

                ' Quantity and free show one decimal and amount two; for example 15 becomes "15.0"
                ' and 1234.5 becomes "1234.50".
                myform.MSHFlexGrid1.set_TextMatrix(rowno, ff, Format(rsmain.Fields("qty").Value, "####0.0"))
                ff = ff + 1
                p5 = p5 + rsmain.Fields("qty").Value

                myform.MSHFlexGrid1.set_TextMatrix(rowno, ff, Format(rsmain.Fields("free").Value, "#####0.0"))
                ff = ff + 1
                p6 = p6 + rsmain.Fields("free").Value

                myform.MSHFlexGrid1.set_TextMatrix(rowno, ff, Format(rsmain.Fields("amt").Value, "######0.00"))
                ff = ff + 1
                p7 = p7 + rsmain.Fields("amt").Value

                ' MaxRec counts product lines for the current party; it is the figure shown after
                ' "TOTAL :" and is added into p11 for the grand count.
                MaxRec = MaxRec + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rowno = rowno + 1
                rsmain.MoveNext()
            Loop

            ' The last party has no later party change to trigger its subtotal, so the same
            ' subtotal and roll-up steps run once more after the loop.
            If MaxRec > 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "TOTAL : " & Val(MaxRec))
                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, Format(Val(p5), "#####0.0"))
                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, 2, Format(Val(p6), "#####0.0"))
                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rowno, 3, Format(Val(p7), "#####0.00"))
                myform.MSHFlexGrid1.Row = rowno
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rowno = rowno + 1
            End If

            p11 = p11 + MaxRec
            MaxRec = 0
            p8 = p8 + p5
            p5 = 0
            p9 = p9 + p6
            p6 = 0
            p10 = p10 + p7
            p7 = 0

            ' Moving rowno on before writing leaves one blank row between the last line and the
            ' grand total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowno = rowno + 1
            myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "G TOTAL : " & Val(p11))
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(rowno, 1, Format(Val(p8), "#####0.0"))
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(rowno, 2, Format(Val(p9), "#####0.0"))
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(rowno, 3, Format(Val(p10), "#####0.00"))
            myform.MSHFlexGrid1.Row = rowno
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowno = rowno + 1
        End If

        If Not IsNothing(rsmain) Then
            If rsmain.State = 1 Then
                rsmain.Close()
            End If
            rsmain = Nothing
        End If
        ' The log entry takes the form caption and at most the first 200 characters of the heading
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        Call pmsCloseProcess(i)
        cn.Close()
        rsmain = Nothing
        GC.Collect()
    End Sub
End Class
