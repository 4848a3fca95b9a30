' Builds a supplier-wise purchase outstanding report in the form's flex grid, with one amount
' column for each distinct due date. A first query finds the due dates of unpaid type-2 purchases
' for the chosen supplier codes and date range, and these become the column headers. A second
' query applies the same filter, joins party details and orders by supplier name and then invoice
' date, giving one grid row per bill. Each supplier block opens with name, city and address rows
' and closes with a per-date subtotal row, and a second array builds the grand total row at the
' end. A progress bar runs around the fill, and the finished report title is written to the user
' log.
Imports Microsoft.VisualBasic

Imports ADODB
Imports System.Drawing
Imports System.Drawing.Color
Imports System
Imports System.IO.File

Partial Public Class EvneVex


    Public Sub MR_Purchasegduereport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal LoginOperator As String)
        ' Any failing statement, such as a null field or an unparsable header date, is skipped and
        ' execution carries on with the next line.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim gstrSqlQuery, gstrSqlQuery2, slpcode, slpcode2 As String
        Dim gintCol, gintRow, gintCtr, gintCtr1 As Integer
        Dim gintKommonRow, gintKommonCol, byprodrow, Rowctr, bybranchrow, colctr, byprodcol, ctr, tmp_ctr, byteamctr, bateam_ctr, byteamrow, byteamcol, ctr2, tmpcol, byprod_Ctr, tmpRow, byDis_Ctr As Integer
        Dim gcn1 As New ADODB.Connection
        gcn1.Open(constring)
        Dim gRs1 As New ADODB.Recordset
        Dim slocality As String
        Dim sParty, scityvalue As String
        Dim searchrow As Integer
        Dim Dateno As Single
        Dim ccramt As Double
        Dim gtotamt, gtot, ptot, Dartotalamt, Cartotalamt, bilagtotamt, bilatotamt, agtotamt, resbalance As Double
        Dim totamt As Double
        Dim Darbilltotalamt, cramt, grandtotal_dueamt(), slbillno, bbilltotal_dueamt(), Dartotalamt1, ccramt1 As Double
        Dim slduedate As String
        Dim gbillno As Integer
        Dim G_Total As Double
        Dim slAGname, sltmpAGname As String

        With myform
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Accounts Register Supplier Wise Purchase OutStanding ||"
            .Label3.Text = "Supplier Wise Purchase OutStanding Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Show()
        End With


        ' int(gross-paid) > 0 keeps only bills with at least one whole unit unpaid: gross 100.40
        ' with paid 100 gives int(0.40) = 0, so that bill is left out. The supplier code list is
        ' spliced straight into IN, and the dates go inside # delimiters.
        gstrSqlQuery = "select distinct duedate from purchase where purchase.pcode in (" & p_tprod & ") and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 and purchase.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by duedate"

        gRs1 = Nothing
        gRs1 = New ADODB.Recordset
        gRs1.Open(gstrSqlQuery, gcn1, CursorTypeEnum.adOpenStatic)

        ' Indices run from 0 to tmp_ctr, which is one more slot than there are date columns. Grid
        ' column c maps to index c-2.
        tmp_ctr = gRs1.RecordCount
        ReDim grandtotal_dueamt(tmp_ctr), bbilltotal_dueamt(tmp_ctr)

        gintRow = 0
        gintCol = 0
        ' Date columns start at column 2, after the bill-number and supplier/date columns. Row 0
        ' holds the headers.
        gintKommonCol = 2
        tmpcol = 0
        gintKommonRow = 0

        With myform

            ' Row 1 stays blank, and bill rows start at row 2.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(2 + tmp_ctr)

            .MSHFlexGrid1.set_TextMatrix(gintRow, gintCol, "BILL NO")
            .MSHFlexGrid1.set_ColWidth(gintCol, 1000)
            .MSHFlexGrid1.set_ColAlignment(gintCol, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(gintCol, 1)

            gintCol = gintCol + 1

            .MSHFlexGrid1.set_TextMatrix(gintRow, gintCol, "SUPPLIER / BILL DATE")
            .MSHFlexGrid1.set_ColWidth(gintCol, 2500)
            .MSHFlexGrid1.set_ColAlignment(gintCol, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(gintCol, 1)

            gintCol = gintCol + 1


            Do Until gRs1.EOF
                ' Rows later find their column by matching this exact dd/MM/yy text, so this
                ' format must stay the same as the one used in the lookup below.
                .MSHFlexGrid1.set_TextMatrix(gintRow, gintCol, Format(gRs1.Fields("duedate").Value, "dd/MM/yy"))
                .MSHFlexGrid1.set_ColWidth(gintCol, 1500)
                .MSHFlexGrid1.set_ColAlignment(gintCol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(gintCol, 7)

                gintCol = gintCol + 1


                gRs1.MoveNext()

            Loop

            If Not IsNothing(gRs1) Then

                If gRs1.State = 1 Then gRs1.Close()
                gRs1 = Nothing

            End If

            ' When JK_ReSetProgressbar returns True inside the fill, the method exits at once and
            ' leaves the grid as filled so far.
            JK_ShowProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", myform, 0, 0, "")

            ' Uses the same filter as the header query, so every bill's due date has a column.
            ' Ordering by pname keeps each supplier's bills together, and the name-change break
            ' below depends on that.
            gstrSqlQuery = "select party.pname,party.pcode,party.city,party.address1,party.address2,party.address3,purchase.invno,purchase.invdate,purchase.duedate,purchase.gross from purchase left join party on purchase.pcode=party.pcode  where purchase.pcode in (" & p_tprod & ") and int(purchase.gross-purchase.paid)> 0 and purchase.invoicetype=2 and purchase.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by party.pname,purchase.invdate"

            gRs1 = Nothing
            gRs1 = New ADODB.Recordset
            gRs1.Open(gstrSqlQuery, gcn1, CursorTypeEnum.adOpenStatic)

            gintRow = 2

            sParty = "" : sltmpAGname = ""

            Do Until gRs1.EOF

                If JK_ReSetProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                    Exit Sub
                End If

                gintCol = 0

                sParty = gRs1.Fields("pname").Value

                ' The comparison ignores case. On the first bill the previous name is "", so a
                ' header block is always started unless pname is empty.
                If UCase(sParty) <> UCase(sltmpAGname) Then

                    ' The previous supplier gets a subtotal row only when it had more than one
                    ' bill. On the first supplier gintCtr1 is 0, so nothing is written.
                    If gintCtr1 > 1 Then

                        .MSHFlexGrid1.Row = gintRow
                        .MSHFlexGrid1.Col = colctr
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, "TOTAL : " & CStr(Val((gintCtr1))))

                        For tmpcol = gintKommonCol To .MSHFlexGrid1.get_Cols() - 1

                            .MSHFlexGrid1.Row = gintRow
                            .MSHFlexGrid1.Col = tmpcol
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(gintRow, tmpcol, Format(grandtotal_dueamt(tmpcol - 2), "########0.00"))

                        Next

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        gintRow = gintRow + 1

                    End If

                    ' Adds the finished supplier's bill count to the running count shown on the
                    ' grand total row.
                    gintCtr = gintCtr + gintCtr1

                    gintCtr1 = 0

                    ' Clears every slot of the per-supplier totals, including the extra last
                    ' index.
                    For tmpcol = 0 To tmp_ctr

                        grandtotal_dueamt(tmpcol) = 0

                    Next

                    searchrow = gintRow

                    colctr = 1

                    ' The header block takes three rows in column 1: the name on yellow, then
                    ' city, then address1.
                    .MSHFlexGrid1.Row = gintRow
                    .MSHFlexGrid1.Col = colctr
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, gRs1.Fields("pname").Value)

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    gintRow = gintRow + 1


                    .MSHFlexGrid1.Row = gintRow
                    .MSHFlexGrid1.Col = colctr
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, "CITY : " & gRs1.Fields("city").Value)

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    gintRow = gintRow + 1


                    .MSHFlexGrid1.Row = gintRow
                    .MSHFlexGrid1.Col = colctr
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, "ADDRESS : " & gRs1.Fields("address1").Value)

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    gintRow = gintRow + 1

                End If

                sltmpAGname = gRs1.Fields("pname").Value


                ' Writes "0.00" into each date column until it reaches the one whose header
                ' matches this bill's due date. tmpcol is left on that column, and later columns
                ' stay empty. For headers D1, D2, D3 in columns 2 to 4 and a bill due on D2,
                ' column 2 gets 0.00 and the loop stops at 3.
                For tmpcol = gintKommonCol To .MSHFlexGrid1.get_Cols() - 1

                    slduedate = .MSHFlexGrid1.get_TextMatrix(gintKommonRow, tmpcol)

                    If slduedate = Format(gRs1.Fields("duedate").Value, "dd/MM/yy") Then
                        Exit For
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gintRow, tmpcol, "0.00")
                    End If

                Next

                ' gintCol was reset to 0 for this bill, so the bill number goes in column 0 and
                ' the bill date in column 1.
                .MSHFlexGrid1.set_TextMatrix(gintRow, gintCol, gRs1.Fields("invno").Value)
                gintCol = gintCol + 1

                .MSHFlexGrid1.set_TextMatrix(gintRow, gintCol, Format(gRs1.Fields("invdate").Value, "dd/MM/yy"))

                ' If no header matched, tmpcol ends at Cols and no amount is written.
                If tmpcol <= .MSHFlexGrid1.get_Cols() - 1 Then
                    .MSHFlexGrid1.set_TextMatrix(gintRow, tmpcol, Format(gRs1.Fields("gross").Value, "########0.00"))
                End If

                ' Adds the full gross, not the unpaid part, to both the supplier and grand totals.
                ' When no header matched, tmpcol-2 equals tmp_ctr, which is the extra array slot.
                grandtotal_dueamt(tmpcol - 2) = grandtotal_dueamt(tmpcol - 2) + Val(gRs1.Fields("gross").Value)
                bbilltotal_dueamt(tmpcol - 2) = bbilltotal_dueamt(tmpcol - 2) + Val(gRs1.Fields("gross").Value)

                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                gintRow = gintRow + 1

                gintCtr1 = gintCtr1 + 1

                gRs1.MoveNext()

            Loop

            If JK_ReSetProgressbar("Purchase OutStanding DueDate Wise Report ", "Preparing...", 0, 0, "", -1) = True Then
                Exit Sub
            End If

            ' The last supplier has no following name change, so its count and subtotal are
            ' handled here after the loop.
            gintCtr = gintCtr + gintCtr1

            If gintCtr1 > 1 Then

                .MSHFlexGrid1.Row = gintRow
                .MSHFlexGrid1.Col = colctr
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, "TOTAL : " & CStr(Val((gintCtr1))))

                For tmpcol = gintKommonCol To .MSHFlexGrid1.get_Cols() - 1

                    .MSHFlexGrid1.Row = gintRow
                    .MSHFlexGrid1.Col = tmpcol
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(gintRow, tmpcol, Format(grandtotal_dueamt(tmpcol - 2), "########0.00"))

                Next

                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                gintRow = gintRow + 1

            End If

            If Not IsNothing(gRs1) Then

                If gRs1.State = 1 Then gRs1.Close()
                gRs1 = Nothing

            End If

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' Keeps header row 0 fixed. The extra row added just before leaves a blank row ahead
            ' of the grand total.
            .MSHFlexGrid1.FixedRows = 1

            gintRow = gintRow + 1


            .MSHFlexGrid1.Row = gintRow
            .MSHFlexGrid1.Col = colctr
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' Shows the total bill count across all suppliers. The loop below fills each date
            ' column from the never-reset grand total array.
            .MSHFlexGrid1.set_TextMatrix(gintRow, colctr, "G TOTAL : " & CStr(Val((gintCtr))))

            For tmpcol = gintKommonCol To .MSHFlexGrid1.get_Cols() - 1

                .MSHFlexGrid1.Row = gintRow
                .MSHFlexGrid1.Col = tmpcol
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(gintRow, tmpcol, Format(bbilltotal_dueamt(tmpcol - 2), "########0.00"))

            Next

            ' Headers change to the "dd MMM yy" display form only now, because every row lookup
            ' needed the dd/MM/yy text. CDate parses that text back under the current culture.
            For tmpcol = gintKommonCol To .MSHFlexGrid1.get_Cols() - 1

                .MSHFlexGrid1.set_TextMatrix(gintKommonRow, tmpcol, Format(CDate(.MSHFlexGrid1.get_TextMatrix(gintKommonRow, tmpcol)), "dd MMM yy"))

            Next

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            gintRow = gintRow + 1

            JK_CloseProgressbar()

            ' Logs the form title and the first 200 characters of the heading label.
            WriteUserlog(myform.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

        End With


        gcn1.Close()

        gRs1 = Nothing

        GC.Collect()

    End Sub


End Class
