' Builds a product-by-month grid on a caller's form for one of thirteen transaction table pairs.
' For each month it shows a quantity and an amount for the mix of billed, free and replacement
' quantities named by P_Qtype. The month list is quoted by QuotedMonthList, a distinct-product
' query picks the grid rows, and for every product one aggregate query per month fills that
' month's pair of cells, summing row totals and adding month totals into the caller's P_GQty and
' P_GAmt arrays, which later feed a yellow total row. A progress dialog from SK_ModGlobal is
' opened on the first product and checked for cancel on each later one, and a user-log entry is
' written once the grid is done.
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is late-bound and must expose Text, Show, Label3 and MSHFlexGrid1. P_RTYPE picks the
    ''' table pair (1 to 13) and P_Qtype the quantity mix. A P_GMonth label only matches rows when
    ''' it equals the text the engine makes with Format(date,'MMM yy'). P_GQty and P_GAmt must share
    ''' P_GMonth's bounds because all three are indexed by the same loop counter. cddt1 and cddt2
    ''' only appear in the progress caption.
    ''' </summary>
    Public Sub SK_MonthlyReport(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal P_TMonth As String, ByVal P_RTYPE As Integer, ByRef P_GMonth As Object, ByRef P_GQty As Object, ByRef P_GAmt As Object, ByVal P_I As Integer, ByVal P_S1 As String, ByVal P_Qtype As String, ByVal P_Sl As String, ByVal LoginOperator As String)

        ' With this handler any failing statement, such as a query that cannot open or a field
        ' that is missing, is skipped and the next one runs, so a failed month shows the zeros it
        ' was reset to instead of stopping the report.
        On Error Resume Next

        Dim Errobj As New clsPmsErrorLog
        Dim Pmeconn As New ADODB.Connection
        ' In VB.NET every name in a Dim list takes the trailing As type, so both recordsets here,
        ' all of J to Ret2 and all of Gtp1 to TAmt are typed rather than Object.
        Dim Pmers, Pmers1 As ADODB.Recordset
        Dim StrSql, StrSql1, tmpStr As String
        Dim StrLfy As Long
        Dim StrWhere As String
        Dim J, K, i, Ret1, Ret2 As Integer
        Dim ProcessDate As String
        Dim ProcessDate1 As String
        Dim SlNo, pcount, CountRow As Integer
        Dim PID As Long
        Dim st, k1, Q1, Q2, J1, J2, J3, J4, J5, J6, R1, R2, ltrdepo As Integer
        ' These Doubles hold per-month sums and row totals, so fractional quantities and rates
        ' keep their decimals.
        Dim Gtp1, Gtp2, Qty, Free, RepQty, QAmt, FAmt, RAmt, TQty, TAmt As Double

        ' The connection stays open for the whole run and is shared by the product query and every
        ' per-month query; it is closed either on cancel or at the end.
        Pmeconn.Open(constring)
        Pmers = New ADODB.Recordset
        Pmers1 = New ADODB.Recordset
        ' The caller's comma list becomes an SQL IN list: each item is trimmed, any surrounding
        ' quotes are stripped, and it is re-quoted with single quotes, so a, 'b' turns into
        ' 'a','b'.
        P_TMonth = QuotedMonthList(P_TMonth)

        ' Because myform is typed Object, every member call in this block is resolved at run time.
        With myform
            ' Rebuilds Label3's font with the same family and size but bold.
            .Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            .Text = "|| Monthly Sale/Purchase Report [CRITICAL] ||"
            .Label3.Text = "Monthly Sale/Purchase Report (" & P_Qtype & ")"
            ' The form is shown before the grid is filled so rows appear while the progress dialog
            ' runs.
            .Show()
            ' Resets the grid to a single header row with only the product-name column; the month
            ' columns are appended after it.
            .MSHFlexGrid1.rows = 1
            .MSHFlexGrid1.set_cols(1)

            ' Column 0 holds product names and, in the total row, the TOTAL label.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            ' K counts product rows written; the total row is only added when it ends above 1.
            K = 0

            ' Each month adds two columns, quantity then amount, so month m (counting from 0) owns
            ' columns 1 + 2m and 2 + 2m. With three months the months take columns 1 to 6, the
            ' totals take 7 and 8, and the grid has 9 columns. The per-product loop below walks
            ' the same layout with J2.
            For P_I = LBound(P_GMonth) To UBound(P_GMonth)
                ' The current column count is the index of the first column about to be appended.
                J = .MSHFlexGrid1.get_cols
                .MSHFlexGrid1.set_cols(J + 2)
                .MSHFlexGrid1.set_ColWidth(J, 1600)
                .MSHFlexGrid1.set_ColAlignment(J, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(J, 7)
                ' The header shows the month label as given, which is the same value later
                ' compared with the formatted document dates.
                .MSHFlexGrid1.set_TextMatrix(0, J, P_GMonth(P_I) & " (" & P_Qtype & ")")

                .MSHFlexGrid1.set_ColWidth(J + 1, 1600)
                .MSHFlexGrid1.set_ColAlignment(J + 1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(J + 1, 7)
                .MSHFlexGrid1.set_TextMatrix(0, J + 1, "AMT")

            Next P_I

            ' The two total columns are appended after the last month pair, so the row loop can
            ' write them at J2 once J2 has passed every month.
            J = .MSHFlexGrid1.get_cols
            .MSHFlexGrid1.set_cols(J + 2)
            .MSHFlexGrid1.set_ColWidth(J, 1600)
            .MSHFlexGrid1.set_ColAlignment(J, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(J, 7)
            .MSHFlexGrid1.set_TextMatrix(0, J, "TOTAL(" & P_Qtype & ")")

            .MSHFlexGrid1.set_ColWidth(J + 1, 1600)
            .MSHFlexGrid1.set_ColAlignment(J + 1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(J + 1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, J + 1, "TOTAL(AMT)")

            ' This chain only builds the product-list query. For F and F+R, a product qualifies
            ' when a detail row in the chosen months has a free quantity above 0. For R, each
            ' branch's own condition applies. Any other P_Qtype takes every product with a detail
            ' row in those months. Each query returns distinct name and number pairs ordered by
            ' name, which fixes the grid's row order.
            If LTrim(RTrim(P_Qtype)) = "F" Or LTrim(RTrim(P_Qtype)) = "F+R" Then
                ' P_RTYPE 1 to 13 select Sale, Purchase, Credit, TransferIn, Transferout,
                ' ReplaceIn, ReplaceOut, Debit, Shortage, Surplus, Breakage, Hold and Release,
                ' each joined to its detail table and to Product on Pno1.
                If P_RTYPE = 1 Then
                    ' Format and Val inside the SQL text run in the database engine, so the
                    ' document date is turned into month text there and compared with the quoted
                    ' list.
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Sale INNER JOIN (Saledetail" & _
                    " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno" & _
                    " Where Format(Sale.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Saledetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 2 Then
                    ' Purchase and TransferIn headers link to their details on Sno and are dated
                    ' by Sdate, where the sale-style tables use Invno and Invdate.
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Purchase INNER JOIN (Purchasedetail" & _
                    " INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno" & _
                    " Where Format(Purchase.Sdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Purchasedetail.qtyfree) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 3 Then
                    ' Credit, ReplaceIn and Debit link on Creditno and are dated by Creditdate,
                    ' and their detail tables name the free column quantityfree.
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Credit INNER JOIN (Creditdetail" & _
                    " INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno" & _
                    " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Creditdetail.quantityfree) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 4 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From TransferIn INNER JOIN" & _
                    " (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1)" & _
                    " On TransferIn.Sno = TransferIndetail.Sno" & _
                    " Where Format(TransferIn.Sdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Transferindetail.qtyfree) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 5 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Transferout INNER JOIN (Transferoutdetail" & _
                    " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & _
                    " On Transferout.Invno = Transferoutdetail.Invno" & _
                    " Where Format(Transferout.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Transferoutdetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 6 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceIn" & _
                    " INNER JOIN (ReplaceIndetail INNER JOIN Product" & _
                    " On ReplaceIndetail.Pno1 = Product.Pno1) On ReplaceIn.Creditno = ReplaceIndetail.Creditno" & _
                    " Where Format(ReplaceIn.Creditdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Replaceindetail.quantityfree) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 7 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceOut" & _
                    " INNER JOIN (ReplaceOutdetail INNER JOIN Product" & _
                    " On ReplaceOutdetail.Pno1 = Product.Pno1) On ReplaceOut.Invno = ReplaceOutdetail.Invno" & _
                    " Where Format(ReplaceOut.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Replaceoutdetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 8 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Debit" & _
                    " INNER JOIN (Debitdetail INNER JOIN Product" & _
                    " On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno" & _
                    " Where Format(Debit.Creditdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Debitdetail.quantityfree) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 9 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Shortage" & _
                    " INNER JOIN (Shortagedetail INNER JOIN Product" & _
                    " On Shortagedetail.Pno1 = Product.Pno1) On Shortage.Invno = Shortagedetail.Invno" & _
                    " Where Format(Shortage.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Shortagedetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 10 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Surplus" & _
                    " INNER JOIN (Surplusdetail INNER JOIN Product" & _
                    " On Surplusdetail.Pno1 = Product.Pno1) On Surplus.Invno = Surplusdetail.Invno" & _
                    " Where Format(Surplus.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Surplusdetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 11 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Breakage" & _
                    " INNER JOIN (Breakagedetail INNER JOIN Product" & _
                    " On Breakagedetail.Pno1 = Product.Pno1) On Breakage.Invno = Breakagedetail.Invno" & _
                    " Where Format(Breakage.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Breakagedetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 12 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Hold" & _
                    " INNER JOIN (Holddetail INNER JOIN Product" & _
                    " On Holddetail.Pno1 = Product.Pno1) On Hold.Invno = Holddetail.Invno" & _
                    " Where Format(Hold.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                    " And Val(Holddetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
                If P_RTYPE = 13 Then
                    StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Release" & _
                    " INNER JOIN (Releasedetail INNER JOIN Product" & _
                    " On Releasedetail.Pno1 = Product.Pno1) On Release.Invno = Releasedetail.Invno" & _
                    " Where Format(Release.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                    " And Val(Releasedetail.freequantity) > '0'" & _
                    " Order By Product.Pname"
                End If
            Else
                ' For R, the condition each branch puts on its own detail table decides which
                ' products are listed.
                If LTrim(RTrim(P_Qtype)) = "R" Then
                    If P_RTYPE = 1 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Sale INNER JOIN (Saledetail" & _
                        " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno" & _
                        " Where Format(Sale.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Saledetail.repqty) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 2 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Purchase INNER JOIN (Purchasedetail" & _
                        " INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno" & _
                        " Where Format(Purchase.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Purchasedetail.qtyrepl) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 3 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Credit INNER JOIN (Creditdetail" & _
                        " INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno" & _
                        " Where Format(Credit.Creditdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Creditdetail.pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 4 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From TransferIn INNER JOIN" & _
                        " (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1)" & _
                        " On TransferIn.Sno = TransferIndetail.Sno" & _
                        " Where Format(TransferIn.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Transferindetail.qtyrepl) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 5 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Transferout INNER JOIN (Transferoutdetail" & _
                        " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & _
                        " On Transferout.Invno = Transferoutdetail.Invno" & _
                        " Where Format(Transferout.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Transferoutdetail.repqty) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 6 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceIn" & _
                        " INNER JOIN (ReplaceIndetail INNER JOIN Product" & _
                        " On ReplaceIndetail.Pno1 = Product.Pno1) On ReplaceIn.Creditno = ReplaceIndetail.Creditno" & _
                        " Where Format(ReplaceIn.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Replaceindetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 7 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceOut" & _
                        " INNER JOIN (ReplaceOutdetail INNER JOIN Product" & _
                        " On ReplaceOutdetail.Pno1 = Product.Pno1) On ReplaceOut.Invno = ReplaceOutdetail.Invno" & _
                        " Where Format(ReplaceOut.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Replaceoutdetail.repqty) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 8 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Debit" & _
                        " INNER JOIN (Debitdetail INNER JOIN Product" & _
                        " On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno" & _
                        " Where Format(Debit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Debitdetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 9 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Shortage" & _
                        " INNER JOIN (Shortagedetail INNER JOIN Product" & _
                        " On Shortagedetail.Pno1 = Product.Pno1) On Shortage.Invno = Shortagedetail.Invno" & _
                        " Where Format(Shortage.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Shortagedetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 10 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Surplus" & _
                        " INNER JOIN (Surplusdetail INNER JOIN Product" & _
                        " On Surplusdetail.Pno1 = Product.Pno1) On Surplus.Invno = Surplusdetail.Invno" & _
                        " Where Format(Surplus.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Surplusdetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 11 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Breakage" & _
                        " INNER JOIN (Breakagedetail INNER JOIN Product" & _
                        " On Breakagedetail.Pno1 = Product.Pno1) On Breakage.Invno = Breakagedetail.Invno" & _
                        " Where Format(Breakage.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Breakagedetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 12 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Hold" & _
                        " INNER JOIN (Holddetail INNER JOIN Product" & _
                        " On Holddetail.Pno1 = Product.Pno1) On Hold.Invno = Holddetail.Invno" & _
                        " Where Format(Hold.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " And Val(Holddetail.repqty) > '0'" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 13 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Release" & _
                        " INNER JOIN (Releasedetail INNER JOIN Product" & _
                        " On Releasedetail.Pno1 = Product.Pno1) On Release.Invno = Releasedetail.Invno" & _
                        " Where Format(Release.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " And Val(Releasedetail.Pno1) = '0'" & _
                        " Order By Product.Pname"
                    End If
                Else
                    ' Q, Q+F, Q+R, Q+F+R and any unmatched P_Qtype reach this branch, which lists
                    ' every product with at least one detail row in the chosen months, whatever
                    ' its quantities.
                    If P_RTYPE = 1 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Sale INNER JOIN (Saledetail" & _
                        " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno" & _
                        " Where Format(Sale.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 2 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Purchase INNER JOIN (Purchasedetail" & _
                        " INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno" & _
                        " Where Format(Purchase.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 3 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Credit INNER JOIN (Creditdetail" & _
                        " INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno" & _
                        " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 4 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From TransferIn INNER JOIN" & _
                        " (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1)" & _
                        " On TransferIn.Sno = TransferIndetail.Sno" & _
                        " Where Format(TransferIn.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 5 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Transferout INNER JOIN (Transferoutdetail" & _
                        " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & _
                        " On Transferout.Invno = Transferoutdetail.Invno" & _
                        " Where Format(Transferout.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 6 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceIn" & _
                        " INNER JOIN (ReplaceIndetail INNER JOIN Product" & _
                        " On ReplaceIndetail.Pno1 = Product.Pno1) On ReplaceIn.Creditno = ReplaceIndetail.Creditno" & _
                        " Where Format(ReplaceIn.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 7 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From ReplaceOut" & _
                        " INNER JOIN (ReplaceOutdetail INNER JOIN Product" & _
                        " On ReplaceOutdetail.Pno1 = Product.Pno1) On ReplaceOut.Invno = ReplaceOutdetail.Invno" & _
                        " Where Format(ReplaceOut.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 8 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Debit" & _
                        " INNER JOIN (Debitdetail INNER JOIN Product" & _
                        " On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno" & _
                        " Where Format(Debit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 9 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Shortage" & _
                        " INNER JOIN (Shortagedetail INNER JOIN Product" & _
                        " On Shortagedetail.Pno1 = Product.Pno1) On Shortage.Invno = Shortagedetail.Invno" & _
                        " Where Format(Shortage.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 10 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Surplus" & _
                        " INNER JOIN (Surplusdetail INNER JOIN Product" & _
                        " On Surplusdetail.Pno1 = Product.Pno1) On Surplus.Invno = Surplusdetail.Invno" & _
                        " Where Format(Surplus.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 11 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Breakage" & _
                            " INNER JOIN (Breakagedetail INNER JOIN Product" & _
                            " On Breakagedetail.Pno1 = Product.Pno1) On Breakage.Invno = Breakagedetail.Invno" & _
                            " Where Format(Breakage.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                            " Order By Product.Pname"
                    End If
                    If P_RTYPE = 12 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Hold" & _
                        " INNER JOIN (Holddetail INNER JOIN Product" & _
                        " On Holddetail.Pno1 = Product.Pno1) On Hold.Invno = Holddetail.Invno" & _
                        " Where Format(Hold.Invdate,'MMM YY') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                    If P_RTYPE = 13 Then
                        StrSql = "Select Distinct Product.Pname As Product , Product.Pno1 As Pno1 From Release" & _
                        " INNER JOIN (Releasedetail INNER JOIN Product" & _
                        " On Releasedetail.Pno1 = Product.Pno1) On Release.Invno = Releasedetail.Invno" & _
                        " Where Format(Release.Invdate,'MMM yy') In (" & P_TMonth & ")" & _
                        " Order By Product.Pname"
                    End If
                End If
            End If
            ' A fresh recordset is opened with a static cursor, which in ADO reports the true
            ' RecordCount; a forward-only cursor would report -1 and the test below would skip
            ' every product.
            Pmers = Nothing
            Pmers = New ADODB.Recordset
            Pmers.Open(StrSql, Pmeconn, ADODB.CursorTypeEnum.adOpenStatic)
            Q1 = Pmers.RecordCount
            ' With no products nothing is drawn and the progress dialog is never opened. The code
            ' goes straight to the total logic with K still 0.
            If Q1 > 0 Then
                While Not Pmers.EOF
                    ' AbsolutePosition is 1-based, so PID is 1 only on the first product.
                    CountRow = Pmers.AbsolutePosition
                    PID = CountRow

                    ' The caption shows the caller's date range as dd/MM/yy; the range itself
                    ' plays no part in the queries, which select by month label.
                    tmpStr = "Monthly Sale Purchase Report From : " & Format(cddt1, "dd/MM/yy") & " To " & Format(cddt2, "dd/MM/yy")
                    If Val(PID) = 1 Then
                        ' Ret1 keeps the handle returned here, which the cancel check and
                        ' pmsCloseProcess reuse.
                        Ret1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", tmpStr)
                    Else
                        ' When pmsProcessStatus returns True the run stops: the product recordset
                        ' and the connection are closed, and the rows drawn so far stay on the
                        ' grid. Neither the total row nor the user-log entry is written.
                        If SK_ModGlobal.pmsProcessStatus(Ret1, "") Then
                            If Pmers.State = 1 Then Pmers.Close()
                            Pmeconn.Close()
                            Exit Sub
                        End If
                    End If

                    ProcessDate = "Gathering Information....."
                    ' The product number is kept as a Long and pasted into each per-month query's
                    ' filter on Pno1.
                    StrLfy = Pmers.Fields("Pno1").Value
                    ' Each product gets a new row at index J1, the old row count, so row 0 stays
                    ' the header.
                    J1 = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = J1 + 1
                    .MSHFlexGrid1.set_TextMatrix(J1, 0, Pmers.Fields("Product").Value)
                    ' J2 walks the same column layout as the header loop: 1, 3, 5 and so on for
                    ' each month's quantity, and one more for its amount.
                    J2 = 1
                    ' Row totals restart for every product, while the month arrays keep growing
                    ' across products.
                    TQty = 0
                    TAmt = 0
                    ' One aggregate query runs per product per month, so 20 products over 6 months
                    ' run 120 queries after the product list.
                    For P_I = LBound(P_GMonth) To UBound(P_GMonth)
                        ' Everything is zeroed before each month so that a month with no rows,
                        ' NULL sums or a skipped failure shows 0 instead of the previous month's
                        ' values.
                        Gtp1 = 0 : Gtp2 = 0 : RepQty = 0 : QAmt = 0 : FAmt = 0 : RAmt = 0 : Qty = 0 : Free = 0
                        ' Each query returns one row of sums for one product and one month. Qty,
                        ' Free and Rpl sum quantities, and each amount sums quantity times the
                        ' line's rate, so lines of 3 at 10 and 2 at 12 give QAmt 3*10 + 2*12 = 54.
                        If P_RTYPE = 1 Then
                            StrSql1 = "Select Sum(Saledetail.Quantity) As Qty ,Sum(Saledetail.freequantity) As Free ,Sum(Saledetail.repqty) As Rpl,Sum(Saledetail.Quantity * Saledetail.rate) As QAmt,Sum(Saledetail.freequantity * Saledetail.rate) As FAmt,Sum(Saledetail.repqty * Saledetail.rate) As RAmt" & _
                            " From Saledetail INNER JOIN Sale" & _
                            " On Saledetail.Invno = Sale.Invno" & _
                            " Where Val(Saledetail.Pno1) = '" & StrLfy & "'" & _
                            " And Format(Sale.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        If P_RTYPE = 2 Then
                            ' Purchase and TransferIn amounts use purchaserate, the sale-style
                            ' tables use rate, and the credit-style tables use rate1.
                            StrSql1 = "Select Sum(Purchasedetail.qtybilled) As Qty ,Sum(Purchasedetail.qtyfree) As Free ,Sum(Purchasedetail.qtyrepl) As Rpl,Sum(Purchasedetail.qtybilled * Purchasedetail.purchaserate) As QAmt,Sum(Purchasedetail.qtyfree * Purchasedetail.purchaserate) As FAmt,Sum(Purchasedetail.qtyrepl * Purchasedetail.purchaserate) As RAmt From Purchase INNER JOIN Purchasedetail" & _
                                  " On Purchase.Sno = Purchasedetail.Sno" & _
                                  " Where Format(Purchase.Sdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(Purchasedetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 3 Then
                            ' The queries for types 3, 6, 7 and 8 price lines with rate1 and
                            ' return only the four quantity and free sums.
                            StrSql1 = "Select Sum(Creditdetail.quantity) As Qty ,Sum(Creditdetail.quantityfree) As Free ,Sum(Creditdetail.quantity * Creditdetail.rate1) As QAmt,Sum(Creditdetail.quantityfree * Creditdetail.rate1) As FAmt" & _
                                  " From Credit INNER JOIN Creditdetail" & _
                                  " On Credit.Creditno = Creditdetail.Creditno" & _
                                  " Where Format(Credit.Creditdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(Creditdetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 4 Then
                            StrSql1 = "Select Sum(TransferIndetail.qtybilled) As Qty ,Sum(TransferIndetail.qtyfree) As Free ,Sum(TransferIndetail.qtyrepl) As Rpl,Sum(TransferIndetail.qtybilled * TransferIndetail.purchaserate) As QAmt,Sum(TransferIndetail.qtyfree * TransferIndetail.purchaserate) As FAmt,Sum(TransferIndetail.qtyrepl * TransferIndetail.purchaserate) As RAmt" & _
                                  " From TransferIn INNER JOIN TransferIndetail" & _
                                  " On TransferIn.Sno = TransferIndetail.Sno" & _
                                  " Where Format(TransferIn.Sdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(TransferIndetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 5 Then
                            StrSql1 = "Select Sum(Transferoutdetail.Quantity) As Qty ,Sum(Transferoutdetail.freequantity) As Free ,Sum(Transferoutdetail.repqty) As Rpl,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As QAmt,Sum(Transferoutdetail.freequantity * Transferoutdetail.rate) As FAmt,Sum(Transferoutdetail.repqty * Transferoutdetail.rate) As RAmt" & _
                                  " From Transferout INNER JOIN Transferoutdetail" & _
                                  " On Transferout.Invno = Transferoutdetail.Invno" & _
                                  " Where Format(Transferout.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(Transferoutdetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 6 Then
                            StrSql1 = "Select Sum(ReplaceIndetail.quantity) As Qty ,Sum(ReplaceIndetail.quantityfree) As Free ,Sum(ReplaceIndetail.quantity * ReplaceIndetail.rate1) As QAmt,Sum(ReplaceIndetail.quantityfree * ReplaceIndetail.rate1) As FAmt" & _
                                  " From ReplaceIn INNER JOIN ReplaceIndetail" & _
                                  " On ReplaceIn.Creditno = ReplaceIndetail.Creditno" & _
                                  " Where Format(ReplaceIn.Creditdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(ReplaceIndetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 7 Then
                            StrSql1 = "Select Sum(ReplaceOutdetail.quantity) As Qty ,Sum(ReplaceOutdetail.quantityfree) As Free ,Sum(ReplaceOutdetail.quantity * ReplaceOutdetail.rate1) As QAmt,Sum(ReplaceOutdetail.quantityfree * ReplaceOutdetail.rate1) As FAmt" & _
                                  " From ReplaceOut INNER JOIN ReplaceOutdetail" & _
                                  " On ReplaceOut.Invno = ReplaceOutdetail.Invno" & _
                                  " Where Format(ReplaceOut.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                  " And Val(ReplaceOutdetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 8 Then
                            StrSql1 = "Select Sum(Debitdetail.quantity) As Qty ,Sum(Debitdetail.quantityfree) As Free ,Sum(Debitdetail.quantity * Debitdetail.rate1) As QAmt,Sum(Debitdetail.quantityfree * Debitdetail.rate1) As FAmt" & _
                                 " From Debit INNER JOIN Debitdetail" & _
                                 " On Debit.Creditno = Debitdetail.Creditno" & _
                                 " Where Format(Debit.Creditdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'" & _
                                 " And Val(Debitdetail.Pno1) = '" & StrLfy & "'"
                        End If
                        If P_RTYPE = 9 Then
                            ' The Shortage to Release queries put the product filter before the
                            ' month filter; with AND the order does not change which rows are
                            ' summed.
                            StrSql1 = "Select Sum(Shortagedetail.Quantity) As Qty ,Sum(Shortagedetail.freequantity) As Free ,Sum(Shortagedetail.repqty) As Rpl,Sum(Shortagedetail.Quantity * Shortagedetail.rate) As QAmt,Sum(Shortagedetail.freequantity * Shortagedetail.rate) As FAmt,Sum(Shortagedetail.repqty * Shortagedetail.rate) As RAmt" & _
                                 " From Shortagedetail INNER JOIN Shortage" & _
                                 " On Shortagedetail.Invno = Shortage.Invno" & _
                                 " Where Val(Shortagedetail.Pno1) = '" & StrLfy & "'" & _
                                 " And Format(Shortage.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        If P_RTYPE = 10 Then
                            StrSql1 = "Select Sum(Surplusdetail.Quantity) As Qty ,Sum(Surplusdetail.freequantity) As Free ,Sum(Surplusdetail.repqty) As Rpl,Sum(Surplusdetail.Quantity * Surplusdetail.rate) As QAmt,Sum(Surplusdetail.freequantity * Surplusdetail.rate) As FAmt,Sum(Surplusdetail.repqty * Surplusdetail.rate) As RAmt" & _
                                 " From Surplusdetail INNER JOIN Surplus" & _
                                 " On Surplusdetail.Invno = Surplus.Invno" & _
                                 " Where Val(Surplusdetail.Pno1) = '" & StrLfy & "'" & _
                                 " And Format(Surplus.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        If P_RTYPE = 11 Then
                            StrSql1 = "Select Sum(Breakagedetail.Quantity) As Qty ,Sum(Breakagedetail.freequantity) As Free ,Sum(Breakagedetail.repqty) As Rpl,Sum(Breakagedetail.Quantity * Breakagedetail.rate) As QAmt,Sum(Breakagedetail.freequantity * Breakagedetail.rate) As FAmt,Sum(Breakagedetail.repqty * Breakagedetail.rate) As RAmt" & _
                                 " From Breakagedetail INNER JOIN Breakage" & _
                                 " On Breakagedetail.Invno = Breakage.Invno" & _
                                 " Where Val(Breakagedetail.Pno1) = '" & StrLfy & "'" & _
                                 " And Format(Breakage.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        If P_RTYPE = 12 Then
                            StrSql1 = "Select Sum(Holddetail.Quantity) As Qty ,Sum(Holddetail.freequantity) As Free ,Sum(Holddetail.repqty) As Rpl,Sum(Holddetail.Quantity * Holddetail.rate) As QAmt,Sum(Holddetail.freequantity * Holddetail.rate) As FAmt,Sum(Holddetail.repqty * Holddetail.rate) As RAmt" & _
                                 " From Holddetail INNER JOIN Hold On Holddetail.Invno = Hold.Invno" & _
                                 " Where Val(Holddetail.Pno1) = '" & StrLfy & "'" & _
                                 " And Format(Hold.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        If P_RTYPE = 13 Then
                            StrSql1 = "Select Sum(Releasedetail.Quantity) As Qty ,Sum(Releasedetail.freequantity) As Free ,Sum(Releasedetail.repqty) As Rpl,Sum(Releasedetail.Quantity * Releasedetail.rate) As QAmt,Sum(Releasedetail.freequantity * Releasedetail.rate) As FAmt,Sum(Releasedetail.repqty * Releasedetail.rate) As RAmt" & _
                                 " From Releasedetail INNER JOIN Release" & _
                                 " On Releasedetail.Invno = Release.Invno" & _
                                 " Where Val(Releasedetail.Pno1) = '" & StrLfy & "'" & _
                                 " And Format(Release.Invdate,'MMM yy') = '" & Replace(CStr(P_GMonth(P_I)), "'", "''") & "'"
                        End If
                        ' Each month opens its own recordset; the previous one was already closed
                        ' at the end of the last pass.
                        Pmers1 = Nothing
                        Pmers1 = New ADODB.Recordset
                        Pmers1.Open(StrSql1, Pmeconn, ADODB.CursorTypeEnum.adOpenStatic)
                        st = Pmers1.RecordCount
                        ' SUM over no matching rows gives NULL, so each field is read only when
                        ' present and otherwise keeps the 0 set at the top of the pass.
                        If Not IsDBNull(Pmers1.Fields("Qty").Value) Then
                            Qty = Pmers1.Fields("Qty").Value
                        End If
                        If Not IsDBNull(Pmers1.Fields("Free").Value) Then
                            Free = Pmers1.Fields("Free").Value
                        End If
                        If Not IsDBNull(Pmers1.Fields("QAmt").Value) Then
                            QAmt = Pmers1.Fields("QAmt").Value
                        End If
                        If Not IsDBNull(Pmers1.Fields("FAmt").Value) Then
                            FAmt = Pmers1.Fields("FAmt").Value
                        End If
                        ' Only the queries for types 1, 2, 4, 5 and 9 to 13 select Rpl and RAmt. The
                        ' queries for types 3, 6, 7 and 8 have no such columns, so reading them
                        ' for those types would fail.
                        If P_RTYPE = 1 Or P_RTYPE = 2 Or P_RTYPE = 4 Or P_RTYPE = 5 Or (P_RTYPE >= 9 And P_RTYPE <= 13) Then
                            If Not IsDBNull(Pmers1.Fields("Rpl").Value) Then
                                RepQty = Pmers1.Fields("Rpl").Value
                            End If
                            If Not IsDBNull(Pmers1.Fields("RAmt").Value) Then
                                RAmt = Pmers1.Fields("RAmt").Value
                            End If
                        End If
                        ' The mix picks which sums form the cell pair. For Q+F with Qty 5, Free 1,
                        ' QAmt 50 and FAmt 10, Gtp1 is 6 and Gtp2 is 60. A P_Qtype with none of
                        ' these spellings leaves both at 0. For types 3, 6, 7 and 8 the
                        ' replacement parts stay 0 because they were never read.
                        Select Case LTrim(RTrim(P_Qtype))
                            Case "Q"
                                Gtp1 = Val(Qty)
                                Gtp2 = Val(QAmt)
                            Case "F"
                                Gtp1 = Val(Free)
                                Gtp2 = Val(FAmt)
                            Case "R"
                                Gtp1 = Val(RepQty)
                                Gtp2 = Val(RAmt)
                            Case "Q+F"
                                Gtp1 = Val(Qty) + Val(Free)
                                Gtp2 = Val(QAmt) + Val(FAmt)
                            Case "Q+R"
                                Gtp1 = Val(Qty) + Val(RepQty)
                                Gtp2 = Val(QAmt) + Val(RAmt)
                            Case "F+R"
                                Gtp1 = Val(Free) + Val(RepQty)
                                Gtp2 = Val(FAmt) + Val(RAmt)
                            Case "Q+F+R"
                                Gtp1 = Val(Qty) + Val(Free) + Val(RepQty)
                                Gtp2 = Val(QAmt) + Val(FAmt) + Val(RAmt)
                        End Select
                        ' Closing here before the next month keeps only one per-month recordset
                        ' open at a time.
                        If Not IsNothing(Pmers1) Then
                            If Pmers1.State = 1 Then Pmers1.Close()
                            Pmers1 = Nothing
                        End If
                        ' Quantity is written as a plain number, while the amount beside it gets
                        ' two decimals.
                        .MSHFlexGrid1.set_TextMatrix(J1, J2, Val(Gtp1))
                        TQty = Val(TQty) + Val(Gtp1)
                        ' Month totals go into the caller's array by month index. Since the old
                        ' value is added to, the arrays must start at zero for them to cover only
                        ' this run.
                        P_GQty(P_I) = Val(P_GQty(P_I)) + Val(Gtp1)
                        ' "########0.00" gives at least one integer digit and always two decimals
                        ' with no group separator, so 1234.5 shows as 1234.50 and 0.456 as 0.46.
                        .MSHFlexGrid1.set_TextMatrix(J1, J2 + 1, Format(Val(Gtp2), "########0.00"))
                        J2 = J2 + 2
                        TAmt = Val(TAmt) + Val(Gtp2)
                        P_GAmt(P_I) = Val(P_GAmt(P_I)) + Val(Gtp2)
                    Next P_I
                    ' After the month loop J2 points at the first total column, which is 1 plus
                    ' twice the month count.
                    .MSHFlexGrid1.set_TextMatrix(J1, J2, TQty)
                    .MSHFlexGrid1.set_TextMatrix(J1, J2 + 1, Format(Val(TAmt), "########0.00"))
                    ' K grows once per product row, and MoveNext advances until EOF ends the While
                    ' loop.
                    K = K + 1
                    Pmers.MoveNext()
                End While
            End If
            ' The product recordset is closed here on the normal path; the cancel path closed it
            ' already.
            If Not IsNothing(Pmers) Then
                If Pmers.State = 1 Then Pmers.Close()
                Pmers = Nothing
            End If
            ''Qty Total
            If K > 1 Then
                ' Two rows are added: the first stays blank as a spacer and the totals go in the
                ' second. With a header and three products the grid has 4 rows, so rows become 5,
                ' J1 becomes 5 and rows become 6, and the totals fill row 5. With one product
                ' there is no total row, since it would repeat that product's row.
                J1 = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = J1 + 1
                J1 = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = J1 + 1

                ' cellbackcolor paints only the current cell, so row and col are set before each
                ' cell is painted.
                .MSHFlexGrid1.row = J1
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(J1, 0, "TOTAL : ")
                J2 = 1
                TQty = 0
                TAmt = 0
                For P_I = LBound(P_GMonth) To UBound(P_GMonth)
                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = J2
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    ' Month totals come from P_GQty and P_GAmt, not from summing the grid, so
                    ' anything the caller left in those arrays shows here too.
                    .MSHFlexGrid1.set_TextMatrix(J1, J2, P_GQty(P_I))
                    TQty = Val(TQty) + Val(P_GQty(P_I))

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = J2 + 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(J1, J2 + 1, Format(Val(P_GAmt(P_I)), "########0.00"))
                    TAmt = Val(TAmt) + Val(P_GAmt(P_I))
                    J2 = J2 + 2
                Next P_I

                ' The grand totals go in the same two columns as each product's row totals.
                .MSHFlexGrid1.row = J1
                .MSHFlexGrid1.col = J2
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(J1, J2, TQty)

                .MSHFlexGrid1.row = J1
                .MSHFlexGrid1.col = J2 + 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(J1, J2 + 1, Format(Val(TAmt), "########0.00"))

            End If
            ''Total
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            ' One more blank row is appended below the data, and row 0 is then fixed as the header
            ' once all rows exist.
            .MSHFlexGrid1.FixedRows = 1
            'Write to Userlog...
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' If no product was found, Ret1 was never set and is still 0 when passed here.
        SK_ModGlobal.pmsCloseProcess(Ret1)
        ' The normal path closes the connection here; the cancel path closed it before leaving.
        Pmeconn.Close()
        Pmers = Nothing : Pmers1 = Nothing
        ' Dropping the references only makes the ADO wrappers collectable; this call runs a
        ' collection at once.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into a comma-separated list of single-quoted SQL string
    ''' literals. Items already quoted with single or double quotes are accepted.
    ''' </summary>
    Private Function QuotedMonthList(ByVal list As String) As String
        ' Concatenation turns a Nothing argument into a String, so Split never receives Nothing.
        Dim items() As String = Split(list & "", ",")
        For n As Integer = 0 To UBound(items)
            Dim item As String = Trim(items(n))
            ' The length check keeps a lone quote character from counting as both its own opening
            ' and closing quote.
            If item.Length >= 2 AndAlso ((item.StartsWith("'") AndAlso item.EndsWith("'")) OrElse (item.StartsWith("""") AndAlso item.EndsWith(""""))) Then
                Dim q As String = item.Substring(0, 1)
                ' The outer quotes are dropped and doubled inner quotes of the same kind are
                ' collapsed, so 'b''c' becomes b'c.
                item = item.Substring(1, item.Length - 2).Replace(q & q, q)
            End If
            ' Each item is then escaped the same way whether it arrived quoted or not, so b'c and
            ' 'b''c' both end as 'b''c'.
            items(n) = "'" & item.Replace("'", "''") & "'"
        Next
        ' Items are joined with bare commas, ready to sit inside the IN ( ) of the product
        ' queries.
        Return Join(items, ",")
    End Function

End Class
