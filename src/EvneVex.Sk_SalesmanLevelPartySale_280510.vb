' Fills myform's MSHFlexGrid1 with a sales report for a date range, grouped by salesman, then
' product level, then party, drawn from sale lines, transfer-out lines or both. Filter text is
' built first. Unioned SELECTs then run sorted by Salesman, Label and Party, so each group arrives
' as one contiguous run. A single pass writes a yellow salesman heading, a bold underlined level
' heading and one row per party, which is rewritten as each line adds to it. Total rows are
' inserted when a group ends. The columns are rearranged only after the pass, because every write
' uses the original column numbers.
Partial Public Class EvneVex
    ''' <summary>
    ''' P_TSalesman, P_TLabel and P_THQR are pasted unchanged into SQL In (...) lists, so each must
    ''' already be a comma-separated list of quoted names. A blank P_THQR drops the district filter.
    ''' p_Dt1 and p_Dt2 go inside #...# date literals, which the Jet engine reads month first; cdt1
    ''' and cdt2 feed only the headings. P_RTYPE picks the sources. LetterFormat 0 shows the form
    ''' and a cancellable progress window; any other value fills the grid with the form hidden.
    ''' </summary>
    Public Sub Sk_SalesmanLevelPartySale_280510(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TLabel As String, ByVal P_TSalesman As String, ByVal P_THQR As Object, ByVal P_TBSERIES As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing call, such as reading a field that is not in the recordset, is skipped and
        ' the next line runs. A failure therefore shows up as missing or stale grid values rather
        ' than as an exception.
        On Error Resume Next
        Dim i As Object
        Dim clsErrLog As New clsPmsErrorLog
        Dim MysqlConnection As New ADODB.Connection
        MysqlConnection.Open(constring)
        Dim squery As String, Fquery As String, BQuery As String, TSalesman As String, mbCode As String, TBSeries As String, rBquery As String, bBquery As String
        Dim mBName As String, RpBName As String, Salesman As String, pSProgDesc As String, tQuery As String
        Dim RecCount As Integer, psetProcess As Integer, CntI As Integer, CntJ As Integer, CntS As Integer, mRow As Integer
        Dim PDisc1 As Double, TAmount As Double, SNetAmt As Double, SPtaxAmt As Double, SPDisc2 As Double, SsgrossA As Double, RgrossA As Double
        Dim ProdCount As Double, BillCount As Double, SgrossA As Double, CNetAmount As Double, SPDisc1 As Double, RNetAmt As Double, RTaxAmt As Double, PDisc2 As Double
        Dim PDisc As Double, PrA As Double, GTaxAmt As Double, mAmount As Double, mDisc As Double, RPDisc2 As Double, mPA As Double, RPDisc1 As Double
        Dim mPDisc11 As Double, mPDisc22 As Double, GNetAmt As Double, PdA As Double, SsTaxAmt As Double, MTAX As Double, NetAmt As Double, SsNetAmt As Double, PcsalesA As Double, SDisc As Double
        Dim OBTA() As Object
        Dim mInvno As String, mProduct As String, mInvKey As String, mBatchtoPrint As String, CLabel As String, mLdes1 As String, p_label As String, mLabel As String
        Dim mPName1 As String, mPName As String, TStock As String, RTStock As String, mProdList As String, mProdKey As String, mInvList As String
        ' ====================  ARRAY DECLARATIONS ===================== '
        Dim mArray() As Object
        Dim Rec1 As New ADODB.Recordset
        Dim mtemp As String, pcountCust As Long
        ' With LetterFormat other than 0 the form stays hidden, so the grid is filled without
        ' being shown.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Only the style changes; the label's font name and size are carried over.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Headings use day first, so 9 March 2010 shows as 09/03/10, unlike the month-first dates
        ' in the SQL.
        myform.Label3.Text = "SalesMan Wise Level Party Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| SalesMan Wise Level Party (Special Report) ||"

        With myform
            Select Case 1
                ' ===================================== INVNO BASED QUERY ===========================================
                Case 3
                    ' ================================= X X X X X X X X X X =============================================
            End Select
            ' ========================================BILL WISE FILTER =====================================
            If LTrim(RTrim(TBSeries)) <> "" Then
                ' The two branches differ only in the district clause, which is added when P_THQR
                ' is not blank.
                If LTrim(RTrim(P_THQR)) <> "" Then
                    ' Each comma-separated invoice prefix becomes its own full condition with a
                    ' LIKE 'prefix%' match. "A,B" gives (Invno Like 'A%' And ...) OR (Invno Like
                    ' 'B%' And ...).
                    mArray = Split(TBSeries, ",")
                    For i = LBound(mArray) To UBound(mArray)
                        mbCode = mArray(i) & "%"
                        ' The sale and transfer-out conditions are built side by side, because the
                        ' two queries apply the same criteria to different tables.
                        mBName = "Sale.Invno Like '" & mbCode & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        RpBName = "Transferout.Invno Like '" & mbCode & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        ' SQL gives And precedence over OR, so each prefix's conditions stay
                        ' grouped without brackets. The date range is repeated in every group, so
                        ' it applies to all of them.
                        If bBquery = "" Then
                            bBquery = mBName
                        Else
                            bBquery = bBquery & " OR " & mBName
                        End If
                        If rBquery = "" Then
                            rBquery = RpBName
                        Else
                            rBquery = rBquery & " OR " & RpBName
                        End If
                    Next
                Else
                    mArray = Split(TBSeries, ",")
                    For i = LBound(mArray) To UBound(mArray)
                        mbCode = mArray(i) & "%"
                        mBName = "Sale.Invno Like '" & mbCode & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        RpBName = "Transferout.Invno Like '" & mbCode & "' And Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                        If bBquery = "" Then
                            bBquery = mBName
                        Else
                            bBquery = bBquery & " OR " & mBName
                        End If
                        If rBquery = "" Then
                            rBquery = RpBName
                        Else
                            rBquery = rBquery & " OR " & RpBName
                        End If
                    Next
                End If
            Else
                ' Without invoice prefixes, one condition is built for each table.
                If LTrim(RTrim(P_THQR)) <> "" Then
                    bBquery = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    rBquery = "Party_1.Pname In (" & P_TSalesman & ") And district.districtname In (" & P_THQR & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                Else
                    bBquery = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    rBquery = "Party_1.Pname In (" & P_TSalesman & ") And ProdLevel4.Sname In (" & P_TLabel & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                End If
            End If

            ' Rows = 2 leaves the header row and one blank row. Column 1 is a spacer one twip
            ' wide; it is moved to the end and dropped once the data is written.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(9)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN / LEVEL / PARTY")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "")
            .MSHFlexGrid1.set_ColWidth(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1600)
            ' In the flex grid's alignment values, 7 is right-centre and 1 is left-centre, so
            ' amounts sit right and names sit left.
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "DISC 1")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "DISC 2")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "TAX")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "NO OF PRODUCTS")
            .MSHFlexGrid1.set_ColWidth(7, 1800)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "NO OF BILLS")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            ' ==========================================================================================
            mRow = .mshflexgrid1.rows - 1
            '============================================================================================================
            squery = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & TStock & " + sale.invno As invno," _
            & " sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd," _
            & " sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP," _
            & " ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl," _
            & " saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt " _
            & " FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno)" _
            & " ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode)" _
            & " LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"
            '============================================================================================================
            Fquery = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & TStock & " + sale.invno As invno," _
            & " sale.invdate As invdate, party.pname As party, sale.total As total, sale.prodwisetax As Prodtax, sale.frieght As frieght, sale.roundedoff As Rnd," _
            & " sale.gross As gross, product.pname As Product, saledetail.discount As discount,saledetail.Amount As Amount, saledetail.batchtoprint As BtoP," _
            & " ProdLevel4.Sname As Label,Len(sale.invno) As Linv, saledetail.quantity As Qty, saledetail.freequantity As Free, saledetail.repqty As Rpl," _
            & " saledetail.mrp As mrp, saledetail.tax As tax, saledetail.rate As rate,(Saledetail.Quantity*Saledetail.rate-Saledetail.discount) As NetAmt " _
            & " FROM (((sale INNER JOIN (saledetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno)" _
            & " ON product.pno1 = LevelProducts.Pno1) ON saledetail.pno1 = product.pno1) ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode = party.pcode)" _
            & " LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON sale.salespersonno = party_1.pcode Where " & bBquery & ""
            '==========================================================================================================================================================================
            tQuery = "SELECT party_1.pname As Salesman,district.districtname As HQR, " & RTStock & " + Transferout.invno As invno," _
            & " Transferout.invdate As invdate, party.pname As party, Transferout.total As total, Transferout.prodwisetax As Prodtax, Transferout.frieght As frieght, Transferout.roundedoff As Rnd," _
            & " Transferout.gross As gross, product.pname As Product, Transferoutdetail.discount As discount,Transferoutdetail.Amount As Amount, Transferoutdetail.batchtoprint As BtoP," _
            & " ProdLevel4.Sname As Label,Len(Transferout.invno) As Linv, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free, Transferoutdetail.repqty As Rpl," _
            & " Transferoutdetail.mrp As mrp, Transferoutdetail.tax As tax, Transferoutdetail.rate As rate,(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) As NetAmt " _
            & " FROM (((Transferout INNER JOIN (Transferoutdetail LEFT JOIN (product LEFT JOIN (LevelProducts LEFT JOIN ProdLevel4 ON LevelProducts.Levelno = ProdLevel4.Sno)" _
            & " ON product.pno1 = LevelProducts.Pno1) ON Transferoutdetail.pno1 = product.pno1) ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN party ON Transferout.pcode = party.pcode)" _
            & " LEFT JOIN district ON party.partydistrict = district.districtno) INNER JOIN party AS party_1 ON Transferout.salespersonno = party_1.pcode Where " & rBquery & ""

            ' squery's Where clause admits only rows with Pcode 0 and Pno1 0. As the first SELECT
            ' of every union, it fixes the column names that the Order By and the field reads use.
            ' Type 1 adds sale lines, 2 adds transfer-out lines and 3 adds both. Any other value
            ' leaves BQuery unset.
            If P_RTYPE = 1 Then
                BQuery = squery & " UNION ALL " & Fquery & ""
            ElseIf P_RTYPE = 2 Then
                BQuery = squery & " UNION ALL " & tQuery & ""
            ElseIf P_RTYPE = 3 Then
                BQuery = squery & " UNION ALL " & Fquery & " UNION ALL " & tQuery & ""
            End If

            Rec1 = Nothing
            Rec1 = New ADODB.Recordset
            ' The Order By sorts the whole union by its column names. That sort lets the loop find
            ' a group change by comparing each row with the previous one. A static cursor gives a
            ' usable RecordCount.
            Rec1.Open(BQuery & " Order By Salesman,Label,Party", MysqlConnection, ADODB.CursorTypeEnum.adOpenStatic)
            RecCount = Rec1.RecordCount
            pSProgDesc = "SalesMan Level Party Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The progress window opens only when the form is shown, and it is then polled once
            ' per record.
            If LetterFormat = 0 Then psetProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", pSProgDesc)
            If RecCount > 0 Then
                pcountCust = Rec1.RecordCount
                Do While Not Rec1.EOF
                    If LetterFormat = 0 Then
                        ' A true result stops the report: the recordset and connection are closed
                        ' and the sub exits. The grid stays partly filled, with no closing totals
                        ' and no user log entry.
                        If pmsProcessStatus(psetProcess, "") Then
                            If Rec1.State = 1 Then Rec1.Close()
                            MysqlConnection.Close()
                            pmsCloseProcess(psetProcess)
                            Exit Sub
                        End If
                    End If

                    ' A null field turns into an empty string through ToString. Null and blank
                    ' salesman names therefore both group under BLANK SALESMAN.
                    If Rec1.Fields("Salesman").Value.ToString <> "" Then
                        Salesman = Rec1.Fields("Salesman").Value
                    Else
                        Salesman = "BLANK SALESMAN"
                    End If
                    ' TSalesman starts unset and Salesman is never empty, so the first record
                    ' always opens a salesman group.
                    If Salesman <> TSalesman Then

                        ' Before the next salesman starts, the previous level is closed. Its TOTAL
                        ' row appears only when that level had more than one party; CntI counts
                        ' the parties in the current level.
                        If CntI > 1 Then
                            mRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mRow + 1
                            .MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : ")
                            ' The level TOTAL uses TAmount, PDisc1, PDisc2, RTaxAmt and RNetAmt.
                            ' These are the level-scope accumulators, reset at each level and
                            ' salesman change.
                            .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(TAmount), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(PDisc1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(PDisc2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(RTaxAmt), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(RNetAmt), "########0.00"))
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        ' A SALESMAN TOTAL row appears only when the previous salesman had more
                        ' than one level; CntJ counts levels. It uses the S* accumulators, which
                        ' are reset only when the salesman changes.
                        If CntJ > 1 Then
                            mRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mRow + 1
                            .MSHFlexGrid1.set_TextMatrix(mRow, 0, "SALESMAN TOTAL : ")
                            .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(SgrossA), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(SPDisc1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(SPDisc2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(SPtaxAmt), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(SNetAmt), "########0.00"))
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If

                        ' For the first salesman CntJ is 0 and mRow is still 1 from the header
                        ' setup. Rows stays 2, and the heading lands on row 2 below the blank row.
                        ' For each later salesman mRow is refreshed, so one spacer row goes in
                        ' before the heading.
                        If CntJ > 0 Then mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1

                        mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1
                        .MSHFlexGrid1.set_TextMatrix(mRow, 0, Salesman)
                        .MSHFlexGrid1.Row = mRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Clearing mLabel forces the level check below to open a fresh level, even
                        ' if the new salesman starts with the previous level's name. CntI = 0
                        ' stops that check from writing a second level total.
                        CntJ = 0
                        CntS = CntS + 1
                        CntI = 0
                        p_label = ""
                        mLabel = ""
                        RTaxAmt = 0
                        RNetAmt = 0
                        TAmount = 0
                        PDisc1 = 0
                        PDisc2 = 0
                        SPtaxAmt = 0
                        SNetAmt = 0
                        SgrossA = 0
                        SPDisc1 = 0
                        SPDisc2 = 0
                    End If
                    TSalesman = Salesman

                    If Rec1.Fields("Label").Value.ToString <> "" Then
                        p_label = Rec1.Fields("Label").Value
                    Else
                        p_label = "BLANK LABEL"
                    End If
                    ' A level change closes the previous level with a TOTAL row under the same
                    ' more-than-one-party rule, then writes the new level heading.
                    If p_label <> mLabel Then
                        If CntI > 1 Then
                            mRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mRow + 1
                            .MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : ")
                            .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(TAmount), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(PDisc1), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(PDisc2), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(RTaxAmt), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(RNetAmt), "########0.00"))

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.Row = mRow
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                        mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1
                        .MSHFlexGrid1.set_TextMatrix(mRow, 0, p_label)
                        .MSHFlexGrid1.Row = mRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellFontUnderline = True
                        CLabel = ""
                        mLdes1 = ""
                        ' Clearing mPName gives the first party of the new level its own row, even
                        ' when it has the same name as the last party of the previous level.
                        mPName1 = ""
                        mPName = ""
                        CntJ = CntJ + 1
                        CntI = 0
                        RTaxAmt = 0
                        RNetAmt = 0
                        TAmount = 0
                        PDisc1 = 0
                        PDisc2 = 0

                    End If
                    mLabel = p_label
                    ' ================================ GET PARTY HERE ====================================== '
                    mPName1 = Rec1.Fields("Party").Value.ToString
                    ' A new party gets one row, and its per-party sums and distinct lists are
                    ' reset. mRow keeps pointing at this row, so later lines of the same party
                    ' overwrite its cells with growing totals.
                    If mPName1 <> mPName Then
                        mRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mRow + 1
                        .MSHFlexGrid1.set_TextMatrix(mRow, 0, Rec1.Fields("Party").Value)
                        mProdList = ""
                        mInvList = ""
                        BillCount = 0
                        ProdCount = 0
                        PDisc = 0
                        SDisc = 0
                        PrA = 0
                        PdA = 0
                        PcsalesA = 0
                        SsTaxAmt = 0
                        SsNetAmt = 0
                        SsgrossA = 0
                        CntI = CntI + 1
                    End If
                    mPName = Rec1.Fields("Party").Value.ToString
                    ' Null amount, tax or net values count as 0.
                    If Rec1.Fields("Amount").Value.ToString <> "" Then
                        CNetAmount = Rec1.Fields("Amount").Value
                    Else
                        CNetAmount = 0
                    End If
                    If Rec1.Fields("Tax").Value.ToString <> "" Then
                        MTAX = Rec1.Fields("Tax").Value
                    Else
                        MTAX = 0
                    End If
                    ' NetAmt is computed in the query as Quantity*rate-discount: 10 × 25.00 − 5.00
                    ' gives 245.00.
                    If Rec1.Fields("NetAmt").Value.ToString <> "" Then
                        NetAmt = Rec1.Fields("NetAmt").Value
                    Else
                        NetAmt = 0
                    End If
                    '================================== CALUCULATION OF AMOUNT SECTION =========================================================================
                    SsTaxAmt = Val(SsTaxAmt) + Val(MTAX)
                    ' Each line's amount, tax and net value go into four scopes at once: Ss* for
                    ' the party, S* for the salesman, RTaxAmt, RNetAmt and TAmount for the level,
                    ' and GTaxAmt, GNetAmt and RgrossA for the grand total. Each scope is reset at
                    ' its own boundary.
                    SPtaxAmt = Val(SPtaxAmt) + Val(MTAX)
                    GTaxAmt = Val(GTaxAmt) + Val(MTAX)
                    RTaxAmt = Val(RTaxAmt) + Val(MTAX)
                    SsNetAmt = Val(SsNetAmt) + Val(NetAmt)
                    SNetAmt = Val(SNetAmt) + Val(NetAmt)
                    GNetAmt = Val(GNetAmt) + Val(NetAmt)
                    RNetAmt = Val(RNetAmt) + Val(NetAmt)
                    SsgrossA = Val(SsgrossA) + Val(CNetAmount)
                    SgrossA = Val(SgrossA) + Val(CNetAmount)
                    RgrossA = Val(RgrossA) + Val(CNetAmount)
                    TAmount = Val(TAmount) + Val(CNetAmount)

                    ' Only the party row's cells are rewritten. After the party's last line they
                    ' hold its full totals.
                    .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(SsgrossA), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(SsTaxAmt), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(SsNetAmt), "########0.00"))

                    '================================== END OF CALUCULATION OF AMOUNT SECTION ===================================================================
                    If Rec1.Fields("BtoP").Value.ToString <> "" Then
                        mBatchtoPrint = Rec1.Fields("BtoP").Value
                    Else
                        mBatchtoPrint = ""
                    End If
                    If Rec1.Fields("discount").Value.ToString <> "" Then
                        mDisc = Rec1.Fields("discount").Value
                    Else
                        mDisc = 0
                    End If
                    If Rec1.Fields("Amount").Value.ToString <> "" Then
                        mAmount = Rec1.Fields("Amount").Value
                    Else
                        mAmount = 0
                    End If
                    mPDisc11 = 0
                    mPDisc22 = 0
                    ''========================== DISCOUNT PART ADDED ALONGWITH CALCULATION =======================
                    If LTrim(RTrim(mBatchtoPrint)) <> "" Then
                        ' BtoP holds discount percentages joined by '+'. With "10+5" on an Amount
                        ' of 1000, the first discount is 1000 × 10 / 100 = 100.00. The second
                        ' applies to what remains: (1000 − 100) × 5 / 100 = 45.00.
                        OBTA = Split(mBatchtoPrint, "+")
                        If Val(OBTA(0)) > 0 Then
                            mPDisc11 = Val(mAmount) * Val(OBTA(0)) / 100
                        End If
                        ' Each discount is rounded to two places through Format before it is
                        ' summed, so every total adds up rounded values.
                        mPDisc11 = Format(Val(mPDisc11), "########0.00")

                        ' A single percentage such as "10" leaves the second discount at 0.
                        If UBound(OBTA, 1) >= 1 Then
                            If Val(OBTA(1)) > 0 Then
                                mPA = Val(mAmount) - Val(mPDisc11)
                            End If
                            mPDisc22 = Val(mPA) * Val(OBTA(1)) / 100
                            mPDisc22 = Format(Val(mPDisc22), "########0.00")
                        End If
                    Else
                        ' Without percentages, the line's own discount field becomes the first
                        ' discount and the second stays 0.
                        mPDisc11 = mDisc
                    End If
                    ' Discounts follow the same scopes as the amounts: party (PDisc, SDisc),
                    ' salesman, level (PDisc1, PDisc2) and grand (RPDisc1, RPDisc2).
                    PDisc = Val(PDisc) + Val(mPDisc11)
                    SDisc = Val(SDisc) + Val(mPDisc22)
                    SPDisc1 = Val(SPDisc1) + Val(mPDisc11)
                    SPDisc2 = Val(SPDisc2) + Val(mPDisc22)
                    RPDisc1 = Val(RPDisc1) + Val(mPDisc11)
                    RPDisc2 = Val(RPDisc2) + Val(mPDisc22)
                    PDisc1 = Val(PDisc1) + Val(mPDisc11)
                    PDisc2 = Val(PDisc2) + Val(mPDisc22)

                    ' ==================================END OF DISCOUNT PART ADDITION AND CALCULATION ================================================================
                    .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(PDisc), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(SDisc), "########0.00"))

                    ' Bills and products are counted once per party. Each value is wrapped in
                    ' pipes and looked up in a running list, so "A1" is not found inside "|A12|".
                    ' Invoices A1, A1 and B2 for one party give a bill count of 2.
                    mInvno = Rec1.Fields("Invno").Value
                    mInvKey = "|" & mInvno & "|"
                    If InStr(mInvList, mInvKey) = 0 Then
                        BillCount = Val(BillCount) + 1
                        If mInvList = "" Then
                            mInvList = mInvKey
                        Else
                            mInvList = mInvList & "," & mInvKey
                        End If
                    End If
                    mProduct = Rec1.Fields("Product").Value
                    mProdKey = "|" & mProduct & "|"
                    If InStr(mProdList, mProdKey) = 0 Then
                        ProdCount = Val(ProdCount) + 1
                        If mProdList = "" Then
                            mProdList = mProdKey
                        Else
                            mProdList = mProdList & "," & mProdKey
                        End If
                    End If
                    ' The counts fill only the party rows; no total row sums them.
                    .MSHFlexGrid1.set_TextMatrix(mRow, 7, Val(ProdCount))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 8, Val(BillCount))
                    mtemp = Salesman & "-" & p_label & "-" & mPName1
                    Rec1.MoveNext()
                Loop

                ' After the loop the last level and last salesman are closed by the same rules,
                ' because no further row triggers them.
                If CntI > 1 Then
                    mRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mRow + 1
                    .MSHFlexGrid1.set_TextMatrix(mRow, 0, "TOTAL : ")
                    .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(TAmount), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(PDisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(PDisc2), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(RTaxAmt), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(RNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                End If

                If CntJ > 1 Then
                    mRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mRow + 1
                    .MSHFlexGrid1.set_TextMatrix(mRow, 0, "SALESMAN TOTAL : ")
                    .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(SgrossA), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(SPDisc1), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(SPDisc2), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(SPtaxAmt), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(SNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                End If

                ' A GRAND TOTAL row, with a spacer row before it and yellow cells, is written only
                ' when the report holds more than one salesman.
                If CntS > 1 Then
                    mRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mRow + 1
                    mRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mRow + 1
                    .MSHFlexGrid1.set_TextMatrix(mRow, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' The grand figures come from RgrossA, RPDisc1, RPDisc2, GTaxAmt and GNetAmt,
                    ' none of which is reset during the pass.
                    .MSHFlexGrid1.set_TextMatrix(mRow, 2, Format(Val(RgrossA), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(mRow, 3, Format(Val(RPDisc1), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(mRow, 4, Format(Val(RPDisc2), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(mRow, 5, Format(Val(GTaxAmt), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(mRow, 6, Format(Val(GNetAmt), "########0.00"))
                    .MSHFlexGrid1.Row = mRow
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
            End If
            '========================================================================================================================
            If Not IsNothing(Rec1) Then
                ' State 1 means open, so the recordset is closed only if it is still open.
                If Rec1.State = 1 Then Rec1.Close()
                Rec1 = Nothing
            End If
            '========================================================================================================================

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' A trailing blank row is added first. FixedRows = 1 then keeps only the header row
            ' fixed.
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' NET AMT (column 6) moves to position 5, ahead of TAX. The spacer column 1 then moves
            ' last, and dropping one column removes it. The final order is name, AMT, DISC 1, DISC
            ' 2, NET AMT, TAX, NO OF PRODUCTS, NO OF BILLS.
            .MSHFlexGrid1.set_ColPosition(6, 5)
            .MSHFlexGrid1.set_ColPosition(1, .MSHFlexGrid1.get_Cols - 1)
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols - 1)

            ' The log entry takes the form caption and at most the first 200 characters of the
            ' heading.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(psetProcess)
        End With
        MysqlConnection.Close()
        Rec1 = Nothing
        GC.Collect()
    End Sub
End Class
