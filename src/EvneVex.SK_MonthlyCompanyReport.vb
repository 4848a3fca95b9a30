' Builds a company-wise monthly comparison grid on a caller-supplied form from sale records,
' transfer-out records, or both, chosen by P_RTYPE. The header row is built first, with three
' columns (quantity, amount, bill amount) for each entry of M_NO and three total columns at the
' end. Data rows are then appended company by company: a yellow company name row, one row per
' product, a bold company total row when there are several products, and a blank spacer row. After
' all companies, a grand total row follows if more than one company produced rows. Per-month
' arrays carry the company and grand totals from the product loop to these total rows, and a
' progress dialog from SK_ModGlobal is opened, polled for cancel and closed around the company
' loop.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

	''' <summary>
	''' P_RTYPE selects the data source: 1 for sale, 2 for transfer out, 3 for both added together.
	''' M_NO is read at indexes 0 to k as month labels, and P_TCOM and P_TPROD1 are pasted directly
	''' into SQL IN lists. A letterformat of 0 shows the form while it fills, and any other value
	''' keeps it hidden.
	''' </summary>
	Public Sub SK_MonthlyCompanyReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal P_TPROD1 As String, ByVal P_RTYPE As Integer, ByVal M_NO As Object, ByVal k As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		'error handle
		On Error Resume Next
		Dim rs1 As ADODB.Recordset
		Dim rs As ADODB.Recordset
		Dim rs2 As ADODB.Recordset
		'declare local variables
		Dim M As Object
		Dim q As Object
		Dim j As Object
		Dim Flag As String
		Dim ms As Integer
		Dim msg As String
		Dim mk As String
		Dim ml As String
		Dim mm As String
		Dim mn As String
		Dim query13 As String
		Dim i As String
		Dim qstr1 As String
		Dim qstr2 As String
		Dim qstr3 As String
		Dim mcnt As Long
		Dim rcount As Integer
		Dim mrow As Integer
		Dim mcols As Integer
		Dim mcol As Integer
		Dim rcnt As Integer
		Dim rowcount As Long
		Dim mpcode As Double
		Dim tqty As Double
		Dim tamt As Double
		Dim tbillamt As Double
		Dim mqty As Double
		Dim mamt As Double
		Dim mbillamt As Double
		Dim iqty As Double
		Dim idis As Double
		Dim iamt As Double
		Dim iiqty As Double
		Dim iidis As Double
		Dim iiamt As Double
		Dim miqty As Double
		Dim midis As Double
		Dim miamt As Double
		Dim miidis As Double
		Dim engdesc() As Object
		Dim engqty() As Object
		Dim engamt() As Object
		Dim engtotqty() As Object
		Dim engtotamt() As Object
		Dim engtotbillamt() As Object
		Dim enghtotamt() As Object
		Dim txtstring As String
		Dim a As Integer
		Dim b As Integer
		Dim engqty1 As Double
		Dim engamt1 As Double
		Dim engbillamt1 As Double
		Dim grandtotqty As Double
		Dim grandtotamt As Double
		Dim grandtotbillamt As Double
		Dim rstype As Integer

		Dim mpname As String
		Dim ckey As Boolean
		Dim mrowcount As Integer
		Dim mcompcount As Integer

		'create new connection and recordsets
		Dim s As New clsPmsErrorLog
		Dim connAcc As New ADODB.Connection

		' This one connection serves every recordset below and is closed either at the normal end
		' or at CleanUp.
		connAcc.Open(constring)

		rs = New ADODB.Recordset
		rs1 = New ADODB.Recordset
		rs2 = New ADODB.Recordset

		If h_cdt1 = cdt1 Then
			myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
			myform.Label3.Text = "Company Wise [Monthly] Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		Else
			myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
			myform.Label3.Text = "Company Wise [Monthly] Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		End If
		myform.Text = "|| Comparative Analysis, Company Wise [Monthly] Report ||"

		With myform
			Dim dt1 As String
			Dim dt2 As String
			dt1 = Format(cdt1, "dd/MM/yyyy")
			dt2 = Format(cdt2, "dd/MM/yyyy")

			If letterformat = 0 Then
				myform.Show()
			Else
				myform.Hide()
			End If

			' Two rows give the header row plus row 1. Data rows are added by growing Rows, so the
			' first company lands at row 2 and row 1 stays blank.
			.MSHFlexGrid1.Rows = 2
			.MSHFlexGrid1.set_Cols(1)

			.MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
			.MSHFlexGrid1.set_ColWidth(0, 3000)
			.MSHFlexGrid1.set_ColAlignment(0, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

			Dim colval As Integer
			colval = 0
			Flag = P_TCOM
			' All arrays are indexed 0 to k like M_NO. engqty, engamt and enghtotamt hold
			' per-month totals for the current company and are reset for each company. engtotqty,
			' engtotamt and engtotbillamt hold per-month grand totals and are never reset.
			ReDim engdesc(k)
			ReDim engqty(k)
			ReDim engamt(k)
			ReDim enghtotamt(k)
			ReDim engtotqty(k)
			ReDim engtotamt(k)
			ReDim engtotbillamt(k)

			' Each month adds three columns after the current last one. With k = 2 the months take
			' columns 1-3, 4-6 and 7-9, leaving columns 10-12 for the totals added after the loop.
			For q = 0 To k
				engdesc(colval) = M_NO(q)
				colval = colval + 1

				mcol = .MSHFlexGrid1.get_Cols
				.MSHFlexGrid1.set_Cols(mcol + 3)
				.MSHFlexGrid1.set_ColWidth(mcol, 1200)
				.MSHFlexGrid1.set_ColAlignment(mcol, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(mcol, 7)
				.MSHFlexGrid1.set_TextMatrix(0, mcol, UCase(M_NO(q)) & " (Q)")
				.MSHFlexGrid1.set_ColWidth(mcol + 1, 1500)
				.MSHFlexGrid1.set_ColAlignment(mcol + 1, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(mcol + 1, 7)
				.MSHFlexGrid1.set_TextMatrix(0, mcol + 1, "AMT")

				.MSHFlexGrid1.set_ColWidth(mcol + 2, 1500)
				.MSHFlexGrid1.set_ColAlignment(mcol + 2, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(mcol + 2, 7)
				.MSHFlexGrid1.set_TextMatrix(0, mcol + 2, "BILL AMT")
			Next q

			mcol = .MSHFlexGrid1.get_Cols

			.MSHFlexGrid1.set_Cols(mcol + 3)
			.MSHFlexGrid1.set_ColWidth(mcol, 1200)
			.MSHFlexGrid1.set_ColAlignment(mcol, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(mcol, 7)
			.MSHFlexGrid1.set_TextMatrix(0, mcol, "TOTAL(Q)")

			.MSHFlexGrid1.set_ColWidth(mcol + 1, 1500)
			.MSHFlexGrid1.set_ColAlignment(mcol + 1, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(mcol + 1, 7)
			.MSHFlexGrid1.set_TextMatrix(0, mcol + 1, "TOTAL(AMT)")

			.MSHFlexGrid1.set_ColWidth(mcol + 2, 1500)
			.MSHFlexGrid1.set_ColAlignment(mcol + 2, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(mcol + 2, 7)
			.MSHFlexGrid1.set_TextMatrix(0, mcol + 2, "TOTAL(BILL AMT)")

			Dim mcount As Integer = 0
			' P_TPROD1 must already be a comma-separated list of PCODE values. Companies are
			' processed in name order.
			Dim mqry As String = "SELECT PARTY.* FROM PARTY WHERE PARTY.PCODE IN (" & P_TPROD1 & ") order by pname"

			rs2 = Nothing
			rs2 = New ADODB.Recordset
			' A static cursor is used so that RecordCount gives the real number of companies for
			' the loop bound.
			rs2.Open(mqry, connAcc, ADODB.CursorTypeEnum.adOpenStatic)
			rowcount = rs2.RecordCount

			For j = 0 To rs2.RecordCount - 1
				' The first company (position 1) opens the progress dialog. Each later company
				' polls it, and a True result abandons the report through CleanUp.
				rcnt = rs2.AbsolutePosition()
				mcnt = rcnt
				txtstring = "Company Wise Monthly Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(mcnt) = 1 Then
					ms = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", txtstring)
				Else
					If SK_ModGlobal.pmsProcessStatus(ms, "") Then GoTo CleanUp
				End If

				msg = "Gathering Information....."
				mrowcount = 0

				' These arrays are cleared so each company total row counts only that company's
				' products.
				For q = LBound(engqty) To UBound(engqty)
					engqty(q) = 0
					engamt(q) = 0
					enghtotamt(q) = 0
				Next q

				mpcode = rs2.Fields("Pcode").Value

				' This lists the distinct products of this company with at least one movement in
				' any month of Flag. Flag must hold quoted labels in the same 'MMM YY' form that
				' Format produces from the invoice date.
				If P_RTYPE = 1 Then 'for sale
					ml = "Select Distinct Product.Pname As Product ,Product.Groupname As Grp, Product.Pno1 As Pno1 From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Format(Sale.Invdate,'MMM YY') In (" & Flag & ") And Val(Product.Company) = '" & mpcode & "' Order By Product.Pname"

				ElseIf P_RTYPE = 2 Then 'for transfer out
					ml = "Select Distinct Product.Pname As Product ,Product.Groupname As Grp, Product.Pno1 As Pno1 From Transferout INNER JOIN (Transferoutdetail INNER JOIN " & "Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno " & "Where Format(Transferout.Invdate,'MMM YY') In (" & Flag & ") And Val(Product.Company) = '" & mpcode & "' Order By Product.Pname"
				ElseIf P_RTYPE = 3 Then 'for both sale & transfer out
					Dim ml1 As String
					Dim ml2 As String
					ml1 = "Select Distinct Product.Pname As Product ,Product.Groupname As Grp, Product.Pno1 As Pno1 From Sale INNER JOIN (Saledetail INNER JOIN Product On " & "Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Format(Sale.Invdate,'MMM YY') In (" & Flag & ") And Val(Product.Company) = '" & mpcode & "'"
					ml2 = "Select Distinct Product.Pname As Product ,Product.Groupname As Grp, Product.Pno1 As Pno1 From Transferout INNER JOIN (Transferoutdetail INNER JOIN " & "Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno " & "Where Format(Transferout.Invdate,'MMM YY') In (" & Flag & ") And Val(Product.Company) = '" & mpcode & "'"

					' UNION drops duplicate rows, so a product with both sales and transfers
					' appears once. The final sort uses the Product alias, which names the whole
					' union.
					ml = ml1 & " UNION " & ml2 & " Order By Product"
				End If

				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(ml, connAcc, ADODB.CursorTypeEnum.adOpenStatic)


				rcount = rs.RecordCount
				' A company with no matching products gets no rows at all and does not count
				' toward mcompcount.
				If rcount > 0 Then
					mcompcount = mcompcount + 1
					mrow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mrow + 1
					.MSHFlexGrid1.set_TextMatrix(mrow, 0, rs2.Fields("PNAME").Value)
					.MSHFlexGrid1.Row = mrow
					.MSHFlexGrid1.Col = 0
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


					While Not rs.EOF

						' mpname holds the product's Pno1, which the monthly queries below match
						' against the detail table's Pno1.
						mpname = rs.Fields("Pno1").Value
						mrow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mrow + 1
						.MSHFlexGrid1.set_TextMatrix(mrow, 0, rs.Fields("Product").Value)

						' mcols starts at 1 and moves 3 per month, so month q fills columns 1+3q
						' to 3+3q, matching the header layout.
						mcols = 1
						mqty = 0
						mamt = 0
						mbillamt = 0

						For q = LBound(engdesc) To UBound(engdesc)
							iqty = 0
							iamt = 0
							iidis = 0
							iiqty = 0
							iiamt = 0
							midis = 0
							miqty = 0
							miamt = 0
							miidis = 0
							If P_RTYPE = 1 Then
								' Amt is the sum of Quantity*rate. NetAmt subtracts the discount
								' and adds tax, with a null tax counted as 0. For example, 10
								' units at rate 5 with discount 3 and tax 2 give Amt 50 and NetAmt
								' 49. With no matching rows the sums come back Null, which turns
								' into an empty string, so each value falls back to 0.
								mqry = "Select Sum(Saledetail.Quantity) As Qty, Sum(Saledetail.Quantity * Saledetail.rate) As Amt, Sum((Saledetail.Quantity * Saledetail.rate) - Saledetail.discount + iif(isnull(Saledetail.tax),0,Saledetail.tax)) As NetAmt From Saledetail INNER JOIN Sale On Saledetail.Invno = Sale.Invno Where Val(Saledetail.Pno1) = '" & mpname & "' And Format(Sale.Invdate,'MMM YY') = '" & engdesc(q) & "'"

								rs1 = New ADODB.Recordset
								rs1.Open(mqry, connAcc, ADODB.CursorTypeEnum.adOpenStatic)

								If rs1.Fields("Qty").Value.ToString <> "" Then
									iqty = rs1.Fields("Qty").Value
								Else
									iqty = 0
								End If

								If rs1.Fields("Amt").Value.ToString <> "" Then
									iamt = rs1.Fields("Amt").Value
								Else
									iamt = 0
								End If

								If rs1.Fields("NetAmt").Value.ToString <> "" Then
									iidis = rs1.Fields("NetAmt").Value
								Else
									iidis = 0
								End If
								' Each monthly recordset is closed and released before the next
								' month's query opens a new one.
								If Not IsNothing(rs1) Then
									If rs1.State = 1 Then rs1.Close()
									rs1 = Nothing
								End If

							ElseIf P_RTYPE = 2 Then
								rs1 = Nothing
								rs1 = New ADODB.Recordset

								rs1.Open("Select Sum(Transferoutdetail.Quantity) As Qty, Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As Amt, " & "Sum((Transferoutdetail.Quantity * Transferoutdetail.rate) - Transferoutdetail.discount + iif(isnull(Transferoutdetail.tax),0,Transferoutdetail.tax)) As NetAmt From Transferoutdetail INNER JOIN Transferout On Transferoutdetail.Invno = Transferout.Invno Where Val(Transferoutdetail.Pno1) = '" & mpname & "' And Format(Transferout.Invdate,'MMM YY') = '" & engdesc(q) & "'", connAcc, ADODB.CursorTypeEnum.adOpenStatic)

								If rs1.Fields("Qty").Value.ToString <> "" Then
									iqty = rs1.Fields("Qty").Value
								Else
									iqty = 0
								End If

								If rs1.Fields("Amt").Value.ToString <> "" Then
									iamt = rs1.Fields("Amt").Value
								Else
									iamt = 0
								End If

								If rs1.Fields("NetAmt").Value.ToString <> "" Then
									iidis = rs1.Fields("NetAmt").Value
								Else
									iidis = 0
								End If

								If Not IsNothing(rs1) Then
									If rs1.State = 1 Then rs1.Close()
									rs1 = Nothing
								End If

							ElseIf P_RTYPE = 3 Then
								rs1 = Nothing
								rs1 = New ADODB.Recordset

								rs1.Open("Select Sum(Saledetail.Quantity) As Qty, Sum(Saledetail.Quantity * Saledetail.rate) As Amt, " & "Sum((Saledetail.Quantity * Saledetail.rate) - Saledetail.discount + iif(isnull(Saledetail.tax),0,Saledetail.tax)) As NetAmt From Saledetail INNER JOIN Sale On Saledetail.Invno = Sale.Invno Where Val(Saledetail.Pno1) = '" & mpname & "' And Format(Sale.Invdate,'MMM YY') = '" & engdesc(q) & "'", connAcc, ADODB.CursorTypeEnum.adOpenStatic)

								If rs1.Fields("Qty").Value.ToString <> "" Then
									iiqty = rs1.Fields("Qty").Value
								Else
									iiqty = 0
								End If

								If rs1.Fields("Amt").Value.ToString <> "" Then
									iiamt = rs1.Fields("Amt").Value
								Else
									iiamt = 0
								End If

								If rs1.Fields("NetAmt").Value.ToString <> "" Then
									midis = rs1.Fields("NetAmt").Value
								Else
									midis = 0
								End If

								If Not IsNothing(rs1) Then
									If rs1.State = 1 Then rs1.Close()
									rs1 = Nothing
								End If
								' For type 3, the sale figures are kept in iiqty, iiamt and midis,
								' and the transfer figures in miqty, miamt and miidis. They are
								' added together below.
								rs1 = Nothing
								rs1 = New ADODB.Recordset

								rs1.Open("Select Sum(Transferoutdetail.Quantity) As Qty, Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As Amt, " & "Sum((Transferoutdetail.Quantity * Transferoutdetail.rate) - Transferoutdetail.discount + iif(isnull(Transferoutdetail.tax),0,Transferoutdetail.tax)) As NetAmt From Transferoutdetail INNER JOIN Transferout On Transferoutdetail.Invno = Transferout.Invno Where Val(Transferoutdetail.Pno1) = '" & mpname & "' And Format(Transferout.Invdate,'MMM YY') = '" & engdesc(q) & "'", connAcc, ADODB.CursorTypeEnum.adOpenStatic)

								If rs1.Fields("Qty").Value.ToString <> "" Then
									miqty = rs1.Fields("Qty").Value
								Else
									miqty = 0
								End If

								If rs1.Fields("Amt").Value.ToString <> "" Then
									miamt = rs1.Fields("Amt").Value
								Else
									miamt = 0
								End If

								If rs1.Fields("NetAmt").Value.ToString <> "" Then
									miidis = rs1.Fields("NetAmt").Value
								Else
									miidis = 0
								End If

								If Not IsNothing(rs1) Then
									If rs1.State = 1 Then rs1.Close()
									rs1 = Nothing
								End If

								' For example, 4 units sold plus 6 transferred show as 10 in the
								' month's quantity cell, and the amounts and bill amounts are
								' added the same way.
								iqty = Val(iiqty) + Val(miqty)
								iamt = Val(iiamt) + Val(miamt)
								iidis = Val(midis) + Val(miidis)

							End If

							' Each month value goes to three places: the product row total (mqty,
							' mamt, mbillamt), the company arrays and the grand arrays.
							.MSHFlexGrid1.set_TextMatrix(mrow, mcols, Val(iqty))
							mqty = Val(mqty) + Val(iqty)
							engtotqty(q) = Val(engtotqty(q)) + Val(iqty)
							engqty(q) = Val(engqty(q)) + Val(iqty)

							.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(iamt), "########0.00"))
							.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(iidis), "########0.00"))
							mamt = Val(mamt) + Val(iamt)
							mbillamt = Val(mbillamt) + Val(iidis)
							engtotamt(q) = Val(engtotamt(q)) + Val(iamt)
							engamt(q) = Val(engamt(q)) + Val(iamt)
							engtotbillamt(q) = Val(engtotbillamt(q)) + Val(iidis)
							enghtotamt(q) = Val(enghtotamt(q)) + Val(iidis)
							mcols = mcols + 3
						Next q

						' After the month loop, mcols points at the first total column, so the
						' product's row totals land under the TOTAL headers.
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols, mqty)
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(mamt), "########0.00"))
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(mbillamt), "########0.00"))
						mrowcount = mrowcount + 1
						rs.MoveNext()
					End While

					' A company total row is written only for two or more products, because with
					' one product it would repeat that product's row.
					If mrowcount > 1 Then
						mrow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mrow + 1
						.MSHFlexGrid1.row = mrow
						.MSHFlexGrid1.col = 0
						.MSHFlexGrid1.cellfontbold = True
						.MSHFlexGrid1.set_TextMatrix(mrow, 0, "COMPANY TOTAL : ")
						' The total row's own sum is rebuilt from the company arrays instead of
						' reusing the last product's row totals.
						mcols = 1
						mqty = 0
						mamt = 0
						mbillamt = 0

						For q = LBound(engdesc) To UBound(engdesc)

							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = mcols
							.MSHFlexGrid1.cellfontbold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, mcols, engqty(q))
							mqty = Val(mqty) + Val(engqty(q))
							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = mcols + 1
							.MSHFlexGrid1.cellfontbold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(engamt(q)), "########0.00"))

							mamt = Val(mamt) + Val(engamt(q))
							.MSHFlexGrid1.row = mrow
							.MSHFlexGrid1.col = mcols + 2
							.MSHFlexGrid1.cellfontbold = True
							.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(enghtotamt(q)), "########0.00"))
							mbillamt = Val(mbillamt) + Val(enghtotamt(q))
							mcols = mcols + 3
						Next q

						.MSHFlexGrid1.row = mrow
						.MSHFlexGrid1.col = mcols
						.MSHFlexGrid1.cellfontbold = True
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols, mqty)

						.MSHFlexGrid1.row = mrow
						.MSHFlexGrid1.col = mcols + 1
						.MSHFlexGrid1.cellfontbold = True
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(mamt), "########0.00"))

						.MSHFlexGrid1.row = mrow
						.MSHFlexGrid1.col = mcols + 2
						.MSHFlexGrid1.cellfontbold = True
						.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(mbillamt), "########0.00"))
					End If

					' This blank row separates one company's block from the next.
					If mrowcount > 0 Then
						mrow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mrow + 1
					End If

				End If

				' The product list is closed for each company, including companies that had no
				' products.
				If Not IsNothing(rs) Then
					If rs.State = 1 Then rs.Close()
					rs = Nothing
				End If
				rs2.MoveNext()
			Next j

			' A grand total row appears only when at least two companies produced rows. It reads
			' the arrays that were never reset, so it covers every company shown.
			If mcompcount > 1 Then
				mrow = .MSHFlexGrid1.Rows
				.MSHFlexGrid1.Rows = mrow + 1
				.MSHFlexGrid1.row = mrow
				.MSHFlexGrid1.col = 0
				.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				.MSHFlexGrid1.set_TextMatrix(mrow, 0, "GRAND TOTAL : ")
				mcols = 1
				mqty = 0
				mamt = 0
				mbillamt = 0

				For q = LBound(engdesc) To UBound(engdesc)

					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = mcols
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, mcols, engtotqty(q))
					mqty = Val(mqty) + Val(engtotqty(q))

					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = mcols + 1
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(engtotamt(q)), "########0.00"))
					mamt = Val(mamt) + Val(engtotamt(q))

					.MSHFlexGrid1.row = mrow
					.MSHFlexGrid1.col = mcols + 2
					.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(engtotbillamt(q)), "########0.00"))
					mbillamt = Val(mbillamt) + Val(engtotbillamt(q))
					mcols = mcols + 3
				Next q

				.MSHFlexGrid1.row = mrow
				.MSHFlexGrid1.col = mcols
				.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				.MSHFlexGrid1.set_TextMatrix(mrow, mcols, mqty)

				.MSHFlexGrid1.row = mrow
				.MSHFlexGrid1.col = mcols + 1
				.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 1, Format(Val(mamt), "########0.00"))

				.MSHFlexGrid1.row = mrow
				.MSHFlexGrid1.col = mcols + 2
				.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				.MSHFlexGrid1.set_TextMatrix(mrow, mcols + 2, Format(Val(mbillamt), "########0.00"))
			End If

			If Not IsNothing(rs2) Then
				If rs2.State = 1 Then rs2.Close()
				rs2 = Nothing
			End If

			' A trailing blank row is added, and row 0 is fixed as the header. This needs at least
			' two rows, which the grid always has here.
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			.MSHFlexGrid1.FixedRows = 1

		End With
		' The user log receives the window title and at most the first 200 characters of the
		' report caption.
		SK_ModGlobal.pmsCloseProcess(ms)
		SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		connAcc.Close()
		rs = Nothing
		rs1 = Nothing
		rs2 = Nothing
		GC.Collect()
		Exit Sub

CleanUp:
		' Only the company list is open when the user stops between companies.
		If rs2.State = 1 Then rs2.Close()
		' On cancel, the grid keeps the rows filled so far, and no user log entry is written.
		SK_ModGlobal.pmsCloseProcess(ms)
		connAcc.Close()

	End Sub

End Class
