' Builds a debit note register in the grid of the form passed in, using the company, product and
' status choices ticked on the grids of SK_FrmCusparty. Those choices become SQL list fragments.
' For each selected company entry, one query combines debit note lines, and optionally purchase
' return and transfer-in return lines, within the date range in Module1.cdt1 and cdt2. Rows come
' back sorted by status, so one pass writes a company heading, a heading and a subtotal per status
' group, each line, and a company total. Three sets of running sums feed the group, company and
' grand totals, and the grand total row and the form's caption are written after every company
' query has run.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Text and Label3. constring opens the
    ''' single ADO connection that every query in the loop shares. PurRet and tinret each add one
    ''' more UNION ALL source to every company query.
    ''' </summary>
    Public Sub AS_ProductWiseDebitNoteRegister_INVGroup_100311_G140318(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)

        ' With On Error Resume Next, a statement that fails is skipped and the next one runs. A
        ' failed open, query or field conversion therefore leaves blank or missing cells instead
        ' of stopping the report.
        On Error Resume Next


        Dim i, s As Object

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' Emptying the target grid first removes any earlier report before the headers are rebuilt
        ' below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        With myform
            'marking and setting the part
            Dim Spar As String
            Dim Spno As String
            Dim Cpar As String
            Dim Cpno As String
            Dim c1 As Object
            Spar = ""
            Spno = ""
            Cpar = ""
            Cpno = ""
            c1 = 0

            ' A ticked row holds 1 in column 1. Column 3 values of ticked rows are joined with
            ' ":". For example, ticked values A and B give "A:B", which the Split further down
            ' turns into two query passes.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If Spar = "" Then
                        Spar = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Spar = Spar & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    c1 = 1
                End If
            Next
            ' When no row is ticked, every row is taken, so an empty selection means all companies
            ' rather than none.
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                    If Spar = "" Then
                        Spar = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Spar = Spar & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            c1 = 0
            ' Column 2 values are wrapped in single quotes and joined with commas, giving a list
            ' in SQL IN form such as 'X','Y'. The same all-rows fallback applies when nothing is
            ' ticked.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If Cpar = "" Then
                        Cpar = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        Cpar = Cpar & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                    c1 = 1
                End If
            Next
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                    If Cpar = "" Then
                        Cpar = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        Cpar = Cpar & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If


            c1 = 0
            ' The same pattern runs on the second grid. Spno is only tested by the early exit
            ' further down.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If Spno = "" Then
                        Spno = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Spno = Spno & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    c1 = 1
                End If
            Next
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If Spno = "" Then
                        Spno = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Spno = Spno & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            c1 = 0
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If Cpno = "" Then
                        Cpno = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        Cpno = Cpno & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                    c1 = 1
                End If
            Next
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If Cpno = "" Then
                        Cpno = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        Cpno = Cpno & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If
            ' Because of the fallbacks, both strings are empty only when neither grid yields any
            ' column 3 text, for example when both have just their header row. The connection is
            ' closed before leaving.
            If Spar = "" And Spno = "" Then
                cn.Close()
                Exit Sub
            End If
            'finding,free,expired,breakage
            Dim Sful As String
            Dim Sbreak As String
            Dim Sexp As String
            Dim sPrice As String

            ' Rows 1 to 3 of column 1 in the third grid tick the F, B and E status codes, and
            ' Check1 selects P.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                Sful = "F"
            Else
                Sful = ""
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                Sbreak = "B"
            Else
                Sbreak = ""
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                Sexp = "E"
            Else
                Sexp = ""
            End If

            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
                sPrice = "P"
            Else
                sPrice = ""
            End If
            Dim Spno1, Spnotin As String
            Spno1 = ""
            Spnotin = ""
            c1 = 0
            ' Spno1 repeats the Spar selection, but joined with commas instead of colons.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If Spno1 = "" Then
                        Spno1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Spno1 = Spno1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    c1 = 1
                End If

            Next
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                    If Spno1 = "" Then
                        Spno1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        Spno1 = Spno1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            c1 = 0
            ' Spnotin joins column 3 of the second grid with commas and no quoting, and is pasted
            ' as is into pno1 in (...). Those cell values must therefore already be valid SQL
            ' literals for that column.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If Spnotin = "" Then
                        Spnotin = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Spnotin = Spnotin & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    c1 = 1
                End If
            Next
            If c1 = 0 Then
                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If Spnotin = "" Then
                        Spnotin = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        Spnotin = Spnotin & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            Dim SStatus As String
            SStatus = ""

            ' P overrides the other codes: with Check1 ticked the list is just 'P'. Otherwise
            ' ticked codes are added in F, B, E order, so ticking F and E gives 'F','E'. An empty
            ' list makes the queries below use status <> 'P' instead.
            If sPrice <> "" Then
                SStatus = "'" & sPrice & "'"
            Else

                SStatus = ""
                If Sful <> "" Then
                    If SStatus = "" Then
                        SStatus = "'" & Sful & "'"
                    Else
                        SStatus = SStatus & ",'" & Sful & "'"
                    End If
                End If
                If Sbreak <> "" Then
                    If SStatus = "" Then
                        SStatus = "'" & Sbreak & "'"
                    Else
                        SStatus = SStatus & ",'" & Sbreak & "'"
                    End If
                End If
                If Sexp <> "" Then
                    If SStatus = "" Then
                        SStatus = "'" & Sexp & "'"
                    Else
                        SStatus = SStatus & ",'" & Sexp & "'"
                    End If
                End If
            End If



            ' The grid has sixteen columns, with left alignment (1) for text and right alignment
            ' (7) for figures. Rows = 2 leaves row 1 blank under the header, and each company's
            ' rows are appended after it.
            With .MSHFlexGrid1
                .set_Cols(16)
                .Rows = 2
                .set_TextMatrix(0, 0, "PRODUCT")
                .set_ColWidth(0, "3500")
                .set_ColAlignment(0, 1)
                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_TextMatrix(0, 2, "BATCHNO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_TextMatrix(0, 3, "NO")
                .set_ColWidth(3, "1800")
                .set_ColAlignment(3, 1)
                .set_TextMatrix(0, 4, "DATE")
                .set_ColWidth(4, "1100")
                .set_ColAlignment(4, 1)
                .set_TextMatrix(0, 5, "PARTY NAME")
                .set_ColWidth(5, "2500")
                .set_ColAlignment(5, 1)
                .set_TextMatrix(0, 6, "QTY")
                .set_ColWidth(6, "1000")
                .set_ColAlignment(6, 7)
                .set_TextMatrix(0, 7, "FREE")
                .set_ColWidth(7, "1000")
                .set_ColAlignment(7, 7)
                .set_TextMatrix(0, 8, "AMOUNT")
                .set_ColWidth(8, "1500")
                .set_ColAlignment(8, 7)
                .set_TextMatrix(0, 9, "MRP")
                .set_ColWidth(9, "1500")
                .set_ColAlignment(9, 7)
                .set_TextMatrix(0, 10, "RATE-1")
                .set_ColWidth(10, "1500")
                .set_ColAlignment(10, 7)
                .set_TextMatrix(0, 11, "RATE-2")
                .set_ColWidth(11, "1500")
                .set_ColAlignment(11, 7)
                .set_TextMatrix(0, 12, "TAX")
                .set_ColWidth(12, "1200")
                .set_ColAlignment(12, 7)
                .set_TextMatrix(0, 13, "AMT DIFF")
                .set_ColWidth(13, "1500")
                .set_ColAlignment(13, 7)
                .set_TextMatrix(0, 14, "INV NO")
                .set_ColWidth(14, "1800")
                .set_ColAlignment(14, 1)
                .set_TextMatrix(0, 15, "INV DATE")
                .set_ColWidth(15, "1300")
                .set_ColAlignment(15, 1)

                ' There are three levels of sums. The group sums are declared inside the loop and
                ' reset at each status change. TQty, TFree, TAmnt, TTax and rate2 are reset after
                ' each company total. gqty, gfree, gamt, gTax and trate2 are never reset, so they
                ' run across all companies.
                Dim sitem, sIN, sstatus1(), snot() As String
                Dim j As Integer
                Dim TQty, TFree As Long
                Dim TAmnt, rate2, TTax As Double
                Dim gqty, gfree As Long
                Dim gamt, trate2, gTax As Double
                Dim sinpurret, sinTin As Object

                sitem = ""
                sstatus1 = Split(Spar, ":")
                snot = Split(Cpar, ":")
                TQty = 0
                TFree = 0
                TAmnt = 0
                rate2 = 0


                ' Each pass filters product.company on one ":"-separated entry of Spar, so each
                ' entry must already be in SQL literal form for that column.
                For j = LBound(sstatus1) To UBound(sstatus1)
                    ' Dates sit between # marks in month-first order, the Jet/Access literal form.
                    ' The fixed MM/dd/yyyy format keeps day and month from being swapped under
                    ' other locales. Each source filters on its own date column: debit.creditdate,
                    ' purchase.sdate or transferin.sdate.
                    If SStatus <> "" Then
                        sIN = " where debit.creditdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and debitdetail.pno1 in (" & Spnotin & ") AND debitdetail.status in (" & SStatus & ")"
                        'purchase return
                        sinpurret = " where purchase.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and purreturndetail.pno1 in (" & Spnotin & ") AND purreturndetail.status in (" & SStatus & ")"
                        'tin return
                        sinTin = " where transferin.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and tinreturndetail.pno1 in (" & Spnotin & ") AND tinreturndetail.status in (" & SStatus & ")"
                    Else
                        ' Without a status selection, every status except P is listed.
                        sIN = " where debit.creditdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and debitdetail.pno1 in (" & Spnotin & ") AND debitdetail.status <>'P'"
                        'purchase return
                        sinpurret = " where purchase.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and purreturndetail.pno1 in (" & Spnotin & ") AND purreturndetail.status <>'P'"
                        'tin return
                        sinTin = " where transferin.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and product.company in (" & sstatus1(j) & ") and tinreturndetail.pno1 in (" & Spnotin & ") AND tinreturndetail.status <>'P'"
                    End If
                    ' InvNo gets a DBT- prefix here, and PURRET- or TINRET- in the return sources;
                    ' the loop reads the first six characters to decide whether to show the
                    ' original invoice columns. Because the WHERE tests detail and product
                    ' columns, rows that the outer joins bring in without a matching detail or
                    ' product are dropped, since a null never matches IN.
                    sitem = "SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, 'DBT-' + debitdetail.creditno as InvNo, debit.creditdate as InvDate,debitdetail.quantity, " _
                        & " party.pname AS CompanyName, debitdetail.status, debitdetail.mrp, debitdetail.rate1, " _
                        & " debitdetail.rate2, debitdetail.taxamount , debitdetail.amount, debitdetail.discount, " _
                        & " debitdetail.discountper,debitdetail.quantityfree, debit.creditno as INo, debit.creditdate as IDate " _
                        & " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN debit ON debitdetail.creditno = debit.creditno) LEFT JOIN party AS party_1 ON debit.pcode = party_1.pcode) " & sIN


                    Dim sitempurret, sitemtin As String
                    sitempurret = ""
                    sitemtin = ""
                    If PurRet = True Then
                        ' Each part of the union must list the same nineteen columns in the same
                        ' order as the debit select. UNION ALL keeps rows that are identical in every
                        ' column, so two equal return lines from one source both show.
                        sitempurret = "Union ALL SELECT batchno,product.pname,product.pno,party_1.pname as PartyName, 'PURRET-' + PurReturnDetail.creditno as InvNo, Purchase.Sdate as InvDate, PurReturnDetail.quantity, " _
                            & " party.pname AS CompanyName,  PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2, " _
                            & " PurReturnDetail.taxamount , PurReturnDetail.amount, PurReturnDetail.discount, PurReturnDetail.discountper,PurReturnDetail.quantityfree, Purchase.invno as INo, purchase.Invdate as IDate" _
                            & " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) RIGHT OUTER JOIN Purchase ON PurReturnDetail.creditno = Purchase.sno) LEFT JOIN party AS party_1 ON Purchase.pcode = party_1.pcode) " & sinpurret
                    End If

                    If tinret = True Then
                        sitemtin = "Union ALL SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, 'TINRET-' + TinReturnDetail.creditno as InvNo, transferin.sdate as InvDate, TinReturnDetail.quantity," _
                            & " party.pname AS CompanyName,  TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2, " _
                            & " TinReturnDetail.taxamount , TinReturnDetail.amount, TinReturnDetail.discount, TinReturnDetail.discountper,TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate " _
                            & " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) RIGHT OUTER JOIN transferin ON TinReturnDetail.creditno = transferin.sno) LEFT JOIN party AS party_1 ON transferin.pcode = party_1.pcode) " & sinTin
                    End If


                    Dim strRec As String
                    strRec = ""
                    ' Sorting by status first is what the grouping loop relies on. A new group
                    ' starts whenever status changes, so unsorted rows could split one status into
                    ' several groups.
                    strRec = "Select batchno, pname, pno, partyname,InvNo,InvDate,quantity,companyname,status,mrp,rate1,rate2, taxamount,amount,discount,discountper,quantityfree, INo, Idate from (" & sitem & " " & sitempurret & " " & sitemtin & ") order by status, InvNo, InvDate"

                    Dim rs As New ADODB.Recordset
                    If rs.State = 1 Then
                        rs.Close()
                    End If
                    ' A static cursor makes RecordCount return the real row count. Both the check
                    ' below and the company total label depend on it; a forward-only cursor would
                    ' report -1.
                    rs.Open(strRec, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    Dim tqtyfree, tfreeaddqty As Long
                    Dim tamountaddqty, rate2add, ttaxaddqty As Double
                    Dim tfreeadd As Long
                    Dim stat1, stat2, invno, invDt, pno, sstatus2 As String
                    tqtyfree = 0
                    tfreeaddqty = 0
                    tamountaddqty = 0
                    rate2add = 0
                    ttaxaddqty = 0


                    ' s counts the companies that returned rows and becomes the number in the
                    ' grand total label. The company heading takes CompanyName from the first
                    ' record only.
                    If rs.State = 1 AndAlso rs.RecordCount > 0 Then
                        s = s + 1
                        .Rows = .Rows + 1

                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("CompanyName").Value)

                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        stat1 = ""
                        stat2 = ""
                        tfreeadd = 0
                        sstatus2 = ""
                        invno = ""
                        invDt = ""
                        pno = ""


                        While Not rs.EOF
                            ' On a status change, the previous group's subtotal is written only if
                            ' that group had at least two lines, so a one-line group gets no
                            ' subtotal row. tfreeadd counts the lines in the current group.
                            If sstatus2 = "" Or sstatus2 <> rs.Fields("status").Value Then
                                If tfreeadd > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & stat2 & " : " & CStr(tfreeadd))
                                    .set_TextMatrix(.Rows - 1, 6, tqtyfree)
                                    .set_TextMatrix(.Rows - 1, 7, IIf(tfreeaddqty > 0, CStr(tfreeaddqty), ""))
                                    .set_TextMatrix(.Rows - 1, 8, IIf(tamountaddqty > 0, Format(tamountaddqty, "#0.00"), ""))
                                    .set_TextMatrix(.Rows - 1, 12, IIf(ttaxaddqty > 0, Format(ttaxaddqty, "#0.00"), ""))

                                    .set_TextMatrix(.Rows - 1, 13, IIf(rate2add > 0, Format(rate2add, "#0.00"), ""))
                                    .Row = .Rows - 1

                                    .Col = 0
                                    .CellFontItalic = True
                                End If
                                ' A status other than E, B, F or P keeps the previous label in
                                ' stat2 for its heading and subtotal.
                                stat1 = rs.Fields("Status").Value
                                'now find status name now
                                If stat1 = "E" Then
                                    stat2 = "EXPIRED"
                                End If
                                If stat1 = "B" Then
                                    stat2 = "BREAKAGE"
                                End If
                                If stat1 = "F" Then
                                    stat2 = "PURCHASE RETURN"
                                End If
                                If stat1 = "P" Then
                                    stat2 = "PRICE DIFF."
                                End If

                                ' Group sums are cleared before the new group's heading row is
                                ' added, so each subtotal covers only its own status.
                                tfreeadd = 0
                                tqtyfree = 0
                                tfreeaddqty = 0
                                tamountaddqty = 0
                                rate2add = 0
                                ttaxaddqty = 0
                                invno = ""

                                .Rows = .Rows + 1

                                .set_TextMatrix(.Rows - 1, 0, stat2)




                                .Row = .Rows - 1

                                .Col = 0
                                .CellFontBold = True

                                sstatus2 = rs.Fields("status").Value
                            End If
                            .Rows = .Rows + 1


                            .set_TextMatrix(.Rows - 1, 0, rs.Fields("pname").Value)
                            .set_TextMatrix(.Rows - 1, 1, rs.Fields("pno").Value)
                            .set_TextMatrix(.Rows - 1, 2, rs.Fields("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, rs.Fields("InvNo").Value)
                            invno = rs.Fields("InvNo").Value
                            .set_TextMatrix(.Rows - 1, 4, Format(rs.Fields("InvDate").Value, "dd/MM/yy"))

                            invDt = rs.Fields("InvDate").Value
                            .set_TextMatrix(.Rows - 1, 5, rs.Fields("PartyName").Value)


                            ' Values of zero or below show as blank but are still added to the
                            ' sums, so a negative quantity lowers the totals without appearing in
                            ' its own cell.
                            .set_TextMatrix(.Rows - 1, 6, IIf(rs.Fields("quantity").Value > 0, rs.Fields("quantity").Value, ""))


                            ' Each figure goes into three sums at once: group, company and grand.
                            tqtyfree = tqtyfree + rs.Fields("quantity").Value
                            TQty = TQty + rs.Fields("quantity").Value
                            gqty = gqty + rs.Fields("quantity").Value
                            .set_TextMatrix(.Rows - 1, 7, IIf(rs.Fields("quantityfree").Value > 0, rs.Fields("quantityfree").Value, ""))

                            tfreeaddqty = tfreeaddqty + rs.Fields("quantityfree").Value
                            TFree = TFree + rs.Fields("quantityfree").Value
                            gfree = gfree + rs.Fields("quantityfree").Value

                            .set_TextMatrix(.Rows - 1, 8, IIf(rs.Fields("amount").Value > 0, Format(rs.Fields("amount").Value, "#0.00"), ""))
                            tamountaddqty = tamountaddqty + rs.Fields("amount").Value
                            TAmnt = TAmnt + rs.Fields("amount").Value
                            gamt = gamt + rs.Fields("amount").Value


                            .set_TextMatrix(.Rows - 1, 9, IIf(rs.Fields("mrp").Value > 0, Format(rs.Fields("mrp").Value, "#0.00"), ""))

                            .set_TextMatrix(.Rows - 1, 10, IIf(rs.Fields("rate1").Value > 0, Format(rs.Fields("rate1").Value, "#0.00"), ""))

                            .set_TextMatrix(.Rows - 1, 11, IIf(rs.Fields("rate2").Value > 0, Format(rs.Fields("rate2").Value, "#0.00"), ""))

                            .set_TextMatrix(.Rows - 1, 12, IIf(rs.Fields("taxamount").Value > 0, Format(rs.Fields("taxamount").Value, "#0.00"), ""))

                            ttaxaddqty = ttaxaddqty + rs.Fields("taxamount").Value
                            TTax = TTax + rs.Fields("taxamount").Value
                            gTax = gTax + rs.Fields("taxamount").Value
                            ' AMT DIFF is (rate1 - rate2) * quantity. For example, rate1 10, rate2
                            ' 8 and quantity 5 give 50 - 40 = 10.00. A line with rate2 of zero or
                            ' less leaves the cell blank and adds nothing to any sum.
                            If rs.Fields("rate2").Value > 0 Then
                                Dim r2 As Double
                                r2 = 0
                                r2 = (rs.Fields("rate1").Value * rs.Fields("quantity").Value) - (rs.Fields("rate2").Value * rs.Fields("quantity").Value)
                                .set_TextMatrix(.Rows - 1, 13, Format(r2, "#0.00"))
                                rate2add = rate2add + r2
                                rate2 = rate2 + r2
                                trate2 = trate2 + r2
                            End If
                            'sreturn
                            If Microsoft.VisualBasic.Left(rs.Fields("InvNo").Value, 6) = "PURRET" Or Microsoft.VisualBasic.Left(rs.Fields("InvNo").Value, 6) = "TINRET" Then
                                .set_TextMatrix(.Rows - 1, 14, rs.Fields("INo").Value)
                                .set_TextMatrix(.Rows - 1, 15, Format(rs.Fields("IDate").Value, "dd/MM/yy"))
                            End If

                            tfreeadd = tfreeadd + 1
                            rs.MoveNext()
                        End While
                        ' The last group of a company has no following status change, so its
                        ' subtotal is written here, under the same rule of at least two lines.
                        If tfreeadd > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & stat2 & " : " & CStr(tfreeadd))
                            .set_TextMatrix(.Rows - 1, 6, tqtyfree)
                            .set_TextMatrix(.Rows - 1, 7, IIf(tfreeaddqty > 0, CStr(tfreeaddqty), ""))
                            .set_TextMatrix(.Rows - 1, 8, IIf(tamountaddqty > 0, Format(tamountaddqty, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 12, IIf(ttaxaddqty > 0, Format(ttaxaddqty, "#0.00"), ""))

                            .set_TextMatrix(.Rows - 1, 13, IIf(rate2add > 0, Format(rate2add, "#0.00"), ""))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True

                            invno = ""

                        End If
                        .Rows = .Rows + 1


                        ' The count is the company's row total across all chosen sources. The
                        ' amount cell shows the raw sum when it is not above zero, while the other
                        ' cells turn blank.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CStr(rs.RecordCount))
                        .set_TextMatrix(.Rows - 1, 6, TQty)
                        .set_TextMatrix(.Rows - 1, 7, IIf(TFree > 0, TFree, ""))
                        .set_TextMatrix(.Rows - 1, 8, IIf(TAmnt > 0, Format(TAmnt, "#0.00"), TAmnt))

                        .set_TextMatrix(.Rows - 1, 12, IIf(TTax > 0, Format(TTax, "#0.00"), ""))
                        .set_TextMatrix(.Rows - 1, 13, IIf(rate2 > 0, Format(rate2, "#0.00"), ""))
                        ' Company sums are cleared here so the next pass starts from zero.
                        ' sstatus2 is reset so the next company's first record opens a fresh
                        ' group.
                        TQty = 0
                        TFree = 0
                        TAmnt = 0
                        rate2 = 0
                        TTax = 0

                        'color
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True
                        sstatus2 = ""
                    End If
                    ' The recordset is closed after each pass, whether or not it returned rows.
                    If rs.State = 1 Then rs.Close()

                Next

                ' After the For loop, j is one past UBound, so it is above zero whenever at least
                ' one company entry was run. With Spar empty, Split gives an empty array, no pass
                ' runs, j stays 0 and no grand total is written. Three rows are added and the
                ' total goes on the middle one, leaving a blank row above and below.
                If j > 0 Then
                    .Rows = .Rows + 3

                    .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & CStr(s))
                    .set_TextMatrix(.Rows - 2, 6, gqty)
                    .set_TextMatrix(.Rows - 2, 7, gfree)
                    .set_TextMatrix(.Rows - 2, 8, Format(gamt, "#0.00"))

                    .set_TextMatrix(.Rows - 2, 12, Format(gTax, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 13, Format(trate2, "#0.00"))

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


                ' FixedRows = 1 keeps only the header fixed. The current cell is placed on row 2,
                ' the first row after the blank row 1.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
            End With

            ' The caption and label use the same cdt1 and cdt2 range as the queries, printed day
            ' first.
            .Text = "Company Wise / Supplier Wise Debit Note Register"
            .Label3.Text = "Company Wise Debit Note Register (Grouped By Invoice) From " & Format(Module1.cdt1, "dd/MM/yy") & " To " & Format(Module1.cdt2, "dd/MM/yy")
            ' The connection is closed only when it reports open (State 1), which also covers the
            ' case where opening failed and was skipped.
            If cn.State = 1 Then cn.Close()

        End With

    End Sub


End Class
