' Fills a form's flex grid with products that moved little in a date range. For each product in a
' caller-given number list, it totals sale lines, transfer-out lines or both (chosen by P_RTYPE)
' twice: once over all bills and once over bills dated cdt1 to cdt2. A product is listed only when
' the period's monthly average is below its all-time total spread over twelve months.
' nk_ProductNumberList turns the caller's list into the SQL IN list used by both totals. Each
' listed row then gets a volume column and a count column per month of the range, fetched with one
' query per product and month. One ADODB connection opened from constring serves every query and
' is closed both at the end and when the progress check stops the run.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
	
    Public Sub nk_NonMvngStkReportVolVal(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal p_no1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With this in force, a failing statement is skipped and execution moves on to the next
        ' one, so no error is raised to the caller from anywhere in this method.
        On Error Resume Next
        Dim objclogfile As New clsPmsErrorLog
        Dim MCN As New Connection
        MCN.Open(constring)
        Dim tSQL As String, tstrsql1 As String
        Dim FIRST As Integer, length As Integer
        Dim tStartDate1 As Date, tEndDate1 As Date
        Dim TSQL1 As String, tstrsql2 As String
        Dim RsTemp1 As New ADODB.Recordset, RsTemp111 As New ADODB.Recordset, Rs_Dates As New ADODB.Recordset, Rs_COMPANY1 As New ADODB.Recordset
        Dim RECCNT As Long, rs_recacnt As Integer
        Dim i_add As Integer
        Dim CV As Double, CV1 As Double
        Dim ActiveProcess As Integer
        Dim ShowMode As Object
        Dim BlankDate As Date
        If ShowMode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Label3 is set in bold and holds the date range; the same text is later cut to 200
        ' characters for the user log.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.text = "|| RSwise Mnthwse PB Bill Vol Val (Special Report) ||"
        If BlankDate = cdt1 Then
            myform.Label3.text = "SD Non Mvng Stk Report Vol Val From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.text = "SD Non Mvng Stk Report Vol Val From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        Rs_COMPANY1 = Nothing
        Rs_COMPANY1 = New ADODB.Recordset
        Rs_COMPANY1.Open("SELECT * FROM companylist ORDER BY companyno DESC", MCN, ADODB.CursorTypeEnum.adOpenStatic)
        Dim d_strsql1, d_strsql2 As String
        ' Only numeric entries of p_no1 reach the IN lists below; with none, the list is NULL and
        ' no product matches.
        Dim p_no1List As String = nk_ProductNumberList(p_no1)

        ' P_RTYPE 1 totals sale lines, 2 totals transfer-out lines, and any other value totals
        ' both. The left join keeps each listed product even when it has no lines, its QTY then
        ' being NULL.
        If P_RTYPE = 1 Then
            tstrsql1 = "SELECT product.pname, product.pno1,PRODUCT.RACK,sum(quantity+freequantity) as QTY FROM " & _
                        "(product left join saledetail on saledetail.pno1=product.pno1)" & _
                        "WHERE PRODUCT.PNO1 IN(" & p_no1List & ") group by product.pname,PRODUCT.RACK, product.pno1" & _
                        " ORDER BY PRODUCT.PNAME"
        ElseIf P_RTYPE = 2 Then
            tstrsql1 = "SELECT product.pname, product.pno1,PRODUCT.RACK,sum(quantity+freequantity) as QTY FROM " & _
                        "(product left join transferoutdetail on transferoutdetail.pno1=product.pno1)" & _
                        "WHERE PRODUCT.PNO1 IN(" & p_no1List & ") group by product.pname,PRODUCT.RACK, product.pno1" & _
                        " ORDER BY PRODUCT.PNAME"
        Else
            d_strsql1 = "SELECT product.pname AS PNAME, product.pno1 AS PNO1,PRODUCT.RACK as RACK,sum(quantity+freequantity) as QTY1 FROM " & _
                        "(product left join saledetail on saledetail.pno1=product.pno1)" & _
                        "WHERE PRODUCT.PNO1 IN(" & p_no1List & ") group by product.pname, product.pno1,PRODUCT.RACK" & _
                        " UNION ALL SELECT product.pname AS PNAME, product.pno1 AS PNO1,PRODUCT.RACK as RACK,sum(quantity+freequantity) as QTY1 FROM " & _
                        "(product left join transferoutdetail on transferoutdetail.pno1=product.pno1)" & _
                        "WHERE PRODUCT.PNO1 IN(" & p_no1List & ") group by product.pname, product.pno1,PRODUCT.RACK"

            ' Each branch of the union gives one row per product, and the outer query adds them,
            ' so a product with 5 sold and 3 transferred out gets QTY 8.
            tstrsql1 = "SELECT PNAME,PNO1, RACK,SUM(QTY1) AS QTY FROM (" & d_strsql1 & ") as SUBQ GROUP BY PNAME,PNO1, RACK"

        End If

        RsTemp111 = Nothing
        RsTemp111 = New ADODB.Recordset
        ' RsTemp111 takes the same totals over the period's bills alone (TY); RsTemp1 below keeps
        ' the totals over all bills (LY).
        tSQL = Replace(Replace(tstrsql1, "saledetail.pno1=product.pno1)", "saledetail.pno1=product.pno1 and saledetail.invno in (select invno from sale where invdate between ? and ?))"), "transferoutdetail.pno1=product.pno1)", "transferoutdetail.pno1=product.pno1 and transferoutdetail.invno in (select invno from transferout where invdate between ? and ?))")
        ' The date test goes into the join condition rather than a WHERE clause, so products with
        ' no bills in the period still come back, with NULL QTY. The combined query holds two
        ' pairs of date placeholders, one per branch, and only in that case are cdt1 and cdt2
        ' passed again in the extra array.
        RsTemp111.Open(Rpt_CmdT(MCN, tSQL, cdt1, cdt2, If(P_RTYPE = 1 Or P_RTYPE = 2, New Object() {}, New Object() {cdt1, cdt2})), , ADODB.CursorTypeEnum.adOpenStatic)

        RsTemp1 = Nothing
        RsTemp1 = New ADODB.Recordset
        ' Both recordsets come from the same product list and grouping, so each RsTemp1 product
        ' can be looked up in RsTemp111 by PNO1 inside the loop.
        RsTemp1.Open(tstrsql1, MCN, ADODB.CursorTypeEnum.adOpenStatic)
        length = 0
        ' Clearing rows and columns to zero first drops anything left from an earlier run. Row 1
        ' then carries column captions and row 0 the group captions.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "SL")
        myform.MSHFlexGrid1.set_ColWidth(length, 800)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 1)
        length = length + 1
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(length, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 1)
        length = length + 1
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "SKU")
        myform.MSHFlexGrid1.set_ColWidth(length, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 1)
        length = length + 1
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "YTD SALE(VOL)")
        myform.MSHFlexGrid1.set_ColWidth(length, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 1)
        length = length + 1

        'LY YTD

        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_cols + 1)
        ' Column 4 will hold the all-time total over 12 and column 5 the period total over
        ' cmonths; the row loop writes them by these fixed indices.
        myform.MSHFlexGrid1.set_TextMatrix(0, length, "AVG")
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 3)
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "LY")
        myform.MSHFlexGrid1.set_ColWidth(length, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        length = length + 1

        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, length, "AVG")
        myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 3)
        myform.MSHFlexGrid1.set_TextMatrix(1, length, "TY")
        myform.MSHFlexGrid1.set_ColWidth(length, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(length, 1)
        length = length + 1


        ' Month columns start at cdt1 and step one month at a time while the date is not past
        ' cdt2. For example, 15 Jan to 10 Mar yields Jan and Feb only, since 15 Mar is past the
        ' end.
        tStartDate1 = cdt1
        tEndDate1 = cdt2
        Do Until tStartDate1 > tEndDate1
            myform.MSHFlexGrid1.set_cols(myform.MSHFlexGrid1.get_cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, length, "MONTH:" & Format(tStartDate1, "MMM yy"))

            myform.MSHFlexGrid1.set_ColWidth(length, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, length, "VOL")
            length = length + 1

            myform.MSHFlexGrid1.set_cols(myform.MSHFlexGrid1.get_cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, length, "MONTH:" & Format(tStartDate1, "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(length, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(length, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, length, "NO OF RSs BILLED")
            length = length + 1

            tStartDate1 = DateAdd(DateInterval.Month, 1, tStartDate1)
        Loop
        Dim a_no_bill(Val(myform.MSHFlexGrid1.get_Cols)) As Double
        Dim cmonths As Long
        ' cmonths is the number of months that got columns above. For example, 1 Jan to 31 Mar
        ' gives 3, and two dates in the same month give 1.
        cmonths = (length - 6) \ 2
        ' Rows are filled in RsTemp1 order. FIRST is the grid row being written, starting after
        ' header row 1, and i_add is the running serial number; both advance only for listed
        ' products.
        If RsTemp1.RecordCount > 0 Then
            RsTemp1.MoveFirst()
            FIRST = 1
            i_add = 0
            Do While Not RsTemp1.EOF
                rs_recacnt = RsTemp1.AbsolutePosition
                RECCNT = rs_recacnt
                tstrsql2 = "SD Non Mvng Stk Report Vol Val From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress window. For every later record
                ' pmsProcessStatus is checked, and a True result closes the recordsets and
                ' connection and leaves without the final grid setup or the user log entry.
                If Val(RECCNT) = 1 Then
                    ActiveProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", tstrsql2)
                Else
                    If pmsProcessStatus(ActiveProcess, "") Then
                        If RsTemp1.State = 1 Then RsTemp1.Close()
                        If RsTemp111.State = 1 Then RsTemp111.Close()
                        If Rs_COMPANY1.State = 1 Then Rs_COMPANY1.Close()
                        MCN.Close()
                        Exit Sub
                    End If
                End If
                tSQL = "Gathering Information....."
                With RsTemp111
                    ' The filter narrows RsTemp111 to this product, so RecordCount and the field
                    ' reads that follow see only its period row; the next pass replaces the
                    ' filter.
                    .Filter = "PNO1=" & RsTemp1.Fields("PNO1").Value
                    ' A product missing from RsTemp111 is skipped without a row.
                    If .RecordCount > 0 Then
                        If Not IsDBNull(.Fields("QTY").Value) Then
                            CV = .Fields("QTY").Value
                        Else
                            CV = 0
                        End If
                        With RsTemp1
                            If Not IsDBNull(.Fields("QTY").Value) Then
                                CV1 = .Fields("QTY").Value
                            Else
                                CV1 = 0
                            End If
                        End With
                        ' A product is listed when its period total spread over cmonths is below its
                        ' whole total spread over 12. With cmonths = 0, CV/cmonths is Infinity
                        ' or NaN, so the test is False and no product is listed.
                        If (CV / cmonths) < (CV1 / 12) And Not IsDBNull(CV1) Then
                            ' Worked example: over 1 Jan to 31 Mar (cmonths 3), a product with 30
                            ' units in the period and 240 overall compares 30/3 = 10 with 240/12 =
                            ' 20 and is listed. With 90 units in the period, 30 is not below 20,
                            ' so it is left out.
                            i_add = i_add + 1
                            FIRST = FIRST + 1
                            ' Rows grows by one per listed product, so FIRST always points at the
                            ' row just added.
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(FIRST, 0, i_add)
                            With RsTemp1
                                myform.MSHFlexGrid1.set_TextMatrix(FIRST, 1, .Fields("PNAME").Value)
                            End With
                            myform.MSHFlexGrid1.set_TextMatrix(FIRST, 2, IIf(Not IsDBNull(RsTemp1.Fields("RACK").Value), RsTemp1.Fields("RACK").Value, ""))
                            With RsTemp1
                                myform.MSHFlexGrid1.set_TextMatrix(FIRST, 3, .Fields("QTY").Value)
                            End With
                            ' The LY average divides the all-time total by 12, so 240 shows as
                            ' 20.00.
                            myform.MSHFlexGrid1.set_TextMatrix(FIRST, 4, Format((RsTemp1.Fields("QTY").Value) / 12, "#########0.00"))
                            ' With no month columns in the range, the TY average cell stays empty.
                            If cmonths > 0 Then
                                ' The TY average divides the period total by the month count, so
                                ' 30 units over 3 months shows as 10.00.
                                myform.MSHFlexGrid1.set_TextMatrix(FIRST, 5, Format((RsTemp111.Fields("QTY").Value) / cmonths, "#########0.00"))
                            End If

                            tStartDate1 = cdt1
                            tEndDate1 = cdt2
                            ' length restarts at 6, the first month column, and this loop steps
                            ' through months exactly as the header loop did, so each month's two
                            ' cells land under its headers.
                            length = 6
                            Do Until tStartDate1 > tEndDate1
                                ' Months are matched by formatting the invoice date as month and
                                ' two-digit year and comparing the text. Each query therefore
                                ' covers a whole calendar month even when cdt1 or cdt2 falls
                                ' mid-month.
                                If P_RTYPE = 1 Then
                                    ' COUNT counts the joined lines whose PCODE is not NULL, which
                                    ' fills the count column.
                                    TSQL1 = "SELECT sum(quantity+freequantity) as QTY,COUNT(SALE.PCODE) AS NOS1" & _
                                        " FROM (SALE left join saledetail on saledetail.INVNO=SALE.INVNO)" & _
                                        "WHERE SALEDETAIL.PNO1 IN(" & RsTemp1.Fields("PNO1").Value & ") and format(sale.invdate,'MMM yy') ='" & Format(tStartDate1, "MMM yy") & "'  "
                                ElseIf P_RTYPE = 2 Then
                                    TSQL1 = "SELECT sum(quantity+freequantity) as QTY,COUNT(transferout.PCODE) AS NOS1" & _
                                            " FROM (transferout left join transferoutdetail on transferoutdetail.INVNO=transferout.INVNO)" & _
                                            "WHERE transferoutDETAIL.PNO1 IN(" & RsTemp1.Fields("PNO1").Value & ") and format(TRANSFEROUT.invdate,'MMM yy') ='" & Format(tStartDate1, "MMM yy") & "' "

                                Else
                                    d_strsql2 = "SELECT sum(quantity+freequantity) as QTY1,COUNT(SALE.PCODE) AS NOS11" & _
                                            " FROM (SALE left join saledetail on saledetail.INVNO=SALE.INVNO)" & _
                                            "WHERE SALEDETAIL.PNO1 IN(" & RsTemp1.Fields("PNO1").Value & ") and format(sale.invdate,'MMM yy') ='" & Format(tStartDate1, "MMM yy") & "'  " & _
                                            "UNION ALL SELECT sum(quantity+freequantity) as QTY1,COUNT(transferout.PCODE) AS NOS11" & _
                                            " FROM (transferout left join transferoutdetail on transferoutdetail.INVNO=transferout.INVNO)" & _
                                            "WHERE transferoutDETAIL.PNO1 IN(" & RsTemp1.Fields("PNO1").Value & ") and format(TRANSFEROUT.invdate,'MMM yy') ='" & Format(tStartDate1, "MMM yy") & "'  "

                                    ' Each inner branch is an aggregate without GROUP BY and so
                                    ' returns one row; the outer SELECT adds the sale and
                                    ' transfer-out figures for the month.
                                    TSQL1 = "SELECT SUM(QTY1) AS QTY,SUM(NOS11) AS NOS1 FROM (" & d_strsql2 & ") "
                                End If

                                Rs_Dates = Nothing
                                Rs_Dates = New ADODB.Recordset
                                Rs_Dates.Open(TSQL1, MCN, ADODB.CursorTypeEnum.adOpenStatic)

                                ' An aggregate query returns a row even when nothing matches. In
                                ' that case a NULL QTY shows as an empty cell, while the count
                                ' shows 0.
                                If Rs_Dates.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(FIRST, length, IIf(Not IsDBNull(Rs_Dates.Fields("QTY").Value), Rs_Dates.Fields("QTY").Value, ""))
                                    length = length + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(FIRST, length, Rs_Dates.Fields("NOS1").Value)
                                    length = length + 1

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(FIRST, length, 0)
                                    length = length + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(FIRST, length, 0)
                                    length = length + 1
                                End If
                                ' Each month's recordset is closed before the next is opened, so
                                ' only one Rs_Dates is open at a time.
                                If Not IsNothing(Rs_Dates) Then
                                    If Rs_Dates.State = 1 Then Rs_Dates.Close()
                                    Rs_Dates = Nothing
                                End If

                                tStartDate1 = DateAdd(DateInterval.Month, 1, tStartDate1)
                            Loop

                        End If
                    End If
                End With

                ' The cursor advances for skipped and listed products alike.
                RsTemp1.MoveNext()
            Loop
            If Not IsNothing(RsTemp1) Then
                If RsTemp1.State = 1 Then RsTemp1.Close()
                RsTemp1 = Nothing
            End If
        End If
        If Not IsNothing(RsTemp111) Then
            If RsTemp111.State = 1 Then RsTemp111.Close()
            RsTemp111 = Nothing
        End If
        If Not IsNothing(Rs_COMPANY1) Then
            If Rs_COMPANY1.State = 1 Then Rs_COMPANY1.Close()
            Rs_COMPANY1 = Nothing
        End If

        ' One empty row is added after the last product.
        FIRST = FIRST + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Rows 0 and 1 become fixed header rows only now, after all data rows exist.
        myform.MSHFlexGrid1.FixedRows = 2
        WriteUserlog((myform.Text), Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The progress window is opened only for the first product; with no products this is
        ' called with ActiveProcess still 0.
        pmsCloseProcess(ActiveProcess)
        MCN.Close()

        RsTemp1 = Nothing
        RsTemp111 = Nothing
        Rs_Dates = Nothing
        Rs_COMPANY1 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Builds the comma-separated number list for the IN clauses. p_no1 is turned to text and split
    ''' on commas, and each trimmed part is kept only if it parses as a decimal with an optional
    ''' leading sign and decimal point; kept parts are rewritten in invariant form. For example,
    ''' "12, 7x, -3" gives "12,-3". With no usable part, including a Nothing input that converts to
    ''' an empty string, it returns NULL, so IN(NULL) matches no product.
    ''' </summary>
    Private Function nk_ProductNumberList(ByVal p_no1 As Object) As String
        Dim items As New System.Collections.Generic.List(Of String)
        Dim n As Decimal
        For Each part As String In Convert.ToString(p_no1, System.Globalization.CultureInfo.InvariantCulture).Split(","c)
            If Decimal.TryParse(part.Trim(), System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, n) Then
                items.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If items.Count = 0 Then Return "NULL"
        Return String.Join(",", items.ToArray())
    End Function
End Class
