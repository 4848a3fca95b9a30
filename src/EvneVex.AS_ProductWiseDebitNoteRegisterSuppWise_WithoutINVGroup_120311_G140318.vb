' Builds a debit note register in the calling form's first flex grid. It makes one block per code
' selected on SK_FrmCusparty, broken down by return status and then by product and batch.
' Selections from three grids and a check box on that form become SQL filter lists. These are
' combined with the date range in Module1.cdt1 and cdt2 to query debit note detail, optionally
' unioned with purchase-return and transfer-in-return detail. Grouped rows are written as detail
' lines with status subtotals and a block total, while running sums feed a grand total at the
' bottom; the caption and Label3 are set last and the connection is closed.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	
	''' <summary>
	''' PurRet adds purchase-return detail and tinret adds transfer-in-return detail to each block's
	''' query; debit note detail is always included.
	''' </summary>
	Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311_G140318(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
		' Errors never stop the routine: a failing statement is skipped and execution carries on,
		' so a query that fails to open leaves rs1 closed and the State checks below skip that
		' block.
		On Error Resume Next
		Dim cn As New ADODB.Connection
		
		
		Dim ModuleRs As ADODB.Recordset
		
		
		Dim i, j, k As Object
		Dim SelectedCusParty As String = ""
		Dim mCondPara1 As String = ""
		Dim mscqty As String = ""
		Dim invgroup As String = ""
		Dim StrVal As String = ""
		
		cn.Open(constring)
		' The target grid is emptied first, so an early exit below leaves it blank.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		
		With myform
			Dim Condi1 As String = ""
			Dim Condi2 As String = ""
			Dim Condi3 As String = ""
			Dim Condi4 As String = ""
			
			
			Dim SelPlist, SelCusParty, SelInvGrp, SelStatus As String
			'SELCUSTOMER
			i = 0
			' Column 1 holds the tick flag (1 means chosen) and column 3 the code; ticked codes
			' are joined with ":" so they can be split into one query per code. Example: ticked
			' rows with codes 12 and 40 give "12:40".
			For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1)) = 1 Then
					If SelPlist = "" Then
						SelPlist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					Else
						SelPlist = SelPlist & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					End If
					i = 1
				End If
			Next 
			' No row ticked: every row is taken instead, so an empty selection means all codes.
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SelPlist = "" Then
						SelPlist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					Else
						SelPlist = SelPlist & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					End If
				Next 
			End If
			
			i = 0
			' Same scan over column 2, but each value is wrapped in single quotes and
			' comma-separated, giving a list shaped like 'X','Y'.
			For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1)) = 1 Then
					If SelCusParty = "" Then
						SelCusParty = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
					Else
						SelCusParty = SelCusParty & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
					End If
					i = 1
				End If
			Next 
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SelCusParty = "" Then
						SelCusParty = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
					Else
						SelCusParty = SelCusParty & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
					End If
				Next 
			End If
			
			'SELINVGRP
			i = 0
			' Grid2 lists are built with the same ticked-or-all rule as grid1.
			For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1)) = 1 Then
					If SelInvGrp = "" Then
						SelInvGrp = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					Else
						SelInvGrp = SelInvGrp & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					End If
					i = 1
				End If
			Next 
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SelInvGrp = "" Then
						SelInvGrp = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					Else
						SelInvGrp = SelInvGrp & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					End If
				Next 
			End If
			
			i = 0
			For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1)) = 1 Then
					If SelStatus = "" Then
						SelStatus = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2) & "'"
					Else
						SelStatus = SelStatus & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2) & "'"
					End If
					i = 1
				End If
			Next 
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SelStatus = "" Then
						SelStatus = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2) & "'"
					Else
						SelStatus = SelStatus & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 2) & "'"
					End If
				Next 
			End If
			
			i = 0
			' Both lists stay empty only when grid1 and grid2 yield no codes (no data rows or
			' blank code cells); the report then stops with the grid cleared.
			If SelPlist = "" And SelInvGrp = "" Then
				cn.Close()
				Exit Sub
			End If
			
			Dim cb1, cb2, cb3, CB4 As String
			' Rows 1 to 3 of grid3, column 1, are status ticks mapped to the codes F, B and E;
			' Check1 maps to P.
			If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then
				cb1 = "F"
			Else
				cb1 = ""
			End If
			If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
				cb2 = "B"
			Else
				cb2 = ""
			End If
			If CDbl(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1)) = 1 Then
				cb3 = "E"
			Else
				cb3 = ""
			End If
			If SK_FrmCusparty.Check1.Checked = True Then 
				CB4 = "P"
			Else
				CB4 = ""
			End If
			
			Dim SelInvgrpCusDeb As String = ""
			Dim SelInvgrpCusMR As String = ""
			Dim SelCustomer() As String = Split(SelCusParty, ":")
			i = 0
			For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1)) = 1 Then
					If SelInvgrpCusDeb = "" Then
						SelInvgrpCusDeb = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					Else
						SelInvgrpCusDeb = SelInvgrpCusDeb & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					End If
					i = 1
				End If
			Next 
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SelInvgrpCusDeb = "" Then
						SelInvgrpCusDeb = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					Else
						SelInvgrpCusDeb = SelInvgrpCusDeb & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
					End If
				Next 
			End If
			i = 0
			' This comma list of grid2 column 3 values is what every query places, unquoted, in
			' its pno1 IN (...) filter.
			For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 1)) = 1 Then
					If SelInvgrpCusMR = "" Then
						SelInvgrpCusMR = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					Else
						SelInvgrpCusMR = SelInvgrpCusMR & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					End If
					i = 1
				End If
			Next 
			If i = 0 Then
				For j = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SelInvgrpCusMR = "" Then
						SelInvgrpCusMR = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					Else
						SelInvgrpCusMR = SelInvgrpCusMR & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(j, 3)
					End If
				Next 
			End If
			Dim cmbStatus As String = ""
			' P excludes the others: with Check1 on the filter is just 'P'; otherwise ticked F, B,
			' E are joined in that order. Example: rows 1 and 3 ticked, Check1 off gives 'F','E'.
			' With nothing ticked the list stays empty and the queries use status <> 'P' instead.
			If Not CB4 = "" Then
				cmbStatus = "'" & CB4 & "'"
			Else
				cmbStatus = ""
				If cb1 <> "" Then
					If cmbStatus = "" Then
						cmbStatus = "'" & cb1 & "'"
					Else
						cmbStatus = cmbStatus & "," & "'" & cb1 & "'"
					End If
				End If
				If cb2 <> "" Then
					If cmbStatus = "" Then
						cmbStatus = "'" & cb2 & "'"
					Else
						cmbStatus = cmbStatus & "," & "'" & cb2 & "'"
					End If
				End If
				If cb3 <> "" Then
					If cmbStatus = "" Then
						cmbStatus = "'" & cb3 & "'"
					Else
						cmbStatus = cmbStatus & "," & "'" & cb3 & "'"
					End If
				End If
			End If
			
			
			With .MSHFlexGrid1
				' Row 0 is the caption row (made fixed at the end) and row 1 stays blank; every
				' report line is appended by growing Rows. Alignment 1 left-aligns text columns
				' and 7 right-aligns the numbers.
				.set_Cols(6)
				.Rows = 2
				.set_TextMatrix(0, 0, "PRODUCT")
				.set_ColWidth(0, "3500")
				.set_ColAlignment(0, 1)
				.set_TextMatrix(0, 1, "PNO")
				.set_ColWidth(1, "1500")
				.set_ColAlignment(1, 1)
				.set_TextMatrix(0, 2, "BATCHNO")
				.set_ColWidth(2, "1500")
				.set_ColAlignment(2, 1)
				.set_TextMatrix(0, 3, "QTY")
				.set_ColWidth(3, "1000")
				.set_ColAlignment(3, 7)
				.set_TextMatrix(0, 4, "FREE")
				.set_ColWidth(4, "1000")
				.set_ColAlignment(4, 7)
				.set_TextMatrix(0, 5, "AMOUNT")
				.set_ColWidth(5, "1600")
				.set_ColAlignment(5, 7)
				Dim ReportTitle As String = ""
				Dim ProductNo() As String = Split(SelPlist, ":")
				Dim ProductName() As String = Split(SelCusParty, ":")
				Dim aa As Integer
				
				Dim SuppTotAmt, ProdTotAmt, CompTotAmt As Double
				Dim ProdTotBillQty, SuppTotBillQty, SuppTotFreeQty, CompTotBillQty, ComTotFreeQty As Long
				Dim ProdTotBatch As Long
				Dim SuppTotBatchQty As Long
				' One query and one report block per code taken from SelPlist.
				For aa = LBound(ProductNo) To UBound(ProductNo)
					Dim cond1 As Boolean = False
					If Not cmbStatus = "" Then
						' Dates use the #MM/dd/yyyy# literal form of Access/Jet SQL; the current
						' code alone goes into pcode IN (...), and all three source tables get the
						' same date, code, product and status filter.
						Condi1 = " where debit.creditdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & ProductNo(aa) & ") and debitdetail.pno1 in (" & SelInvgrpCusMR & ") AND debitdetail.status in (" & cmbStatus & ")"
						Condi2 = " where purchase.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & ProductNo(aa) & ") and purreturndetail.pno1 in (" & SelInvgrpCusMR & ") AND purreturndetail.status in (" & cmbStatus & ")"
						Condi3 = " where transferin.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & ProductNo(aa) & ") and tinreturndetail.pno1 in (" & SelInvgrpCusMR & ") AND tinreturndetail.status in (" & cmbStatus & ")"
						
					Else
						' No status ticked: every status except P is included.
						Condi1 = " where debit.creditdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and debit.pcode in (" & ProductNo(aa) & ") and debitdetail.pno1 in (" & SelInvgrpCusMR & ") AND debitdetail.status <>'P'"
						Condi2 = " where purchase.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and purchase.pcode in (" & ProductNo(aa) & ") and purreturndetail.pno1 in (" & SelInvgrpCusMR & ") AND purreturndetail.status <>'P'"
						Condi3 = " where transferin.sdate between #" & Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & Format(Module1.cdt2, "MM/dd/yyyy") & "# and transferin.pcode in (" & ProductNo(aa) & ") and tinreturndetail.pno1 in (" & SelInvgrpCusMR & ") AND tinreturndetail.status <>'P'"
					End If
					
					' The outer joins keep detail lines even when the matching product or party
					' row is absent; product links to detail through pno1.
					Dim PurRetStr1 As String = "SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
								" debitdetail.quantity AS TotalQty, debitdetail.amount AS TotalAmount, " & _
								" debitdetail.quantityfree AS TotalFree, debitdetail.status, party.pname AS SuppName FROM " & _
								" ((party RIGHT OUTER JOIN debit ON party.pcode = debit.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) " & _
								" ON debit.creditno = debitdetail.creditno) " & Condi1
					
					Dim PurRetStr2, PurRetStr3 As String
					If PurRet = True Then
						' UNION ALL keeps rows identical in every selected column, so each one is
						' summed.
						PurRetStr2 = "Union ALL SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
								" PurReturnDetail.quantity AS TotalQty, PurReturnDetail.amount AS TotalAmount, " & _
								" PurReturnDetail.quantityfree AS TotalFree, PurReturnDetail.status, party.pname AS SuppName FROM " & _
								" ((party RIGHT OUTER JOIN Purchase ON party.pcode = Purchase.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) " & _
								" ON Purchase.sno = PurReturnDetail.creditno) " & Condi2
					Else
						PurRetStr2 = ""
					End If
					If tinret = True Then
						PurRetStr3 = "Union ALL SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " & _
								" TinReturnDetail.quantity AS TotalQty, TinReturnDetail.amount AS TotalAmount, " & _
								" TinReturnDetail.quantityfree AS TotalFree, TinReturnDetail.status, party.pname AS SuppName FROM " & _
								" ((party RIGHT OUTER JOIN Transferin ON party.pcode = Transferin.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) " & _
								" ON Transferin.sno = TinReturnDetail.creditno) " & Condi3
					Else
						PurRetStr3 = ""
					End If
					
					' The outer query collapses the union to one row per batch, product, supplier
					' and status, summing quantity, amount and free. Ordering by SuppName then
					' Status keeps rows of one status together within a supplier, which the change
					' test below depends on.
					StrVal = "SELECT batchno, ProductName, ProdNo, ProdNo1, sum(TotalQty) as totalQty, sum(TotalAmount) as TotalAmount, " & _
						" sum(TotalFree) as TotalFree, SuppName, Status FROM ( " & PurRetStr1 & " " & PurRetStr2 & " " & PurRetStr3 & _
							") Group  By batchno, ProductName, ProdNo, ProdNo1, SuppName, Status ORDER BY SuppName, Status"
					Dim rs1 As New ADODB.Recordset
					If rs1.State = 1 Then rs1.Close()
					' A static cursor makes RecordCount return the real row count, needed by the
					' test below and by the block total line.
					rs1.Open(StrVal, cn, ADODB.CursorTypeEnum.adOpenStatic)
					
					Dim RowSuppname As String
					Dim TotBillCnt As Long
					Dim RowStatus As String = ""
					' k counts blocks that returned rows and is printed in the grand total line.
					If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
						k = k + 1
						.Rows = .Rows + 1
						' The block heading takes the supplier name of the first row only.
						.set_TextMatrix(.Rows - 1, 0, rs1.Fields("SuppName").Value)
						.Row = .Rows - 1
						.Col = 0
						.CellBackColor = System.Drawing.Color.Yellow
						.CellFontBold = True
						Dim PurRetRowStatus As String = ""
						
						TotBillCnt = 0
						ProdTotBillQty = 0
						ProdTotBatch = 0
						ProdTotAmt = 0
						
						Do While rs1.State = 1 AndAlso Not rs1.EOF
							' RowStatus is empty at each block's first record, so a status heading
							' is written first. On each later change, the previous group's
							' subtotal is written only if it had more than one line. Example:
							' statuses E, E, B give heading EXPIRED, two lines, TOTAL EXPIRED : 2,
							' heading BREAKAGE, one line and no subtotal.
							If RowStatus = "" Or RowStatus <> rs1.Fields("status").Value Then
								If TotBillCnt > 1 Then
									.Rows = .Rows + 1
									.set_TextMatrix(.Rows - 1, 0, "TOTAL " & PurRetRowStatus & " : " & CStr(TotBillCnt))
									.set_TextMatrix(.Rows - 1, 3, ProdTotBillQty)
									.set_TextMatrix(.Rows - 1, 4, ProdTotBatch)
									.set_TextMatrix(.Rows - 1, 5, Format(ProdTotAmt, "#0.00"))
									.Row = .Rows - 1
									.Col = 0
									.CellFontItalic = True
								End If
								
								RowStatus = rs1.Fields("Status").Value
								' A code other than these four leaves the label from the previous
								' group in place.
								If RowStatus = "E" Then PurRetRowStatus = "EXPIRED"
								If RowStatus = "B" Then PurRetRowStatus = "BREAKAGE"
								If RowStatus = "F" Then PurRetRowStatus = "PURCHASE RETURN"
								If RowStatus = "P" Then PurRetRowStatus = "PRICE DIFF"
								
								TotBillCnt = 0
								ProdTotBillQty = 0
								ProdTotBatch = 0
								ProdTotAmt = 0
								.Rows = .Rows + 1
								.set_TextMatrix(.Rows - 1, 0, PurRetRowStatus)
								
								.Row = .Rows - 1
								.Col = 0
								.CellFontBold = True
								RowStatus = rs1.Fields("status").Value
							End If
							.Rows = .Rows + 1
							.set_TextMatrix(.Rows - 1, 0, rs1.Fields("ProductName").Value)
							.set_TextMatrix(.Rows - 1, 1, rs1.Fields("ProdNo").Value)
							.set_TextMatrix(.Rows - 1, 2, rs1.Fields("batchno").Value)
							.set_TextMatrix(.Rows - 1, 3, rs1.Fields("TotalQty").Value)
							
							' Each row's quantity, free and amount are added at all three total
							' levels at once.
							ProdTotBillQty = ProdTotBillQty + rs1.Fields("TotalQty").Value
							SuppTotBillQty = SuppTotBillQty + rs1.Fields("TotalQty").Value
							CompTotBillQty = CompTotBillQty + rs1.Fields("TotalQty").Value
							.set_TextMatrix(.Rows - 1, 4, rs1.Fields("totalFree").Value)
							ProdTotBatch = ProdTotBatch + rs1.Fields("totalFree").Value
							SuppTotBatchQty = SuppTotBatchQty + rs1.Fields("totalFree").Value
							ComTotFreeQty = ComTotFreeQty + rs1.Fields("totalFree").Value
							.set_TextMatrix(.Rows - 1, 5, Format(rs1.Fields("totalAmount").Value, "#0.00"))
							ProdTotAmt = ProdTotAmt + rs1.Fields("totalAmount").Value
							SuppTotAmt = SuppTotAmt + rs1.Fields("totalAmount").Value
							CompTotAmt = CompTotAmt + rs1.Fields("totalAmount").Value
							TotBillCnt = TotBillCnt + 1
							rs1.MoveNext()
						Loop 
						' Closes the block's last status group under the same more-than-one-line
						' rule.
						If TotBillCnt > 1 Then
							.Rows = .Rows + 1
							.set_TextMatrix(.Rows - 1, 0, "TOTAL " & PurRetRowStatus & " : " & CStr(TotBillCnt))
							.set_TextMatrix(.Rows - 1, 3, ProdTotBillQty)
							.set_TextMatrix(.Rows - 1, 4, ProdTotBatch)
							.set_TextMatrix(.Rows - 1, 5, Format(ProdTotAmt, "#0.00"))
							.Row = .Rows - 1
							.Col = 0
							.CellFontItalic = True
						End If
						
						.Rows = .Rows + 1
						' The block total counts grouped result rows, not source lines; the Supp
						' totals are then zeroed so the next block starts from nothing.
						.set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CStr(rs1.RecordCount))
						.set_TextMatrix(.Rows - 1, 3, CStr(SuppTotBillQty))
						.set_TextMatrix(.Rows - 1, 4, CStr(SuppTotBatchQty))
						.set_TextMatrix(.Rows - 1, 5, Format(SuppTotAmt, "#0.00"))
						
						SuppTotBillQty = 0
						SuppTotBatchQty = 0
						SuppTotAmt = 0
						.Row = .Rows - 1
						.Col = 0
						.CellFontItalic = True
						.CellFontBold = True
						RowStatus = ""
					End If
					If rs1.State = 1 Then rs1.Close()
				Next 
				' Three rows are added so the grand total at Rows - 2 sits between two blank rows;
				' it is written even when no block returned data.
				.Rows = .Rows + 3
				.set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & CStr(k))
				.set_TextMatrix(.Rows - 2, 3, CompTotBillQty)
				.set_TextMatrix(.Rows - 2, 4, ComTotFreeQty)
				.set_TextMatrix(.Rows - 2, 5, Format(CompTotAmt, "#0.00"))
				' Cell formatting applies to the current Row and Col, so each highlighted column
				' is selected in turn.
				.Row = .Rows - 2
				.Col = 0
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				.Col = 3
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				.Col = 4
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				.Col = 5
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				' FixedRows = 1 freezes the caption row; row 2 is the first appended report line.
				.FixedCols = 0
				.FixedRows = 1
				.Col = 0
				.Row = 2
			End With
			
			.Text = "Company Wise / Supplier Wise Debit Note Register"
			
			
			
			' The label shows the same range as the queries, but in dd/MM/yy form.
			.Label3.Text = "Supplier Wise Debit Note Register From " & Format(Module1.cdt1, "dd/MM/yy") & " To " & Format(Module1.cdt2, "dd/MM/yy")
			
			
			' The connection opened at the start is closed here on the normal path.
			If cn.State = 1 Then cn.Close()
		End With
	End Sub
End Class
