' Builds a company-wise debit note register in the caller's form grid for the period from cdt1 to
' cdt2. Company codes, product codes and status flags are read from the grids and the check box on
' SK_FrmCusparty. One grouped query is then run per selected company over a single ADODB
' connection opened from constring. Each company's result becomes a yellow header, status headings
' with subtotals, detail lines and a company total, while running sums feed a grand total row at
' the end. The connection is opened before the selection is read and closed, together with the
' progress display, only after the grid is filled and the user log is written.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late-bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1. PurRet adds
    ''' purchase-return lines to each company's query and tinret adds transfer-in return lines;
    ''' Simple is not read in this method.
    ''' </summary>
    Public Sub AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
        ' Under On Error Resume Next any statement that throws is skipped and the next one runs. A
        ' query that fails to open therefore leaves the recordset closed, and that company is
        ' passed over by the State check further down.
        On Error Resume Next

        'company Wise / Supplier Wise Debit Note Register

        Dim i As Object
        Dim obPmsErrorLog As clsPmsErrorLog = New clsPmsErrorLog
        Dim CnReport As ADODB.Connection
        CnReport = New ADODB.Connection
        ' This one connection serves every per-company query and is closed either on the early
        ' exit when nothing is available or at the very end.
        CnReport.Open(constring)

        Dim CStr11, cstr12 As String
        Dim Cstr2, Cstr3, Cstr4, Cstr5 As String
        Dim Cstr1 As String
        Dim CRec8 As New ADODB.Recordset
        Dim count As Integer
        Dim M_Text As String

        Dim Is_start As Integer

        Dim Qty, Qty1, Free, Free1, Amt, Amt1 As Double
        Dim Qty2 As Double
        Dim Amt2 As Double
        Dim Free2 As Double

        Dim dblSum As Double
        Dim flagcust As Boolean

        Dim KFlag1 As String
        Dim kFlag2 As String

        Dim KFlag4 As String

        Dim kflag10 As String

        Dim CProgress As Integer

        Dim sBillCondition As String
        Dim arrGrpstr() As String

        Dim cc1 As Integer
        Dim str13 As String

        If Is_start = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Company Wise / Supplier Wise Debit Note Register"

        ' Rebuilding the Font from the current name and size keeps the label's typeface and only
        ' switches it to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        ' The heading shows the period with two-digit years, while the SQL filters below format
        ' the same dates as MM/dd/yyyy.
        myform.Label3.Text = "Company Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            KFlag1 = ""
            kFlag2 = ""
            KFlag4 = ""
            kflag10 = ""

            dblSum = 0

            ' Column 1 of MSHFlexGrid1 holds the tick (1 when chosen) and column 3 the company
            ' code. Codes are joined with ':' because each piece is later split out and queried on
            ' its own; dblSum only serves as a found-a-tick flag here.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then


                    If CStr11 = "" Then
                        CStr11 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        CStr11 = CStr11 & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If
                    dblSum = 1

                End If
            Next

            ' With no ticked row every company row is taken, so an empty selection means all
            ' companies, not none. For rows A, B and C with nothing ticked, CStr11 becomes
            ' "A:B:C".
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CStr11 = "" Then
                        CStr11 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        CStr11 = CStr11 & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            dblSum = 0
            ' Column 2 values are wrapped in single quotes and comma-joined into a SQL-style list
            ' such as 'X','Y', using the same ticked-or-all rule.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then


                    If cstr12 = "" Then
                        cstr12 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        cstr12 = cstr12 & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                    dblSum = 1

                End If
            Next
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cstr12 = "" Then
                        cstr12 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        cstr12 = cstr12 & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"

                    End If
                Next
            End If

            dblSum = 0
            ' MSHFlexGrid2 is read the same way: column 3 values are comma-joined under the
            ' ticked-or-all rule, and this string takes part in the early-exit check below.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then


                    If Cstr2 = "" Then
                        Cstr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Cstr2 = Cstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    dblSum = 1

                End If
            Next
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Cstr2 = "" Then
                        Cstr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Cstr2 = Cstr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If
                Next
            End If

            dblSum = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then


                    If Cstr3 = "" Then
                        Cstr3 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        Cstr3 = Cstr3 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                    dblSum = 1

                End If
            Next
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Cstr3 = "" Then
                        Cstr3 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        Cstr3 = Cstr3 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If

            ' Both strings can only be empty when neither grid has any data row, because the
            ' all-rows fallback fills them otherwise. The method then returns before touching
            ' myform's grid.
            If CStr11 = "" And Cstr2 = "" Then
                CnReport.Close()
                Exit Sub
            End If

            ' Rows 1 to 3 of MSHFlexGrid3 are fixed positions for the status codes F, B and E; a
            ' row counts as chosen only when its column 1 equals 1.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                KFlag1 = "F"    'Fully

            Else
                KFlag1 = ""
                'Fully
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                kFlag2 = "B"    'Breakage
            Else
                kFlag2 = ""
                'Breakage
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                KFlag4 = "E"  'Expire
            Else
                KFlag4 = ""
                'Expire
            End If

            ' Check1 selects status P, which the condition below treats apart from the other
            ' three.
            If SK_FrmCusparty.Check1.Checked = True Then
                kflag10 = "P"
            Else
                kflag10 = ""
            End If

            Cstr4 = ""
            Cstr5 = ""


            arrGrpstr = Split(cstr12, ":")

            dblSum = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then


                    If Cstr4 = "" Then
                        Cstr4 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Cstr4 = Cstr4 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    dblSum = 1

                End If
            Next
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Cstr4 = "" Then
                        Cstr4 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Cstr4 = Cstr4 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If
                Next
            End If

            dblSum = 0
            ' Cstr5 collects column 3 of MSHFlexGrid2, comma-joined, and goes unquoted into each
            ' query's pno1 IN list. Those cells must therefore already hold values that are valid
            ' in SQL as written.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then


                    If Cstr5 = "" Then
                        Cstr5 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Cstr5 = Cstr5 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    dblSum = 1

                End If
            Next
            If dblSum = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Cstr5 = "" Then
                        Cstr5 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Cstr5 = Cstr5 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If
                Next
            End If

            ' sBillCondition is the quoted list for the status IN filter; when it stays empty the
            ' queries switch to status <> 'P' instead.
            sBillCondition = ""
            ' P excludes the others: when Check1 is ticked the condition is just 'P' whatever
            ' MSHFlexGrid3 says. Otherwise F, B and E are appended in that order, so ticking F and
            ' E gives 'F','E'.
            If kflag10 <> "" Then
                sBillCondition = "'" & kflag10 & "'"
            Else
                sBillCondition = ""

                If KFlag1 <> "" Then
                    If sBillCondition = "" Then
                        sBillCondition = "'" & KFlag1 & "'"
                    Else
                        sBillCondition = sBillCondition & ",'" & KFlag1 & "'"
                    End If
                End If

                If kFlag2 <> "" Then
                    If sBillCondition = "" Then
                        sBillCondition = "'" & kFlag2 & "'"
                    Else
                        sBillCondition = sBillCondition & ",'" & kFlag2 & "'"
                    End If
                End If

                If KFlag4 <> "" Then
                    If sBillCondition = "" Then
                        sBillCondition = "'" & KFlag4 & "'"
                    Else
                        sBillCondition = sBillCondition & ",'" & KFlag4 & "'"
                    End If
                End If
            End If


            ' The target grid is set to six columns and cut back to two rows, the header plus row
            ' 1. Every later data row is appended after these.
            With .MSHFlexGrid1
                .set_Cols(6)
                .Rows = 2

                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
                .set_ColWidth(0, "3500")
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)

                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)

                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentFixed(2, 1)

                .set_TextMatrix(0, 3, "QTY")
                .set_ColWidth(3, "1000")
                ' Alignment 7 right-aligns the numeric columns, while the text columns above use 1
                ' for left alignment.
                .set_ColAlignment(3, 7)
                .set_ColAlignmentFixed(3, 7)

                .set_TextMatrix(0, 4, "FREE")
                .set_ColWidth(4, "1000")
                .set_ColAlignment(4, 7)
                .set_ColAlignmentFixed(4, 7)

                .set_TextMatrix(0, 5, "AMT")
                .set_ColWidth(5, "1600")
                .set_ColAlignment(5, 7)
                .set_ColAlignmentFixed(5, 7)


                Dim strBrCMType As String
                Dim sBrString() As String

                strBrCMType = ""

                Dim arBatchString() As String

                ' Each ':' piece of CStr11 is one company that gets its own query and block of
                ' rows. Qty1, Free1 and Amt1 start at zero as the per-company running totals.
                sBrString = Split(CStr11, ":")
                arBatchString = Split(cstr12, ":")
                Qty1 = 0
                Free1 = 0
                Amt1 = 0

                ' The progress window gets the same period text as the heading, and the handle it
                ' returns is later passed to pmsCloseProcess.
                If Is_start = 0 Then
                    M_Text = "Company Wise / Supplier Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    CProgress = pmsSetProcess("Please Wait !!! Preparing Report.....", M_Text)
                End If

                ' cc1 walks the company codes in the order they were read from the grid, so blocks
                ' appear in grid order. A company with no matching rows adds no rows and is not
                ' counted.
                For cc1 = LBound(sBrString) To UBound(sBrString)
                    Dim strBill As String
                    Dim str14Pur As String
                    Dim strBatch As String
                    Dim strBatch2 As String
                    Dim str14tin As String
                    Dim strPur As String

                    flagcust = False
                    ' Each filter limits rows to the date range, the current company code
                    ' (inserted unquoted) and the chosen products. The three variants differ only
                    ' in which tables supply the date and the status, and they use #...# date
                    ' literals in month/day/year order.
                    If sBillCondition <> "" Then
                        strBill = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and debitdetail.pno1 in (" & Cstr5 & ") AND debitdetail.status in (" & sBillCondition & ")"
                        strBatch = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and purreturndetail.pno1 in (" & Cstr5 & ") AND purreturndetail.status in (" & sBillCondition & ")"
                        strBatch2 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and tinreturndetail.pno1 in (" & Cstr5 & ") AND tinreturndetail.status in (" & sBillCondition & ")"
                    Else
                        ' With no status chosen, every status except P is included.
                        strBill = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and debitdetail.pno1 in (" & Cstr5 & ") AND debitdetail.status <>'P'"
                        strBatch = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and purreturndetail.pno1 in (" & Cstr5 & ") AND purreturndetail.status <>'P'"
                        strBatch2 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & sBrString(cc1) & ") and tinreturndetail.pno1 in (" & Cstr5 & ") AND tinreturndetail.status <>'P'"
                    End If

                    ' The debit-note select joins debitdetail to its debit header for the date,
                    ' and to product and party for the names. Its column list and order must line
                    ' up with the optional UNION ALL selects, because the outer query reads the
                    ' columns by the aliases given here.
                    Cstr1 = "SELECT batchno,product.pname, product.pno, product.pno1, debitdetail.quantity AS TotalQty, debitdetail.amount AS TotalAmount, debitdetail.quantityfree AS TotalFree, party.pname AS companyName, debitdetail.status FROM (((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN debit ON debitdetail.creditno = debit.creditno) " & strBill

                    ' When PurRet is set, purchase-return lines dated by purchase.sdate are added
                    ' under the same company, product and status filter.
                    If PurRet = True Then
                        ' UNION ALL keeps a row that matches another row from these
                        ' selects in every column, so the outer SUM adds the quantities.
                        str14Pur = "Union ALL SELECT batchno,product.pname, product.pno, product.pno1, PurReturnDetail.quantity AS TotalQty,  PurReturnDetail.amount AS totalAmount, PurReturnDetail.quantityfree AS TotalFree, party.pname AS companyName, PurReturnDetail.status FROM ((purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN product ON PurReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode " & strBatch
                    Else
                        strPur = ""
                    End If

                    ' When tinret is set, transfer-in return lines dated by transferin.sdate are
                    ' added the same way.
                    If tinret = True Then
                        str14tin = "Union ALL SELECT batchno, product.pname, product.pno, product.pno1, tinReturnDetail.quantity AS TotalQty,  tinReturnDetail.amount AS totalAmount, tinReturnDetail.quantityfree AS TotalFree, party.pname AS companyName, tinreturndetail.status FROM (((transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN product ON TinReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode) " & strBatch2
                    Else
                        str14tin = ""
                    End If
                    ' The outer query sums quantity, free quantity and amount per batch, product,
                    ' company and status, so lines from different sources with the same key merge
                    ' into one row. Ordering by status first keeps each status together, which the
                    ' group-heading logic in the loop depends on.
                    strBrCMType = "SELECT batchno, pname, pno, pno1, sum(TotalQty) as TotalQty, Sum(totalAmount) as TotalAmount, sum(totalFree) as TotalFree, CompanyName, Status FROM ( " & Cstr1 & " " & str14Pur & " " & str14tin & ") GROUP BY batchno,pname, pno, pno1, companyname, status order by status, pname"

                    CRec8 = Nothing

                    CRec8 = New ADODB.Recordset
                    ' A static cursor is used so that RecordCount returns the real row count,
                    ' which both the check below and the company total label read.
                    CRec8.Open(strBrCMType, CnReport, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    Qty = 0
                    Free = 0
                    Amt = 0

                    ' State 1 means the recordset is open. A company whose query failed to open,
                    ' or that returned no rows, gets no block and does not raise count.
                    If CRec8.State = 1 AndAlso CRec8.RecordCount > 0 Then
                        ' count tallies only the companies that produced rows and is shown on the
                        ' grand total line.
                        count = count + 1
                        .Rows = .Rows + 1
                        ' The company header takes its name from the first row of the result,
                        ' before the cursor moves.
                        .set_TextMatrix(.Rows - 1, 0, CRec8.Fields("CompanyName").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        Dim kflag11 As String
                        Dim jntCnt As Double

                        kflag11 = ""
                        str13 = ""
                        jntCnt = 0
                        Dim kflag12 As String


                        ' kflag12 holds the status of the group being written. Starting it empty
                        ' makes the first row always open a group, and jntCnt at zero then
                        ' suppresses a subtotal for a group that never existed.
                        kflag12 = ""

                        While CRec8.EOF = False
                            If kflag12 = "" Or (kflag12 <> CRec8.Fields("status").Value) Then
                                ' A group subtotal row is written only when the finished group
                                ' held more than one line.
                                If (jntCnt > 1) Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & str13 & " : " & CStr(jntCnt))
                                    .set_TextMatrix(.Rows - 1, 3, Qty)
                                    .set_TextMatrix(.Rows - 1, 4, Free)
                                    .set_TextMatrix(.Rows - 1, 5, Format(Amt, "#0.00"))
                                    .Row = .Rows - 1
                                    .Col = 0
                                    .CellFontItalic = True
                                End If
                                ' The headings map status codes as follows: E is EXPIRED, B is
                                ' BREAKAGE, F is PURCHASE RETURN and P is PRICE DIFF. Any other
                                ' code keeps the previous heading text, which str13 sets empty at
                                ' the start of each company.
                                kflag11 = CRec8.Fields("Status").Value
                                If kflag11 = "E" Then
                                    str13 = "EXPIRED"
                                End If
                                If kflag11 = "B" Then
                                    str13 = "BREAKAGE"
                                End If
                                If kflag11 = "F" Then
                                    str13 = "PURCHASE RETURN"
                                End If

                                If kflag11 = "P" Then
                                    str13 = "PRICE DIFF"
                                End If

                                ' The group counters are reset only after the previous group's
                                ' subtotal has been written from them.
                                jntCnt = 0

                                Qty = 0
                                Free = 0
                                Amt = 0

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, str13)
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                                kflag12 = CRec8.Fields("status").Value
                            End If


                            ' Each detail line adds to three levels of totals: Qty, Free and Amt
                            ' for the status group; Qty1, Free1 and Amt1 for the company; Qty2,
                            ' Free2 and Amt2 for the whole report.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, CRec8.Fields("pname").Value)
                            .set_TextMatrix(.Rows - 1, 1, CRec8.Fields("pno").Value)
                            .set_TextMatrix(.Rows - 1, 2, CRec8.Fields("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, CRec8.Fields("TotalQty").Value)
                            Qty = Qty + CRec8.Fields("TotalQty").Value
                            Qty1 = Qty1 + CRec8.Fields("TotalQty").Value
                            Qty2 = Qty2 + CRec8.Fields("TotalQty").Value
                            .set_TextMatrix(.Rows - 1, 4, CRec8.Fields("totalFree").Value)
                            Free = Free + CRec8.Fields("totalFree").Value
                            Free1 = Free1 + CRec8.Fields("totalFree").Value
                            Free2 = Free2 + CRec8.Fields("totalFree").Value
                            .set_TextMatrix(.Rows - 1, 5, Format(CRec8.Fields("totalAmount").Value, "#0.00"))
                            Amt = Amt + CRec8.Fields("totalAmount").Value
                            Amt1 = Amt1 + CRec8.Fields("totalAmount").Value
                            Amt2 = Amt2 + CRec8.Fields("totalAmount").Value
                            jntCnt = jntCnt + 1
                            CRec8.MoveNext()
                        End While
                        ' The last group is closed here, since inside the loop a subtotal is
                        ' written only when the status changes. Example: B lines of 5 and 3, then
                        ' one F line of 4, give a row TOTAL BREAKAGE : 2 with 8, no F subtotal,
                        ' and a company total of 12.
                        If (jntCnt > 1) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & str13 & " : " & CStr(jntCnt))
                            .set_TextMatrix(.Rows - 1, 3, Qty)
                            .set_TextMatrix(.Rows - 1, 4, Free)
                            .set_TextMatrix(.Rows - 1, 5, Format(Amt, "#0.00"))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True
                        End If
                        .Rows = .Rows + 1

                        ' The count on this label is RecordCount, the number of grouped rows
                        ' across all statuses, not the number of status groups.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CStr(CRec8.RecordCount))

                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 3, Qty1)
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 4, Free1)
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 5, Format(Amt1, "#0.00"))
                        ' The company sums are reset so that the next company starts from zero,
                        ' while the grand sums keep accumulating.
                        Qty1 = 0
                        Free1 = 0
                        Amt1 = 0

                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True

                        ' Clearing kflag12 makes the next company's first row open a fresh status
                        ' group.
                        kflag12 = ""
                    End If
                Next

                'Total
                If IsNothing(CRec8) = False Then
                    ' Only the recordset from the last query is still referenced here; State 1 is
                    ' checked so that Close is called only on an open recordset.
                    If (CRec8.State = 1) Then CRec8.Close()
                    CRec8 = Nothing
                End If
                ' Three rows are added and the grand total goes on the middle one, leaving a blank
                ' row above and below it. G TOTAL shows count, the number of companies that
                ' produced rows.
                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & CStr(count))
                .set_TextMatrix(.Rows - 2, 3, Qty2)
                .set_TextMatrix(.Rows - 2, 4, Free2)
                .set_TextMatrix(.Rows - 2, 5, Format(Amt2, "#0.00"))
                .Row = .Rows - 2
                .Col = 0
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 3
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 4
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 5
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                ' Only the header row stays fixed and no column is frozen; the current cell is
                ' then put on row 2, the first row appended after the initial blank row.
                .FixedCols = 0
                .FixedRows = 1

                .Col = 0
                .Row = 2


            End With

            If IsNothing(CRec8) = False Then
                If (CRec8.State = 1) Then CRec8.Close()
                CRec8 = Nothing
            End If

            ' The log entry records the window title and at most the first 200 characters of the
            ' period label, together with constring and LoginOperator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            ' The progress window is closed with the handle returned by pmsSetProcess.
            pmsCloseProcess(CProgress)
        End With
        CnReport.Close()
        CRec8 = Nothing
        GC.Collect()

    End Sub
End Class
