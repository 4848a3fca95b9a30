' Builds the detailed replacement in/out register on the form's grid. For each selected party with
' replacement-out invoices in the date range, it lists that party's out detail lines. It then
' lists the replacement-in lines whose Rploutno matches those invoice numbers. Each block ends
' with a count and totals, followed by the party's balance quantity and amount. Per-party totals
' restart for every party, while four running totals carry across all parties into the closing
' grand balance. A progress indicator lets the user cancel, and a user-log entry is written only
' when the grid is complete.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are placed as text between # marks in the queries, while cdt1 and cdt2
    ''' appear only in the titles. pcode is spliced into an IN list, so it must hold comma-separated
    ''' party codes.
    ''' </summary>
    Sub RG_RplInOutRegister_Detailsub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_CNT As Object, ByVal pcode As Object, ByVal LoginOperator As String)
        ' Runtime errors are skipped and the next line runs. Only the opening of the party query
        ' checks Err explicitly.
        On Error Resume Next
        Dim RowSet As Object
        Dim pStr As Object
        Dim pname_New As Object
        Dim pname_old As Object
        Dim oStr As Object
        Dim invstr As String
        Dim TQty As Double
        Dim TAmt As Double
        Dim TInQty As Double
        Dim TInAmt As Double
        ' TQty/TAmt and TInQty/TInAmt are reset for each party. TQty1/TAmt1 and tQty2/tAmt2 are
        ' never reset, so they hold the grand totals across all parties.
        Dim TQty1 As Double
        Dim TAmt1 As Double
        Dim tQty2 As Double
        Dim tAmt2 As Double
        Dim Kount As Object
        Dim Ser As Object
        Dim SerVal As Object
        Dim ProcCnt As Object
        Dim StatusText As Object
        Dim orep As New clsPmsErrorLog
        Dim RepName As String
        Dim dbcon1 As New ADODB.Connection
        dbcon1.Open(constring)
        ' Shrinking the grid to zero rows and columns first drops any previous report's cells
        ' before the new layout is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim RS As New ADODB.Recordset

        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(8)

        myform.MSHFlexGrid1.FixedCols = 0
        ' Row 0 is the fixed header. Row 1 stays blank and data starts at row 2.
        myform.MSHFlexGrid1.fixedRows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        ' Alignment 1 left-aligns the text columns; 7 right-aligns the numeric ones.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
        myform.MSHFlexGrid1.set_ColWidth(2, 4000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 5)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Rpl In Out Register (Detail)"
        myform.Label3.Text = "Rpl In Out Register Detail From " & cdt1 & " To " & cdt2
        myform.Show()
        ' RowSet is the next row to write. Every advance of RowSet is matched by the same growth
        ' in Rows, so Rows stays RowSet + 1 and the target row always exists (start: RowSet 2,
        ' Rows 3).
        RowSet = 2
        pStr = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=party.pcode where replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pcode in (" & pcode & ") order by party.pname"
        Dim RS1 As Object
        RS1 = Nothing
        RS1 = New ADODB.Recordset
        ' Clearing first means an error skipped earlier cannot be mistaken for a failure of this
        ' query.
        Err.Clear()
        RS1.Open(pStr, dbcon1, ADODB.CursorTypeEnum.adOpenStatic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If dbcon1.State = 1 Then dbcon1.Close()
            Exit Sub
        End If
        While RS1.EOF = False
            pname_old = RS1.Fields("pname").Value
            ' pname_New is empty on the first pass, so the first party always gets a heading. A
            ' name repeated under a different pcode shares the earlier heading but still gets its
            ' own Out and In blocks.
            If pname_old <> pname_New Then
                ' Cell formatting applies to the current Row and Col, so both are set before the
                ' font and colour properties.
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = RowSet
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, RS1.Fields("pname").Value)
                RowSet = RowSet + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If

            pname_New = RS1.Fields("pname").Value
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Out Report")
            RowSet = RowSet + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' Per-party state restarts here: the invoice list, the Out and In totals, and the line
            ' count.
            invstr = ""
            TQty = 0
            TAmt = 0
            TInQty = 0
            TInAmt = 0
            Kount = 0
            ' Ordering by Val(invno) sorts invoice numbers numerically, so "10" follows "9" rather
            ' than "1".
            oStr = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode=" & RS1.Fields("pcode").Value & " and replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  order by val(replaceout.invno)"
            RS = Nothing
            RS = New ADODB.Recordset
            RS.Open(oStr, dbcon1, ADODB.CursorTypeEnum.adOpenStatic)
            While RS.EOF = False
                ' With the static cursor, AbsolutePosition 1 marks the first record of this
                ' party's out lines. That record opens the progress indicator; every later record
                ' polls it.
                Ser = RS.AbsolutePosition
                SerVal = Ser
                RepName = "Rpl In Out Register (Detail) " & cdt1 & " To " & cdt2
                If Val(SerVal) = 1 Then
                    ProcCnt = pmsSetProcess("Please Wait !!! Preparing Report.....", RepName)
                Else
                    ' True from the status check means cancel. The recordsets and connection are
                    ' closed and the grid is left partly filled, with no user-log entry.
                    If pmsProcessStatus(ProcCnt, "") = True Then
                        If RS.State = 1 Then RS.Close()
                        If RS1.State = 1 Then RS1.Close()
                        dbcon1.Close()
                        Exit Sub
                    End If
                End If
                StatusText = "Gathering Information....."
                ' Collects this party's out invoice numbers as a comma-joined list, e.g.
                ' "101,105,110", which feeds the In query's IN list.
                If invstr = "" Then
                    invstr = RS.Fields("invno").Value
                Else
                    invstr = invstr & "," & RS.Fields("invno").Value
                End If
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 0, RS.Fields("invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 1, RS.Fields("invdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, RS.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 3, RS.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 4, RS.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 5, RS.Fields("FixQty").Value)
                ' The Fix Amt column shows FixRate with two decimals, and the same value is summed
                ' as the amount.
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 6, Format(RS.Fields("FixRate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 7, RS.Fields("remarks").Value)
                TQty = TQty + RS.Fields("FixQty").Value
                TAmt = TAmt + RS.Fields("FixRate").Value
                Kount = Kount + 1
                ' The same fix quantity and rate also feed the grand totals, which are never
                ' reset.
                TQty1 = TQty1 + RS.Fields("FixQty").Value
                TAmt1 = TAmt1 + RS.Fields("FixRate").Value
                RowSet = RowSet + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                RS.MoveNext()
            End While

            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' The Out total row shows the line count under the name column, with quantity and
            ' amount totals under Fix Qty and Fix Amt.
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Total : " & Kount)
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 5, TQty)
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 6, Format(TAmt, "########0.00"))
            ' Advancing by 2 leaves a blank row between the Out totals and the In heading.
            RowSet = RowSet + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "In Report")
            RowSet = RowSet + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            If RS.State = 1 Then RS.Close()

            ' Selects replacement-in lines whose Rploutno is one of the out invoice numbers
            ' gathered above, in numeric order.
            oStr = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
                   " replaceindetail.amount,replacein.remarks FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno)" & _
                   " LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & Rpt_Marks(Rpt_Items(invstr)) & ") order by val(replacein.Rploutno)"
            RS = Nothing
            RS = New ADODB.Recordset
            ' The statement is opened through Rpt_CmdT with the connection and the invoice items,
            ' so no separate connection argument is passed.
            RS.Open(Rpt_CmdT(dbcon1, CStr(oStr), Rpt_Items(invstr)), , ADODB.CursorTypeEnum.adOpenStatic)
            Kount = 0
            While RS.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 0, RS.Fields("Rploutno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 1, RS.Fields("creditdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, RS.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 3, RS.Fields("batchno").Value)
                ' In lines leave Rim Qty empty and put their quantity under Fix Qty, so it lines
                ' up against the Out fix quantities it is balanced with.
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 5, RS.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 6, Format(RS.Fields("amount").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(RowSet, 7, RS.Fields("remarks").Value)
                TInQty = TInQty + RS.Fields("quantity").Value
                TInAmt = TInAmt + RS.Fields("amount").Value
                tQty2 = tQty2 + RS.Fields("quantity").Value
                tAmt2 = tAmt2 + RS.Fields("amount").Value
                Kount = Kount + 1
                RowSet = RowSet + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


                RS.MoveNext()
            End While
            ' Closes the indicator opened on this party's first out record.
            pmsCloseProcess(ProcCnt)
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Total : " & Kount)
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 5, TInQty)
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 6, Format(TInAmt, "########0.00"))
            RowSet = RowSet + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' Subtraction binds tighter than &, so the difference is computed before
            ' concatenation. For example, TQty 16 and TInQty 12 show "Balance Qty. : 4".
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Balance Qty. : " & TQty - TInQty)
            RowSet = RowSet + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = RowSet
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' Balance amount is the summed FixRate minus the summed in amount. For example, 500.00
            ' − 320.50 shows 179.50.
            myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Balance Amt. : " & Format(TAmt - TInAmt, "########0.00"))
            RowSet = RowSet + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            RS1.MoveNext()
        End While
        ' After all parties, the grand balances come from the never-reset totals and are
        ' highlighted in yellow.
        RowSet = RowSet + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = RowSet
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Total Balance Qty. : " & TQty1 - tQty2)
        RowSet = RowSet + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = RowSet
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(RowSet, 2, "Total Balance Amt. : " & Format(TAmt1 - tAmt2, "########0.00"))
        ' Rows grows once more without RowSet, leaving one spare row after the last line.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' RS1 is released only when it is still open.
        If Not IsNothing(RS1) Then
            If RS1.State = 1 Then
                RS1.Close()
                RS1 = Nothing
            End If
        End If
        If RS.State = 1 Then RS.Close()
        dbcon1.Close()
        ' Logs the form title and at most the first 200 characters of the report caption for the
        ' operator. This runs only when the report finishes.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
    End Sub

End Class
