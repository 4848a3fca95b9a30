' Fills a form's MSHFlexGrid with sale lines between two dates, grouped by sales executive. Each
' line shows invoice, date, product, quantity, amount, commission rate, commission and executive,
' and each group ends with subtotal rows. When P_THQR parses to a positive number, groups come
' from Party rows with accounttype 30 and lines are matched on saledetail.batchtoprint. Otherwise
' groups come from distinct batchtoprint values that equal a party name, and lines are matched on
' saledetail.salesman. When P_Rt1 is 1, a further section lists lines whose batchtoprint has no
' Party row. Progress goes through SK_ModGlobal's pmsSetProcess, pmsProcessStatus and
' pmsCloseProcess, and the run ends by writing the form caption and heading to the user log.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted into the SQL between # delimiters, so they must already be in a
    ''' date form the provider accepts. cdt1 and cdt2 are used only to build heading text. myform is
    ''' late bound, so it must expose Label3 and MSHFlexGrid1 at run time.
    ''' </summary>
    Public Sub SK_SalesReportSalesMan(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_THQR As String, ByVal P_Rt1 As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Dim s As Integer
        Dim itm2 As Double
        Dim itm1 As Double
        Dim itm3 As Double
        Dim i3 As Integer
        Dim V1 As String
        ' From here on every run-time error is skipped and the next statement runs, so a failed
        ' open, query or field read does not stop the method or reach the caller.
        On Error Resume Next
        Dim cz As clsPmsErrorLog = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim r1 As Long
        Dim r2 As Integer
        Dim j As Integer
        Dim k As Integer
        Dim tl As String
        Dim SqlStr As String
        Dim V As String
        Dim k2 As Double
        Dim k4 As Double
        Dim k3 As Double
        Dim s_tk As Integer
        Dim K1 As String
        Dim mysalesman As String
        Dim Ig As String
        Dim i2 As Integer
        Dim C1 As Integer
        Dim K5 As Double
        Dim c As Double
        Dim K7 As Double
        Dim gg3 As ADODB.Recordset = New ADODB.Recordset
        Dim gg2 As ADODB.Recordset = New ADODB.Recordset
        Dim gg1 As ADODB.Recordset = New ADODB.Recordset
        ' LetterFormat 0 shows the form while the grid fills; any other value keeps it hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Regular is the zero style flag, so Bold Or Regular yields plain bold at the current font
        ' name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Regular)

        myform.Text = "|| Sales Exe. Wise Product Wise Sales Report ||"
        myform.Label3.Text = "Sales Exe. Wise Product Wise Sales Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' With Option Strict Off, every member used on myform inside this block is resolved at run
        ' time rather than checked when compiled.
        With myform
            Dim QueryStrIChangeFlag As String
            Dim QueryStrOChangeFlag As String

            ' The loops below read fields by position: 0 invno, 1 invdate, 2 pname, 3 Quantity, 4
            ' Rate, 5 commission, 6 batchtoprint. Reordering this select list shifts every grid
            ' column. The Where clause is left open so each caller appends " And ..." and an Order
            ' By.
            QueryStrIChangeFlag = "Select sale.invno, sale.invdate, product.pname, Saledetail.Quantity, Saledetail.Rate, Product.coMMission, saledetail.batchtoprint " & _
                        "From Product INNER JOIN (Saledetail INNER JOIN Sale On Saledetail.invno = sale.invno) On saledetail.Pno1 = Product.Pno1 " & _
                        "Where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "

            ' Used only by the P_Rt1 section, which appends just an Order By and filters lines
            ' itself in code.
            QueryStrOChangeFlag = "Select sale.invno, sale.invdate, product.pname, Saledetail.Quantity, Saledetail.Rate , Product.coMMission, saledetail.batchtoprint " & _
                        "From Product INNER JOIN (Saledetail INNER JOIN Sale On Saledetail.invno = sale.invno) On saledetail.Pno1 = Product.Pno1 " & _
                        "Where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "

            ' Setting Rows to 1 drops any rows from an earlier run and keeps only the header row
            ' written next.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(8)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "INVNO")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "QTY")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "COMMISSION %")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "COMMISSION")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "SALESMAN")
            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 4000)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1600)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColWidth(7, 1700)
            ' For MSFlexGrid alignment codes, 1 is left-centre and 7 is right-centre, so the three
            ' text columns sit left and the numeric columns sit right in both body and header.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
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

            ' Val reads the leading number of the string. "2" takes this branch, while "", "abc"
            ' or "-1" give 0 or less and take the Else branch.
            If Val(P_THQR) > 0 Then

                ' k2, k3 and k4 collect quantity, amount and commission across all groups, and
                ' s_tk collects the line count.
                k2 = 0
                k3 = 0
                k4 = 0
                s_tk = 0
                K1 = ""
                ' Executives are the Party rows with accounttype 30, taken in name order, so
                ' groups appear alphabetically.
                K1 = "Select PARTY.Pname,PARTY.PCODE  From Party  where accounttype=30 order by Pname"
                gg1 = Nothing
                gg1 = New ADODB.Recordset
                ' A static cursor makes RecordCount return the real count; a forward-only cursor
                ' would report -1 and the count tests below would fail.
                gg1.Open(K1, cn, ADODB.CursorTypeEnum.adOpenStatic)
                If gg1.RecordCount > 0 Then gg1.MoveFirst()
                While Not gg1.EOF

                    ' Single quotes are doubled for the SQL literal, so a name such as O'Neil
                    ' becomes 'O''Neil'. Lines belong to an executive when their batchtoprint
                    ' equals the party name.
                    SqlStr = QueryStrIChangeFlag & " And saledetail.batchtoprint = '" & Replace(gg1.Fields("PNAME").Value & "", "'", "''") & "' Order By Sale.invno"
                    gg3 = Nothing
                    gg3 = New ADODB.Recordset
                    gg3.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    r2 = gg3.RecordCount
                    ' Executives with no lines in the date range add no rows at all, not even a
                    ' heading.
                    If r2 > 0 Then
                        ' Each new row is appended the same way: read Rows as the next index j,
                        ' grow the grid by one, then write into row j.
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                        .MSHFlexGrid1.set_TextMatrix(j, 2, gg1.Fields("PNAME").Value)
                        ' CellAlignment and CellBackColor act on the cell chosen by Col and Row,
                        ' so both are set first. Alignment 2 is left-bottom, and the executive
                        ' heading cell turns yellow.
                        .MSHFlexGrid1.Col = 2
                        .MSHFlexGrid1.Row = j
                        .MSHFlexGrid1.FixedRows = 1
                        .MSHFlexGrid1.CellAlignment = 2
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        ' Per-group totals: itm1 quantity, itm2 amount, itm3 commission, s line
                        ' count. They restart for each executive.
                        itm1 = 0
                        itm2 = 0
                        itm3 = 0
                        s = 0
                        While Not gg3.EOF

                            ' AbsolutePosition is the executive's 1-based place in gg1. While
                            ' lines of the first executive are written, pmsSetProcess runs on each
                            ' line and returns the handle in i3. For later executives,
                            ' pmsProcessStatus is polled once per line with that handle.
                            k = gg1.AbsolutePosition
                            r1 = k
                            V = "SalesMan Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                            If Val(r1) = 1 Then
                                i3 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", V)
                            Else
                                ' When pmsProcessStatus returns True, Exit Sub leaves the grid
                                ' partly filled. It also skips WriteUserlog further down.
                                If SK_ModGlobal.pmsProcessStatus(i3, "") = True Then
                                    SK_ModGlobal.pmsCloseProcess(i3)
                                    cn.Close()
                                    Exit Sub
                                End If
                            End If
                            tl = "Gathering Information....."
                            j = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = j + 1

                            Ig = gg3.Fields(0).Value

                            If UCase(Ig) <> UCase(V1) Then
                                .MSHFlexGrid1.set_TextMatrix(j, 0, gg3.Fields(0).Value)
                            End If
                            If UCase(Ig) <> UCase(V1) Then
                                .MSHFlexGrid1.set_TextMatrix(j, 1, Format(gg3.Fields(1).Value, "dd/MM/yy"))
                            End If

                            V1 = gg3.Fields(0).Value
                            .MSHFlexGrid1.set_TextMatrix(j, 2, gg3.Fields(2).Value)
                            .MSHFlexGrid1.set_TextMatrix(j, 3, gg3.Fields(3).Value)
                            ' C1 is an Integer, so a fractional quantity is rounded here before it
                            ' enters the amount, while column 3 shows the raw field value.
                            C1 = gg3.Fields(3).Value
                            itm1 = Val(itm1) + Val(C1)
                            K5 = gg3.Fields(4).Value
                            ' Amount is quantity times rate, e.g. 3 × 12.50 = 37.50.
                            K7 = Val(C1) * Val(K5)
                            itm2 = Val(itm2) + Val(K7)
                            .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(K7), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 5, gg3.Fields(5).Value)
                            ' Commission is computed from the grid text just written, so the
                            ' amount is already rounded to two places. The format has no group
                            ' separator, so Val reads the whole number back. With 37.50 at 10 %,
                            ' 37.50 × 10 / 100 = 3.75.
                            c = Val(.MSHFlexGrid1.get_TextMatrix(j, 4)) * Val(.MSHFlexGrid1.get_TextMatrix(j, 5)) / 100
                            itm3 = Val(itm3) + Val(c)
                            .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(c), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 7, gg3.Fields(6).Value)
                            s = Val(s) + 1
                            gg3.MoveNext()
                        End While
                        ' The subtotal row follows the group's last line. Each bold cell needs its
                        ' own Row and Col selection before cellfontbold. The quantity total is
                        ' written unformatted, while amount and commission get two decimals.
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 2, "TOTAL : " & s)
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 3, itm1)
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 4
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(itm2), "########0.00"))
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 6
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(itm3), "########0.00"))
                        ' Group totals roll into the grand totals only after the group's lines are
                        ' finished.
                        k2 = Val(itm1) + Val(k2)
                        k3 = Val(itm2) + Val(k3)
                        k4 = Val(itm3) + Val(k4)
                        s_tk = Val(s) + Val(s_tk)
                        ' Leaves a blank spacer row after each subtotal.
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                    End If

                    ' State 1 means the recordset is open; it is closed and released before the
                    ' next executive's query reuses gg3.
                    If Not IsNothing(gg3) Then
                        If gg3.State = 1 Then gg3.Close()
                        gg3 = Nothing
                    End If
                    gg1.MoveNext()
                End While

                If Not IsNothing(gg1) Then
                    If gg1.State = 1 Then gg1.Close()
                    gg1 = Nothing
                End If
                ' The grand-total row carries quantity, amount and commission in yellow cells. No
                ' line count is shown beside the label in this branch.
                j = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = j + 1
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 2, "GRAND TOTAL : ")
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = 3
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 3, k2)
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = 4
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(k3), "########0.00"))
                .MSHFlexGrid1.row = j
                .MSHFlexGrid1.col = 6
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(k4), "########0.00"))
                j = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = j + 1
            Else

                ' In this branch, group names come from sale lines themselves, not from the
                ' executive list.
                k2 = 0
                k3 = 0
                k4 = 0
                s_tk = 0
                gg2 = Nothing
                gg2 = New ADODB.Recordset
                ' The comma join with a Where on equality keeps only batchtoprint values that
                ' equal some party name. Distinct gives each name once.
                gg2.Open("Select Distinct batchtoprint From Saledetail, Party Where Saledetail.batchtoprint = party.pname", cn, ADODB.CursorTypeEnum.adOpenStatic)
                While Not gg2.EOF
                    mysalesman = gg2.Fields(0).Value
                    ' Lines are picked by saledetail.salesman and ordered by date, then invoice,
                    ' rather than by invoice alone.
                    SqlStr = QueryStrIChangeFlag & " And saledetail.salesman = '" & Replace(mysalesman, "'", "''") & "' Order By Sale.invdate,Sale.invno"
                    gg3 = Nothing
                    gg3 = New ADODB.Recordset
                    gg3.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                    r2 = gg3.RecordCount
                    If r2 > 0 Then
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                        .MSHFlexGrid1.set_TextMatrix(j, 2, mysalesman)
                        .MSHFlexGrid1.Col = 2
                        .MSHFlexGrid1.Row = j
                        .MSHFlexGrid1.CellAlignment = 2
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        itm1 = 0
                        itm2 = 0
                        itm3 = 0
                        s = 0
                        While Not gg3.EOF

                            k = gg1.AbsolutePosition
                            r1 = k
                            V = "SalesMan  Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                            If Val(r1) = 1 Then
                                i3 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", V)
                            Else
                                If SK_ModGlobal.pmsProcessStatus(i3, "") = True Then
                                    SK_ModGlobal.pmsCloseProcess(i3)
                                    cn.Close()
                                    Exit Sub
                                End If
                            End If
                            tl = "Gathering Information....."
                            j = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = j + 1
                            Ig = gg3.Fields(0).Value
                            If UCase(Ig) <> UCase(V1) Then
                                .MSHFlexGrid1.set_TextMatrix(j, 0, gg3.Fields(0).Value)
                            End If
                            If UCase(Ig) <> UCase(V1) Then
                                ' The date is written as returned by the provider, without the
                                ' dd/MM/yy formatting used in the other sections.
                                .MSHFlexGrid1.set_TextMatrix(j, 1, gg3.Fields(1).Value)
                            End If
                            V1 = gg3.Fields(0).Value
                            .MSHFlexGrid1.set_TextMatrix(j, 2, gg3.Fields(2).Value)
                            .MSHFlexGrid1.set_TextMatrix(j, 3, gg3.Fields(3).Value)
                            C1 = gg3.Fields(3).Value
                            itm1 = Val(itm1) + Val(C1)
                            K5 = gg3.Fields(4).Value
                            K7 = Val(C1) * Val(K5)
                            itm2 = Val(itm2) + Val(K7)
                            .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(K7), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 5, gg3.Fields(5).Value)
                            c = Val(.MSHFlexGrid1.get_TextMatrix(j, 4)) * Val(.MSHFlexGrid1.get_TextMatrix(j, 5)) / 100
                            itm3 = Val(itm3) + Val(c)
                            .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(c), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 7, gg3.Fields(6).Value)
                            s = Val(s) + 1
                            gg3.MoveNext()
                        End While
                        ' Two rows are appended here: the first stays blank and the subtotal goes
                        ' into the second.
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 2, "TOTAL : " & s)
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 3, itm1)
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 4
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(itm2), "########0.00"))
                        .MSHFlexGrid1.row = j
                        .MSHFlexGrid1.col = 6
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(itm3), "########0.00"))
                        k2 = Val(itm1) + Val(k2)
                        k3 = Val(itm2) + Val(k3)
                        k4 = Val(itm3) + Val(k4)
                        s_tk = Val(s) + Val(s_tk)
                        j = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = j + 1

                    End If

                    If Not IsNothing(gg3) Then
                        If gg3.State = 1 Then gg3.Close()
                        gg3 = Nothing
                    End If
                    gg2.MoveNext()
                End While
                ' This branch writes no grand-total row, only a trailing blank row. k2 to s_tk are
                ' reset again before the P_Rt1 section uses them.
                j = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = j + 1
                If Not IsNothing(gg2) Then
                    If gg2.State = 1 Then gg2.Close()
                    gg2 = Nothing
                End If
            End If

            ' Closes the progress display from the executive pass before the optional section
            ' opens its own.
            SK_ModGlobal.pmsCloseProcess(i3)

            ' With P_Rt1 equal to 1, sale lines whose batchtoprint matches no Party name are
            ' listed under a separate heading.
            If P_Rt1 = 1 Then

                gg3 = Nothing
                gg3 = New ADODB.Recordset
                ' Reads every line in the date range, ordered by date and invoice, and filters
                ' them one by one below.
                gg3.Open(QueryStrOChangeFlag & " Order By Sale.invdate,Sale.invno", cn, ADODB.CursorTypeEnum.adOpenStatic)
                r2 = gg3.RecordCount
                If r2 > 0 Then
                    j = .MSHFlexGrid1.Rows
                    i2 = j
                    .MSHFlexGrid1.Rows = j + 1
                    ' Grand totals are reset here, so the grand-total row of this section counts
                    ' only unmatched lines, not the executive groups above.
                    k2 = 0
                    k3 = 0
                    k4 = 0
                    s_tk = 0
                    itm1 = 0
                    itm2 = 0
                    itm3 = 0
                    s = 0
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    ' The heading row is added whenever any line exists in the range. If every
                    ' line then finds a Party match, the heading stays with no lines and no total
                    ' under it.
                    .MSHFlexGrid1.set_TextMatrix(j, 2, "Sales Through Unknown Executive")

                    While Not gg3.EOF
                        ' AbsolutePosition here counts lines in gg3, so pmsSetProcess runs only on
                        ' the first line, and the status is polled on each line after it.
                        k = gg3.AbsolutePosition
                        r1 = k
                        V = "SalesMan Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(r1) = 1 Then
                            i3 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", V)
                        Else
                            If SK_ModGlobal.pmsProcessStatus(i3, "") = True Then
                                SK_ModGlobal.pmsCloseProcess(i3)
                                cn.Close()
                                Exit Sub
                            End If
                        End If
                        tl = "Gathering Information....."
                        ' One Party lookup runs per sale line, on the exact name in batchtoprint
                        ' with quotes doubled. Only lines with zero matches, RecordCount 0, are
                        ' listed.
                        mysalesman = gg3.Fields(6).Value
                        gg2 = New ADODB.Recordset
                        gg2.Open("Select * From Party Where pname = '" & Replace(mysalesman, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                        K5 = gg2.RecordCount
                        If K5 = 0 Then

                            j = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = j + 1

                            Ig = gg3.Fields(0).Value
                            If UCase(Ig) <> UCase(V1) Then
                                .MSHFlexGrid1.set_TextMatrix(j, 0, gg3.Fields(0).Value)
                            End If
                            If UCase(Ig) <> UCase(V1) Then
                                .MSHFlexGrid1.set_TextMatrix(j, 1, Format(gg3.Fields(1).Value, "dd/MM/yy"))
                            End If
                            V1 = gg3.Fields(0).Value
                            .MSHFlexGrid1.set_TextMatrix(j, 2, gg3.Fields(2).Value)
                            .MSHFlexGrid1.set_TextMatrix(j, 3, gg3.Fields(3).Value)
                            C1 = gg3.Fields(3).Value

                            itm1 = Val(itm1) + Val(C1)
                            ' K5 held the match count above and is reused here for the rate. That
                            ' is harmless because the count test is already done.
                            K5 = gg3.Fields(4).Value
                            K7 = Val(C1) * Val(K5)
                            itm2 = Val(itm2) + Val(K7)
                            .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(K7), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 5, gg3.Fields(5).Value)
                            c = Val(.MSHFlexGrid1.get_TextMatrix(j, 4)) * Val(.MSHFlexGrid1.get_TextMatrix(j, 5)) / 100

                            itm3 = Val(itm3) + Val(c)
                            .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(c), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(j, 7, gg3.Fields(6).Value)
                            s = Val(s) + 1

                        End If

                        ' The per-line Party lookup is closed before the next line opens a new one
                        ' in gg2.
                        If Not IsNothing(gg2) Then
                            If gg2.State = 1 Then gg2.Close()
                            gg2 = Nothing
                        End If

                        gg3.MoveNext()
                    End While
                End If
                If Not IsNothing(gg3) Then
                    If gg3.State = 1 Then gg3.Close()
                    gg3 = Nothing
                End If
                ' The subtotal and grand total appear only when at least one unmatched line was
                ' listed.
                If s > 0 Then

                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 2, "TOTAL : " & s)
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 3, itm1)
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(itm2), "########0.00"))
                    .MSHFlexGrid1.row = j
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(itm3), "########0.00"))
                    k2 = Val(itm1) + Val(k2)
                    k3 = Val(itm2) + Val(k3)
                    k4 = Val(itm3) + Val(k4)
                    s_tk = Val(s) + Val(s_tk)

                    ' A blank row separates the subtotal from the grand total, which shows the
                    ' line count s_tk beside its label.
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    .MSHFlexGrid1.Row = j
                    .MSHFlexGrid1.Col = 2
                    ' Each CellBackColor colours the cell selected just before it, not the cell
                    ' written next. Across this row, columns 2, 3, 4 and 6 end up yellow.
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(j, 2, "GRAND TOTAL : " & s_tk)
                    .MSHFlexGrid1.Row = j
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(j, 3, k2)
                    .MSHFlexGrid1.Row = j
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(j, 4, Format(Val(k3), "########0.00"))
                    .MSHFlexGrid1.Row = j
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(k4), "########0.00"))
                    .MSHFlexGrid1.Row = j
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1

                End If
            End If

            ' Keeps the first row as the fixed header after all the appends.
            .MSHFlexGrid1.FixedRows = 1
            ' Closes the progress display, including one opened by the P_Rt1 section.
            SK_ModGlobal.pmsCloseProcess(i3)
            ' The user log gets the form caption and at most the first 200 characters of the
            ' heading text.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' The connection is closed and the recordset references dropped. GC.Collect then runs a
        ' full collection so the released ADO wrappers can be finalized.
        cn.Close()
        gg3 = Nothing
        gg2 = Nothing
        gg1 = Nothing
        System.GC.Collect()
    End Sub

End Class
