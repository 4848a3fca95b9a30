' Fills myform's MSHFlexGrid1 with a per-product table of quantity and value by month over cdt1 to
' cdt2, read through ADODB from sales, transfer-outs or both, and optionally net of credit notes.
' Two heading rows are built first: a VOL/VAL pair for each month, a quarter pair after months 6,
' 9, 12 and 3, FH and SH pairs after months 9 and 3, and a closing FY pair. Each product from the
' list query then gets one row, and each column pair is filled by an aggregate query keyed on that
' pair's row-0 heading text. Quarter, half and FY cells are filled from running totals kept while
' the columns are walked left to right, so the header layout and the data loop must stay in step.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    ''' <summary>
    ''' p_Dt1 and p_Dt2 are pasted between # delimiters in every query, while cdt1 and cdt2 only
    ''' shape the columns and the caption. P_NO1 is pasted into IN(...) as a ready comma-separated
    ''' list of product numbers. P_RTYPE 1 reads sales, 2 reads transfer-outs and any other value
    ''' reads both; NET_AMT 1 sums stored net amounts; IN_CD 1 subtracts credit notes; letterformat
    ''' 0 shows the form and the progress display, and any other value hides the form and skips the
    ''' progress calls.
    ''' </summary>
    Public Sub NK_SDRS_DepotMnthSKUwseValVol(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_NO1 As Object, ByVal IN_CD As Integer, ByVal h_cdt1 As Date, ByVal NET_AMT As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a query that fails adds nothing
        ' to its cell and the report carries on.
        On Error Resume Next
        Dim ERRREP As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        ' One connection serves the product list and every per-cell query, and it is closed both
        ' on the early exit and at the end.
        CN.Open(constring)
        Dim cc As Integer
        Dim xqty As Double, xamt As Double, xnqty As Double, xnamt As Double
        Dim cdt6 As Date, cdt7 As Date
        Dim fldtxt As String, xdesp As String
        Dim SaleAmt As String, CreditAmt As String
        Dim ScPer As String
        Dim rcd2 As Integer, rc1 As Integer
        Dim RecCount As Long
        Dim PRGBAR1 As Integer
        Dim SDDepot As Double
        Dim RS_Is As New ADODB.Recordset
        Dim RS11 As New ADODB.Recordset

        Dim XSTRQ As String
        Dim XDHSTR As String
        Dim strSqli As String
        Dim strSqlc As String
        Dim Q1 As Integer, q2 As Integer
        Dim Q1H1 As Double, Q2H2 As Double
        Dim Q1H1V As Double, Q2H2V As Double

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

        myform.Text = "|| SD-RS Depot Mnth SKUwse Val Vol (Special Report) ||"
        If h_cdt1 = cdt1 Then
            myform.Label3.Text = "SD-RS Depot Mnth SKUwse Val Vol From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "SD-RS Depot Mnth SKUwse Val Vol From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        ' Two heading rows (month, then VOL/VAL); the launcher left the grid with none.
        myform.MSHFlexGrid1.Rows = 2
        ' Columns 0 to 2 hold the serial number, the product name and the RACK value; data pairs
        ' start at column 3.
        myform.MSHFlexGrid1.set_Cols(3)
        Dim ColCnt As Integer

        ColCnt = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "SL")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 800)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 1)


        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 1)

        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "SKU")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 1)

        ColCnt = ColCnt + 1

        ' cdt6 steps from cdt1 by whole months while it is not later than cdt2, so 1 Apr to 31 Mar
        ' gives twelve month pairs.
        cdt6 = cdt1 : cdt7 = cdt2
        Q1 = 0 : q2 = 0
        ' The grid is kept one column wider than ColCnt throughout, so each heading written at
        ' ColCnt lands in a column that already exists.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        Do While cdt6 <= cdt7
            myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, Format(cdt6, "MMM"))
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VOL")
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
            ColCnt = ColCnt + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, Format(cdt6, "MMM"))
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
            myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VAL")
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
            ColCnt = ColCnt + 1
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            ' Quarter pairs are numbered in order of appearance from the start of the range. For
            ' April to March, June gives Q1, September Q2, December Q3 and March Q4. A range
            ' starting in July labels September as Q1, which changes which quarters the data loop
            ' adds into FH and SH.
            If Month(cdt6) = 6 Or Month(cdt6) = 9 Or Month(cdt6) = 12 Or Month(cdt6) = 3 Then
                Q1 = Q1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "Q" & Val(Q1))
                myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VOL")
                myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                ColCnt = ColCnt + 1
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "Q" & Val(Q1))
                myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VAL")
                myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                ColCnt = ColCnt + 1
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

                ' The FH pair after September shows the Q1 and Q2 totals that the data loop has
                ' collected by that point.
                If Month(cdt6) = 9 Then
                    myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "FH")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                    myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VOL")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                    myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "FH")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                    myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VAL")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

                End If

                ' The SH pair after March shows the Q3 and Q4 totals.
                If Month(cdt6) = 3 Then
                    myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "SH")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                    myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VOL")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                    myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "SH")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
                    myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VAL")
                    myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
                    myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
                    ColCnt = ColCnt + 1
                    myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)

                End If
            End If



            cdt6 = DateAdd(DateInterval.Month, 1, cdt6)
        Loop


        ' No spare column follows the FY VAL column, so FY is always the grid's last pair; the
        ' data loop's upper bound relies on this.
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "FY")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)

        myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VOL")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "FY")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 3)
        myform.MSHFlexGrid1.set_TextMatrix(1, ColCnt, "VAL")
        myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)


        ColCnt = ColCnt + 1

        ' NET_AMT 1 sums the stored NETAMOUNT columns, with credits taken as amount plus tax less
        ' discount. Otherwise value is quantity times rate less discount, using rate1 for credits.
        If NET_AMT = 1 Then
            SaleAmt = " SUM(SALEDETAIL.NETAMOUNT) "
            CreditAmt = " SUM(TRANSFEROUTDETAIL.NETAMOUNT) "
            ScPer = " SUM((CREDITDETAIL.amount+CREDITDETAIL.TAXAMOUNT)-creditdetail.discount) "



        Else

            SaleAmt = " SUM((saledetail.quantity * saledetail.rate) - saledetail.discount)"
            CreditAmt = " SUM((TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate)-TRANSFEROUTdetail.discount)"
            ScPer = " SUM(creditdetail.quantity*creditdetail.rate1-creditdetail.discount) "

        End If


        ' Only products with a line dated inside the range are listed: the WHERE tests columns of
        ' the left-joined invoice tables, and those columns are Null for unmatched products. In
        ' the combined case UNION lists a product found in both sources once.
        If P_RTYPE = 1 Then
            XSTRQ = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME,PRODUCT.RACK FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE  WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALEDETAIL.PNO1 IN(" & P_NO1 & ") ORDER BY PRODUCT.PNAME"
        ElseIf P_RTYPE = 2 Then
            XSTRQ = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME,PRODUCT.RACK FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUTDETAIL.PNO1 IN(" & P_NO1 & ") ORDER BY PRODUCT.PNAME"
        Else
            XSTRQ = "SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME,PRODUCT.RACK FROM ((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALEDETAIL.PNO1 IN(" & P_NO1 & ")" & " UNION SELECT DISTINCT PRODUCT.PNO1, PRODUCT.PNAME,PRODUCT.RACK FROM ((PRODUCT LEFT JOIN TRANSFEROUTDETAIL ON TRANSFEROUTDETAIL.PNO1=PRODUCT.PNO1) LEFT JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO)LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUTDETAIL.PNO1 IN(" & P_NO1 & ") ORDER BY PNAME"
        End If

        RS11 = Nothing : RS11 = New ADODB.Recordset
        ' A static cursor is used so that AbsolutePosition gives the record number that drives the
        ' progress display.
        RS11.Open(XSTRQ, CN, CursorTypeEnum.adOpenStatic)
        rc1 = 1
        cc = 1
        Do While Not RS11.EOF
            ' The first product creates the progress display and keeps its handle in PRGBAR1. On
            ' later products, a True result from pmsProcessStatus closes the recordset and
            ' connection and leaves with the rows built so far.
            If letterformat = 0 Then
                rcd2 = RS11.AbsolutePosition
                RecCount = rcd2
                fldtxt = "SD-RS Depot Mnth SKUwse Val Vol From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(RecCount) = 1 Then
                    PRGBAR1 = pmsSetProcess("Please Wait !!! Preparing Report.....", fldtxt)
                Else
                    If pmsProcessStatus(PRGBAR1, "") Then
                        RS11.Close()
                        CN.Close()
                        Exit Sub
                    End If
                End If
                xdesp = "Gathering Information....."
            End If
            ColCnt = 0 : xnqty = 0 : xnamt = 0
            ' cc starts at 1 and is raised before use, so the first product lands on row 2, below
            ' the two heading rows.
            cc = cc + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(cc, 0, rc1)
            myform.MSHFlexGrid1.set_TextMatrix(cc, 1, RS11.Fields("PNAME").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cc, 2, RS11.Fields("RACK").Value)
            ColCnt = 3
            ' Walks each VOL/VAL pair from column 3 in steps of 2. The bound Cols - 3 stops before
            ' FY and leaves ColCnt at Cols - 2 on exit. Example: twelve months give 3 + 24 + 8 + 4
            ' + 2 = 41 columns, so the loop runs to 37 and FY is written at 39 and 40.
            For ColCnt = 3 To myform.MSHFlexGrid1.get_Cols() - 3 Step 2
                xqty = 0
                xamt = 0
                ' The heading text is the query key. Month pairs sum the invoices in the date
                ' range whose date formats to the same 'MMM' text. Quarter, FH and SH headings are
                ' not month abbreviations, so their queries sum no rows.
                XDHSTR = myform.MSHFlexGrid1.get_TextMatrix(0, ColCnt)
                SDDepot = CDbl(RS11.Fields("PNO1").Value)
                If P_RTYPE = 1 Then
                    XSTRQ = "SELECT SUM(QUANTITY) AS QTY," & SaleAmt & " AS AMT FROM (SALEDETAIL LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)  WHERE FORMAT(SALE.INVDATE,'MMM') ='" & XDHSTR & "' AND SALEDETAIL.PNO1 IN(" & SDDepot & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"

                ElseIf P_RTYPE = 2 Then
                    XSTRQ = "SELECT SUM(QUANTITY) AS QTY," & CreditAmt & " AS AMT FROM (transferoutDETAIL LEFT JOIN transferout ON transferout.INVNO=transferoutDETAIL.INVNO)  WHERE FORMAT(transferout.INVDATE,'MMM') ='" & XDHSTR & "' AND transferoutDETAIL.PNO1 IN(" & SDDepot & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"

                Else
                    strSqli = "SELECT SUM(QUANTITY) AS QTY1," & SaleAmt & " AS AMT1 FROM (SALEDETAIL LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO)  WHERE FORMAT(SALE.INVDATE,'MMM') ='" & XDHSTR & "' AND SALEDETAIL.PNO1 IN(" & SDDepot & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    strSqlc = "SELECT SUM(QUANTITY) AS QTY1," & CreditAmt & " AS AMT1 FROM (transferoutDETAIL LEFT JOIN transferout ON transferout.INVNO=transferoutDETAIL.INVNO)  WHERE FORMAT(transferout.INVDATE,'MMM') ='" & XDHSTR & "' AND transferoutDETAIL.PNO1 IN(" & SDDepot & ") AND transferout.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    ' UNION ALL keeps both branches even when their sums are equal, and the outer
                    ' SUM adds the sale and transfer figures together.
                    XSTRQ = "SELECT SUM(QTY1) AS QTY,SUM(AMT1) AS AMT FROM (" & strSqli & " UNION ALL " & strSqlc & ")"
                End If
                RS_Is = Nothing : RS_Is = New ADODB.Recordset
                RS_Is.Open(XSTRQ, CN, CursorTypeEnum.adOpenStatic)
                ' SUM over no rows is Null, which is read as zero.
                If Not IsDBNull(RS_Is.Fields("QTY").Value) Then
                    xqty = CDbl(RS_Is.Fields("QTY").Value)
                Else
                    xqty = 0
                End If

                If Not IsDBNull(RS_Is.Fields("AMT").Value) Then
                    xamt = CDbl(RS_Is.Fields("AMT").Value)
                Else
                    xamt = 0
                End If

                If Not IsNothing(RS_Is) Then
                    If RS_Is.State = ADODB.ObjectStateEnum.adStateOpen Then
                        RS_Is.Close()
                    End If
                    RS_Is = Nothing
                End If


                ' Credit-note quantity and value for the same product and month are subtracted, so
                ' a cell can go negative: 50 sold less 8 credited shows 42.00.
                If IN_CD = 1 Then
                    XSTRQ = "SELECT SUM(creditdetail.quantity) AS QTY," & ScPer & " AS AMT FROM (creditdetail LEFT JOIN credit ON credit.creditno=creditdetail.creditno)  WHERE creditdetail.PNO1 IN(" & SDDepot & ") AND FORMAT(CREDIT.CREDITDATE ,'MMM') ='" & XDHSTR & "' AND CREDIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                    RS_Is = Nothing : RS_Is = New ADODB.Recordset
                    RS_Is.Open(XSTRQ, CN, CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(RS_Is.Fields("AMT").Value) Then
                        xamt = xamt - RS_Is.Fields("AMT").Value
                    End If
                    If Not IsDBNull(RS_Is.Fields("QTY").Value) Then
                        xqty = xqty - RS_Is.Fields("QTY").Value
                    End If
                    If Not IsNothing(RS_Is) Then
                        If RS_Is.State = ADODB.ObjectStateEnum.adStateOpen Then
                            RS_Is.Close()
                        End If
                        RS_Is = Nothing
                    End If
                End If

                ' Each pair first shows its own result, and that result also feeds the running
                ' totals for the next quarter pair.
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(xqty), "#########0.00"))
                xnqty = xnqty + xqty
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(xamt), "#########0.00"))
                xnamt = xnamt + xamt
                ' At a quarter pair, the queried zeros are replaced by the months summed since the
                ' previous quarter. That sum is added to the first-half (Q1, Q2) or second-half
                ' (Q3, Q4) accumulators, and the running totals restart. E.g. April 10, May 12 and
                ' June 8 give Q1 VOL 30.00.
                If Left(XDHSTR, 1) = "Q" Then

                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(xnqty), "##########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(xnamt), "###########0.00"))
                    If Left(XDHSTR, 2) = "Q1" Or Left(XDHSTR, 2) = "Q2" Then
                        Q1H1 = Q1H1 + xnqty
                        Q1H1V = Q1H1V + xnamt
                    End If
                    If Left(XDHSTR, 2) = "Q3" Or Left(XDHSTR, 2) = "Q4" Then
                        Q2H2 = Q2H2 + xnqty
                        Q2H2V = Q2H2V + xnamt
                    End If

                    xnqty = 0
                    xnamt = 0

                End If
                ' FH and SH show the half-year accumulators as they stand when their column is
                ' reached.
                If Left(XDHSTR, 2) = "FH" Then
                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(Q1H1), "###########0.0"))
                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(Q1H1V), "##########0.00"))

                End If
                If Left(XDHSTR, 2) = "SH" Then
                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(Q2H2), "##########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(Q2H2V), "###########0.00"))
                End If
            Next
            ' FY shows both halves combined when their quantity sum is positive; otherwise it
            ' repeats xqty and xamt from the last pair visited.
            If Val(Q1H1 + Q2H2) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(Q1H1 + Q2H2), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(Q1H1V + Q2H2V), "###########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt, Format(Val(xqty), "#########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(cc, ColCnt + 1, Format(Val(xamt), "#########0.00"))
            End If
            ' The half-year accumulators restart for each product row.
            Q1H1 = 0
            Q2H2 = 0
            Q1H1V = 0
            Q2H2V = 0
            rc1 = rc1 + 1
            RS11.MoveNext()
        Loop
        If Not IsNothing(RS11) Then
            If RS11.State = ADODB.ObjectStateEnum.adStateOpen Then
                RS11.Close()
            End If
            RS11 = Nothing
        End If

        ' Both heading rows become fixed once the data rows exist.
        myform.MSHFlexGrid1.fixedrows = 2

        ' The log receives the form caption and at most 200 characters of the report label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(PRGBAR1)

        CN.Close()
        RS_Is = Nothing
        RS11 = Nothing
        GC.Collect()
    End Sub
End Class
