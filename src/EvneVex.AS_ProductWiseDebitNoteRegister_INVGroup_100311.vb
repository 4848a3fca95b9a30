' Builds a debit note register on the passed form's grid, one block per company code picked on
' SK_FrmCusparty. Each block is split into status groups. The codes, product numbers and status
' filters come from that form's grids and check box, and each ticked row is taken, or every row
' when none is ticked. For each company code it runs one Jet SQL query against the connection
' string. The query always covers debit notes, adds purchase returns when PurRet is set and
' transfer-in returns when tinret is set, and limits all rows to the cdt1–cdt2 date range. Rows
' are written in query order, with a subtotal when a status group closes, a company total after
' each block and a grand total at the end. Quantity, free quantity, amount, tax and rate
' difference are each summed at group, company and grand level.
Partial Public Class EvneVex


    Public Sub AS_ProductWiseDebitNoteRegister_INVGroup_100311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
        ' Any runtime error from here on is passed over and the next statement runs, so one bad
        ' field or grid call leaves that cell blank instead of stopping the report; only the
        ' connection failure just below is checked explicitly.
        On Error Resume Next
        Dim i As Object
        Dim ErrLog As New clsPmsErrorLog
        Dim ConMain As New ADODB.Connection
        ' The report cannot run without a connection, so a failed open is reported from Err and
        ' the method leaves before touching the form.
        ConMain.Open(constring)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        Dim Mode As Integer
        Dim srno As Double
        Dim j, k As Integer
        Dim cmp, cmpCond1, cmpCond2, cmpCond3, str_status1, str_status2, str_status3, str_status4 As String
        Dim str_pno, str_pno1, str_pno2 As String
        Dim strSql As String
        Dim status, status1, status2, curStatus As String
        Dim qty, qtyfr, amt, amtd, tax, diffamt As Double
        Dim Totqty, Totqtyfr, Totamt, Totamtd, Tottaxd As Double
        Dim GTotqty, GTotqtyfr, GTotamt, GTotamtd, GTottaxd As Double
        Dim invno As String
        Dim InvType As String
        Dim Cnt As String()
        Dim ArrParty As String()
        Dim mstr, pmstr, cmm As String
        Dim prg1 As Double
        Dim bcnt As Integer
        Dim account_name As String

        Dim rs As New ADODB.Recordset

        If Mode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "Company Wise / Supplier Wise Debit Note Register"

        myform.Label3.font = New Font(myform.Label3.font.name.ToString, CSng(myform.Label3.font.size), FontStyle.Bold)
        ' The heading shows the report range in dd/MM/yy form; the queries below use the same cdt1
        ' and cdt2 values in a different date format.
        myform.Label3.text = "Company Wise Debit Note Register (Grouped By Invoice) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            status1 = ""
            status2 = ""
            str_status4 = ""
            str_status2 = ""

            srno = 0
            ' A row counts as ticked when grid column 1 reads 1; column 3 of each ticked row is
            ' joined with ":" into str_status3, which is later split into one entry per company,
            ' and srno records whether anything was ticked.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If str_status3 = "" Then
                        str_status3 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        str_status3 = str_status3 & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    srno = 1
                End If
            Next

            ' With nothing ticked, every company row is used, so an empty selection means "all
            ' companies" and not "none".
            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If str_status3 = "" Then
                        str_status3 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        str_status3 = str_status3 & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                Next
            End If

            srno = 0
            ' Same tick-or-all rule on column 2, building a comma-separated list of quoted values
            ' in str_pno2.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If str_pno2 = "" Then
                        str_pno2 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        str_pno2 = str_pno2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    srno = 1
                End If
            Next

            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If str_pno2 = "" Then
                        str_pno2 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        str_pno2 = str_pno2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If

            srno = 0
            ' Column 3 of the second grid is gathered into str_pno1 here only so the empty check
            ' below can test it; str_pno1 is cleared and rebuilt further down.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If str_pno1 = "" Then
                        str_pno1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str_pno1 = str_pno1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    srno = 1
                End If
            Next

            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If str_pno1 = "" Then
                        str_pno1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str_pno1 = str_pno1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                Next
            End If

            srno = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If str_pno = "" Then
                        str_pno = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    Else
                        str_pno = str_pno & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    End If
                    srno = 1
                End If
            Next

            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If str_pno = "" Then
                        str_pno = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    Else
                        str_pno = str_pno & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If

            ' Because of the fallback to all rows, both lists come out empty only when neither
            ' grid yields any column 3 text; the report then ends with the connection closed and
            ' the grid untouched.
            If str_status3 = "" And str_pno1 = "" Then
                ConMain.Close()
                Exit Sub
            End If

            ' Rows 1 to 3 of the third grid, column 1, switch the F, B and E status codes on or
            ' off one by one.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                status1 = "F"
            Else
                status1 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                status2 = "B"
            Else
                status2 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                str_status4 = "E"
            Else
                str_status4 = ""
            End If

            ' When the check box is ticked, the P code replaces the other codes in the status
            ' filter built below.
            If SK_FrmCusparty.Check1.Checked Then
                str_status2 = "P"
            Else
                str_status2 = ""
            End If

            ' Both product lists are rebuilt from column 3, unquoted and comma-separated: str_pno1
            ' from the first grid and str_pno from the second; only str_pno goes into the queries
            ' as the pno1 IN list.
            str_pno1 = ""
            str_pno = ""

            srno = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If str_pno1 = "" Then
                        str_pno1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        str_pno1 = str_pno1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    srno = 1
                End If
            Next

            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If str_pno1 = "" Then
                        str_pno1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        str_pno1 = str_pno1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                Next
            End If

            srno = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If str_pno = "" Then
                        str_pno = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str_pno = str_pno & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    srno = 1
                End If
            Next

            If srno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If str_pno = "" Then
                        str_pno = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        str_pno = str_pno & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                Next
            End If

            ' Example: F and E ticked, check box clear gives status = 'F','E'; check box ticked
            ' gives 'P' no matter what else is ticked; nothing ticked leaves status empty, which
            ' selects the not-P branch of the WHERE clause.
            status = ""
            If str_status2 <> "" Then
                status = "'" & str_status2 & "'"
            Else
                status = ""
                If status1 <> "" Then
                    If status = "" Then
                        status = "'" & status1 & "'"
                    Else
                        status = status & ",'" & status1 & "'"
                    End If
                End If
                If status2 <> "" Then
                    If status = "" Then
                        status = "'" & status2 & "'"
                    Else
                        status = status & ",'" & status2 & "'"
                    End If
                End If
                If str_status4 <> "" Then
                    If status = "" Then
                        status = "'" & str_status4 & "'"
                    Else
                        status = status & ",'" & str_status4 & "'"
                    End If
                End If
            End If

            ' The grid is rebuilt from scratch each run: 16 columns, a header row and one blank
            ' row, so report rows start at row 2.
            With .MSHFlexGrid1
                .set_Cols(16)
                .Rows = 2
                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
                .set_ColWidth(0, "3500")
                ' Text columns use alignment 1 and numeric columns use alignment 7, both for the
                ' column and for its fixed header cell.
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)
                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)
                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)
                .set_TextMatrix(0, 3, "NO")
                .set_ColWidth(3, "1500")
                .set_ColAlignment(3, 1)
                .set_ColAlignmentfixed(3, 1)
                .set_TextMatrix(0, 4, "DATE")
                .set_ColWidth(4, "1100")
                .set_ColAlignment(4, 1)
                .set_ColAlignmentfixed(4, 1)
                .set_TextMatrix(0, 5, "PARTY NAME")
                .set_ColWidth(5, "2500")
                .set_ColAlignment(5, 1)
                .set_ColAlignmentfixed(5, 1)
                .set_TextMatrix(0, 6, "QTY")
                .set_ColWidth(6, "1000")
                .set_ColAlignment(6, 7)
                .set_ColAlignmentfixed(6, 7)
                .set_TextMatrix(0, 7, "FREE")
                .set_ColWidth(7, "1000")
                .set_ColAlignment(7, 7)
                .set_ColAlignmentfixed(7, 1)
                .set_TextMatrix(0, 8, "AMT")
                .set_ColWidth(8, "1500")
                .set_ColAlignment(8, 7)
                .set_ColAlignmentfixed(8, 7)
                .set_TextMatrix(0, 9, "MRP")
                .set_ColWidth(9, "1500")
                .set_ColAlignment(9, 7)
                .set_ColAlignmentfixed(9, 7)
                .set_TextMatrix(0, 10, "RATE-1")
                .set_ColWidth(10, "1500")
                .set_ColAlignment(10, 7)
                .set_ColAlignmentfixed(10, 7)
                .set_TextMatrix(0, 11, "RATE-2")
                .set_ColWidth(11, "1500")
                .set_ColAlignment(11, 7)
                .set_ColAlignmentfixed(11, 7)
                .set_TextMatrix(0, 12, "TAX")
                .set_ColWidth(12, "1200")
                .set_ColAlignment(12, 7)
                .set_ColAlignmentfixed(12, 7)
                .set_TextMatrix(0, 13, "AMT DIFF")
                .set_ColWidth(13, "1500")
                .set_ColAlignment(13, 7)
                .set_ColAlignmentfixed(13, 7)
                .set_TextMatrix(0, 14, "INV NO")
                .set_ColWidth(14, "1800")
                .set_ColAlignment(14, 1)
                .set_ColAlignmentfixed(14, 1)
                .set_TextMatrix(0, 15, "INV DATE")
                .set_ColWidth(15, "1300")
                .set_ColAlignment(15, 1)
                .set_ColAlignmentfixed(15, 1)
                cmp = ""


                ' Each element of Cnt is one company code from the first grid, so the loop below
                ' runs one query per company and writes one block per company that has rows.
                Cnt = Split(str_status3, ":")
                ArrParty = Split(str_pno2, ":")

                ' Company-level totals start at zero; after each non-empty company block they are
                ' cleared again.
                Totqty = 0
                Totqtyfr = 0
                Totamt = 0
                Totamtd = 0

                ' The progress window is opened here, and its handle bcnt is kept so
                ' pmsCloseProcess can close it at the end.
                If Mode = 0 Then
                    account_name = "Product Wise / Supplier Wise Debit Note Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    bcnt = pmsSetProcess("Please Wait !!! Preparing Report.....", account_name)
                End If

                For k = LBound(Cnt) To UBound(Cnt)

                    ' The dates are written as #MM/dd/yyyy#, the Jet literal form, independent of
                    ' the dd/MM/yy display format; each source filters on its own header date, on
                    ' the current company code and on the product list.
                    If status <> "" Then
                        cmpCond1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and debitdetail.pno1 in (" & str_pno & ")" & " AND debitdetail.status in (" & status & ")"
                        cmpCond2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and purreturndetail.pno1 in (" & str_pno & ")" & " AND purreturndetail.status in (" & status & ")"
                        cmpCond3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and tinreturndetail.pno1 in (" & str_pno & ")" & " AND tinreturndetail.status in (" & status & ")"
                    Else
                        ' With no status chosen, every row except price-difference (P) rows is
                        ' kept.
                        cmpCond1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and debitdetail.pno1 in (" & str_pno & ")" + " AND debitdetail.status <>'P'"
                        cmpCond2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and purreturndetail.pno1 in (" & str_pno & ")" & " AND purreturndetail.status <>'P'"
                        cmpCond3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & Cnt(k) & ") and tinreturndetail.pno1 in (" & str_pno & ")" & " AND tinreturndetail.status <>'P'"
                    End If

                    ' The RIGHT joins keep every debit detail row even when its product or header
                    ' is missing; the 'DBT-' prefix on InvNo tells debit rows apart from the
                    ' return sources further down.
                    str_status1 = "SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, " & _
                    "'DBT-' + debitdetail.creditno as InvNo, debit.creditdate as InvDate," & _
                    "debitdetail.quantity,  party.pname AS CompanyName, debitdetail.status, debitdetail.mrp, debitdetail.rate1, " & _
                    " debitdetail.rate2, debitdetail.taxamount , debitdetail.amount, debitdetail.discount, " & _
                    " debitdetail.discountper,debitdetail.quantityfree, debit.creditno as INo, debit.creditdate as IDate " & _
                    " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN " & _
                    "debitdetail ON product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN " & _
                    "debit ON debitdetail.creditno = debit.creditno) LEFT JOIN party AS party_1 ON debit.pcode = party_1.pcode) " & cmpCond1

                    ' The earlier values of these two variables have already been folded into
                    ' status and Cnt, so reusing them as union fragments here leaves the filters
                    ' unchanged.
                    str_status2 = "" : str_status3 = ""
                    ' Purchase returns join to Purchase through creditno = sno and also carry the
                    ' supplier's invoice number and date as INo and IDate; the row loop shows
                    ' these only for PURRET and TINRET rows.
                    If PurRet = True Then
                        str_status2 = "Union ALL " & "SELECT batchno,product.pname,product.pno,party_1.pname as PartyName, " & _
                        "'PURRET-' + PurReturnDetail.creditno as InvNo, Purchase.Sdate as InvDate," & _
                        " PurReturnDetail.quantity,  party.pname AS CompanyName, " & _
                        " PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2, " & _
                        " PurReturnDetail.taxamount , PurReturnDetail.amount, PurReturnDetail.discount," & _
                        " PurReturnDetail.discountper,PurReturnDetail.quantityfree, Purchase.invno as INo, purchase.Invdate as IDate" & _
                        " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN " & _
                        "PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) RIGHT OUTER JOIN Purchase " & _
                        "ON PurReturnDetail.creditno = Purchase.sno) LEFT JOIN party AS party_1 ON Purchase.pcode = party_1.pcode) " & cmpCond2
                    End If

                    ' Transfer-in returns follow the same pattern, joined to transferin through
                    ' creditno = sno, with a 'TINRET-' prefix.
                    If tinret = True Then
                        str_status3 = "Union ALL " & "SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, " & _
                        "'TINRET-' + TinReturnDetail.creditno as InvNo, transferin.sdate as InvDate," & _
                        " TinReturnDetail.quantity, party.pname AS CompanyName, " & _
                        " TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2, " & _
                        " TinReturnDetail.taxamount , TinReturnDetail.amount, TinReturnDetail.discount," & _
                        " TinReturnDetail.discountper,TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate " & _
                        " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN " & _
                        "TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) RIGHT OUTER JOIN transferin " & _
                        "ON TinReturnDetail.creditno = transferin.sno) LEFT JOIN party AS party_1 ON transferin.pcode = party_1.pcode) " & cmpCond3
                    End If

                    strSql = ""
                    ' Sorting by status first keeps each status group together, which the
                    ' group-break logic in the row loop relies on; inside a group, rows follow
                    ' invoice number and then date.
                    strSql = "Select batchno, pname, pno, partyname," + _
                    "InvNo,InvDate,quantity,companyname,status,mrp,rate1,rate2, taxamount,amount," + _
                    "discount,discountper,quantityfree, INo, Idate from (" & str_status1 & " " & str_status2 & " " & str_status3 & ") order by status, InvNo, InvDate"

                    ' A fresh static-cursor recordset is opened for each company so that
                    ' RecordCount returns a real count, which both the empty test and the company
                    ' total row rely on.
                    If rs.State = 1 Then rs.Close()
                    rs = Nothing
                    rs = New ADODB.Recordset
                    rs.Open(strSql, ConMain, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Group accumulators are cleared before each company so no group total carries
                    ' over from the previous block.
                    qty = 0
                    qtyfr = 0
                    amt = 0
                    amtd = 0
                    tax = 0

                    ' Companies with no rows get no block at all, and j counts only the companies
                    ' that do, giving the figure shown on the grand total line.
                    If rs.State = 1 AndAlso rs.RecordCount > 0 Then
                        j = j + 1
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rs.Fields.Item("CompanyName").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        curStatus = ""
                        InvType = ""
                        prg1 = 0
                        mstr = ""
                        invno = ""
                        pmstr = ""
                        cmm = ""
                        Do While Not rs.EOF

                            ' A group break happens on the first row (mstr empty) and whenever
                            ' status differs from the previous row's status.
                            If (mstr = "") Or (mstr <> rs.Fields.Item("status").Value) Then
                                ' A subtotal is written only when the closing group had more than
                                ' one row; a single-row group would just repeat its own figures.
                                If prg1 > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & InvType & " : " & prg1)
                                    .set_TextMatrix(.Rows - 1, 6, qty)
                                    .set_TextMatrix(.Rows - 1, 7, IIf(qtyfr > 0, CStr(qtyfr), ""))
                                    .set_TextMatrix(.Rows - 1, 8, IIf(amt > 0, Format(amt, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 12, IIf(tax > 0, Format(tax, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 13, IIf(amtd > 0, Format(amtd, "#0.00"), ""))
                                    .Row = .Rows - 1
                                    .Col = 0
                                    .CellFontItalic = True
                                End If

                                ' Each status code maps to a group label: E expired, B breakage, F
                                ' purchase return, P price difference.
                                curStatus = rs.Fields.Item("Status").Value
                                If curStatus = "E" Then
                                    InvType = "EXPIRED"
                                End If
                                If curStatus = "B" Then
                                    InvType = "BREAKAGE"
                                End If
                                If curStatus = "F" Then
                                    InvType = "PURCHASE RETURN"
                                End If
                                If curStatus = "P" Then
                                    InvType = "PRICE DIFF."
                                End If


                                ' Group counters restart here, and mstr takes the new status so
                                ' the following rows with the same status stay in this group.
                                prg1 = 0
                                qty = 0
                                qtyfr = 0
                                amt = 0
                                amtd = 0
                                tax = 0
                                invno = ""
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, InvType)
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                                mstr = rs.Fields.Item("status").Value
                            End If
                            ' Each detail row is written as it is read; invno and pmstr hold the
                            ' last invoice number and date.
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rs.Fields.Item("pname").Value)
                            .set_TextMatrix(.Rows - 1, 1, rs.Fields.Item("pno").Value)
                            .set_TextMatrix(.Rows - 1, 2, rs.Fields.Item("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, rs.Fields.Item("InvNo").Value)
                            invno = rs.Fields.Item("InvNo").Value
                            .set_TextMatrix(.Rows - 1, 4, Format(rs.Fields.Item("InvDate").Value, "dd/MM/yy"))
                            pmstr = rs.Fields.Item("InvDate").Value
                            .set_TextMatrix(.Rows - 1, 5, rs.Fields.Item("PartyName").Value)
                            ' Zero or negative quantities show as a blank cell but are still added
                            ' to the group, company and grand totals.
                            .set_TextMatrix(.Rows - 1, 6, IIf(rs.Fields.Item("quantity").Value > 0, rs.Fields.Item("quantity").Value, ""))
                            qty = qty + rs.Fields.Item("quantity").Value
                            Totqty = Totqty + rs.Fields.Item("quantity").Value
                            GTotqty = GTotqty + rs.Fields.Item("quantity").Value
                            .set_TextMatrix(.Rows - 1, 7, IIf(rs.Fields.Item("quantityfree").Value > 0, rs.Fields.Item("quantityfree").Value, ""))
                            qtyfr = qtyfr + rs.Fields.Item("quantityfree").Value
                            Totqtyfr = Totqtyfr + rs.Fields.Item("quantityfree").Value
                            GTotqtyfr = GTotqtyfr + rs.Fields.Item("quantityfree").Value
                            .set_TextMatrix(.Rows - 1, 8, IIf(rs.Fields.Item("amount").Value > 0, Format(rs.Fields.Item("amount").Value, "#0.00"), ""))
                            amt = amt + rs.Fields.Item("amount").Value
                            Totamt = Totamt + rs.Fields.Item("amount").Value
                            GTotamt = GTotamt + rs.Fields.Item("amount").Value
                            .set_TextMatrix(.Rows - 1, 9, IIf(rs.Fields.Item("mrp").Value > 0, Format(rs.Fields.Item("mrp").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 10, IIf(rs.Fields.Item("rate1").Value > 0, Format(rs.Fields.Item("rate1").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, IIf(rs.Fields.Item("rate2").Value > 0, Format(rs.Fields.Item("rate2").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 12, IIf(rs.Fields.Item("taxamount").Value > 0, Format(rs.Fields.Item("taxamount").Value, "#0.00"), ""))
                            tax = tax + rs.Fields.Item("taxamount").Value
                            Tottaxd = Tottaxd + rs.Fields.Item("taxamount").Value
                            GTottaxd = GTottaxd + rs.Fields.Item("taxamount").Value
                            ' The difference is (rate1 − rate2) × quantity, computed only when
                            ' rate2 is positive; e.g. rate1 12.50, rate2 10.00, quantity 4 gives
                            ' 10.00, which is added to all three difference totals.
                            If rs.Fields.Item("rate2").Value > 0 Then
                                diffamt = 0
                                diffamt = (rs.Fields.Item("rate1").Value * rs.Fields.Item("quantity").Value) - (rs.Fields.Item("rate2").Value * rs.Fields.Item("quantity").Value)
                                .set_TextMatrix(.Rows - 1, 13, Format(diffamt, "#0.00"))
                                amtd = amtd + diffamt
                                Totamtd = Totamtd + diffamt
                                GTotamtd = GTotamtd + diffamt
                            End If
                            ' The 6-character prefix added in the SQL picks out the return rows,
                            ' and only those get the supplier invoice number and date in columns
                            ' 14 and 15.
                            If Left(rs.Fields.Item("InvNo").Value, 6) = "PURRET" Or Left(rs.Fields.Item("InvNo").Value, 6) = "TINRET" Then
                                .set_TextMatrix(.Rows - 1, 14, rs.Fields.Item("INo").Value)
                                .set_TextMatrix(.Rows - 1, 15, Format(rs.Fields.Item("IDate").Value, "dd/MM/yy"))
                            End If
                            prg1 = prg1 + 1
                            rs.MoveNext()
                        Loop

                        ' The last group of a company never meets a status change, so its subtotal
                        ' is written here after the loop, under the same more-than-one-row rule.
                        If prg1 > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & InvType & " : " & prg1)
                            .set_TextMatrix(.Rows - 1, 6, qty)
                            .set_TextMatrix(.Rows - 1, 7, IIf(qtyfr > 0, CStr(qtyfr), ""))
                            .set_TextMatrix(.Rows - 1, 8, IIf(amt > 0, Format(amt, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 12, IIf(tax > 0, Format(tax, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 13, IIf(amtd > 0, Format(amtd, "#0.00"), ""))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True
                            invno = ""
                        End If

                        .Rows = .Rows + 1
                        ' The row count comes from RecordCount, so it covers every row of the
                        ' company across all status groups.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & rs.RecordCount)

                        ' Cell formatting applies to the cell selected through Row and Col, so
                        ' each total cell is selected and made bold before or after its value is
                        ' set; the order does not matter.
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows - 1, 6, Totqty)
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 7
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 7, IIf(Totqtyfr > 0, Totqtyfr, ""))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 8, IIf(Totamt > 0, Format(Totamt, "#0.00"), Totamt))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 12
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 12, IIf(Tottaxd > 0, Format(Tottaxd, "#0.00"), ""))
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 13
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 13, IIf(Totamtd > 0, Format(Totamtd, "#0.00"), ""))
                        ' Clearing the company totals here keeps each company block to its own
                        ' rows; the grand totals keep running.
                        Totqty = 0
                        Totqtyfr = 0
                        Totamt = 0
                        Totamtd = 0
                        Tottaxd = 0

                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True
                        ' Clearing mstr makes the first row of the next company open a new group
                        ' even when its status matches the last one here.
                        mstr = ""
                    End If
                Next

                ' The last recordset is closed once every company has been processed.
                If Not IsNothing(rs) Then
                    If rs.State = 1 Then rs.Close()
                    rs = Nothing
                End If

                ''Added for last line
                If k > 0 Then
                    ' After a For loop completes, k is one past the last index, so it is above
                    ' zero whenever Cnt had at least one element; three rows are added so the
                    ' grand total sits between two blank rows.
                    .Rows = .Rows + 3
                    ' The grand total line uses j (companies that had rows), not the number of
                    ' codes selected.
                    .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & j)
                    .set_TextMatrix(.Rows - 2, 6, GTotqty)
                    .set_TextMatrix(.Rows - 2, 7, GTotqtyfr)
                    .set_TextMatrix(.Rows - 2, 8, Format(GTotamt, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 12, Format(GTottaxd, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 13, Format(GTotamtd, "#0.00"))
                    .Row = .Rows - 2
                    .Col = 0
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 6
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 7
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 8
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 12
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    .Col = 13
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                End If

                ' One fixed header row and no fixed columns; the current cell is put on the first
                ' report row.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
            End With


            ' The window title and at most the first 200 characters of the heading are written to
            ' the user log with the logged-in operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Module1.LoginOperator)
            ' This closes the progress window opened before the company loop through its handle
            ' bcnt.
            Call pmsCloseProcess(bcnt)
        End With
        ' The connection opened at the start is closed before the method returns.
        ConMain.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
