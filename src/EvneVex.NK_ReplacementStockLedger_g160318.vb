' Builds a replacement-stock statement in a grid on the passed form, with one row per selected
' product showing the opening balance, period inflows, period outflows and closing balance, each
' as a quantity and an amount plus optional weight and case columns. One ADO connection serves
' three queries: a product query and, for each product, two aggregate queries. The first aggregate
' sums every movement before the start date to get the opening balance, and the second sums the
' movements inside the date range, split by source. The headings are laid out first, and the data
' pass must write its cells in the same column order, because both passes advance one running
' column index. A last pass adds a total row by reading the numbers back out of the grid cells.
Partial Public Class EvneVex
    ''' <summary>
    ''' Weight and CaseS are compared with 1, and each adds a weight or case column after every
    ''' quantity/amount pair. DTYPE 1 adds purchase, transfer, sale, sample and pack groups with in
    ''' and out subtotals; any other DTYPE reports only replacement-in and replacement-out. The
    ''' dates reach the SQL as the strings p_Dt1 and p_Dt2, while cdt1 and cdt2 feed only the
    ''' caption.
    ''' </summary>
    Public Sub NK_ReplacementStockLedger_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DTYPE As Object, ByVal P_TPROD1 As Object, ByVal Weight As Object, ByVal CaseS As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        '==== constring is connection string
        '==== p_Dt1 is statement from date
        '==== p_Dt2 is statement to date
        '==== cdt1 is from date
        '==== cdt2 is to date
        '==== DTYPE stock type

        On Error Resume Next

        ' k is the running column index shared by the heading pass and the data pass. o is the
        ' grid row being written, and s walks the rows when the totals are summed.
        Dim k As Integer
        Dim o As Integer
        Dim s As Integer
        Dim CurrentProduct As String
        Dim Criteria As String
        Dim Patch As String
        Dim Legend As Object
        Dim con As New ADODB.Connection

        ' The connection string is also stored in the shared ADOStrcnn before this method opens
        ' its own connection with the same string.
        ADOStrcnn = constring

        Patch = constring

        ' Errors from here on, including a failed open, do not stop the method, because of the
        ' Resume Next handler above; a failing step leaves its cells unchanged and the next
        ' statement runs.
        con.Open(Patch)

        ' Setting zero rows and zero columns wipes any earlier report before the new layout is
        ' built. Under late binding, member names are matched without regard to case, so
        ' mshflexgrid1 and MSHFlexGrid1 reach the same control.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Text = "REPLACEMENT STATEMENT"

        ' With cdt1 on 1 April and cdt2 on 30 April of a year, the caption reads "REPLACEMENT
        ' STATEMENT FROM:01/04/yyyy To:30/04/yyyy As On:" followed by today's date in the same
        ' day/month/year pattern.
        myform.Label3.Text = "REPLACEMENT STATEMENT FROM:" & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")

        ' Row 0 holds the headings and row 1 takes the first product. Each product adds one more
        ' row after it is written, and further rows are added for the total at the end.
        myform.MSHFlexGrid1.Rows = 3

        ' These base counts match the headings that are always written. For DTYPE 1 there are 26:
        ' name, packing and twelve quantity/amount pairs. For other types there are 10: name,
        ' packing and the opening, replacement-in, replacement-out and closing pairs. Each
        ' optional weight or case heading then adds one column itself.
        If DTYPE = 1 Then
            myform.MSHFlexGrid1.set_Cols(26)
        Else
            myform.MSHFlexGrid1.set_Cols(10)
        End If

        Dim iSUMRc As Double
        Dim iSUMAmt As Double

        Dim rec As Long
        Dim rs As New ADODB.Recordset

        '**************************************
        '   Heading
        '**************************************
        k = 0

        ' Widths are in twips. Alignment 1 is left-centre and 7 is right-centre, so text columns
        ' sit left and numeric columns sit right; the fixed alignment keeps the name heading
        ' left-aligned too.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 1)

        k = k + 1


        myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACKING")
        myform.MSHFlexGrid1.set_ColWidth(k, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)

        k = k + 1

        ' Each optional column first widens the grid by one and then writes its heading at k. This
        ' keeps the column count equal to the number of headings, whichever flags are set.
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "WEIGHT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1000)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)
            k = k + 1
        End If

        ' The opening group comes first among the numbers. Its cells come from the balance before
        ' p_Dt1, not from the period query.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "OP QTY")
        myform.MSHFlexGrid1.set_ColWidth(k, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, k, "OP AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)



        k = k + 1

        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "OP WT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        ' A case column follows the weight column in every group, so the data pass must write
        ' weight before case everywhere to stay aligned.
        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "OP CASE")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If


        ' RPLIN is the replacement-in group. It is filled from period row type '1', which sorts
        ' first among the period rows.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPLIN QTY")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPLIN AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)



        k = k + 1

        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPLIN WT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPLIN CASE")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        ' DTYPE is an Object, so this string comparison and the numeric ones elsewhere are
        ' resolved at run time and both succeed when it holds 1. The purchase and transfer-in
        ' groups match period types '2' and '3', and TOT IN is the subtotal written right after
        ' type '3'.
        If DTYPE = "1" Then

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "PUR QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "PUR AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "PUR WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "PUR CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If


            ' TIN is the transfer-in group, filled from period type '3'. Its cells are followed at
            ' once by the TOT IN subtotal cells.
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TIN QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TIN AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "TIN WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "TIN CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            ' TOT IN holds the running sum of types '1', '2' and '3'. That is why it sits directly
            ' after the last of them.
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOT IN QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOT IN AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. IN WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. IN CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

        End If

        ' RPL is replacement-out, period type '5'. It appears for every DTYPE and is the first out
        ' group.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPL QTY")
        myform.MSHFlexGrid1.set_ColWidth(k, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPL AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPL WT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "RPL CASE")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        ' SALE, TOUT, SAMP and PACK match period types '6', '7', '8' and '9' in that order. T. OUT
        ' is the subtotal of '5' to '9', written after type '9'.
        If DTYPE = 1 Then

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "SALE QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "SALE AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "SALE WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "SALE CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOUT QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOUT AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOUT WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "TOUT CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "SAMP QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "SAMP AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "SAMP WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "SAMP CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACK QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACK AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACK WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "PACK CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If


            myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. OUT QTY")
            myform.MSHFlexGrid1.set_ColWidth(k, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. OUT AMT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. OUT WT")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If

            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, k, "T. OUT CASE")
                myform.MSHFlexGrid1.set_ColWidth(k, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(k, 7)

                k = k + 1
            End If
        End If


        ' The closing group is always last. It is written after the movement rows have all been
        ' consumed, at whatever column k has reached by then.
        myform.MSHFlexGrid1.set_TextMatrix(0, k, "CL QTY")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, k, "CL AMT")
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)

        k = k + 1

        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "CL WT")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If

        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, k, "CL CASE")
            myform.MSHFlexGrid1.set_ColWidth(k, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(k, 7)

            k = k + 1
        End If


        ' LetterFormat 0 shows the form while it is filled. Any other value keeps it hidden.
        If (LetterFormat = 0) Then
            myform.Show()
        Else
            myform.Hide()
        End If

        '***********************
        'initial
        '***********************
        o = 1

        ' RC and TA accumulate period-in quantity and amount, and GR and TOA accumulate
        ' period-out. TOPRC and TOPTA hold the opening balance. The four period sums start at zero
        ' and are cleared after each product.
        Dim RC As Double
        Dim TA As Double
        Dim GR As Double
        Dim TOA As Double
        Dim TOPRC As Double
        Dim TOPTA As Double

        Dim irs As New ADODB.Recordset
        Dim rsvat As New ADODB.Recordset

        ' P_TPROD1 is spliced in as is, so the caller must pass a comma-separated list of pno1
        ' values in SQL syntax. Products come back sorted by name, which fixes the row order.
        Criteria = "SELECT product.* FROM product WHERE product.pno1 IN (" & P_TPROD1 & ") ORDER BY product.pname"

        rs.Open(Criteria, con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The static cursor gives a real RecordCount, and moving to the first record is skipped
        ' when there are no products.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        rec = rs.RecordCount

        Legend = "REPLACEMENT STOCK STATEMENT " & cdt1 & " To " & cdt2


        ' Every product in the selection takes one grid row. The row is filled only when the
        ' product has an opening balance or period rows.
        Do While Not rs.EOF
            If (LetterFormat = 0) Then
            End If

            ' The product number is spliced into each query without quotes, so pno1 is compared as
            ' a number.
            CurrentProduct = rs.Fields("PNO1").Value


            ' Each branch is an aggregate without GROUP BY, so it returns one row even when
            ' nothing matches, and then QTY and AMT are NULL. The # delimiters mark Jet/Access
            ' date literals. The strict "<" keeps documents dated on p_Dt1 out of the opening
            ' balance. Quantities include free quantities, and the amount is the total quantity
            ' times the line rate.
            Criteria = "SELECT 'IN' AS TYPE,SUM(replaceindetail.quantity+replaceindetail.quantityfree)AS QTY, SUM((replaceindetail.quantity+replaceindetail.quantityfree)* replaceindetail.rate1) AS AMT FROM replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno WHERE replacein.creditdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

            Criteria = Criteria & " UNION ALL SELECT 'OUT' AS TYPE,SUM(replaceoutdetail.quantity+replaceoutdetail.freequantity)AS QTY, SUM((replaceoutdetail.quantity+replaceoutdetail.freequantity)*replaceoutdetail.rate) AS AMT FROM replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno WHERE REPLACEOUT.invdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

            ' For DTYPE 1, the replacement quantities on purchase and transfer-in lines count as
            ' IN, and those on sale, transfer-out, sample and pack lines count as OUT. Each is
            ' valued at its own line's rate.
            If DTYPE = 1 Then

                Criteria = Criteria & " UNION ALL SELECT 'IN' AS TYPE,SUM(purchasedetail.qtyrepl) AS QTY, SUM(purchasedetail.qtyrepl*purchasedetail.purchaserate) AS AMT FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno WHERE PURCHASE.SDATE < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & " "

                Criteria = Criteria & " UNION ALL SELECT 'IN' AS TYPE,SUM(TRANSFERINdetail.qtyrepl) AS QTY, SUM(TRANSFERINdetail.qtyrepl*TRANSFERINdetail.purchaserate) AS AMT FROM TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select 'OUT' AS TYPE, sum(saledetail.repqty) as qty, sum(saledetail.repqty*saledetail.rate) as amt from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select 'OUT' AS TYPE,sum(TRANSFEROUTdetail.repqty) as qty, sum(TRANSFEROUTdetail.repqty*TRANSFEROUTdetail.rate) as amt from (TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno) where TRANSFEROUT.invdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select 'OUT' AS TYPE,sum(sampledetail.repqty) as qty,SUM(sampledetail.repqty*sampledetail.rate) as amt from sampledetail left join [sample] on [sample].invno=sampledetail.invno where saMPLE.invdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select 'OUT' AS TYPE,sum(packdetail.repqty) as qty,SUM(packdetail.repqty*packdetail.rate) as amt from packdetail left join pack on pack.invno=packdetail.invno WHERE PACK.invdate < # " & p_Dt1 & "# AND PNO1 =" & CurrentProduct & " "
            End If

            ' The IN and OUT tags only give the sign to apply, so row order does not change the
            ' opening totals.
            irs.Open(Criteria & " ORDER BY TYPE ", con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If irs.RecordCount > 0 Then

                irs.MoveFirst()


                ' The opening totals are cleared only here, inside the branch for a query that
                ' returned rows.
                TOPRC = 0
                TOPTA = 0
                Do While Not irs.EOF
                    ' NULL rows from branches that matched nothing are skipped. For example,
                    ' replacement-in of 50 worth 500 and replacement-out of 20 worth 200 give
                    ' TOPRC 30 and TOPTA 300.
                    If Not IsDBNull(irs.Fields("QTY").Value) Then
                        If irs.Fields("type").Value = "IN" Then
                            TOPRC = TOPRC + Val(irs.Fields("QTY").Value)
                        End If
                        If irs.Fields("type").Value = "OUT" Then
                            TOPRC = TOPRC - Val(irs.Fields("QTY").Value)
                        End If

                        If irs.Fields("type").Value = "IN" Then
                            TOPTA = TOPTA + Val(irs.Fields("AMT").Value)
                        End If
                        If irs.Fields("type").Value = "OUT" Then
                            TOPTA = TOPTA - Val(irs.Fields("AMT").Value)
                        End If
                    End If

                    irs.MoveNext()
                Loop
            End If
            ' irs is reused for every product, so it must be closed before the next product's
            ' query opens it again.
            irs.Close()


            ' Each branch is tagged with a one-character type that fixes its grid columns. BETWEEN
            ' includes both ends, so a document dated on p_Dt1 or p_Dt2 is counted in the period.
            ' As in the opening query, a branch with no matches still returns one row with NULL
            ' sums.
            Criteria = "SELECT '1' AS TYPE,SUM(replaceindetail.quantity+replaceindetail.quantityfree)AS QTY, SUM((replaceindetail.quantity+replaceindetail.quantityfree)* replaceindetail.rate1) AS AMT FROM replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno WHERE replacein.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

            Criteria = Criteria & " UNION ALL SELECT '5' AS TYPE,SUM(replaceoutdetail.quantity+replaceoutdetail.freequantity)AS QTY, SUM((replaceoutdetail.quantity+replaceoutdetail.freequantity)*replaceoutdetail.rate) AS AMT FROM replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno WHERE REPLACEOUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

            ' Without DTYPE 1 only types '1' and '5' exist. Types '3' and '9' never arrive, so no
            ' subtotal cells are written, which matches the headings laid out for that case.
            If DTYPE = 1 Then

                Criteria = Criteria & " UNION ALL SELECT '2' AS TYPE,SUM(purchasedetail.qtyrepl) AS QTY, SUM(purchasedetail.qtyrepl*purchasedetail.purchaserate) AS AMT FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & " "

                Criteria = Criteria & " UNION ALL SELECT '3' AS TYPE,SUM(TRANSFERINdetail.qtyrepl) AS QTY, SUM(TRANSFERINdetail.qtyrepl*TRANSFERINdetail.purchaserate) AS AMT FROM TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select '6' AS TYPE, sum(saledetail.repqty) as qty, sum(saledetail.repqty*saledetail.rate) as amt from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select '7' AS TYPE,sum(TRANSFEROUTdetail.repqty) as qty, sum(TRANSFEROUTdetail.repqty*TRANSFEROUTdetail.rate) as amt from (TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno) where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select '8' AS TYPE,sum(sampledetail.repqty) as qty,SUM(sampledetail.repqty*sampledetail.rate) as amt from sampledetail left join [sample] on [sample].invno=sampledetail.invno where saMPLE.invdATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & ""

                Criteria = Criteria & " UNION ALL select '9' AS TYPE,sum(packdetail.repqty) as qty,SUM(packdetail.repqty*packdetail.rate) as amt from packdetail left join pack on pack.invno=packdetail.invno WHERE PACK.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & CurrentProduct & " "
            End If


            ' Sorting the text tags gives '1','2','3','5','6','7','8','9', which is exactly the
            ' left-to-right heading order. The loop below can therefore write each row's cells at
            ' the next k without looking up any column.
            rsvat.Open(Criteria & " ORDER BY TYPE ", con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' The name, packing and opening cells are written only for a product with an opening
            ' balance or period rows. Otherwise its row stays blank.
            If TOPRC <> 0 Or rsvat.RecordCount > 0 Then
                k = 0
                ' The product name goes in column 0 and every later cell follows by advancing k.
                myform.MSHFlexGrid1.set_TextMatrix(o, k, rs.Fields("PNAME").Value)
                k = k + 1

                ' Packing is shown as PACK1 x PACK2; for example, 12 and 6 give "12x6".
                myform.MSHFlexGrid1.set_TextMatrix(o, k, rs.Fields("PACK1").Value & "x" & rs.Fields("PACK2").Value)
                k = k + 1
                If Weight = 1 Then
                    ' The product's WEIGHT is a per-unit figure. Every weight cell below
                    ' multiplies it by the quantity of that group.
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value, "#####0.0"))
                    k = k + 1
                End If

                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(TOPRC, "#####0"))
                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(TOPTA, "#####0.00"))
                k = k + 1

                If Weight = 1 Then
                    ' For example, a WEIGHT of 0.5 and an opening quantity of 30 show as 15.0.
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * TOPRC, "#####0.0"))
                    k = k + 1
                End If

                If CaseS = 1 Then
                    ' The case cell gets CaseConv's result for the product's noofcase field and
                    ' the group quantity.
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, TOPRC, 0))
                    k = k + 1
                End If


                If rsvat.RecordCount > 0 Then
                    rsvat.MoveFirst()
                End If
                Do While Not rsvat.EOF

                    ' Types '1' to '3' are inflows. They feed RC and TA, which later give the TOT
                    ' IN subtotal and the closing balance.
                    If rsvat.Fields("TYPE").Value = "1" Or rsvat.Fields("TYPE").Value = "2" Or rsvat.Fields("TYPE").Value = "3" Then
                        ' A branch that matched nothing still writes zeros in all of its cells.
                        ' Skipping those cells would shift every later column of the row to the
                        ' left.
                        If Not IsDBNull(rsvat.Fields("QTY").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rsvat.Fields("QTY").Value, "#########0"))
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rsvat.Fields("AMT").Value, "#######0.00"))
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * rsvat.Fields("QTY").Value, "#####0.0"))
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, rsvat.Fields("QTY").Value, 0))
                                k = k + 1
                            End If

                            ' Only rows that have a quantity add to the running in-totals.
                            RC = RC + rsvat.Fields("QTY").Value
                            TA = TA + rsvat.Fields("amt").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, "0")
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, "0.00")
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, "0.0")
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, "0")
                                k = k + 1
                            End If
                        End If

                        ' Type '3' is the last inflow. The TOT IN cells are written directly after
                        ' it, from RC and TA as they stand at this point.
                        If rsvat.Fields("TYPE").Value = "3" Then
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(RC, "######0"))
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(TA, "######0.00"))
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * RC, "#####0.0"))
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, RC, 0))
                                k = k + 1
                            End If
                        End If
                    Else
                        ' Types '5' to '9' are outflows. Their cells are written the same way, but
                        ' they feed GR and TOA.
                        If Not IsDBNull(rsvat.Fields("QTY").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rsvat.Fields("QTY").Value, "#########0"))
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rsvat.Fields("AMT").Value, "#######0.00"))
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * rsvat.Fields("QTY").Value, "#####0.0"))
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, rsvat.Fields("QTY").Value, 0))
                                k = k + 1
                            End If

                            ' GR and TOA collect every outflow, replacement-out included. They are
                            ' subtracted when the closing balance is worked out.
                            GR = GR + rsvat.Fields("QTY").Value
                            TOA = TOA + rsvat.Fields("amt").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, "0")
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, "0.00")
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, "0.0")
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, "0")
                                k = k + 1
                            End If
                        End If

                        ' Type '9' is the last outflow, so the T. OUT subtotal follows it. For
                        ' example, outflows of 5, 10, 0, 2 and 8 give 25.
                        If rsvat.Fields("TYPE").Value = "9" Then
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(GR, "######0"))
                            k = k + 1
                            myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(TOA, "######0.00"))
                            k = k + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * GR, "#####0.0"))
                                k = k + 1
                            End If

                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, GR, 0))
                                k = k + 1
                            End If
                        End If
                    End If
                    rsvat.MoveNext()
                Loop


                ' Closing equals opening plus period in minus period out. For example, opening 30,
                ' in 40 and out 25 give 45, and the amounts follow the same formula.
                iSUMRc = TOPRC + RC - GR
                iSUMAmt = TOPTA + TA - TOA

                ' k now points just past the last movement group, which lines up with the CL QTY
                ' heading.
                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(iSUMRc, "######0"))
                k = k + 1
                myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(iSUMAmt, "######0.00"))
                k = k + 1

                If Weight = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(rs.Fields("WEIGHT").Value * iSUMRc, "#####0.0"))
                    k = k + 1
                End If

                If CaseS = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, CaseConv(rs.Fields("noofcase").Value, iSUMRc, 0))
                    k = k + 1
                End If


            End If
            ' rsvat is reused for the next product, so it is closed here.
            rsvat.Close()

            ' The period sums are cleared so that the next product starts from zero. TOPRC and
            ' TOPTA are reset at the top of the opening-balance branch instead.
            RC = 0
            TA = 0

            iSUMRc = 0
            iSUMAmt = 0

            GR = 0
            TOA = 0



            rs.MoveNext()

            ' A row is added and o advances after every product, whether or not its cells were
            ' written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            o = o + 1
        Loop

        ' This row stays blank as a separator. With 3 products, o reaches 4 after the loop and 5
        ' here, so the total goes in row 5 while row 4 stays empty.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        o = o + 1

        If Weight = 1 Then
            ' The total pass starts at the first numeric column, skipping name, packing and, when
            ' present, weight.
            k = 3
        Else
            k = 2
        End If

        ' o - 2 equals the number of products in the selection, blank rows included. For example,
        ' 3 products give "TOTAL-3".
        myform.MSHFlexGrid1.set_TextMatrix(o, 0, "TOTAL-" & Val(o - 2))
        Do While k <= myform.MSHFlexGrid1.get_Cols - 1

            s = 1

            ' Case cells hold CaseConv text, so any column whose heading ends in CASE is left out
            ' of the total.
            If Right(myform.MSHFlexGrid1.get_TextMatrix(0, k), 4) <> "CASE" Then

                Do While s < o
                    ' Each grid row from 1 up to the one above the total is read back through Val
                    ' and added to the total cell. Blank rows and blank cells count as 0. The
                    ' numbers were formatted without thousands separators, so Val reads each one
                    ' whole. Every total, quantities included, is shown with two decimals.
                    myform.MSHFlexGrid1.set_TextMatrix(o, k, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(o, k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(s, k)), "#######0.00"))
                    s = s + 1
                Loop
            End If

            k = k + 1

        Loop


        ' A trailing empty row follows the total row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        o = o + 1


        ' State 1 is adStateOpen, so the connection is closed only if it was actually opened.
        If con.State = 1 Then
            con.Close()
        End If

    End Sub

End Class
