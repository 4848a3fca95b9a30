' Builds a ranked product report in the form's grid, listing products by how often, how much or
' for how much they moved in a date range. Three numeric choices pick one of several SQL texts:
' the ranking, the grouping and the invoice source. Customer and company code lists are spliced
' into IN clauses, and the dates are bound to ? markers. The recordset is walked once to fill rows
' and keep running totals, and in company-wise mode to insert company headings and subtotals.
' NK_MOST_FASTMOVINGREPORT_Main gathers these choices through dialogs before calling here, and a
' normal finish writes a user log entry and closes the progress window.
Imports ADODB
Imports System.Data.OleDb
Imports BSL = Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

    ''' <summary>
    ''' qtype chooses the ranking: 1 is detail-line count, 2 is quantity and 3 is amount. OTYPE 1
    ''' gives one flat list and 2 groups rows by company. STYPE 1 reads sales, 2 reads transfers
    ''' out, and any other value reads both. P_TPROD1 holds comma-separated customer codes matched
    ''' against the invoice PCODE, and P_TPROD2 holds company codes matched against product.company;
    ''' both go into the SQL text as they are. NK_MOST_FASTMOVINGREPORT_Main passes p_Dt1 and p_Dt2
    ''' as MM/dd/yyyy strings and returns before calling when either code list is empty.
    ''' </summary>
    Public Sub NK_MOST_FASTMOVINGREPORT(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As String, ByVal OTYPE As Object, ByVal STYPE As Object, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any statement that raises an error is skipped and the next one runs, so an error never
        ' stops the report partway through.
        On Error Resume Next
        Dim myAdoErrorLog As New clsPmsErrorLog
        Dim mTitle As String
        Dim LastErrMessage As String = vbNullString
        Dim cnt As Integer
        Dim a As Long
        Dim pb As Integer
        Dim ok As Boolean

        Dim i, k, j, h As Integer
        Dim j1, j2, j3 As Integer
        Dim ks As Integer
        Dim pr1, pr2, pr3, pr4 As String
        Dim pn1, pn2, pn3, pn4 As String
        Dim q, q1, q2, p1, tot As String
        Dim num As Long
        Dim SNO As Integer
        Dim iSNO As Integer

        Dim ns As Object
        Dim s1, s1B As String
        Dim Str1 As String
        Dim s2, s2B As String
        Dim Str2 As String
        Dim s3, s3B As String
        Dim Str3 As String
        Dim Stx As String
        Dim formdate1, formdate2 As String
        Dim rserial As Integer
        Dim RCNT As Long
        Dim cmpname As String


        Dim Mydata As OleDbDataAdapter
        Dim ds As DataSet
        Dim qr As Integer

        Dim TotalRcd As Long
        Dim tmpRcd As Long
        Dim Amt, dAmt As Double
        Dim grand As Integer
        Dim A1 As Integer

        Dim key As System.Windows.Forms.SendKeys


        Dim ConnClose As Boolean = False

        Dim myconn As ADODB.Connection
        Dim Ssql1 As String
        Dim sSql2 As String
        Dim cstr1 As String
        Dim Ser1 As String
        Dim PMonth As String
        Dim bclscno As String
        Dim aclscno As String
        Dim CURdb As String
        Dim Ssql As String
        Dim T As String
        Dim fromdate As String
        Dim todate As String
        Dim cDT As Date

        Dim SQL As String
        Dim SQL1 As String

        Dim SQL2 As String
        Dim SQL3 As String
        Dim SQLUNION As String
        Dim ORDERSTR As String
        Dim XTYPE As String
        Dim XWHERE As String
        Dim TFROMDATE As String
        Dim TTODATE As String
        Dim PPNAME As String
        Dim gcomp As String
        Dim ggcomp As String
        Dim TOTAMT As Double
        Dim TOTDS As Double
        Dim G1TOT, GD1TOT As Double
        Dim TOTNETAMT As Double
        Dim PNAME As String
        Dim GNAME As String
        Dim PROD As String


        myconn = New ADODB.Connection
        myconn.Open(constring)

        Dim rst As New ADODB.Recordset

        ' Keeps the label's font name and size but makes it bold. The title below shows the range
        ' as dd/MM/yy, followed by today's date.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Text = "Fast Moving Report"
        myform.Label3.Text = "Fast Moving Report" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Date.Today, "dd/MM/yy")

        ' Row 0 becomes the fixed header row. The row count is set again to fit the results once
        ' the query has run.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.Fixedrows = 1
        '----------------------------------------------------------------------------
        k = 0

        ' Text columns 0, 1, 7 and 8 use alignment 1, which is left-centre in the flex-grid
        ' values. Numeric columns 2 to 6 use 7, which is right-centre.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACKING")
        myform.MSHFlexGrid1.set_ColWidth(k, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "TRANSACTED")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(k, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "DISC")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "COMPANY")
        myform.MSHFlexGrid1.set_ColWidth(k, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "GROUP")
        myform.MSHFlexGrid1.set_ColWidth(k, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1

        ' Any LetterFormat other than 0 fills the grid while the form stays hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Dim rd As Double
        Dim SALES As Double
        Dim SALER As Double
        Dim tot1, tot2, tot3, stot As Double
        Dim abc As Double
        Dim bc As Double

        ' Each branch sets ORDERSTR from qtype, and a qtype other than 1, 2 or 3 leaves it empty,
        ' so rows come back in no set order. With OTYPE 2 the company name is sorted first so that
        ' each company's products arrive together; the heading and subtotal logic in the loop
        ' depends on this.
        If STYPE = 1 Then
            '=================================================================================
            ' FOR OPERATOR WISE QUERY
            '=================================================================================
            If OTYPE = 1 Then
                'IF OPERATOR TYPE IS PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY COUNT(saledetail.pno1) DESC"
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY SUM(saledetail.QUANTITY) DESC "
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY SUM(saledetail.AMOUNT) DESC "
                        End If
                    End If
                End If
            Else
                'IF OPERATOR TYPE IS PARTY-PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY PARTY.PNAME,COUNT(saledetail.pno1) DESC"
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY PARTY.PNAME,SUM(saledetail.QUANTITY) DESC "
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY PARTY.PNAME,SUM(saledetail.AMOUNT) DESC "
                        End If
                    End If
                End If
            End If

            'SQL QUERY FOR NORMAL SALE
            SQL = _
            "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, SUM(saledetail.amount) AS AMT, SUM(saledetail.discount) AS DIS, SUM(saledetail.quantity) AS QTY,COUNT(saledetail.pno1)AS NCOUNT" _
            & " FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
            & "LEFT JOIN product ON product.pno1=saledetail.pno1) LEFT JOIN party ON party.pcode=product.company" _
            & " WHERE product.company IN(" & P_TPROD2 & ") AND SALE.PCODE IN(" & P_TPROD1 & ") AND sale.invdate BETWEEN ? AND ?" _
            & " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & ORDERSTR & " "

        ElseIf STYPE = 2 Then
            '=================================================================================
            ' FOR DISTRIBUTOR WISE QUERY
            '=================================================================================
            If OTYPE = 1 Then
                'IF OPERATOR TYPE IS PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY COUNT(TRANSFEROUTdetail.pno1) DESC "
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                        End If
                    End If
                End If
            Else
                'IF OPERATOR TYPE IS PARTY-PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY PARTY.PNAME,COUNT(TRANSFEROUTdetail.pno1) DESC "
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                        End If
                    End If
                End If
            End If

            ' Has the same shape and aliases as the sale query, but over transfer-out invoices, so
            ' the loop reads both alike. NCOUNT counts detail lines per product rather than
            ' distinct invoices, so a product on two lines of one invoice counts 2.
            SQL = _
             "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, SUM(TRANSFEROUTdetail.amount) AS AMT, SUM(TRANSFEROUTdetail.discount) AS DIS, SUM(TRANSFEROUTdetail.quantity) AS QTY,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT" _
            & " FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)" _
            & "LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) LEFT JOIN party ON party.pcode=product.company" _
            & " WHERE product.company IN(" & P_TPROD2 & ") AND transferout.PCODE IN(" & P_TPROD1 & ") AND transferout.invdate BETWEEN ? AND ?" _
            & " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & ORDERSTR & " "

        Else
            ' Reached for STYPE 3 and any other value, and combines both invoice tables. The inner
            ' queries name their sums AMT1, DIS1, QTY1 and NCOUNT1, so the outer query can sum
            ' them again as AMT, DIS, QTY and NCOUNT, the names the loop reads. ORDERSTR therefore
            ' refers to the inner aliases and to PNAME without a table prefix.
            If OTYPE = 1 Then
                'IF OPERATOR TYPE IS PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY SUM(NCOUNT1) DESC"
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY SUM(QTY1) DESC"
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY SUM(AMT1) DESC"
                        End If
                    End If
                End If
            Else
                'IF OPERATOR TYPE IS PARTY-PRODUCT
                If qtype = 1 Then
                    'QTYPE IS NO OF TIMES
                    ORDERSTR = " ORDER BY PNAME,SUM(NCOUNT1) DESC"
                Else
                    If qtype = 2 Then
                        'QTYPE IS BY QUANTITY
                        ORDERSTR = " ORDER BY PNAME,SUM(QTY1) DESC"
                    Else
                        If qtype = 3 Then
                            'QTYPE IS BY AMOUNT
                            ORDERSTR = " ORDER BY PNAME,SUM(AMT1) DESC"
                        End If
                    End If
                End If
            End If

            'SQL QUERY FOR NORMAL SALE
            SQL = _
            "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, SUM(saledetail.amount) AS AMT1, SUM(saledetail.discount) AS DIS1, SUM(saledetail.quantity) AS QTY1,COUNT(saledetail.pno1)AS NCOUNT1" _
            & " FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" _
            & "LEFT JOIN product ON product.pno1=saledetail.pno1) LEFT JOIN party ON party.pcode=product.company" _
            & " WHERE product.company IN(" & P_TPROD2 & ") AND SALE.PCODE IN(" & P_TPROD1 & ") AND sale.invdate BETWEEN ? AND ?" _
            & " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname "

            'SQL QUERY FOR TRANSFER OUT
            SQL1 = _
            "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, SUM(TRANSFEROUTdetail.amount) AS AMT1, SUM(TRANSFEROUTdetail.discount) AS DIS1, SUM(TRANSFEROUTdetail.quantity) AS QTY1,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT1" _
            & " FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)" _
            & "LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) LEFT JOIN party ON party.pcode=product.company" _
            & " WHERE product.company IN(" & P_TPROD2 & ") AND transferout.PCODE IN(" & P_TPROD1 & ") AND transferout.invdate BETWEEN ? AND ?" _
            & " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname"

            ' UNION ALL keeps both a product's sale row and its transfer row, and the outer GROUP
            ' BY adds them: 3 sale lines and 2 transfer lines give NCOUNT 5. Plain UNION would
            ' drop one of the two whenever both halves had identical totals.
            SQL2 = SQL & " UNION ALL " & SQL1
            SQL = "SELECT  PRODUCT,PNAME,PACK1,PACK2,groupname,SUM(AMT1) AS AMT,SUM(DIS1) AS DIS, SUM(QTY1) AS QTY, SUM(NCOUNT1) AS NCOUNT FROM (" & SQL2 & ")" & " GROUP BY PRODUCT,PNAME,PACK1,PACK2,groupname " & ORDERSTR & ""

        End If


        rst = Nothing
        rst = New ADODB.Recordset
        ' The static cursor lets RecordCount report the real number of rows, which the code below
        ' relies on; a forward-only cursor reports -1. The STYPE 1 and 2 queries have two ?
        ' markers, filled by the two dates. The STYPE 3 union has four, so the same dates are
        ' passed again for the transfer-out half.
        rst.Open(Rpt_CmdT(myconn, SQL, Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2), If(STYPE = 1 Or STYPE = 2, New Object() {}, New Object() {Rpt_MDY(p_Dt1), Rpt_MDY(p_Dt2)})), , ADODB.CursorTypeEnum.adOpenStatic)

        If rst.RecordCount > 0 Then
            ' Rows are sized for the header, one row per record and one spare. Each company
            ' heading or total row adds one more as it is written.
            myform.MSHFlexGrid1.Rows = Val(rst.RecordCount + 2)
            rst.MoveFirst()
            iSNO = 0
            i = 1
            TotalRcd = rst.RecordCount
            ' i is the next grid row to write, and iSNO counts product rows since the last company
            ' heading, or all rows when OTYPE is 1. TOTAMT and TOTDS hold that group's amount and
            ' discount.
            Do While rst.EOF = False
                tmpRcd = rst.AbsolutePosition
                a = tmpRcd
                formdate1 = "Fast Moving Report " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress window and keeps its handle in rserial. On
                ' every later record, a True from pmsProcessStatus ends the report at once: the
                ' recordset and connection are closed, and both the log entry and pmsCloseProcess
                ' are skipped.
                If Val(a) = 1 Then
                    rserial = pmsSetProcess("Please Wait !!! Preparing Report.....", formdate1)
                Else
                    If pmsProcessStatus(rserial, "") Then
                        rst.Close()
                        myconn.Close()
                        Exit Sub
                    End If
                End If
                Stx = "Gathering Information....."
                If OTYPE = 2 Then           'FOR OPERATOR TYPE = PARTY+PRODUCT
                    PPNAME = rst.Fields("PNAME").Value
                    ' gcomp is Nothing on the first record, and VB compares Nothing as an empty
                    ' string, so the first record with a company name starts a group.
                    If PPNAME <> gcomp Then
                        ' A subtotal row is written only for a group of two or more products. The
                        ' group's count and sums still go into the grand totals either way.
                        If iSNO > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL: " & Val(iSNO))
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(TOTAMT, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(TOTDS, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(TOTAMT) - Val(TOTDS), "########0.00"))
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            i = i + 1
                        End If
                        grand = grand + iSNO
                        G1TOT = G1TOT + TOTAMT
                        GD1TOT = GD1TOT + TOTDS
                        iSNO = 0
                        TOTAMT = 0.0
                        TOTDS = 0.0
                        ' The company name gets a yellow heading row of its own, with its products
                        ' below it. For company A with 3 products followed by B with 1, the grid
                        ' reads: A, three product rows, TOTAL: 3, B, one product row, then the
                        ' rows written after the loop.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, rst.Fields("PNAME").Value)
                        myform.MSHFlexGrid1.Row = i
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        i = i + 1
                    End If
                    gcomp = rst.Fields("PNAME").Value
                End If
                k = 0
                myform.MSHFlexGrid1.set_TextMatrix(i, k, rst.Fields("PRODUCT").Value)

                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, k, rst.Fields("PACK1").Value & "x" & rst.Fields("PACK2").Value)

                k = k + 1
                ' The format always shows at least two digits, so a count of 7 appears as 07.
                myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(rst.Fields("NCOUNT").Value, "######00"))

                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(rst.Fields("QTY").Value, "#######00"))

                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(rst.Fields("AMT").Value, "######0.00"))

                k = k + 1
                ' The amount and the discount are summed separately, and the net for a subtotal is
                ' worked out only when that subtotal is written.
                TOTAMT = TOTAMT + rst.Fields("AMT").Value
                myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(rst.Fields("DIS").Value, "########0.00"))

                k = k + 1
                TOTDS = TOTDS + rst.Fields("DIS").Value
                ' The net amount is the amount less the discount, so 1200.50 and 50 give 1150.50.
                ' Val turns both field values into numbers first.
                myform.MSHFlexGrid1.set_TextMatrix(i, k, Format(Val(rst.Fields("AMT").Value) - Val(rst.Fields("DIS").Value), "########0.00"))

                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, k, rst.Fields("PNAME").Value)

                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, k, rst.Fields("GROUPNAME").Value)

                k = k + 1

                iSNO = iSNO + 1
                rst.MoveNext()
                i = i + 1

            Loop

            ' display total

            If iSNO > 1 Then
                ' The row count and i are both raised before writing, so one blank row separates
                ' the last product row from this total. For OTYPE 1 it totals the whole list, and
                ' for OTYPE 2 it is the last company's subtotal.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & Val(iSNO))

                '====================================================================================
                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(TOTAMT, "########0.00"))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(TOTDS, "########0.00"))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(TOTAMT) - Val(TOTDS), "########0.00"))

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
            End If

            '------------------------------------------------------------------------------------
            grand = grand + iSNO
            ' The last group is added here because no company change follows it inside the loop.
            ' grand ends up as the number of product rows across all groups.
            G1TOT = G1TOT + TOTAMT
            GD1TOT = GD1TOT + TOTDS
            ' Only the company-wise layout gets a grand-total row. Each Row and Col pair selects a
            ' cell to colour, so cells 0, 4, 5 and 6 of this row end up yellow.
            If OTYPE = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, "G TOTAL : " & Val(grand))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(G1TOT, "########0.00"))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(GD1TOT, "########0.00"))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(Val(G1TOT) - Val(GD1TOT), "########0.00"))

                myform.MSHFlexGrid1.Row = i
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If

        End If

        rst.Close()

        If Not IsNothing(rst) Then
            ' State 1 is adStateOpen, so this second Close runs only if the recordset is still
            ' open after the first.
            If rst.State = 1 Then rst.Close()
            rst = Nothing
        End If

        ' Logs the report under the form title, with the label text cut to its first 200
        ' characters.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' If the query returned no rows, rserial was never set and is still 0 here.
        pmsCloseProcess(rserial)
        myconn.Close()
        rst = Nothing
        GC.Collect()

    End Sub

End Class
