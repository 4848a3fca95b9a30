' Builds a salesman-wise daily report in the grid on the passed form, with one block per
' salesperson, one row per invoice date, a GROSS column, one column per product holding summed
' quantities, and finally a bill count and a compressed list of invoice numbers. M_PARA, P_Qtype
' and P_RTYPE choose among prebuilt Access SQL strings: which salesperson field is joined, which
' quantity filter applies, and which of the sale and transfer-out sets are combined with UNION. A
' first query lists the distinct products, and those become the grid columns. A second query,
' sorted by party, date and invoice, is then walked once, and running state decides when to close
' a date row, a salesperson block or the whole report; that state covers the current row, the
' previous party, date and invoice, the invoice-range text and the per-product sums. Subtotal and
' grand-total rows are written as groups end, and then the label and caption are set and a user
' log entry is written.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

 ''' <summary>
 ''' Output goes only to myform's grid, label and caption, and nothing is returned. p_Dt1 and p_Dt2
 ''' are pasted between # marks, Access's date delimiters, into every query, while cdt1 and cdt2 are
 ''' only formatted into titles. P_TName is inserted as-is inside IN (...), so it must already be a
 ''' comma-separated list of Pcode values written as SQL text.
 ''' </summary>
 Public Sub SK_DailySalesManReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TName As Object, ByVal P_Qtype As String, ByVal M_PARA As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement, such as a failed open or a rejected query, is skipped and the
        ' next one runs, so the grid keeps whatever had been written before the failure.
        On Error Resume Next
        Dim i As Integer
        Dim k As Object
        Dim l As Object

        Dim pmserrorlog As New clsPmsErrorLog
        Dim Gcn As ADODB.Connection
        Gcn = New ADODB.Connection
        ' This one connection serves both queries. It is closed at the end, or when the progress
        ' window reports a stop.
        Gcn.Open(constring)
        Dim fn1 As String
        Dim Str1 As String
        Dim Str2 As String
        Dim t1 As String
        ' Gross waiting to be written to the current row. Under M_PARA 2 it builds up over every
        ' record until a date or salesperson break; otherwise it holds only the current record's
        ' Gross.
        Dim W_tot1 As Double
        Dim G_Qty As Double
        Dim g_sperson As String
        Dim RsSM As New ADODB.Recordset
        Dim T_Ary1 As String
        Dim T_Ary2 As String
        Dim W_SRNO As Integer
        Dim T_Name As String
        Dim T_Ary22 As String
        Dim T_Ary12 As String
        Dim pcurkot As Integer
        Dim p_Free As Double
        Dim p_Rpl As Double
        Dim g_No As Long
        Dim p_Qtypedis As Double
        Dim p_NoBill As Integer
        Dim Str3 As String
        Dim Str4 As String
        Dim tcnt As Integer
        Dim p_cn As Integer
        ' Number of invoice runs started on the current date row. Zero means no invoice has been
        ' seen for that row yet, so no bill text is flushed for it.
        Dim unames As Integer
        Dim mrname As String
        ' Column index reused both for the matched product column and for the last grid column
        ' when bill text is written.
        Dim lastinnm As Integer
        ' Index of the grid row being filled. It moves to each newly added row, and pending gross
        ' and bill text are flushed into it.
        Dim Prow As Integer
        ' wf1 holds this record's invoice and wf2 the previous record's. They differ on the first
        ' product line of each invoice, and that is when bills are counted and header gross is
        ' added.
        Dim wf1 As String
        Dim wf2 As String
        ' LastInv is split into a prefix (Lastinv2) and trailing digits (lastinvn). W_PrevInvno
        ' and lastinvn2 keep the same two parts of the previous invoice so that consecutive
        ' numbers can merge into one range.
        Dim LastInv As String
        Dim LastinvL As Integer
        Dim Lastinv2 As String
        Dim lastinvn As String
        Dim lastinvn2 As String
        ' First and last invoice of the range currently being built. W_Tot2 holds that range as
        ' text, and T_Name holds the ranges already closed on this row.
        Dim W_SInvno As String
        Dim w_EInvno As String
        Dim SI As String
        ' Gtot sums gross for the current salesperson and feeds the TOTAL row. GRTot sums gross
        ' for the whole report and feeds GRAND TOTAL.
        Dim Gtot As Double
        Dim GRTot As Double
        ' Number of date rows written for the current salesperson. A TOTAL row is added only when
        ' there is more than one.
        Dim gd_RowCount As Integer
        Dim W_Col As Integer
        Dim W_tcnt2 As Integer
        Dim w_nop As Long
        Dim w_snop As Long
        Dim g_PNo As Long
        ' Party name of the previous record. It starts empty, so the very first record always
        ' opens a salesperson block.
        Dim p_Code1 As String
        Dim p_Prevbill As String
        ' Invoice date of the previous record. It is cleared at each salesperson change, so every
        ' block begins with a fresh date row.
        Dim p_PrevDate As String
        Dim W_Tot2 As String
        Dim W_PrevInvno As String
        ' g_Rampur collects per-product quantities across all salespersons for GRAND TOTAL. G_sum
        ' collects the same for the current salesperson only and is zeroed at each salesperson
        ' change. Both are indexed by grid column minus 2.
        Dim g_Rampur() As Object
        Dim G_sum() As Object

        w_nop = 200
        w_snop = 1
        t1 = "SalesMan Wise Daily Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        mrname = "Gathering Information....."
        ' LetterFormat 0 shows the form while it fills, and any other value keeps it hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' M_PARA 2 joins Party through Salespersonno on the detail lines, so each product line is
        ' credited to the salesperson named on that line, and for sales Gross is
        ' Saledetail.amount. The other branch joins through the invoice header's Salespersonno and
        ' uses the header Gross.
        If M_PARA = 2 Then
            ' The four types that include Q share queries with no quantity filter. Q, Q+F, Q+R and
            ' Q+F+R differ only later, when the displayed quantity is summed.
            If P_Qtype = "Q+F+R" Or P_Qtype = "Q+F" Or P_Qtype = "Q+R" Or P_Qtype = "Q" Then


                ' Str3 returns sale lines grouped by party, invoice, date, gross and product, and
                ' keeps only products whose Val(Product.Pno1) is 0. Linv is the invoice number's
                ' length and is used only in the sort.
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "(Saledetail.amount) As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"
                ' Str4 is Str3 without the Val(Product.Pno1) filter, so every row Str3 returns is
                ' also one of Str4's.
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "(Saledetail.amount) As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"



                ' Str1 gives the same columns, in the same order and under the same aliases, from
                ' the transfer-out tables, so it can be joined to Str3 and Str4 with UNION.
                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                ' T_Ary1, T_Ary12 and T_Ary2 list the distinct products of Str3, Str4 and Str1
                ' under the same filters. These lists become the grid's product columns.
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

            End If

            ' F+R keeps lines whose free or replacement quantity is non-zero. AND binds tighter
            ' than OR in SQL, so the party and date conditions (plus the product condition where
            ' present) are repeated on both sides of the OR, which keeps both branches bound by
            ' them.
            If P_Qtype = "F+R" Then



                ' Example: a line with freequantity 0 and repqty 3 fails the first branch but
                ' passes the second, so it is included.
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "(Saledetail.amount) As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "(Saledetail.amount) As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"

                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'"

            End If


            ' R keeps only lines whose repqty is non-zero, in the sale, transfer-out and
            ' product-list queries alike.
            If P_Qtype = "R" Then


                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "(Saledetail.amount) As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "(Saledetail.amount) As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"


                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'"

            End If

            ' F keeps only lines whose freequantity is non-zero, in the sale, transfer-out and
            ' product-list queries alike.
            If P_Qtype = "F" Then


                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "(Saledetail.amount) As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "(Saledetail.amount) As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Saledetail.amount," & "Product.Pname," & "Product.Pno1"

                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On SaleDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On TransferoutDETAIL.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'"

            End If

        Else
            ' In this branch Party is joined through the header's Salespersonno and Gross is the
            ' header Gross, grouped with the rest. As a result the same Gross repeats on every
            ' product row of an invoice.
            If P_Qtype = "Q+F+R" Or P_Qtype = "Q+F" Or P_Qtype = "Q+R" Or P_Qtype = "Q" Then
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "Sale.Gross As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "Sale.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"

                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            End If

            ' The same repeated-condition OR form as the detail-level F+R queries, here with
            ' header-level joins.
            If P_Qtype = "F+R" Then
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "Sale.Gross As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "Sale.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"

                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Or Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'"

            End If


            If P_Qtype = "R" Then
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "Sale.Gross As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "Sale.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"
                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.repqty) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.repqty) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.repqty) <> '0'"

            End If

            If P_Qtype = "F" Then
                Str3 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate ," & "Sale.Gross As Gross," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"
                Str4 = "Select Party.Pname As Party," & "Sale.Invno As Invno ," & "len(Sale.Invno) As Linv," & " Sale.Invdate As Invdate," & "Sale.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Saledetail.Quantity) As Qty," & "Sum(Saledetail.freequantity) As Free," & "Sum(Saledetail.repqty) As Rpl" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'" & " Group By Party.Pname," & "Sale.Invno," & "Sale.Invdate," & "Sale.Gross," & "Product.Pname," & "Product.Pno1"

                Str1 = "Select Party.Pname As Party," & "Transferout.Invno As Invno," & "len(Transferout.Invno) As Linv ," & " Transferout.Invdate As Invdate," & "Transferout.Gross As Gross ," & " Product.Pname As Product ," & "Product.Pno1 As Pno1," & "Sum(Transferoutdetail.Quantity) As Qty," & "Sum(Transferoutdetail.freequantity) As Free," & "Sum(Transferoutdetail.repqty) As Rpl" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'" & " Group By Party.Pname," & "Transferout.Invno," & "Transferout.Invdate," & "Transferout.Gross," & "Product.Pname," & "Product.Pno1"
                T_Ary1 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0' And VAl(Saledetail.freequantity) <> '0'"
                T_Ary12 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Sale" & " INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno)" & " INNER JOIN Product On Saledetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Sale.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Saledetail.freequantity) <> '0'"
                T_Ary2 = "Select Distinct Product.Pname As Product ," & "Product.Pno1 As Pno1" & " From ((Transferout" & " INNER JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno)" & " INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1)" & " INNER JOIN Party On Transferout.Salespersonno = Party.Pcode" & " Where Party.PCODE In (" & P_TName & ")" & " And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And VAl(Transferoutdetail.freequantity) <> '0'"

            End If


        End If
        ' P_RTYPE chooses the sources: 1 is sales only, 2 is product-filtered sales plus
        ' transfers, and 3 is all three. UNION drops duplicate rows, so a line that both Str3 and
        ' Str4 return appears only once.
        If P_RTYPE = 1 Then
            ' Linv is sorted before Invno, so invoice numbers order by length first. For example,
            ' S9 (length 2) comes before S10 (length 3), which a plain text sort would reverse.
            ' The row and range logic below depends on records arriving grouped by party, then
            ' date, then invoice.
            Str2 = Str3 & " UNION " & Str4 & " Order By Party,Invdate,Linv,Invno"
            T_Ary22 = T_Ary1 & " UNION " & T_Ary12 & " Order By Product"
        Else
            If P_RTYPE = 2 Then
                Str2 = Str3 & " UNION " & Str1 & " Order By Party,Invdate,Linv,Invno"
                T_Ary22 = T_Ary1 & " UNION " & T_Ary2 & " Order By Product"
            Else
                If P_RTYPE = 3 Then

                    Str2 = Str3 & " UNION " & Str4 & " UNION " & Str1 & " Order By Party,Invdate,Linv,Invno"
                    T_Ary22 = T_Ary1 & " UNION " & T_Ary12 & " UNION " & T_Ary2 & " Order By Product"

                End If
            End If
        End If

        ' Column 0 holds the salesperson or date and column 1 the gross. Product columns are
        ' appended from column 2 onward, followed by the two bill columns, so the products always
        ' span columns 2 to Cols - 3.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.Cols = 2

        myform.MSHFlexGrid1.TextMatrix(0, 0) = "SALES MAN / DATE"
        myform.MSHFlexGrid1.ColWidth(0) = 2500
        ' In the flex grid alignment values, 1 is left-centre and 7 is right-centre, so names read
        ' from the left and numbers from the right.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 1) = "GROSS"
        myform.MSHFlexGrid1.ColWidth(1) = 1500

        myform.MSHFlexGrid1.ColAlignment(1) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7

        RsSM = Nothing
        RsSM = New ADODB.Recordset
        ' The product list comes from T_Ary22, sorted by product name, and that sort sets the
        ' order of the columns.
        RsSM.Open(T_Ary22, Gcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        While Not RsSM.EOF
            W_Col = myform.MSHFlexGrid1.Cols
            myform.MSHFlexGrid1.Cols = W_Col + 1
            myform.MSHFlexGrid1.TextMatrix(0, W_Col) = RsSM.Fields("Product").Value
            ' ColData stores the product's Pno1, so each data record finds its column by number
            ' rather than by name.
            myform.MSHFlexGrid1.ColData(W_Col) = RsSM.Fields("Pno1").Value
            myform.MSHFlexGrid1.ColWidth(W_Col) = 1500
            myform.MSHFlexGrid1.ColAlignment(W_Col) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(W_Col) = 7
            ' W_SRNO counts the product columns added, and it later sizes the product-total
            ' arrays.
            W_SRNO = W_SRNO + 1
            RsSM.MoveNext()
        End While
        If Not IsNothing(RsSM) Then
            If RsSM.State = 1 Then RsSM.Close()
            RsSM = Nothing
        End If


        ' The two bill columns come after the products, so NO OF BILLS sits at Cols - 2 and TOTAL
        ' BILL NO at Cols - 1.
        W_Col = myform.MSHFlexGrid1.Cols
        myform.MSHFlexGrid1.Cols = W_Col + 1
        myform.MSHFlexGrid1.TextMatrix(0, W_Col) = "NO OF BILLS"
        myform.MSHFlexGrid1.ColWidth(W_Col) = 1500
        myform.MSHFlexGrid1.ColAlignment(W_Col) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(W_Col) = 7

        W_Col = myform.MSHFlexGrid1.Cols
        myform.MSHFlexGrid1.Cols = W_Col + 1
        myform.MSHFlexGrid1.TextMatrix(0, W_Col) = "TOTAL BILL NO"
        myform.MSHFlexGrid1.ColWidth(W_Col) = 1800
        myform.MSHFlexGrid1.ColAlignment(W_Col) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(W_Col) = 7
        ' Prow starts at 1, the only non-header row of the freshly set two-row grid.
        Prow = myform.MSHflexgrid1.Rows - 1
        ' This turns the count into an upper bound, giving one array slot per product column. For
        ' example, 4 products give bound 3 and slots 0 to 3; with no products the bound stays 0
        ' and leaves a single slot.
        If W_SRNO > 0 Then W_SRNO = W_SRNO - 1
        ReDim g_Rampur(W_SRNO)
        ReDim G_sum(W_SRNO)

        RsSM = Nothing
        RsSM = New ADODB.Recordset
        ' A static cursor makes RecordCount the real number of rows. A count of 0 skips all row
        ' building and leaves only the header and the product columns.
        RsSM.Open(Str2, Gcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        W_tcnt2 = RsSM.RecordCount
        w_nop = W_tcnt2 + 2
        w_snop = 1
        If W_tcnt2 > 0 Then
            While Not RsSM.EOF
                ' AbsolutePosition is 1 on the first record, which opens the progress window.
                ' Every later record asks that window whether to stop.
                pcurkot = RsSM.AbsolutePosition

                g_No = pcurkot
                fn1 = "SalesMan Wise Daily Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If (Val(g_No) = 1) Then
                    i = pmsSetProcess("Please Wait !!! Preparing Report.....", fn1)
                Else
                    ' When pmsProcessStatus returns True, the recordset and connection are closed
                    ' and the sub returns at once. The grid keeps only the rows written so far,
                    ' and the label, caption and user log are not set.
                    If pmsProcessStatus(i, "") Then
                        If RsSM.State = 1 Then RsSM.Close()
                        RsSM = Nothing
                        Gcn.Close()
                        Exit Sub
                    End If
                End If
                mrname = "Gathering Information....."
                g_sperson = RsSM.Fields("Party").Value
                ' Salesperson break. The previous block's pending gross and bill text go to its
                ' last date row, and its TOTAL row is added. On the first record p_Code1 is empty,
                ' so this runs with nothing pending.
                If g_sperson <> p_Code1 Then
                    If M_PARA = 2 Then
                        ' Under M_PARA 2 the gross waits in W_tot1 until its row ends. The zero
                        ' check means nothing is written when no gross has built up.
                        If Prow <> 0 And W_tot1 <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(W_tot1), "########0.00")
                            W_tot1 = 0
                        End If
                    End If

                    ' The range being built in W_Tot2 is appended to the closed ranges in T_Name.
                    ' The resulting list goes to the last column and the bill count to the column
                    ' before it.
                    If unames > 0 Then
                        If unames = 1 Then
                            T_Name = W_Tot2
                        Else
                            T_Name = T_Name & "," & W_Tot2
                        End If
                        lastinnm = myform.MSHFlexGrid1.Cols - 1
                        myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm) = T_Name
                        myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm - 1) = p_NoBill
                    End If

                    ' A salesperson with a single date row gets no TOTAL row. The bold TOTAL row
                    ' shows Gtot and the G_sum quantities, and the loop stops at Cols - 3 so the
                    ' bill columns are left blank.
                    If gd_RowCount > 1 Then
                        Prow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Prow + 1
                        myform.MSHFlexGrid1.TextMatrix(Prow, 0) = "TOTAL : "
                        myform.MSHFlexGrid1.row = Prow
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(Gtot), "########0.00")
                        myform.MSHFlexGrid1.row = Prow
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.CellFontBold = True
                        For k = 2 To myform.MSHFlexGrid1.Cols - 3
                            myform.MSHFlexGrid1.TextMatrix(Prow, k) = Val(G_sum(k - 2))
                            myform.MSHFlexGrid1.row = Prow
                            myform.MSHFlexGrid1.col = k
                            myform.MSHFlexGrid1.CellFontBold = True
                        Next
                    End If
                    ' This adds a blank separator row after a finished block. For the first
                    ' salesperson gd_RowCount is 0 and Rows is set to Prow + 1 = 2, its current
                    ' value, so no row is added.
                    If gd_RowCount > 0 Then
                        Prow = myform.MSHFlexGrid1.Rows
                    End If
                    myform.MSHFlexGrid1.Rows = Prow + 1

                    ' Per-salesperson product sums restart from zero here, while g_Rampur keeps
                    ' running for the grand total.
                    For k = LBound(G_sum) To UBound(G_sum)
                        G_sum(k) = 0
                    Next
                    ' The salesperson's name row, highlighted yellow. The first one lands at row
                    ' 2, leaving row 1 blank under the header.
                    Prow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Prow + 1

                    myform.MSHFlexGrid1.TextMatrix(Prow, 0) = RsSM.Fields("Party").Value
                    myform.MSHFlexGrid1.Row = Prow
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' Clearing wf2 and p_PrevDate forces the next record to open a date row and
                    ' count as a new invoice, even if it shares a date or invoice with the
                    ' previous salesperson.
                    wf1 = ""
                    wf2 = ""
                    p_Prevbill = ""
                    p_PrevDate = ""
                    Gtot = 0
                    gd_RowCount = 0
                    ' tcnt counts salesperson blocks, and GRAND TOTAL is written only when there
                    ' is more than one.
                    tcnt = tcnt + 1
                    p_NoBill = 0
                    unames = 0
                    W_SInvno = ""
                    w_EInvno = ""
                    W_PrevInvno = ""
                    lastinvn2 = ""
                    T_Name = ""
                    W_Tot2 = ""
                End If
                ' p_Code1 is updated on every record, so the next record is compared against this
                ' one.
                p_Code1 = RsSM.Fields("Party").Value
                p_Prevbill = RsSM.Fields("Invdate").Value
                ' p_Prevbill holds this record's date. A change from p_PrevDate closes the current
                ' date row, flushing gross and bill text as at a salesperson break, and opens a
                ' new one.
                If p_Prevbill <> p_PrevDate Then
                    If M_PARA = 2 Then
                        If Prow <> 0 And W_tot1 <> 0 Then
                            myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(W_tot1), "########0.00")
                            W_tot1 = 0
                        End If
                    End If
                    If unames > 0 Then
                        If unames = 1 Then
                            T_Name = W_Tot2
                        Else
                            T_Name = T_Name & "," & W_Tot2
                        End If
                        lastinnm = myform.MSHFlexGrid1.Cols - 1
                        myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm) = T_Name
                        myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm - 1) = p_NoBill
                    End If
                    ' The new date row, with the date shown as dd/MM/yy in column 0.
                    Prow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Prow + 1
                    myform.MSHFlexGrid1.TextMatrix(Prow, 0) = Format(RsSM.Fields("InvDate").Value, "dd/MM/yy")
                    ' Gross, product and bill-count cells start at "0" so that later additions
                    ' through Val begin from zero. The last column is left empty for the invoice
                    ' list.
                    For k = 1 To myform.MSHFlexGrid1.Cols - 2
                        myform.MSHFlexGrid1.TextMatrix(Prow, k) = "0"
                    Next
                    wf1 = ""
                    wf2 = ""
                    ' Each date row starts its own bill count and invoice ranges, so the resets
                    ' below match those at a salesperson break.
                    gd_RowCount = gd_RowCount + 1
                    p_NoBill = 0
                    unames = 0
                    W_SInvno = ""
                    w_EInvno = ""
                    W_PrevInvno = ""
                    lastinvn2 = ""
                    T_Name = ""
                    W_Tot2 = ""

                End If

                p_PrevDate = RsSM.Fields("Invdate").Value

                ' Under M_PARA 2 every record's Gross is added to the pending row total. Otherwise
                ' W_tot1 takes just this record's Gross, and it is added below only once per
                ' invoice.
                If M_PARA = 2 Then
                    If Not IsDBNull(RsSM.Fields("Gross").Value) Then
                        W_tot1 = W_tot1 + RsSM.Fields("Gross").Value
                    End If
                Else
                    If Not IsDBNull(RsSM.Fields("Gross").Value) Then
                        W_tot1 = RsSM.Fields("Gross").Value
                    Else
                        W_tot1 = 0
                    End If
                End If
                ' A null quantity, free quantity or replacement quantity counts as zero.
                If Not IsDBNull(RsSM.Fields("Qty").Value) Then
                    G_Qty = RsSM.Fields("Qty").Value
                Else
                    G_Qty = 0
                End If

                If Not IsDBNull(RsSM.Fields("Free").Value) Then
                    p_Free = RsSM.Fields("Free").Value
                Else
                    p_Free = 0
                End If
                If Not IsDBNull(RsSM.Fields("Rpl").Value) Then
                    p_Rpl = RsSM.Fields("Rpl").Value
                Else
                    p_Rpl = 0
                End If
                ' P_Qtype decides which quantities make up the figure shown. For example, Qty 10,
                ' Free 2 and Rpl 1 give 13 for Q+F+R, 12 for Q+F, 11 for Q+R, 3 for F+R, 10 for Q,
                ' 2 for F and 1 for R.
                If P_Qtype = "Q+F+R" Then
                    p_Qtypedis = Val(G_Qty) + Val(p_Free) + Val(p_Rpl)
                End If
                If P_Qtype = "Q+F" Then
                    p_Qtypedis = Val(G_Qty) + Val(p_Free)
                End If
                If P_Qtype = "Q+R" Then
                    p_Qtypedis = Val(G_Qty) + Val(p_Rpl)
                End If
                If P_Qtype = "F+R" Then
                    p_Qtypedis = Val(p_Free) + Val(p_Rpl)
                End If
                If P_Qtype = "Q" Then
                    p_Qtypedis = Val(G_Qty)
                End If
                If P_Qtype = "F" Then
                    p_Qtypedis = Val(p_Free)
                End If
                If P_Qtype = "R" Then
                    p_Qtypedis = Val(p_Rpl)
                End If
                g_PNo = RsSM.Fields("Pno1").Value

                ' This loop finds the record's product column by comparing each product column's
                ' ColData with Pno1. If several columns match, the last one found is used.
                For k = 2 To myform.MSHFlexGrid1.Cols - 3

                    If myform.MSHFlexGrid1.ColData(k) = Val(g_PNo) Then
                        lastinnm = k

                    End If
                Next
                ' The quantity is added to the existing cell, so the same product on several
                ' invoices of one date adds up in one cell.
                myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm) = Val(myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm)) + Val(p_Qtypedis)
                ' The same amount goes into the report-wide and salesperson-wide product totals,
                ' at column minus 2 because product columns begin at 2.
                g_Rampur(lastinnm - 2) = Val(g_Rampur(lastinnm - 2)) + Val(p_Qtypedis)
                G_sum(lastinnm - 2) = Val(G_sum(lastinnm - 2)) + Val(p_Qtypedis)
                wf1 = RsSM.Fields("Invno").Value
                If M_PARA = 2 Then
                    ' Under M_PARA 2 the salesperson and report totals take every record's Gross.
                    Gtot = Val(Gtot) + Val(RsSM.Fields("Gross").Value)
                    GRTot = Val(GRTot) + Val(RsSM.Fields("Gross").Value)
                End If
                ' This is true on the first record of each invoice, and also on the first record
                ' after any date or salesperson break, because wf2 was cleared then.
                If wf1 <> wf2 Then
                    If Not M_PARA = 2 Then
                        ' Outside M_PARA 2 the header gross is added to the row's GROSS cell and
                        ' to both totals once per invoice. For example, an invoice of 500 with
                        ' three product rows adds 500, not 1500.
                        myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Val(myform.MSHFlexGrid1.TextMatrix(Prow, 1)) + Val(W_tot1)
                        myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(myform.MSHFlexGrid1.TextMatrix(Prow, 1)), "########0.00")
                        Gtot = Val(Gtot) + Val(W_tot1)
                        GRTot = Val(GRTot) + Val(W_tot1)
                    End If
                    ' The invoice number is split into a prefix and trailing digits by scanning
                    ' from the right for the last non-digit. For example, INV105 has length 6;
                    ' positions 6, 5 and 4 are digits but position 3 (V) is not, so the prefix is
                    ' INV and the number is 105.
                    LastInv = RsSM.Fields("Invno").Value
                    LastinvL = Len(Trim(LastInv))
                    Lastinv2 = ""
                    lastinvn = ""
                    For l = LastinvL To 1 Step -1
                        SI = Mid$(LastInv, l, 1)
                        If Not IsNumeric(SI) Then
                            Lastinv2 = Left(LastInv, l)
                            lastinvn = Right(LastInv, LastinvL - l)
                            Exit For
                        End If
                    Next l

                    ' If no non-digit is found (for example 1234), both parts stay empty and the
                    ' whole invoice becomes the number, with an empty prefix. If the last
                    ' character is a non-digit (for example 12A), the number part is empty and the
                    ' whole invoice is used instead.
                    If lastinvn = "" Then
                        lastinvn = RsSM.Fields("Invno").Value
                    End If
                    ' These fields are empty only at the first invoice of a date row, so that
                    ' invoice seeds the run with its own prefix, number and start.
                    If W_PrevInvno = "" Then
                        W_PrevInvno = Lastinv2
                    End If
                    If lastinvn2 = "" Then
                        lastinvn2 = lastinvn
                    End If
                    If W_Sinvno = "" Then
                        W_Sinvno = RsSM.Fields("Invno").Value
                    End If
                    ' The first invoice on the row starts run 1, with its own number as the run
                    ' text.
                    If w_EInvno = "" Then

                        w_EInvno = RsSM.Fields("Invno").Value
                        W_Tot2 = RsSM.Fields("Invno").Value
                        unames = 1
                    Else

                        ' An invoice with the same prefix and a number one above the previous
                        ' extends the run to "start To this". Anything else closes the run into
                        ' T_Name and starts a new one. For example, INV101, INV102, INV103 and
                        ' INV107 leave T_Name as "INV101 To INV103" and W_Tot2 as "INV107", and
                        ' the flush then writes "INV101 To INV103,INV107" with 4 bills.
                        If W_PrevInvno = Lastinv2 Then
                            If Val(lastinvn) = Val(lastinvn2) + 1 Then
                                w_EInvno = RsSM.Fields("Invno").Value
                                W_Tot2 = W_Sinvno & " To " & w_EInvno
                                W_PrevInvno = Lastinv2
                                lastinvn2 = lastinvn

                            Else
                                ' When unames is 1, T_Name is still empty and takes the closed run
                                ' directly. Later runs are joined to it with a comma.
                                If unames = 1 Then
                                    T_Name = W_Tot2
                                Else
                                    T_Name = T_Name & "," & W_Tot2
                                End If
                                W_Tot2 = RsSM.Fields("Invno").Value
                                unames = unames + 1
                                W_Sinvno = RsSM.Fields("Invno").Value
                                W_PrevInvno = Lastinv2
                                lastinvn2 = lastinvn
                            End If
                        Else
                            ' A different prefix always starts a new run, even when the digits
                            ' follow on, for example A10 then B11.
                            If unames = 1 Then
                                T_Name = W_Tot2
                            Else
                                T_Name = T_Name & "," & W_Tot2
                            End If
                            W_Tot2 = RsSM.Fields("Invno").Value
                            unames = unames + 1
                            W_Sinvno = RsSM.Fields("Invno").Value
                            W_PrevInvno = Lastinv2
                            lastinvn2 = lastinvn
                        End If
                    End If
                    ' p_NoBill counts the distinct invoices on this date row.
                    p_NoBill = Val(p_NoBill) + 1
                End If
                ' This is set after the invoice checks, so the next record can tell whether it
                ' belongs to the same invoice.
                wf2 = RsSM.Fields("Invno").Value
                mrname = g_sperson & "-" & p_Prevbill & "-" & wf1
                If Val(p_cn) > 0 Then
                    RsSM.Close()
                End If
                RsSM.MoveNext()
            End While
            ' After the last record no further break will fire, so the final date row's gross and
            ' bill text are written here. Under M_PARA 2 the gross is written even when it is
            ' zero.
            If M_PARA = 2 Then
                myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(W_tot1), "########0.00")
            End If
            If Val(p_cn) > 0 Then
                RsSM.Close()
            End If
            ' Same flush of the closed runs and bill count as at a break, applied to the final
            ' date row.
            If unames > 0 Then
                If unames = 1 Then
                    T_Name = W_Tot2
                Else
                    T_Name = T_Name & "," & W_Tot2
                End If
                lastinnm = myform.MSHFlexGrid1.Cols - 1
                myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm) = T_Name
                myform.MSHFlexGrid1.TextMatrix(Prow, lastinnm - 1) = p_NoBill
            End If
            If Val(p_cn) > 0 Then
                RsSM.Close()
            End If
            ' TOTAL row for the last salesperson, under the same more-than-one-date rule as above.
            If gd_RowCount > 1 Then
                Prow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Prow + 1
                myform.MSHFlexGrid1.TextMatrix(Prow, 0) = "TOTAL : "

                myform.MSHFlexGrid1.row = Prow
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(Gtot), "########0.00")
                myform.MSHFlexGrid1.row = Prow
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                For k = 2 To myform.MSHFlexGrid1.Cols - 3
                    myform.MSHFlexGrid1.TextMatrix(Prow, k) = Val(G_sum(k - 2))
                    myform.MSHFlexGrid1.row = Prow
                    myform.MSHFlexGrid1.col = k
                    myform.MSHFlexGrid1.CellFontBold = True
                Next

            End If
            ' Two rows are added: a blank separator, and then GRAND TOTAL with GRTot and the
            ' report-wide product sums from g_Rampur, highlighted yellow.
            If tcnt > 1 Then


                Prow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Prow + 1

                Prow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Prow + 1

                myform.MSHFlexGrid1.TextMatrix(Prow, 0) = "GRAND TOTAL : "

                myform.MSHFlexGrid1.Row = Prow
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.TextMatrix(Prow, 1) = Format(Val(GRTot), "########0.00")

                myform.MSHFlexGrid1.Row = Prow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                For k = 2 To myform.MSHFlexGrid1.Cols - 3
                    myform.MSHFlexGrid1.Row = Prow
                    myform.MSHFlexGrid1.Col = k
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.TextMatrix(Prow, k) = Val(g_Rampur(k - 2))
                Next
            End If
            If Val(p_cn) > 0 Then
                RsSM.Close()
            End If
        End If
        ' The recordset is closed if it is still open (State 1 is the open state) and then
        ' released.
        If Not IsNothing(RsSM) Then
            If RsSM.State = 1 Then RsSM.Close()
            RsSM = Nothing
        End If


        ' Selecting cell (1,0) moves the grid's current cell back to the top of the data.
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        ' One extra empty row is appended at the bottom, and FixedRows 1 keeps the header row in
        ' place while scrolling.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1

        ' The label is made bold, keeping its existing font name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Label3.Text = "SalesMan Wise Daily Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| SalesMan Wise Daily Special Report ||"
        ' The log entry records the caption and at most the first 200 characters of the label
        ' text.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress window that was opened on the first record through handle i.
        Call pmsCloseProcess(i)
        ' myform is a ByVal parameter, so this clears only the local reference. The caller's form
        ' stays as filled.
        myform = Nothing
        Gcn.Close()
        RsSM = Nothing
        ' Forces a garbage collection once the ADO objects have been released.
        GC.Collect()

    End Sub

End Class
