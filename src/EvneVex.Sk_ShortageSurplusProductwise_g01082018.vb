' Builds a product-wise shortage and surplus report in the MSHFlexGrid of the passed form for a
' date range held in the shared dates cdt1 and cdt2. It first settles that range, from the company
' year, the caller or the date dialog, then writes a seven-column header. Next it lists every
' product that appears on shortage or surplus documents dated within the range. For each product
' it sums quantity and quantity times rate from both detail tables and writes a row with their
' differences, adding each figure to running totals for a closing total row. A progress window
' opened on the first product is polled on each later one, so the user can cancel partway.
Partial Public Class EvneVex

    ''' <summary>
    ''' myform must expose Label3, Text, Show and MSHFlexGrid1, since all of them are reached
    ''' through late binding on Object; DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend
    ''' and letterformat are not read here.
    ''' </summary>
    Public Sub Sk_ShortageSurplusProductwise_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '       Purpose   : Making reports for Shotage & Surplus Report (Product wise)
        '       Issue No  : T54000196
        '       Date      : 30-04-2006
        '       Qdoc No   : C:\Mydocument\Shortage&surplus.doc
        '-----------------------------------------------------------------------------------
        On Error Resume Next
        Dim errLog As clsPmsErrorLog = New clsPmsErrorLog
        Dim j As Integer, k As Integer, l As Integer, m As Integer, n As Long, i As Integer
        Dim o As Integer, c9 As Integer, c8 As Integer, c6 As Integer, ph As Integer, pTotalCol As Double, pTotalRow As Double, pSqfTotal As Double, pShqy As Double, pTotal As Double, pTotalSur As Double
        Dim psur As Double, tsur As Double, ppro1 As Double, ppro2 As Double, pdiff As Double, pSur2 As Double, pshortage As Double, pdiff2 As Double
        Dim cQuery As String, FYTO As String, FYFROM As String, eFYFROM As String, eFYTO As String
        Dim commandstr As String, temp As String, qty1 As Double, val1 As Double, bf_cl_Qty As Double, bf_cl_amt As Double, qty2 As Double, val2 As Double, bf_op_Qty As Double, bf_op_amt As Double, bf_cl_Qty1 As Double, bf_cl_amt1 As Double, bf_op_Qty1 As Double, bf_op_amt1 As Double, netqty As Double, netval As Double
        Dim xlbooks As Object, Xlsheet As Object, count1 As Integer
        Dim bf_oppamt As Double, bf_oppqty As Double
        Dim mainstr As String, statusStr As String
        Dim rs1 As ADODB.Recordset, rs2 As ADODB.Recordset
        Dim con As New ADODB.Connection
        Dim mintRecCnt As Integer, mlngRecordCount As Integer, lngRecNo As Integer
        Dim lngRecno2 As Integer, pvchInd As Object
        Dim pGodownWiseShort As String, pGodownWiseSur As String, pProductName As String, pPnoSur As String, pPno As String, ppnoshort As String, ppno1 As String
        Dim strpol As String, PrcsId As Integer, ldtTodaysDate As Date, ltime As String
        Dim dtrs1 As Date, dtrs2 As Date, FrFYr As String, ToFYr As String
        Dim FrMonth As String, FrDay As String, FrYear As String, ToMonth As String, ToDay As String, ToYear As String
        Dim cDTFrom As String, cDTTo As String, xlApp As Object
        Dim xlCharts As Object, xlWkBk As Object, xlWkSh As Object, ClientName, clientAdd As String, clientCityPin As String
        '-------------------------------------
        con.Open(constring)
        ' The grid is emptied to zero rows and columns before the dates are settled, so a
        ' cancelled date dialog returns with an empty grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company's yearfrom and yearto replace any missing
        ' date and the date dialog is always shown; otherwise the dialog appears only when a date
        ' is missing.
        If UseReportDateUniv = False Then
            Dim RsCompany As New ADODB.Recordset
            mainstr = "SELECT yearfrom, yearto,prefix From company"
            RsCompany.Open(mainstr, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left at its default value equals the string "12:00:00 AM" after conversion,
            ' so this test treats such a date as not given.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RsCompany("yearfrom")
                cdt1.AddDays(-1)
                cdt2 = RsCompany("yearto")
                cdt1.AddDays(+1)
                Dim od As Date
                od = RsCompany("yearfrom")
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsCompany.Close()
            ' A result of 5 from the date dialog ends the report after closing the connection,
            ' leaving the grid empty.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Sub
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Sub
            End If
        End If

        '=============OPEN DATABASE CONNECTION======================='
        cDTFrom = Format(cdt1, "MM/dd/yyyy")
        ' Both dates go into month-first text because the queries below place them between #
        ' signs, the Access SQL date literal, which reads month before day.
        cDTTo = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        With myform
            .Label3.Text = "Shortage / Surplus Report (Product wise) from: " & cdt1 & " To: " & cdt2
            .Text = "Shortage / Surplus Report (Product wise)"
        End With

        ' The connection used for the date step is replaced by a new one opened on ADOStrcnn, and
        ' every report query below runs on it.
        If con.State = 1 Then con.Close()
        con = New ADODB.Connection
        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        con.Open(ADOStrcnn)
        With myform
            ' Row 0 is the header for seven columns: product, then quantity and amount pairs for
            ' shortage, surplus and their difference; alignment 1 is left-centre for names and 7
            ' is right-centre for numbers.
            .MSHFlexGrid1.rows = 1
            .MSHFlexGrid1.Set_cols(7)

            .MSHFlexGrid1.Set_ColWidth(0, 3000)
            .MSHFlexGrid1.Set_ColWidth(1, 1600)
            .MSHFlexGrid1.Set_ColWidth(2, 1500)
            .MSHFlexGrid1.Set_ColWidth(3, 1400)
            .MSHFlexGrid1.Set_ColWidth(4, 1500)
            .MSHFlexGrid1.Set_ColWidth(5, 1000)
            .MSHFlexGrid1.Set_ColWidth(6, 1500)

            .MSHFlexGrid1.Set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.Set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.Set_ColAlignment(0, 1)

            .MSHFlexGrid1.Set_TextMatrix(0, 1, "SHORTAGE(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(1, 7)

            .MSHFlexGrid1.Set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(2, 7)

            .MSHFlexGrid1.Set_TextMatrix(0, 3, "SURPLUS(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(3, 7)

            .MSHFlexGrid1.Set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(4, 7)

            .MSHFlexGrid1.Set_TextMatrix(0, 5, "DIFF(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(5, 7)

            .MSHFlexGrid1.Set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(6, 7)

        End With
        ' Each query lists products that have detail lines on documents dated within the range;
        ' the UNION drops duplicates, so a product on both shortage and surplus documents gets one
        ' row, and Order By sorts by name.
        pGodownWiseShort = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Shortage,Shortagedetail,Product Where Shortage.Invno = Shortagedetail.Invno And Shortagedetail.Pno1 = Product.Pno1 And Shortage.Invdate Between #" & cDTFrom & "# And #" & cDTTo & "#"
        pGodownWiseSur = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Surplus,Surplusdetail,Product Where Surplus.Invno = Surplusdetail.Invno And Surplusdetail.Pno1 = Product.Pno1 And Surplus.Invdate Between #" & cDTFrom & "# And #" & cDTTo & "#"

        rs1.Open(pGodownWiseShort & " Union " & pGodownWiseSur & " Order By Product", con, ADODB.CursorTypeEnum.adOpenStatic)

        ' A static cursor gives a true RecordCount, so a count of zero jumps straight to
        ' NoRecords, leaving only the header row.
        mlngRecordCount = rs1.RecordCount

        If mlngRecordCount <= 0 Then
            GoTo NoRecords
        End If

        Do While Not rs1.EOF
            ' AbsolutePosition is 1 on the first product, which opens the progress window; on
            ' every later product a True status closes rs1 and the connection and exits, keeping
            ' the rows already written.
            mintRecCnt = CInt(rs1.AbsolutePosition)
            lngRecno2 = mintRecCnt

            temp = "Shortage Surplus Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            If Val(lngRecno2) = 1 Then
                PrcsId = pmsSetProcess("Please Wait !!! Preparing Report.....", temp)
            Else
                If pmsProcessStatus(PrcsId, "") = True Then
                    rs1.Close()
                    con.Close()
                    Exit Sub
                End If
            End If
            '-----
            statusStr = "Gathering Information....."
            ' The product number from the union is used as text in both sum queries below.
            ppno1 = CStr(rs1.Fields("Pno").Value)
            If rs2.State = 1 Then
                rs2.Close()
            End If
            ' When a product has no shortage lines in the range, SUM returns Null, and the
            ' empty-string checks below turn that into zero quantity and zero amount.
            rs2.Open("Select Sum(Shortagedetail.Quantity) As Qty , Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amt From Shortage,Shortagedetail Where Shortage.Invno = Shortagedetail.Invno And Val(Shortagedetail.Pno1) = '" & ppno1 & "' And Shortage.Invdate Between #" & cDTFrom & "# And #" & cDTTo & "#", con, ADODB.CursorTypeEnum.adOpenStatic)
            'case of null
            If rs2.Fields("Qty").Value.ToString() <> "" Then
                netqty = CDbl(rs2.Fields("Qty").Value)
            Else
                netqty = 0
            End If
            If rs2.Fields("Amt").Value.ToString() <> "" Then
                netval = CDbl(rs2.Fields("Amt").Value)
            Else
                netval = 0
            End If
            rs2.Close()
            If rs2.State = 1 Then
                rs2.Close()
            End If
            'SURPLUS
            rs2.Open("Select Sum(Surplusdetail.Quantity) As Qty , Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amt From Surplus,Surplusdetail Where Surplus.Invno = Surplusdetail.Invno And Val(Surplusdetail.Pno1) = '" & ppno1 & "' And Surplus.Invdate Between #" & cDTFrom & "# And #" & cDTTo & "#", con, ADODB.CursorTypeEnum.adOpenStatic)
            'case of null
            If rs2.Fields("Qty").Value.ToString() <> "" Then
                psur = CDbl(rs2.Fields("Qty").Value)
            Else
                psur = 0
            End If
            If rs2.Fields("Amt").Value.ToString() <> "" Then
                tsur = CDbl(rs2.Fields("Amt").Value)
            Else
                tsur = 0
            End If
            rs2.Close()
            ' Quantity and amount differences are shortage minus surplus, so shortage 10 against
            ' surplus 4 gives 6, while shortage 2 against surplus 7 gives -5.
            pshortage = Val(netqty) - Val(psur)
            pdiff = Val(netval) - Val(tsur)

            With myform

                ' Each total is built by reading back the cell just written through Val, so amount
                ' totals add the two-decimal figures shown: an amount of 12.3456 is displayed as
                ' 12.35 and 12.35 is what joins the total.
                i = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = i + 1
                .MSHFlexGrid1.set_TextMatrix(i, 0, rs1.Fields("Product").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 1, netqty)
                ' pPro1, pPro2, pSur2, pDiff2, pTotal and pTotalSur are the Double locals declared
                ' above, which start at zero for each call.
                pPro1 = Val(pPro1) + Val(.MSHFlexGrid1.get_TextMatrix(i, 1))
                .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(netval), "########0.00"))
                pPro2 = Val(pPro2) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2))
                .MSHFlexGrid1.set_TextMatrix(i, 3, psur)
                pSur2 = Val(pSur2) + Val(.MSHFlexGrid1.get_TextMatrix(i, 3))
                .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(tsur), "########0.00"))
                pDiff2 = Val(pDiff2) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))
                .MSHFlexGrid1.set_TextMatrix(i, 5, pshortage)
                pTotal = Val(pTotal) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))
                .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(pdiff), "########0.00"))
                pTotalSur = Val(pTotalSur) + Val(.MSHFlexGrid1.get_TextMatrix(i, 6))
                '------------------for count
                count1 = count1 + 1
            End With
            '----------------
            rs1.MoveNext()
        Loop
        ' The total row is written only when more than one product was listed; the first row added
        ' here stays blank to separate the totals from the product rows.
        If count1 > 1 Then
            With myform
                i = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = i + 1


                i = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = i + 1
                .MSHFlexGrid1.Set_TextMatrix(i, 0, "TOTAL : ")
                .MSHFlexGrid1.Set_TextMatrix(i, 1, pPro1)
                .MSHFlexGrid1.Set_TextMatrix(i, 2, Format(Val(pPro2), "########0.00"))
                .MSHFlexGrid1.Set_TextMatrix(i, 3, pSur2)
                .MSHFlexGrid1.Set_TextMatrix(i, 4, Format(Val(pDiff2), "########0.00"))
                .MSHFlexGrid1.Set_TextMatrix(i, 5, pTotal)
                .MSHFlexGrid1.Set_TextMatrix(i, 6, Format(Val(pTotalSur), "########0.00"))
            End With
        End If
' Reached both after the product loop and straight from the zero-count check, so rs1 and the
' connection are closed on either path.
NoRecords:
        rs1.Close()
        con.Close()
        ' One blank row always follows the last product or total row.
        i = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = i + 1

        If myform.MSHFlexGrid1.rows > 1 Then
            ' Fixing the header row and the product-name column keeps them visible while the grid
            ' is scrolled.
            myform.MSHFlexGrid1.FixedRows = 1 'for present wen column head is shift
            myform.MSHFlexGrid1.FixedCols = 1 'for present wen column head is shift
        Else
            myform.MSHFlexGrid1.rows += 1
            myform.MSHFlexGrid1.FixedRows = 1 'for present wen column head is shift
            myform.MSHFlexGrid1.FixedCols = 1 'for present wen column head is shift
        End If
        ' The form is shown first, and the progress window opened on the first product is closed
        ' after it.
        myform.Show()
        If con.State = 1 Then con.Close()

        Call pmsCloseProcess(PrcsId)
    End Sub
End Class
