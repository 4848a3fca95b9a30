' Builds a salesman load report into a hierarchical flex grid from an Access database reached
' through ADO, covering sales, transfer-outs or both, limited to invoices linked to the
' company-order serial numbers passed in. The report is written in stages, each adding rows to the
' bottom of the same grid: invoice lines with cash, cheque and balance columns and their totals; a
' collection summary; returns grouped by party; given-versus-sold quantities per product;
' replacement lines; and optionally a product-wise sales detail. Every stage reuses the single
' recordset variable rs, which is closed and released before the next query opens it, and V64
' always holds the index of the row being written. The flag V5 is set by the returns and
' replacement stages so the sales detail stage skips its own header when a product table header is
' already on screen. Cells in columns 0 to 10 are written, so the grid needs at least eleven
' columns before the call for every value to land.
Partial Public Class EvneVex
	''' <summary>
	''' Parameters as the code uses them: constring opens the connection; P_Tgt only ever gains
	''' rows, so anything already in it stays above the report; P_TCSno is pasted verbatim inside
	''' SQL IN (...) lists, so it must be a comma-separated list of serial numbers; p_Dt1 and p_Dt2
	''' are pasted between # marks as Access date literals; P_RTYPE picks 1 for Sale tables, 2 for
	''' Transferout tables or 3 for both; P_PSaledetail above zero adds the final sales detail
	''' section.
	''' </summary>
	Public Function Sk_SalesmanSaleReportCombined_250310(ByVal constring As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_TCSno As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Integer, ByVal con2 As ADODB.Connection, ByVal P_PSaledetail As Object)
		' With On Error Resume Next any failing statement is skipped and the next one runs, so a
		' failed query, a null pasted into a grid cell or a bad conversion leaves the target
		' holding its previous value instead of stopping the report.
		On Error Resume Next
		Dim V104 As Object
		Dim errlog As New clsPmsErrorLog
		' The con2 argument is replaced by a new connection opened from constring; because it is
		' passed ByVal, the caller's variable is not touched and this method closes only the
		' connection it opened here.
		con2 = New ADODB.Connection
		con2.Open(constring)
		Dim V34A, V38, V75, V25, V72, V71, V84, V39, V29, V32, V53, V33, V51A, V33A, V35 As Double
		Dim V68, V69, V15, Sno1, V18, V17, V19, V20, V21, V81, V82, Inv7, Inv8, V83, Sno2, V70, V30 As String
		Dim V4, V1a, V78, V5, V23, V65, V66, V24, V40, V41, V44, V45, V42, V43, V85, V86 As Double
		Dim V47, V49, V50, V48 As String
		Dim V63, V64, V73, V67, V74, V76 As Integer
		Dim V61, V60, Inv1, V51, V62, Inv2 As String
		Dim Inv3, V59, Inv4 As Long
		Dim V92, V93 As Object
		Dim V87, V88, V89, V54 As String
		Dim V80 As Integer
		Dim V77, V77a As String
		Dim V57, V56, V90, V48A, V91, V94, V95, V96, V97, V98, V58, V60a, V60c, V99, V100, V101, V60b As Double
		Dim V102, V103, V55 As String
		Dim V50a As Integer
		Dim Par1() As Object
		Dim Parr1() As Object
		Dim Par2() As Object
		Dim Par3() As Object
		Dim Qty1, V16, Wt1, V22, V2, V3, V6, V46, V7, V8, V9, V10, V11, V12, V13, V36, V37, V34, V28, V31, V26, V27, V1, V14 As Double
		Dim rs As New ADODB.Recordset
		rs = Nothing
		rs = New ADODB.Recordset
		' Cursor type 3 is a static cursor, which is what lets RecordCount return a real count in
		' the later queries; here only the first Parameter record is read, since the recordset is
		' never moved.
		rs.Open("Select * From Parameter", con2, 3, -1)
		If IsDBNull(rs.Fields("SaleReportWord").Value) = False Then
			' Builds a quoted SQL literal that is later joined with "+" in front of the invoice
			' number, so a stored word SB becomes 'SB-' and invoice 12 is listed as SB-12; a null
			' word gives the empty literal '' and the number shows bare.
			Inv7 = ("'" & rs.Fields("SaleReportWord").Value & "-'")
		Else
			Inv7 = "''"
		End If
		If IsDBNull(rs.Fields("ToutReportWord").Value) = False Then
			Inv8 = ("'" & rs.Fields("ToutReportWord").Value & "-'")
		Else
			Inv8 = "''"
		End If
		If IsNothing(rs) = False Then
			If rs.State = 1 Then
				rs.Close()
			End If
			rs = Nothing
		End If


		V68 = ""
		V70 = ""
		V30 = ""
		V69 = ""
		Sno1 = ""
		Sno2 = ""
		V83 = ""
		V82 = ""
		V81 = ""
		V5 = 0
		V65 = 0
		V66 = 0
		V24 = 0
		V23 = 0
		V40 = 0
		V41 = 0
		V42 = 0
		V43 = 0
		V44 = 0
		V45 = 0
		V78 = 0
		V1a = 0
		V4 = 0
		V86 = 0
		V85 = 0
		' These four correlated subqueries sum adjustment amounts of type 15 aimed at the outer
		' invoice, split by the money record's mop: 'C' goes to the CashP column and anything else
		' to ChqP. The sale pair matches totype Distribution and the transfer pair TransferOut; an
		' invoice with no matching adjustments gets null, which the loop shows as 0.00.
		V15 = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop='C'"
		V21 = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop='C'"
		V18 = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop <> 'C'"
		V20 = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop <> 'C'"
		' Correlated count of order links for the outer invoice; AND binds tighter than OR, so a
		' link counts either when its order's fromdate-todate span contains the invoice date or
		' when the order's single date equals it, and both branches also require the same invoice,
		' a serial in P_TCSno and the SALE or TOUT type. The Where clauses below keep invoices
		' with at least one such link.
		V19 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
		V17 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
		' For a P_RTYPE other than 1, 2 or 3 no recordset is opened, the RecordCount read below
		' fails and is skipped, V63 keeps its 0 and the whole report body is bypassed.
		If P_RTYPE = 1 Then
			rs = Nothing
			rs = New ADODB.Recordset
			' Sorting by date, then Len(invno), then invno puts invoice 9 before 10 within a day
			' even though the numbers are text. Invno carries the prefix for display while Invno1
			' keeps the raw number used for ranges.
			rs.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & Inv7 & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,Saledetail.freeQuantity+saledetail.repqty As Free, sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight As Weight,Sale.Paid As Paid,(" & V15 & ") As CashP,(" & V18 & ") As ChqP,sale.invno As Invno1  FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno", con2, 3, -1)
		ElseIf P_RTYPE = 2 Then
			rs = Nothing
			rs = New ADODB.Recordset
			rs.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & Inv8 & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,Transferoutdetail.FreeQuantity+Transferoutdetail.repqty As Free, Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight As Weight,Transferout.Paid As Paid,(" & V21 & ") As CashP,(" & V20 & ") As ChqP,Transferout.invno As Invno1  FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno", con2, 3, -1)
		ElseIf P_RTYPE = 3 Then
			V47 = "SELECT '1' As Type4,party.pname As Salesman, district.districtname As HQR, " & Inv7 & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,Saledetail.freeQuantity+saledetail.repqty As Free, sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight As Weight,Sale.Paid As Paid,Len(Sale.Invno) As Linv,(" & V15 & ") As CashP,(" & V18 & ") As ChqP,sale.invno As Invno1  FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0)"
			V48 = "SELECT '2' As Type4,party.pname As Salesman, district.districtname As HQR, " & Inv8 & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,Transferoutdetail.freeQuantity+transferoutdetail.repqty As Free, Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight As Weight,Transferout.Paid As Paid,Len(Transferout.Invno) As Linv,(" & V21 & ") As CashP,(" & V20 & ") As ChqP,Transferout.invno As Invno1  FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0)"
			rs = Nothing
			rs = New ADODB.Recordset
			' The constant Type4 and the aliased Linv let the UNION be sorted by output column
			' names; UNION also drops rows identical in every column, though sale and transfer
			' rows never merge because their Type4 differs.
			rs.Open(V47 & " UNION " & V48 & " Order By Invdate,Linv,Invno", con2, 3, -1)
		End If
		V63 = 0
		' Zero rows skips every later section, so collections, returns and product tables appear
		' only when at least one linked invoice exists.
		V63 = rs.RecordCount
		If V63 > 0 Then
			' Each grid write follows the same pattern: read Rows, raise it by one and fill index
			' V64, which is the new last row. The route name comes from the first record's
			' district; the delivery man and vehicle lines are labels only, followed by one blank
			' row.
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "ROUTE NAME : "
			P_Tgt.TextMatrix(V64, 2) = rs.Fields("HQR").Value
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "DELIVERY MAN : "
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "VEHICLE NO : "
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1

			' The recordset has one row per invoice line, grouped by invoice through the sort. V81
			' holds the previous row's Invno and is updated only after the comparison, so the
			' invoice header row is written once, on the first line, and V64 then stays on that
			' header while the remaining lines add item count and weight to it.
			While rs.EOF = False
				V82 = rs.Fields("Invno").Value
				' Captures the first raw invoice number once; together with V30, the last one
				' read, it forms the "BILLS USED" range printed before the given-versus-sold
				' table.
				If IsDBNull(V70) = False And V70 = "" Then
					V70 = rs.Fields("invno1").Value
				End If
				If IsDBNull(V82) = False And IsDBNull(V81) = False Then
					If V82 <> V81 Then
						V64 = P_Tgt.Rows
						P_Tgt.Rows = V64 + 1
						P_Tgt.TextMatrix(V64, 0) = rs.Fields("Invno").Value
						If IsDBNull(rs.Fields("Invdate").Value) = False And IsDate(rs.Fields("Invdate").Value) = True Then
							P_Tgt.TextMatrix(V64, 1) = Format(rs.Fields("Invdate").Value, "dd/MM/yy")
						End If
						P_Tgt.TextMatrix(V64, 2) = rs.Fields("Party").Value
						P_Tgt.TextMatrix(V64, 3) = rs.Fields("Add1").Value
						If IsDBNull(rs.Fields("City").Value) = False Then
							P_Tgt.TextMatrix(V64, 4) = rs.Fields("City").Value
						End If
						' Header columns: 0 invoice, 1 date as dd/MM/yy, 2 party, 3 first address
						' line, 4 city, 5 gross, 6 cash adjusted, 7 cheque adjusted, 8 balance;
						' columns 9 and 10 are filled by the line pass below.
						P_Tgt.TextMatrix(V64, 5) = Format(rs.Fields("Gross").Value, "########0.00")
						If IsDBNull(rs.Fields("CashP").Value) = False Then
							P_Tgt.TextMatrix(V64, 6) = Format(rs.Fields("CashP").Value, "########0.00")
						Else
							P_Tgt.TextMatrix(V64, 6) = "0.00"
						End If
						If IsDBNull(rs.Fields("ChqP").Value) = False Then
							P_Tgt.TextMatrix(V64, 7) = Format(rs.Fields("ChqP").Value, "########0.00")
						Else
							P_Tgt.TextMatrix(V64, 7) = "0.00"
						End If
						' Invoice-level money fields are read into locals with null treated as
						' zero so the sums below never meet a null.
						If IsDBNull(rs.Fields("total").Value) = False Then
							V1 = rs.Fields("total").Value
						Else
							V1 = 0
						End If

						If IsDBNull(rs.Fields("Prodtax").Value) = False Then
							V9 = rs.Fields("Prodtax").Value
						Else
							V9 = 0
						End If
						If IsDBNull(rs.Fields("Freight").Value) = False Then
							V10 = rs.Fields("Freight").Value
						Else
							V10 = 0
						End If
						If IsDBNull(rs.Fields("OtherAdj").Value) = False Then
							V27 = rs.Fields("OtherAdj").Value
						Else
							V27 = 0
						End If
						If IsDBNull(rs.Fields("CashDis").Value) = False Then
							V26 = rs.Fields("CashDis").Value
						Else
							V26 = 0
						End If
						If IsDBNull(rs.Fields("Rnd").Value) = False Then
							V11 = rs.Fields("Rnd").Value
						Else
							V11 = 0
						End If
						If IsDBNull(rs.Fields("Gross").Value) = False Then
							V8 = rs.Fields("Gross").Value
						Else
							V8 = 0
						End If
						If IsDBNull(rs.Fields("Paid").Value) = False Then
							V12 = rs.Fields("Paid").Value
						Else
							V12 = 0
						End If
						If IsDBNull(rs.Fields("CashP").Value) = False Then
							V13 = rs.Fields("CashP").Value
						Else
							V13 = 0
						End If
						If IsDBNull(rs.Fields("ChqP").Value) = False Then
							V31 = rs.Fields("ChqP").Value
						Else
							V31 = 0
						End If
						' Balance is gross minus paid: gross 1180 with 1000 paid shows 180.00 in
						' column 8, adds to the balance total and counts the bill as outstanding.
						V14 = Val(V8) - Val(V12)
						P_Tgt.TextMatrix(V64, 8) = Format(Val(V14), "########0.00")
						' These totals run only on an invoice's first line; the header fields
						' repeat on every line of the recordset, so adding them per line would
						' multiply each invoice by its number of lines.
						V40 = Val(V40) + Val(V1)
						V41 = Val(V41) + Val(V26)
						V42 = Val(V42) + Val(V9)
						V43 = Val(V43) + Val(V10)
						V28 = Val(V28) + Val(V27)
						V44 = Val(V44) + Val(V11)
						V45 = Val(V45) + Val(V8)
						V36 = Val(V36) + Val(V13)
						V37 = Val(V37) + Val(V31)
						V34 = Val(V34) + Val(V14)
						V4 = Val(V4) + (Val(V8) - Val(V12))
						' Clearing the product trackers makes the first product of each new
						' invoice count as a change at the item-count step.
						V49 = ""
						V50 = ""
						' Bill counts shown later in the NO OF BILLS row: bills with any cash
						' adjustment, with any cheque adjustment and with a positive balance.
						If Val(V13) > 0 Then
							V73 = Val(V73) + 1
						End If
						If Val(V31) > 0 Then
							V76 = Val(V76) + 1
						End If
						If Val(V14) > 0 Then
							V74 = Val(V74) + 1
						End If
						' Appending "1" and reversing lets Val read the trailing digit run, with
						' the extra 1 keeping trailing zeros: "ABCDE12" becomes "ABCDE121",
						' reversed "121EDCBA", Val 121 (length 3), so Inv3 is "ABC" and Inv2,
						' reversed back and cut to two characters, is "12" with any leading zeros
						' kept.
						Inv1 = rs.Fields("Invno1").Value & "1"
						Inv2 = StrReverse(Inv1)
						Inv2 = Val(Inv2)
						Inv4 = Len(Inv2)
						Inv3 = Left(Inv1, Inv4)
						Inv2 = StrReverse(Inv2)
						Inv2 = Left(Inv2, Inv4 - 1)
						' Builds comma-separated runs of consecutive invoice numbers in V83: V60
						' is the run's first number, V62 the next expected number and V61 the
						' run's text. A row with the same leading text whose number equals V62
						' extends the run to "first To current"; a gap or a new leading text
						' flushes V61 into V83 and starts a new run.
						If Inv3 <> V59 Then
							If V67 > 0 Then
								If V83 = "" Then
									V83 = V61
								Else
									V83 = V83 & "," & V61
								End If
							End If
							V61 = rs.Fields("Invno1").Value
							V62 = Inv2 + 1
							V60 = rs.Fields("Invno1").Value
							V67 = V67 + 1
						Else
							If Val(Inv2) = Val(V62) Then
								V61 = V60 & " To " & rs.Fields("Invno1").Value
								V62 = Inv2 + 1
							Else
								If V83 = "" Then
									V83 = V61
								Else
									V83 = V83 & "," & V61
								End If
								V61 = rs.Fields("Invno1").Value
								V62 = Inv2 + 1
								V60 = rs.Fields("Invno1").Value
							End If
						End If
						V59 = Inv3
						V65 = V65 + 1
					End If
				End If
				' Stored after the header check so the next line of the same invoice is recognised
				' and does not add another header row.
				V81 = rs.Fields("Invno").Value
				If IsDBNull(rs.Fields("Product").Value) = False Then
					V49 = rs.Fields("Product").Value
				Else
					V49 = ""
				End If
				If IsDBNull(rs.Fields("Qty").Value) = False Then
					Qty1 = rs.Fields("Qty").Value
				Else
					Qty1 = 0
				End If
				If IsDBNull(rs.Fields("free").Value) = False Then
					V7 = rs.Fields("free").Value
				Else
					V7 = 0
				End If
				If IsDBNull(rs.Fields("Weight").Value) = False Then
					Wt1 = rs.Fields("Weight").Value
				Else
					Wt1 = 0
				End If
				' Column 9 counts changes of product name between consecutive lines of the
				' invoice, starting from one for the first line.
				If V49 <> V50 Then
					P_Tgt.TextMatrix(V64, 9) = Val(P_Tgt.TextMatrix(V64, 9)) + 1
				End If
				' Line weight is (quantity + free) × product weight; 10 plus 2 free at 0.5 adds
				' 6.00. Column 10 serves as the running total, being read back with Val, increased
				' and reformatted on every line.
				V46 = (Val(Qty1) + Val(V7)) * Val(Wt1)
				P_Tgt.TextMatrix(V64, 10) = Val(P_Tgt.TextMatrix(V64, 10)) + Val(V46)
				P_Tgt.TextMatrix(V64, 10) = Format(Val(P_Tgt.TextMatrix(V64, 10)), "########0.00")
				If IsDBNull(rs.Fields("Product").Value) = False Then
					V50 = rs.Fields("Product").Value
				Else
					V50 = ""
				End If
				If IsDBNull(rs.Fields("Scheme").Value) = False Then
					V51 = rs.Fields("Scheme").Value
				Else
					V51 = ""
				End If
				If IsDBNull(rs.Fields("Dis").Value) = False Then
					V3 = rs.Fields("Dis").Value
				Else
					V3 = 0
				End If
				If IsDBNull(rs.Fields("Amount").Value) = False Then
					V2 = rs.Fields("Amount").Value
				Else
					V2 = 0
				End If
				V6 = 0
				V16 = 0
				' The Scheme text is read as "first+second" percentages applied in turn: "10+5" on
				' an amount of 1000 gives DISC1 100.00, then 5% of the remaining 900 gives DISC2
				' 45.00. Format rounds each to two decimals before it is added to the DISC1 and
				' DISC2 totals.
				If Not IsDBNull(V51) = True Then
					If LTrim(RTrim(V51)) <> "" Then
						Par3 = Split(V51, "+")
						If Val(Par3(0)) > 0 Then
							V6 = Val(V2) * Val(Par3(0)) / 100
							V6 = Format(Val(V6), "########0.00")
						End If
						If UBound(Par3) >= 1 Then
							If Val(Par3(1)) > 0 Then
								V22 = Val(V2) - Val(V6)
								V16 = Val(V22) * Val(Par3(1)) / 100
								V16 = Format(Val(V16), "########0.00")
							End If
						End If
					Else
						' A blank scheme uses the line's own discount field as DISC1 and adds
						' nothing to DISC2.
						V6 = V3
					End If
				End If
				V24 = Val(V24) + Val(V6)
				V23 = Val(V23) + Val(V16)
				If IsDBNull(rs.Fields("invno1").Value) = False Then
					V30 = rs.Fields("invno1").Value
				End If
				rs.MoveNext()
			End While
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			' Flushes the run still open after the last invoice so it joins the comma-separated
			' list.
			If V67 > 0 Then
				If V83 = "" Then
					V83 = V61
				Else
					V83 = V83 & "," & V61
				End If
			End If
			' One blank row separates the invoices from the totals. CellFontBold applies to the
			' current cell, so Row and Col are set before each bold value.
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.Row = V64
			P_Tgt.Col = 0
			P_Tgt.CellFontBold = True
			P_Tgt.TextMatrix(V64, 0) = "TOTAL : "
			P_Tgt.Row = V64
			P_Tgt.Col = 5
			P_Tgt.CellFontBold = True
			P_Tgt.TextMatrix(V64, 5) = Format(Val(V45), "########0.00")
			P_Tgt.Row = V64
			P_Tgt.Col = 6
			P_Tgt.CellFontBold = True
			P_Tgt.TextMatrix(V64, 6) = Format(Val(V36), "########0.00")
			P_Tgt.Row = V64
			P_Tgt.Col = 7
			P_Tgt.CellFontBold = True
			P_Tgt.TextMatrix(V64, 7) = Format(Val(V37), "########0.00")
			P_Tgt.Row = V64
			P_Tgt.Col = 8
			P_Tgt.CellFontBold = True
			P_Tgt.TextMatrix(V64, 8) = Format(Val(V34), "########0.00")
			' The bill counts sit under the amount columns they relate to: all bills under gross,
			' cash-paid bills under cash, cheque-paid bills under cheque, and outstanding bills
			' under balance.
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "NO OF BILLS"
			P_Tgt.TextMatrix(V64, 5) = Val(V65)
			P_Tgt.TextMatrix(V64, 6) = Val(V73)
			P_Tgt.TextMatrix(V64, 7) = Val(V76)
			P_Tgt.TextMatrix(V64, 8) = Val(V74)
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			' Each summary row prints one accumulator from the invoice pass in column 2, formatted
			' to two decimals; GROSS repeats the total already shown in the TOTAL row's column 5.
			P_Tgt.TextMatrix(V64, 0) = "TOTAL AMT"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V40), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "DISC1"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V24), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "DISC2"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V23), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "CASH DISC"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V41), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "TAX"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V42), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "SALES RETURN"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V43), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "OTHER ADJUSTMENT"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V28), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "ROUNDEDOFF"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V44), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "GROSS"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V45), "########0.00")
			' Header for the two collection rows below: column 2 holds TODAYS, column 4 PREVIOUS
			' and column 5 TOTAL.
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 2) = "TODAYS"
			P_Tgt.TextMatrix(V64, 4) = "PREVIOUS"
			P_Tgt.TextMatrix(V64, 5) = "TOTAL"
			P_Tgt.FillStyle = V93
			P_Tgt.Row = V64
			P_Tgt.Col = 0
			P_Tgt.RowSel = V64
			P_Tgt.ColSel = P_Tgt.Cols - 1
			P_Tgt.FillStyle = V92

			V33A = 0
			V35 = 0
			V34A = 0
			V51A = 0
			V38 = 0
			V39 = 0
			If V54 <> "" Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where Party_1.Pname In (" & V54 & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, 3, -1)
			Else
				rs = Nothing
				rs = New ADODB.Recordset

				' Collections are taken by BillAdjustment date between p_Dt1 and p_Dt2, not by the
				' order filter, so they can include payments for bills outside the invoice list
				' above.
				rs.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode Where BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, 3, -1)
			End If
			' The accumulators are reset before reuse; V40 and V3 held invoice-pass values that
			' have already been printed.
			V63 = 0
			V63 = rs.RecordCount
			V3 = 0
			V33 = 0
			V35 = 0
			V38 = 0
			V32 = 0
			V34A = 0
			V39 = 0
			V40 = 0
			V33A = 0
			V51A = 0
			V53 = 0
			If V63 > 0 Then
				While rs.EOF = False
					If IsDBNull(rs.Fields("Total").Value) = False Then
						V1 = rs.Fields("Total").Value
					Else
						V1 = 0
					End If
					If IsDBNull(rs.Fields("Gross").Value) = False Then
						V8 = rs.Fields("Gross").Value
					Else
						V8 = 0
					End If
					If IsDBNull(rs.Fields("ChqAmt").Value) = False Then
						V29 = rs.Fields("ChqAmt").Value
					Else
						V29 = 0
					End If
					If IsDBNull(rs.Fields("Dis").Value) = False Then
						V3 = rs.Fields("Dis").Value
					Else
						V3 = 0
					End If
					If IsDBNull(rs.Fields("Mop").Value) = False Then
						V87 = rs.Fields("Mop").Value
					Else
						V87 = ""
					End If
					If IsDBNull(rs.Fields("Adjdetail").Value) = False Then
						V89 = rs.Fields("Adjdetail").Value
					Else
						V89 = ""
					End If
					If IsDBNull(rs.Fields("TMop").Value) = False Then
						V88 = rs.Fields("TMop").Value
					Else
						V88 = ""
					End If
					' With no multi-mode text, the Total less Discount is split in one piece: a
					' positive ChqAmt makes it cash = 1000 − 600 − 20 = 380 and cheque 600;
					' otherwise Mop "C" puts the whole 980 in cash and any other Mop puts it in
					' cheque.
					If LTrim(RTrim(V88)) = "" Then
						If Val(V29) > 0 Then
							V84 = Val(V1) - Val(V29) - Val(V3)
							V25 = Val(V29)
							V75 = Val(V75) + 1
						Else
							If V87 = "C" Then
								V84 = Val(V1) - Val(V3)
								V25 = 0
							Else
								V84 = 0
								V25 = Val(V1) - Val(V3)
								V75 = Val(V75) + 1
							End If
						End If
						V80 = V80 + 1
					Else
						V84 = 0
						V25 = 0
						' Multi-mode entries pair the comma lists by position: TMOP "CASH,CHQ"
						' with Adjdetail "500/1,300/2" adds 500 to cash and 300 to cheque, using
						' the text before "/" as the amount. The mode test ignores case, any word
						' other than CASH counts as cheque, and no discount is subtracted in this
						' branch.
						Par1 = Split(V89, ",")
						Par2 = Split(V88, ",")
						For V104 = LBound(Par2) To UBound(Par2) Step 1
							Parr1 = Split(Par1(V104), "/")
							V2 = Parr1(0)
							If UCase(Par2(V104)) = "CASH" Then
								V84 = Val(V84) + Val(V2)
							Else
								V25 = Val(V25) + Val(V2)
								V75 = Val(V75) + 1
							End If
							V80 = V80 + 1
						Next
					End If
					' Type 1 adjustments fill the TODAYS column and every other type fills
					' PREVIOUS, while the grand totals take both.
					If rs.Fields("Type").Value = 1 Then
						V33 = Val(V33) + Val(V1)
						V35 = Val(V35) + Val(V84)
						V38 = Val(V38) + Val(V25)
					Else
						V32 = Val(V32) + Val(V1)
						V34A = Val(V34A) + Val(V84)
						V39 = Val(V39) + Val(V25)
					End If
					V40 = Val(V40) + Val(V1)
					V33A = Val(V33A) + Val(V84)
					V51A = Val(V51A) + Val(V25)
					V53 = Val(V53) + Val(V3)
					rs.MoveNext()
				End While
			End If
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			V71 = 0
			V72 = 0
			rs = Nothing
			rs = New ADODB.Recordset
			' Gross and count of invoice type 1 sales in the date range, again without the order
			' filter; only positive results are kept, so an empty range leaves both at zero.
			rs.Open("SELECT Sum(Sale.Gross) As Gross,Count(Sale.Invno) As Nobills FROM Sale LEFT JOIN party ON Sale.Salespersonno = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Invoicetype = (1)", con2, 3, -1)
			If IsDBNull(rs.Fields("Gross").Value) = False Then
				If rs.Fields("Gross").Value > 0 Then
					V71 = rs.Fields("Gross").Value
				Else
					V71 = 0
				End If
			End If
			If IsDBNull(rs.Fields("Nobills").Value) = False Then
				If rs.Fields("Nobills").Value > 0 Then
					V72 = rs.Fields("Nobills").Value
				Else
					V72 = 0
				End If
			End If

			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			' That gross is added to today's cash and to the total cash, so it appears in
			' COLLECTION CASH under both TODAYS and TOTAL but not under PREVIOUS.
			V80 = Val(V80) + Val(V72)
			V40 = Val(V40) + Val(V71)
			V33A = Val(V33A) + Val(V71)
			V33 = Val(V33) + Val(V71)
			V35 = Val(V35) + Val(V71)
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			' The cash row shows today, previous and total from their own sums, so column 5 equals
			' column 2 plus column 4 only when every adjustment landed in one of the two type
			' buckets.
			P_Tgt.TextMatrix(V64, 0) = "COLLECTION CASH"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V35), "########0.00")
			P_Tgt.TextMatrix(V64, 4) = Format(Val(V34A), "########0.00")
			P_Tgt.TextMatrix(V64, 5) = Format(Val(V33A), "########0.00")
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
			P_Tgt.TextMatrix(V64, 0) = "COLLECTION CH/DD"
			P_Tgt.TextMatrix(V64, 2) = Format(Val(V38), "########0.00")
			P_Tgt.TextMatrix(V64, 4) = Format(Val(V39), "########0.00")
			P_Tgt.TextMatrix(V64, 5) = Format(Val(V51A), "########0.00")

			V19 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
			V17 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
			If P_RTYPE = 1 Then
				rs = Nothing
				rs = New ADODB.Recordset
				' Returns are credit lines whose creditno equals a filtered invoice number; the
				' inner join to party drops invoices without a matching salesperson. Lines are
				' summed per party, product, MRP, weight, case size and CMRPRpl flag, and NetAmt
				' is amount plus tax minus discount.
				rs.Open("SELECT party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl Order By party_1.pname, product.pname", con2, 3, -1)
			ElseIf P_RTYPE = 2 Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open("SELECT party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl Order By party_1.pname, product.pname", con2, 3, -1)
			ElseIf P_RTYPE = 3 Then
				V47 = "SELECT '1' As Type4,party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl"
				V48 = "SELECT '2' As Type4,party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl"
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(V47 & " UNION " & V48 & " Order By Party,Product", con2, 3, -1)
			End If
			V63 = 0
			V63 = rs.RecordCount
			If V63 > 0 Then
				' V5 records that a product table header has been printed, which the sales detail
				' section checks before printing its own.
				V5 = 5
				V65 = 0
				V66 = 0
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NAME"
				P_Tgt.TextMatrix(V64, 1) = "MRP"
				P_Tgt.TextMatrix(V64, 2) = "QTY"
				P_Tgt.TextMatrix(V64, 3) = "FREE"
				P_Tgt.TextMatrix(V64, 4) = "RPL"
				P_Tgt.TextMatrix(V64, 5) = "TOTAL QTY"
				P_Tgt.TextMatrix(V64, 6) = "CASES"
				P_Tgt.TextMatrix(V64, 7) = "WEIGHT"
				P_Tgt.TextMatrix(V64, 8) = "NET AMT"
				P_Tgt.FillStyle = V93
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.RowSel = V64
				P_Tgt.ColSel = P_Tgt.Cols - 1
				P_Tgt.FillStyle = V92
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "SALES RETURN"
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.CellFontBold = True
				While rs.EOF = False
					' Rows arrive sorted by party; on a change a bold party heading row is added,
					' preceded by a count row and a blank row when the previous party had more
					' than one line.
					V77a = rs.Fields("Party").Value
					If V77a <> V77 Then
						If V65 > 1 Then
							V64 = P_Tgt.Rows
							P_Tgt.Rows = V64 + 1
							P_Tgt.TextMatrix(V64, 0) = "NO OF BILLS"
							P_Tgt.TextMatrix(V64, 1) = Val(V65)
						End If
						If V65 > 1 Then
							V64 = P_Tgt.Rows
							P_Tgt.Rows = V64 + 1
						End If
						V64 = P_Tgt.Rows
						P_Tgt.Rows = V64 + 1
						P_Tgt.TextMatrix(V64, 0) = rs.Fields("Party").Value
						P_Tgt.Row = V64
						P_Tgt.Col = 0
						P_Tgt.CellFontBold = True
						V65 = 0
					End If
					V77 = rs.Fields("Party").Value
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					If IsDBNull(rs.Fields("Ncases").Value) = False Then
						V56 = rs.Fields("NCases").Value
					Else
						V56 = 0
					End If
					If IsDBNull(rs.Fields("Weight").Value) = False Then
						Wt1 = rs.Fields("Weight").Value
					Else
						Wt1 = 0
					End If
					P_Tgt.TextMatrix(V64, 0) = rs.Fields("Product").Value
					P_Tgt.TextMatrix(V64, 1) = Format(rs.Fields("Mrp").Value, "########0.00")
					' Format gives at least one and at most four decimals, then Val drops the
					' trailing zero, so 12 shows as 12 and 3.25 stays 3.25.
					P_Tgt.TextMatrix(V64, 2) = Format(rs.Fields("Qty").Value, "########0.0###")
					P_Tgt.TextMatrix(V64, 2) = Val(P_Tgt.TextMatrix(V64, 2))
					P_Tgt.TextMatrix(V64, 3) = Format(rs.Fields("Free").Value, "########0.0###")
					P_Tgt.TextMatrix(V64, 3) = Val(P_Tgt.TextMatrix(V64, 3))
					' Returns carry no replacement quantity, so RPL is set to 0 and TOTAL QTY is
					' quantity plus free.
					P_Tgt.TextMatrix(V64, 4) = 0
					P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 2)) + Val(P_Tgt.TextMatrix(V64, 3)) + Val(P_Tgt.TextMatrix(V64, 4))
					P_Tgt.TextMatrix(V64, 5) = Format(Val(P_Tgt.TextMatrix(V64, 5)), "########0.0###")
					P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 5))
					' Cases are whole cases and loose units of the total quantity: 26 units with
					' 12 per case gives 2 cases and 2 over, shown as "2-2"; 24 shows "2"; a zero
					' case size or quantity shows 0.
					If Val(V56) > 0 And Val(P_Tgt.TextMatrix(V64, 5)) > 0 Then
						V60a = Val(P_Tgt.TextMatrix(V64, 5)) / Val(V56)
						V60a = Fix(Val(V60a))
						V60b = Val(P_Tgt.TextMatrix(V64, 5)) Mod Val(V56)
						V60b = Fix(Val(V60b))
						If Val(V60b) > 0 Then
							P_Tgt.TextMatrix(V64, 6) = Val(V60a) & "-" & Val(V60b)
						Else
							P_Tgt.TextMatrix(V64, 6) = Val(V60a)
						End If
					Else
						P_Tgt.TextMatrix(V64, 6) = 0
					End If
					' Weight is total quantity times product weight, rounded to two decimals and
					' shown without trailing zeros.
					P_Tgt.TextMatrix(V64, 7) = Val(P_Tgt.TextMatrix(V64, 5)) * Val(Wt1)
					P_Tgt.TextMatrix(V64, 7) = Format(Val(P_Tgt.TextMatrix(V64, 7)), "########0.00")
					P_Tgt.TextMatrix(V64, 7) = Val(P_Tgt.TextMatrix(V64, 7))
					' When the invoice's CMRPRpl flag is "1" the value is MRP × quantity from the
					' displayed cells, free excluded, so MRP 45.00 and quantity 4 give 180.00; a
					' null or other flag uses the summed NetAmt. V57 totals whichever was chosen.
					If rs.Fields("CMRPRPL").Value & "" = "1" Then
						V60c = Val(P_Tgt.TextMatrix(V64, 1)) * Val(P_Tgt.TextMatrix(V64, 2))
					Else
						V60c = rs.Fields("NetAmt").Value
					End If
					P_Tgt.TextMatrix(V64, 8) = Format(Val(V60c), "########0.00")
					V57 = Val(V57) + Val(V60c)
					V65 = V65 + 1
					V66 = V66 + 1
					rs.MoveNext()
				End While
				If IsNothing(rs) = False Then
					If rs.State = 1 Then
						rs.Close()
					End If
					rs = Nothing
				End If
				If V66 > 1 Then
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					P_Tgt.TextMatrix(V64, 0) = "NO OF ITEMS : "
					P_Tgt.TextMatrix(V64, 1) = Val(V66)
					P_Tgt.Row = V64
					P_Tgt.Col = 0
					P_Tgt.CellFontBold = True
				End If
				V90 = 0
				V58 = 0
				V98 = 0
				V97 = 0
				V95 = 0
				V96 = 0
				V94 = 0
				V48A = 0
				V91 = 0
				If P_RTYPE = 1 Then
					rs = Nothing
					rs = New ADODB.Recordset
					' These status totals select by invoice date between p_Dt1 and p_Dt2 rather
					' than by the order filter, so the S:, B: and E: figures can differ from the
					' NET AMT total of the lines listed above.
					rs.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By salesreturndetail.status,Sale.CMRPRpl", con2, 3, -1)
					V63 = 0
					V63 = rs.RecordCount
					If V63 > 0 Then
						While rs.EOF = False
							If IsDBNull(rs.Fields("Amt1").Value) = False Then
								V22 = rs.Fields("Amt1").Value
							Else
								V22 = 0
							End If
							If IsDBNull(rs.Fields("Amt2").Value) = False Then
								V101 = rs.Fields("Amt2").Value
							Else
								V101 = 0
							End If
							' Same choice as for each line: a flag of 1 takes the MRP × quantity
							' sum and anything else the net amount sum.
							If Val(rs.Fields("CMRP").Value & "") = 1 Then
								V2 = Val(V101)
							Else
								V2 = Val(V22)
							End If
							' Status F adds to the S: total, B to B: and E to E:; any other status
							' is not counted.
							If rs.Fields("Status").Value = "F" Then
								V90 = Val(V90) + Val(V2)
							Else
								If rs.Fields("Status").Value = "B" Then
									V97 = Val(V97) + Val(V2)
								Else
									If rs.Fields("Status").Value = "E" Then
										V94 = Val(V94) + Val(V2)
									End If
								End If
							End If
							rs.MoveNext()
						End While
					End If
				ElseIf P_RTYPE = 2 Then
					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By toutreturndetail.status,Transferout.CMRPRpl", con2, 3, -1)
					V63 = 0
					V63 = rs.RecordCount
					If V63 > 0 Then
						While rs.EOF = False
							If IsDBNull(rs.Fields("Amt1").Value) = False Then
								V22 = rs.Fields("Amt1").Value
							Else
								V22 = 0
							End If
							If IsDBNull(rs.Fields("Amt2").Value) = False Then
								V101 = rs.Fields("Amt2").Value
							Else
								V101 = 0
							End If
							If Val(rs.Fields("CMRP").Value & "") = 1 Then
								V2 = Val(V101)
							Else
								V2 = Val(V22)
							End If
							If rs.Fields("Status").Value = "F" Then
								V90 = Val(V90) + Val(V2)
							Else
								If rs.Fields("Status").Value = "B" Then
									V97 = Val(V97) + Val(V2)
								Else
									If rs.Fields("Status").Value = "E" Then
										V94 = Val(V94) + Val(V2)
									End If
								End If
							End If
							rs.MoveNext()
						End While
					End If
				ElseIf P_RTYPE = 3 Then
					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By salesreturndetail.status,Sale.CMRPRpl", con2, 3, -1)
					V63 = 0
					V63 = rs.RecordCount
					If V63 > 0 Then
						While rs.EOF = False
							If IsDBNull(rs.Fields("Amt1").Value) = False Then
								V22 = rs.Fields("Amt1").Value
							Else
								V22 = 0
							End If
							If IsDBNull(rs.Fields("Amt2").Value) = False Then
								V101 = rs.Fields("Amt2").Value
							Else
								V101 = 0
							End If
							If Val(rs.Fields("CMRP").Value & "") = 1 Then
								V2 = Val(V101)
							Else
								V2 = Val(V22)
							End If
							If rs.Fields("Status").Value = "F" Then
								V58 = Val(V58) + Val(V2)
							Else
								If rs.Fields("Status").Value = "B" Then
									V95 = Val(V95) + Val(V2)
								Else
									If rs.Fields("Status").Value = "E" Then
										V48A = Val(V48A) + Val(V2)
									End If
								End If
							End If
							rs.MoveNext()
						End While
					End If
					If IsNothing(rs) = False Then
						If rs.State = 1 Then
							rs.Close()
						End If
						rs = Nothing
					End If
					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By toutreturndetail.status,Transferout.CMRPRpl", con2, 3, -1)
					V63 = 0
					V63 = rs.RecordCount
					If V63 > 0 Then
						While rs.EOF = False
							If IsDBNull(rs.Fields("Amt1").Value) = False Then
								V22 = rs.Fields("Amt1").Value
							Else
								V22 = 0
							End If
							If IsDBNull(rs.Fields("Amt2").Value) = False Then
								V101 = rs.Fields("Amt2").Value
							Else
								V101 = 0
							End If
							If Val(rs.Fields("CMRP").Value & "") = 1 Then
								V2 = Val(V101)
							Else
								V2 = Val(V22)
							End If
							If rs.Fields("Status").Value = "F" Then
								V98 = Val(V98) + Val(V2)
							Else
								If rs.Fields("Status").Value = "B" Then
									V96 = Val(V96) + Val(V2)
								Else
									If rs.Fields("Status").Value = "E" Then
										V91 = Val(V91) + Val(V2)
									End If
								End If
							End If
							rs.MoveNext()
						End While
					End If
					' For both sources, sale and transfer sums are kept apart per status and then
					' added, giving the same three totals as the single-source branches.
					V90 = Val(V58) + Val(V98)
					V97 = Val(V95) + Val(V96)
					V94 = Val(V48A) + Val(V91)
				End If
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.CellFontBold = True
				P_Tgt.TextMatrix(V64, 0) = "TOTAL : "
				P_Tgt.Row = V64
				P_Tgt.Col = 4
				P_Tgt.CellFontBold = True
				' The bold total row shows the three status totals under columns 4 to 6 and the
				' summed net amount under NET AMT.
				P_Tgt.TextMatrix(V64, 4) = "S:" & Format(Val(V90), "########0.00")
				P_Tgt.Row = V64
				P_Tgt.Col = 5
				P_Tgt.CellFontBold = True
				P_Tgt.TextMatrix(V64, 5) = "B:" & Format(Val(V97), "########0.00")
				P_Tgt.Row = V64
				P_Tgt.Col = 6
				P_Tgt.CellFontBold = True
				P_Tgt.TextMatrix(V64, 6) = "E:" & Format(Val(V94), "########0.00")
				P_Tgt.Row = V64
				P_Tgt.Col = 8
				P_Tgt.CellFontBold = True
				P_Tgt.TextMatrix(V64, 8) = Format(Val(V57), "########0.00")
			End If
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			rs = Nothing
			rs = New ADODB.Recordset
			' Records the first and last serial numbers returned for the selected orders; with no
			' ORDER BY, these are the first and last rows as the database returns them.
			rs.Open("SELECT Distinct companyorder.Sno As Sno  FROM companyorder INNER JOIN party ON Companyorder.salespersonno = party.pcode Where CompanyOrder.Sno In (" & P_TCSno & ")", con2, 2, -1)
			While rs.EOF = False
				If Sno1 = "" Then
					Sno1 = rs.Fields("Sno").Value
				End If
				Sno2 = rs.Fields("Sno").Value
				rs.MoveNext()
			End While
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			V19 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
			V17 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
			' Given quantity (quantity plus free) comes from the selected orders, and sold
			' quantity (quantity, free and replacement) from filtered sale and transfer lines. The
			' Type4 tags keep the parts from merging, and sorting by product puts each product's
			' given and sold rows next to each other.
			V47 = "SELECT '1' As Type4,product.pname As Product , Sum(companyorderdetail.quantity+companyorderdetail.Free) AS Given,'0' As Sale FROM ((companyorder INNER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) INNER JOIN product ON companyorderdetail.pno1 = product.pno1) Where CompanyOrder.Sno In (" & P_TCSno & ") GROUP BY product.pname"

			V48 = "SELECT '2' As Type4,product.pname As Product, '0' As Given, Sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) AS Sale FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) GROUP BY product.pname"
			V55 = "SELECT '3' As Type4,product.pname As Product, '0' As Given, Sum(Transferoutdetail.quantity+Transferoutdetail.freequantity+Transferoutdetail.repqty) AS Sale FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) GROUP BY product.pname"
			V63 = 0
			If P_RTYPE = 1 Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(V47 & " UNION " & V48 & " Order By Product", con2, 3, -1)
			ElseIf P_RTYPE = 2 Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(V47 & " UNION " & V55 & " Order By Product", con2, 3, -1)
			ElseIf P_RTYPE = 3 Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(V47 & " UNION " & V48 & " UNION " & V55 & " Order By Product", con2, 3, -1)
			End If
			V63 = 0
			V63 = rs.RecordCount
			If V63 > 0 Then
				V102 = ""
				V103 = ""
				' A single invoice or serial prints alone; otherwise the range prints as "first To
				' last".
				If V70 = V30 Then
					V68 = V70
				Else
					V68 = V70 & " To " & V30
				End If
				If Sno1 = Sno2 Then
					V69 = Sno1
				Else
					V69 = Sno1 & " To " & Sno2
				End If
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "BILLS USED:" & V68
				P_Tgt.TextMatrix(V64, 2) = "SNO: " & V69
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NAME"
				P_Tgt.TextMatrix(V64, 1) = "GIVEN"
				P_Tgt.TextMatrix(V64, 2) = "SALE"
				P_Tgt.TextMatrix(V64, 5) = "UNDELIVERED"
				P_Tgt.FillStyle = V93
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.RowSel = V64
				P_Tgt.ColSel = P_Tgt.Cols - 1
				P_Tgt.FillStyle = V92
				V65 = 0
				V66 = 0
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NOT DELIVERED"
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.CellFontBold = True
				' V103 holds the previous product name so the rows of one product collect on one
				' grid row.
				While rs.EOF = False
					V102 = rs.Fields("Product").Value
					' Each product change adds a row. When the previous product was fully
					' delivered (V50a = 5), the new row starts with 0 in the given, sale and
					' undelivered cells and the item count V66 is not raised; after an undelivered
					' product, or at the first one, V66 goes up by one.
					If V102 <> V103 Then
						If Val(V50a) = 0 Then
							V64 = P_Tgt.Rows
							P_Tgt.Rows = V64 + 1
							P_Tgt.TextMatrix(V64, 0) = rs.Fields("Product").Value
							V66 = V66 + 1
						Else
							V64 = P_Tgt.Rows
							P_Tgt.Rows = V64 + 1
							P_Tgt.TextMatrix(V64, 0) = rs.Fields("Product").Value
							P_Tgt.TextMatrix(V64, 1) = "0"
							P_Tgt.TextMatrix(V64, 2) = "0"
							P_Tgt.TextMatrix(V64, 5) = "0"
						End If
					End If
					V103 = rs.Fields("Product").Value
					V100 = rs.Fields("Given").Value
					V99 = rs.Fields("Sale").Value
					' Given and sale add up across the product's rows, so given 24 from the order
					' part and sale 20 from the invoice part give 24 and 20.
					P_Tgt.TextMatrix(V64, 1) = Val(P_Tgt.TextMatrix(V64, 1)) + Val(V100)
					P_Tgt.TextMatrix(V64, 1) = Format(Val(P_Tgt.TextMatrix(V64, 1)), "########0.0###")
					P_Tgt.TextMatrix(V64, 1) = Val(P_Tgt.TextMatrix(V64, 1))
					P_Tgt.TextMatrix(V64, 2) = Val(P_Tgt.TextMatrix(V64, 2)) + Val(V99)
					P_Tgt.TextMatrix(V64, 2) = Format(Val(P_Tgt.TextMatrix(V64, 2)), "########0.0###")
					P_Tgt.TextMatrix(V64, 2) = Val(P_Tgt.TextMatrix(V64, 2))
					' Equal given and sale set undelivered to 0 and mark the product delivered;
					' otherwise undelivered is given minus sale, 4 in the example above.
					If Val(Val(P_Tgt.TextMatrix(V64, 1))) = Val(Val(P_Tgt.TextMatrix(V64, 2))) Then
						P_Tgt.TextMatrix(V64, 5) = 0
						V50a = 5
					Else
						P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 1)) - Val(P_Tgt.TextMatrix(V64, 2))
						P_Tgt.TextMatrix(V64, 5) = Format(Val(P_Tgt.TextMatrix(V64, 5)), "########0.0###")
						P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 5))
						V50a = 0
					End If
					rs.MoveNext()
				End While
				If V66 > 1 Then
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					P_Tgt.TextMatrix(V64, 0) = "NO OF ITEMS"
					P_Tgt.TextMatrix(V64, 1) = Val(V66)
					P_Tgt.Row = V64
					P_Tgt.Col = 0
					P_Tgt.CellFontBold = True
				End If
			Else
				' With no order or sales rows, only the table header and a "NO LOAD CREATED" line
				' are shown.
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NAME"
				P_Tgt.TextMatrix(V64, 1) = "GIVEN"
				P_Tgt.TextMatrix(V64, 2) = "SALE"
				P_Tgt.TextMatrix(V64, 5) = "UNDELIVERED"
				P_Tgt.FillStyle = V93
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.RowSel = V64
				P_Tgt.ColSel = P_Tgt.Cols - 1
				P_Tgt.FillStyle = 0
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NOT DELIVERED"
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.CellFontBold = True
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "NO LOAD CREATED"
			End If
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			V19 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
			V17 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

			If P_RTYPE = 1 Then
				rs = Nothing
				rs = New ADODB.Recordset
				' Replacement detail lists only lines with a replacement quantity above zero,
				' grouped by product, MRP, case size and weight.
				rs.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) And saledetail.repqty > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
			ElseIf P_RTYPE = 2 Then
				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) And Transferoutdetail.repqty > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)

			ElseIf P_RTYPE = 3 Then
				V47 = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) And saledetail.repqty > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
				V48 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) And Transferoutdetail.repqty > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"

				rs = Nothing
				rs = New ADODB.Recordset
				rs.Open(V47 & " UNION " & V48 & " Order By Product", con2, 3, -1)
			End If
			V63 = 0
			V63 = rs.RecordCount
			If V63 > 0 Then
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "PRODUCT NAME"
				P_Tgt.TextMatrix(V64, 1) = "MRP"
				P_Tgt.TextMatrix(V64, 2) = "QTY"
				P_Tgt.TextMatrix(V64, 3) = "FREE"
				P_Tgt.TextMatrix(V64, 4) = "RPL"
				P_Tgt.TextMatrix(V64, 5) = "TOTAL QTY"
				P_Tgt.TextMatrix(V64, 6) = "CASES"
				P_Tgt.TextMatrix(V64, 7) = "WEIGHT"
				P_Tgt.TextMatrix(V64, 8) = "NET AMT"
				P_Tgt.FillStyle = V93
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.RowSel = V64
				P_Tgt.ColSel = P_Tgt.Cols - 1
				P_Tgt.FillStyle = V92
				V5 = 5
				V65 = 0
				V66 = 0
				V64 = P_Tgt.Rows
				P_Tgt.Rows = V64 + 1
				P_Tgt.TextMatrix(V64, 0) = "REPLACEMENT DETAIL"
				P_Tgt.Row = V64
				P_Tgt.Col = 0
				P_Tgt.CellFontBold = True
				While rs.EOF = False
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					P_Tgt.TextMatrix(V64, 0) = rs.Fields("Product").Value
					P_Tgt.TextMatrix(V64, 1) = Format(rs.Fields("Mrp").Value, "########0.00")
					' Only the replacement quantity is written, into the QTY column; TOTAL QTY
					' adds columns 2 to 4, of which only column 2 is filled here, so it equals
					' that quantity.
					P_Tgt.TextMatrix(V64, 2) = Format(rs.Fields("Rpl").Value, "########0.0###")
					P_Tgt.TextMatrix(V64, 2) = Val(P_Tgt.TextMatrix(V64, 2))
					P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 2)) + Val(P_Tgt.TextMatrix(V64, 3)) + Val(P_Tgt.TextMatrix(V64, 4))
					V65 = V65 + 1
					V66 = V66 + 1
					rs.MoveNext()
				End While
				If V66 > 1 Then
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					P_Tgt.TextMatrix(V64, 0) = "NO OF ITEMS"
					P_Tgt.TextMatrix(V64, 1) = Val(V66)
					P_Tgt.Row = V64
					P_Tgt.Col = 0
					P_Tgt.CellFontBold = True
				End If
			End If
			If IsNothing(rs) = False Then
				If rs.State = 1 Then
					rs.Close()
				End If
				rs = Nothing
			End If
			' P_PSaledetail is read with Val, so zero, an empty value or non-numeric text leaves
			' out the sales detail section.
			If Val(P_PSaledetail) > 0 Then

				V19 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
				V17 = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"
				If P_RTYPE = 1 Then
					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
				ElseIf P_RTYPE = 2 Then
					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)

				ElseIf P_RTYPE = 3 Then
					V47 = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & V19 & ")Is Not Null,(" & V19 & "),0) > (0) GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
					V48 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & V17 & ")Is Not Null,(" & V17 & "),0) > (0) GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"

					rs = Nothing
					rs = New ADODB.Recordset
					rs.Open(V47 & " UNION " & V48 & " Order By Product", con2, 3, -1)
				End If
				V63 = 0
				V63 = rs.RecordCount
				If V63 > 0 Then
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					' The header is printed only when neither the returns section nor the
					' replacement section printed one (V5 still 0).
					If Val(V5) = 0 Then
						V64 = P_Tgt.Rows
						P_Tgt.Rows = V64 + 1
						P_Tgt.TextMatrix(V64, 0) = "PRODUCT NAME"
						P_Tgt.TextMatrix(V64, 1) = "MRP"
						P_Tgt.TextMatrix(V64, 2) = "QTY"
						P_Tgt.TextMatrix(V64, 3) = "FREE"
						P_Tgt.TextMatrix(V64, 4) = "RPL"
						P_Tgt.TextMatrix(V64, 5) = "TOTAL QTY"
						P_Tgt.TextMatrix(V64, 6) = "CASES"
						P_Tgt.TextMatrix(V64, 7) = "WEIGHT"
						P_Tgt.TextMatrix(V64, 8) = "NET AMT"
						P_Tgt.FillStyle = V93
						P_Tgt.Row = V64
						P_Tgt.Col = 0
						P_Tgt.RowSel = V64
						P_Tgt.ColSel = P_Tgt.Cols - 1
						P_Tgt.FillStyle = V92
					End If
					V65 = 0
					V66 = 0
					V64 = P_Tgt.Rows
					P_Tgt.Rows = V64 + 1
					P_Tgt.TextMatrix(V64, 0) = "SALES DETAIL"
					P_Tgt.Row = V64
					P_Tgt.Col = 0
					P_Tgt.CellFontBold = True
					While rs.EOF = False
						V64 = P_Tgt.Rows
						P_Tgt.Rows = V64 + 1
						If IsDBNull(rs.Fields("Ncases").Value) = False Then
							V56 = rs.Fields("NCases").Value
						Else
							V56 = 0
						End If
						If IsDBNull(rs.Fields("Weight").Value) = False Then
							Wt1 = rs.Fields("Weight").Value
						Else
							Wt1 = 0
						End If
						P_Tgt.TextMatrix(V64, 0) = rs.Fields("Product").Value
						P_Tgt.TextMatrix(V64, 1) = Format(rs.Fields("Mrp").Value, "########0.00")
						P_Tgt.TextMatrix(V64, 2) = Format(rs.Fields("Qty").Value, "########0.0###")
						P_Tgt.TextMatrix(V64, 2) = Val(P_Tgt.TextMatrix(V64, 2))
						P_Tgt.TextMatrix(V64, 3) = Format(rs.Fields("Free").Value, "########0.0###")
						P_Tgt.TextMatrix(V64, 3) = Val(P_Tgt.TextMatrix(V64, 3))
						P_Tgt.TextMatrix(V64, 4) = Format(rs.Fields("Rpl").Value, "########0.0###")
						P_Tgt.TextMatrix(V64, 4) = Val(P_Tgt.TextMatrix(V64, 4))
						P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 2)) + Val(P_Tgt.TextMatrix(V64, 3)) + Val(P_Tgt.TextMatrix(V64, 4))
						P_Tgt.TextMatrix(V64, 5) = Format(Val(P_Tgt.TextMatrix(V64, 5)), "########0.0###")
						P_Tgt.TextMatrix(V64, 5) = Val(P_Tgt.TextMatrix(V64, 5))
						If Val(V56) > 0 And Val(P_Tgt.TextMatrix(V64, 5)) > 0 Then
							V60a = Val(P_Tgt.TextMatrix(V64, 5)) / Val(V56)
							V60a = Fix(Val(V60a))
							V60b = Val(P_Tgt.TextMatrix(V64, 5)) Mod Val(V56)
							V60b = Fix(Val(V60b))
							If Val(V60b) > 0 Then
								P_Tgt.TextMatrix(V64, 6) = Val(V60a) & "-" & Val(V60b)
							Else
								P_Tgt.TextMatrix(V64, 6) = Val(V60a)
							End If
						Else
							P_Tgt.TextMatrix(V64, 6) = 0
						End If
						P_Tgt.TextMatrix(V64, 7) = Val(P_Tgt.TextMatrix(V64, 5)) * Val(Wt1)
						P_Tgt.TextMatrix(V64, 7) = Format(Val(P_Tgt.TextMatrix(V64, 7)), "########0.00")
						P_Tgt.TextMatrix(V64, 7) = Val(P_Tgt.TextMatrix(V64, 7))
						P_Tgt.TextMatrix(V64, 8) = Format(rs.Fields("NetAmt").Value, "########0.00")
						V65 = V65 + 1
						V66 = V66 + 1
						rs.MoveNext()
					End While
					If V66 > 1 Then
						V64 = P_Tgt.Rows
						P_Tgt.Rows = V64 + 1
						P_Tgt.TextMatrix(V64, 0) = "NO OF ITEMS : "
						P_Tgt.TextMatrix(V64, 1) = Val(V66)
						P_Tgt.Row = V64
						P_Tgt.Col = 0
						P_Tgt.CellFontBold = True
					End If
				End If
			End If
			' A trailing blank row ends the report.
			V64 = P_Tgt.Rows
			P_Tgt.Rows = V64 + 1
		End If
		If IsNothing(rs) = False Then
			If rs.State = 1 Then
				rs.Close()
			End If
			rs = Nothing
		End If
		' The connection opened at the start is closed here on every path that reaches the end,
		' including when no invoice rows were found.
		con2.Close()
		rs = Nothing
		System.GC.Collect()
	End Function

End Class
