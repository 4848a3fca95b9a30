' Builds a detailed replacement out/in register in a caller-supplied form's grid for a chosen date
' range and set of parties, reading from an ADODB connection. Dates come from the arguments, the
' company year or Sk_CallDateDialog, and parties from the selection left in SK_FrmCusparty after
' Sk_LoadCusparty. For each party found in replaceout, the grid gets a heading, an out section of
' replaceout detail lines, and an in section of replacein lines linked back to those out invoice
' numbers. Each section has count and sum rows, followed by the party's balance. Running grand
' totals across all parties give the final balance rows.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound, so it must expose MSHFlexGrid1, Label3, Text and Show at run time. The
    ''' date arguments are ByVal, so reassigning them at the end of the date step changes nothing
    ''' for the caller.
    ''' </summary>
    Public Sub RG_RplInOutRegister_Detail_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)

        ' Any failing statement is skipped and the next one runs, so no error reaches the caller.
        ' A failed party query is shown in a message and ends the report; another failed query
        ' simply adds no rows to the grid.
        On Error Resume Next

        ' Every Exit Sub below closes this connection first, and the end of a completed report
        ' closes it too.
        Dim Sk_connection1 As New ADODB.Connection
        Dim Rs_Party As ADODB.Recordset
        Dim OutRep As ADODB.Recordset
        Dim Sk_SqlString As String
        Dim v_party As String
        Dim PartyChkFlag As Integer
        Dim i As Integer
        Dim row As Integer

        Dim strcdt1 As String
        Dim strcdt2 As String

        Sk_connection1.Open(constring)

        ' The grid is emptied before any prompt, so cancelling the date or party step leaves the
        ' form blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' cdt1 and cdt2 are shared fields; the queries, the form label and the date dialog path
        ' all work from them rather than the arguments.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then

            Dim Rs_Cmp As ADODB.Recordset
            Dim SqlString As String

            Rs_Cmp = New ADODB.Recordset

            SqlString = "SELECT yearfrom, yearto,prefix From company"

            Rs_Cmp.Open(SqlString, Sk_connection1, ADODB.CursorTypeEnum.adOpenStatic)

            ' Comparing a date with "12:00:00 AM" matches the bare midnight value an unset Date
            ' holds, so a missing range counts the same as an invalid one.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' With no usable range, the company table's year bounds become the range. h_cdt1
                ' is also set from yearfrom for use elsewhere.
                cdt1 = Rs_Cmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs_Cmp.Fields("yearto").Value
                cdt1.AddDays(1)

                h_cdt1 = Rs_Cmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else

                cdt1 = cddt1
                cdt2 = cddt2
            End If


            Rs_Cmp.Close()

            ' On this path the dialog is always shown. A return value of 5 ends the report before
            ' any party selection.
            If Sk_CallDateDialog(constring, 0) = 5 Then Sk_connection1.Close() : Exit Sub
        Else

            ' When UseReportDateUniv is set, the dialog only appears if the range is missing or
            ' invalid.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then Sk_connection1.Close() : Exit Sub

            End If

        End If


        ' The range is rendered month-first because the queries embed it between # delimiters as
        ' date literals.
        strcdt1 = Format(cdt1, "MM/dd/yyyy")
        strcdt2 = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2


        Dim mstr As String
        Dim mtitle As String
        Dim mwidth As String
        Dim mvisible As String


        ' These four strings are the query, comma-separated column titles, widths and visibility
        ' flags for the party list, one entry per selected column.
        mstr = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"
        mtitle = "PARTY,CODE,ADDRESS,CITY,STATE"

        mwidth = "3000,1000,2500,1500,1000"
        mvisible = "1,1,1,1,1"


        ' The outcome is read afterwards from SK_FrmCusparty: its cbCheckReject box and its grid.
        Sk_LoadCusparty(mstr, 0, mtitle, mwidth, mvisible, 1, Sk_connection1, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked reject box closes the connection, and nothing is drawn.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Sk_connection1.Close()


        Else


            ' A grid with only its header row has no parties, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then

                Sk_connection1.Close()
                Exit Sub

            End If


            PartyChkFlag = 0

            v_party = ""


            ' A 1 in column 1 marks a chosen row, and column 3 holds the party code. For example,
            ' ticking codes 12 and 15 gives "12,15", later placed unquoted in an IN list.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If v_party = "" Then

                        v_party = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        v_party = v_party & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    PartyChkFlag = 1

                End If
            Next


            ' When nothing is ticked, every listed party's code is used instead.
            If PartyChkFlag = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If v_party = "" Then

                        v_party = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        v_party = v_party & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If


                Next
            End If


            OutRep = New ADODB.Recordset

            ' The grid starts at three rows while writing starts at row 2. Every later step adds
            ' to Rows exactly what it adds to row, so Rows stays at row + 1 and the current row
            ' always exists.
            myform.MSHFlexGrid1.Rows = 3
            myform.MSHFlexGrid1.Set_Cols(8)
            myform.MSHFlexGrid1.FixedCols = 0

            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
            ' Text columns use alignment 1, and the quantity and amount columns (4 to 6) use 7.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1200)

            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColWidth(1, 1400)

            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColWidth(2, 4000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColWidth(3, 1600)

            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColWidth(4, 1000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColWidth(5, 1000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)

            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColWidth(7, 2000)


            myform.Text = "Rpl In Out Register (Detail)"

            ' The label shows the range in default date form, not the month-first query form.
            myform.Label3.Text = "Rpl In Out Register Detail From " & cdt1 & " To " & cdt2
            myform.Show()

            row = 2

            Dim recon As Integer

            Dim invnolist As String
            Dim OutQty As Double
            Dim OutAmt As Double

            Dim InQty As Double
            Dim InAmt As Double

            ' TIQty/TIAmt collect out figures and TOQty/TOAmt in figures across all parties; they
            ' are never reset inside the party loop.
            Dim TIQty As Double
            Dim TIAmt As Double

            Dim TOQty As Double
            Dim TOAmt As Double

            Dim xcol As String
            ' xlpname starts as Nothing, so the first party always gets a heading.
            Dim xlpname As Object

            ' Only parties with replaceout rows in the range are listed, one row per distinct name
            ' and code, ordered by name.
            Sk_SqlString = "select distinct party.pname,party.pcode from replaceout left join party " & _
                            "on replaceout.pcode=party.pcode where replaceout.invdate between #" & _
                            strcdt1 & "# and #" & strcdt2 & "# and party.pcode in (" & v_party & ") order by party.pname"

            Rs_Party = New ADODB.Recordset

            ' Clearing first makes the check below reflect only this Open, not an error skipped
            ' earlier under Resume Next.
            Err.Clear()
            Rs_Party.Open(Sk_SqlString, Sk_connection1, ADODB.CursorTypeEnum.adOpenStatic)
            If Err.Number <> 0 Then
                MsgBox(Err.Description)
                If Sk_connection1.State = ADODB.ObjectStateEnum.adStateOpen Then Sk_connection1.Close()
                Exit Sub
            End If

            While Not Rs_Party.EOF


                xcol = Rs_Party.Fields("pname").Value

                ' A heading is written only when the name changes. Two codes sharing one name get
                ' a single heading, but each still gets its own out/in sections.
                If xcol <> xlpname Then
                    myform.mshflexgrid1.Col = 2
                    myform.mshflexgrid1.row = row

                    myform.mshflexgrid1.CellFontItalic = True
                    myform.mshflexgrid1.CellFontBold = True
                    myform.mshflexgrid1.CellBackColor = Color.Yellow

                    myform.mshflexgrid1.set_TextMatrix(row, 2, Rs_Party.Fields("pname").Value)
                    row = row + 2

                    myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 2
                End If

                xlpname = Rs_Party.Fields("pname").Value

                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.row = row

                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 2, "Out Report")
                row = row + 1
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1


                ' Per-party counters and sums restart here; invnolist gathers this party's out
                ' invoice numbers for the in query.
                invnolist = ""

                OutQty = 0.0
                OutAmt = 0.0

                InQty = 0.0
                InAmt = 0.0

                recon = 0

                ' Sorting by val(invno) orders invoice numbers numerically, so "9" comes before
                ' "10".
                Sk_SqlString = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, " & _
                                "replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks " & _
                                "FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 " & _
                                "where replaceout.pcode=" & Rs_Party.Fields("pcode").Value & " and replaceout.invdate between #" & strcdt1 & "# and #" & strcdt2 & "#  order by val(replaceout.invno)"


                ' The recordset still holds the previous party's in query and must be closed
                ' before it can be opened again.
                If OutRep.State = ADODB.ObjectStateEnum.adStateOpen Then
                    OutRep.Close()
                End If

                OutRep.Open(Sk_SqlString, Sk_connection1, ADODB.CursorTypeEnum.adOpenStatic)

                While Not OutRep.EOF

                    ' One entry is added per detail line, so an invoice with several lines appears
                    ' several times in the list.
                    If invnolist = "" Then
                        invnolist = OutRep.Fields("invno").Value
                    Else
                        invnolist = invnolist & "," & OutRep.Fields("invno").Value
                    End If


                    myform.mshflexgrid1.set_TextMatrix(row, 0, OutRep.Fields("invno").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 1, OutRep.Fields("invdate").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 2, OutRep.Fields("pname").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 3, OutRep.Fields("batchno").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 4, OutRep.Fields("quantity").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 5, OutRep.Fields("FixQty").Value)
                    ' The format keeps two decimals with no grouping, so 1234.5 shows as
                    ' "1234.50".
                    myform.mshflexgrid1.set_TextMatrix(row, 6, Format(OutRep.Fields("FixRate").Value, "########0.00"))
                    myform.mshflexgrid1.set_TextMatrix(row, 7, OutRep.Fields("remarks").Value)

                    ' The out amount total sums FixRate as stored per line, matching what the Fix
                    ' Amt column shows.
                    OutQty = OutQty + OutRep.Fields("FixQty").Value
                    OutAmt = OutAmt + OutRep.Fields("FixRate").Value

                    ' recon counts detail lines, not distinct invoices.
                    recon = recon + 1

                    TIQty = TIQty + OutRep.Fields("FixQty").Value
                    TIAmt = TIAmt + OutRep.Fields("FixRate").Value

                    row = row + 1
                    myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1


                    OutRep.MoveNext()

                End While

                ' The totals row reuses the current row. Setting Row and Col first makes the
                ' CellFontBold assignment apply to the cell being written.
                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 2, "Total : " & recon)

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 5
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 5, OutQty)

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 6
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 6, Format(OutAmt, "########0.00"))

                row = row + 2
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 2

                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.row = row

                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 2, "In Report")
                row = row + 1
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1


                If OutRep.State = ADODB.ObjectStateEnum.adStateOpen Then
                    OutRep.Close()

                End If

                ' The in query matches replacein rows whose Rploutno appears in this party's out
                ' invoice list; the list is built through Rpt_Marks and Rpt_Items.
                Sk_SqlString = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
                               " replaceindetail.amount,replacein.remarks " & _
                               "FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) " & _
                               "LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & Rpt_Marks(Rpt_Items(invnolist)) & ") " & _
                                "order by val(replacein.Rploutno)"

                ' The command from Rpt_CmdT carries the connection, so the ActiveConnection
                ' argument is omitted here.
                OutRep.Open(Rpt_CmdT(Sk_connection1, Sk_SqlString, Rpt_Items(invnolist)), , ADODB.CursorTypeEnum.adOpenStatic)

                ' The count restarts so the in totals row reports only in lines.
                recon = 0

                While Not OutRep.EOF

                    myform.mshflexgrid1.set_TextMatrix(row, 0, OutRep.Fields("Rploutno").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 1, OutRep.Fields("creditdate").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 2, OutRep.Fields("pname").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 3, OutRep.Fields("batchno").Value)
                    ' In lines leave Rim Qty (column 4) empty and put their quantity under Fix
                    ' Qty.
                    myform.mshflexgrid1.set_TextMatrix(row, 5, OutRep.Fields("quantity").Value)
                    myform.mshflexgrid1.set_TextMatrix(row, 6, Format(OutRep.Fields("amount").Value, "########0.00"))
                    myform.mshflexgrid1.set_TextMatrix(row, 7, OutRep.Fields("remarks").Value)


                    InQty = InQty + OutRep.Fields("quantity").Value
                    InAmt = InAmt + OutRep.Fields("amount").Value

                    ' These feed the grand balance alongside the out figures collected earlier.
                    TOQty = TOQty + OutRep.Fields("quantity").Value
                    TOAmt = TOAmt + OutRep.Fields("amount").Value



                    recon = recon + 1

                    row = row + 1
                    myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1


                    OutRep.MoveNext()

                End While

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 2, "Total : " & recon)

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 5
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 5, InQty)

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 6
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 6, Format(InAmt, "########0.00"))

                row = row + 2
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 2


                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.CellFontBold = True
                ' Arithmetic binds tighter than &, so the subtraction happens before
                ' concatenation. OutQty 10 and InQty 4 show "Balance Qty. : 6".
                myform.mshflexgrid1.set_TextMatrix(row, 2, "Balance Qty. : " & OutQty - InQty)

                row = row + 1
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1

                myform.mshflexgrid1.Row = row
                myform.mshflexgrid1.Col = 2
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.set_TextMatrix(row, 2, "Balance Amt. : " & Format(OutAmt - InAmt, "########0.00"))

                row = row + 2
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 2


                Rs_Party.MoveNext()

            End While

            ' After all parties, two rows of gap precede the grand balance rows, which are
            ' highlighted like party headings.
            row = row + 2
            myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 2

            myform.mshflexgrid1.Row = row
            myform.mshflexgrid1.Col = 2
            myform.mshflexgrid1.CellFontBold = True
            myform.mshflexgrid1.CellBackColor = Color.Yellow
            ' The grand balance is all out FixQty minus all in quantity, summed over every listed
            ' party.
            myform.mshflexgrid1.set_TextMatrix(row, 2, "Total Balance Qty. : " & TIQty - TOQty)

            row = row + 1
            myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1

            myform.mshflexgrid1.Row = row
            myform.mshflexgrid1.Col = 2
            myform.mshflexgrid1.CellFontBold = True
            myform.mshflexgrid1.CellBackColor = Color.Yellow
            myform.mshflexgrid1.set_TextMatrix(row, 2, "Total Balance Amt. : " & Format(TIAmt - TOAmt, "########0.00"))

            ' The State check avoids calling Close on a connection that is no longer open.
            If Sk_connection1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Sk_connection1.Close()

            End If


        End If
    End Sub

End Class
