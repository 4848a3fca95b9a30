' Builds a purchase order report in the MSHFlexGrid1 of the passed form. It sums company order
' quantity, free and amount per product and batch for the dates in cdt1 and cdt2, limited to the
' given party and product codes, and splits the sums by company when grp is set. Rows are written
' in query order. In grouped mode a yellow header row opens each company, and a subtotal row
' closes it when it had more than one line. Running overall totals feed a grand total row. On
' Error Resume Next lets execution continue past any statement that fails.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class EvneVex
	
	''' <summary>
	''' cCode and pcode are placed verbatim inside SQL IN lists, so each must be a comma-separated
	''' list of codes.
	''' </summary>
	Private Sub AS_ProductWise_ProductOrder_withbat(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
		On Error Resume Next
		Dim showFlag As Object
		Dim myError As New clsPmsErrorLog
		
		Dim cn_ As New ADODB.Connection
		cn_.Open(constring)
		
		Dim myrowcount As Integer
		Dim catTotFree As Double
		Dim totsale As Double
		Dim grandQty As Double
		Dim grandAmt As Double
		Dim totCount As Double
		Dim subTot As Double
		Dim isSelected As Boolean
		Dim catTotQty As Double
		Dim grandTotFree As Double
		Dim sql_ As String
		Dim cCode1, mOrderBy As String
		
		Dim Recordobj As New ADODB.Recordset
		
		If showFlag = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		If grp Then
			myform.Label3.Text = "Purchase Order Product Wise Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		Else
			myform.Label3.Text = "Purchase Order Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		End If
		myform.Text = "Purchase Order Report"
		With myform.MSHFlexGrid1
			
			If grp Then
				' Grouped mode keeps an empty row 1 under the header, so the first company header
				' lands on row 2.
				.Rows = 2
			Else
				.Rows = 1
			End If
			
			.set_Cols(5)
			.set_TextMatrix(0, 0, "COMPANY / PRODUCT")
			.set_ColAlignment(0, 1)
			.set_ColAlignmentFixed(0, 1)
			.set_ColWidth(0, 2500)
			.set_TextMatrix(0, 1, BatchName(constring))
			.set_ColAlignment(1, 1)
			.set_ColWidth(1, 1000)
			.set_TextMatrix(0, 2, "QTY")
			.set_ColAlignment(2, 7)
			.set_ColAlignmentFixed(2, 7)
			.set_ColWidth(2, 1000)
			.set_TextMatrix(0, 3, "FREE")
			.set_ColAlignment(3, 7)
			.set_ColWidth(3, 1000)
			.set_ColAlignmentFixed(3, 7)
			.set_TextMatrix(0, 4, "AMT")
			.set_ColAlignment(4, 7)
			.set_ColAlignmentFixed(4, 7)
			.set_ColWidth(4, 1700)
			
			' When nothing is selected in the party grid, ",0" is appended so the IN list also
			' matches party code 0; for example "12,15" becomes "12,15,0".
			isSelected = AS_CheckIfAnyItemIsSelectedInGrid_200511(SK_FrmCusparty.MSHFlexGrid2)
			If ((Not isSelected)) Then
				cCode1 = cCode & ",0"
			Else
				cCode1 = cCode
			End If
			
			mOrderBy = ""
			If grp Then
				' Sorting by company first keeps each company's rows contiguous, which the header
				' and subtotal detection below depends on.
				mOrderBy = "order by party.pname, product.pname,stock.batchno"
			Else
				mOrderBy = "order by product.pname,stock.batchno"
			End If
			
			' The dates go into the query as MM/dd/yyyy inside # delimiters, while the title uses
			' dd/MM/yy. Rows are split by company only when grouped by company.
			sql_ = "SELECT product.pname,stock.batchno, " & IIf(grp, "party.pname AS Company, ", "") & " sum(companyorderdetail.quantity) as TotQty, sum(companyorderdetail.free) as TotFree, " & " sum(companyorderdetail.amount) as TotAmt" & " FROM ((party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) ON companyorder.sno = companyorderdetail.sno) left join stock on " & " companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno " & " WHERE (companyorder.[date] BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#) " & " AND (companyorder.pcode IN (" & cCode1 & "))" & " AND (companyorderdetail.pno1 IN (" & pcode & ")) " & " Group by product.pname,stock.batchno" & IIf(grp, ", party.pname ", " ") & mOrderBy
			' A static cursor gives a real RecordCount for the check below.
			Recordobj.Open(sql_, cn_, CursorTypeEnum.adOpenStatic)
			
			Dim mCatCode As String
			mCatCode = ""
			
			subTot = 0
			grandAmt = 0
			grandQty = 0
			grandTotFree = 0
			totCount = 0
			catTotQty = 0
			catTotFree = 0
			totsale = 0
			' State 1 is adStateOpen; an empty result skips straight to the grand total check.
			If Recordobj.State = 1 AndAlso Recordobj.RecordCount > 0 Then
				Do While Not Recordobj.EOF
					
					If grp Then
						' A null company is mapped to "BLANK" here and when peeking ahead, so both
						' comparisons see the same key.
						If mCatCode = "" Or mCatCode <> IIf(IsDBNull(Recordobj.Fields("company").Value), "BLANK", Recordobj.Fields("company").Value) Then
							
							.Rows = .Rows + 1
							.set_TextMatrix((.Rows - 1), 0, IIf(IsDBNull(Recordobj.Fields("company").Value), "BLANK", Recordobj.Fields("company").Value))
							.Row = .Rows - 1
							.Col = 0
							.CellBackColor = System.Drawing.Color.Yellow
							.CellFontBold = True
							
							mCatCode = IIf(IsDBNull(Recordobj.Fields("company").Value), "BLANK", Recordobj.Fields("company").Value)
							' grandQty, grandTotFree and grandAmt hold per-company sums.
							' catTotQty, catTotFree and totsale accumulate across the whole
							' report.
							subTot = 0
							grandQty = 0
							grandTotFree = 0
							grandAmt = 0
							myrowcount = myrowcount + 1
						End If
					End If
					
					.Rows = .Rows + 1
					.set_TextMatrix((.Rows - 1), 0, Recordobj.Fields("pname").Value)
					If Not IsDBNull(Recordobj.Fields("batchno").Value) Then
						.set_TextMatrix((.Rows - 1), 1, Recordobj.Fields("batchno").Value)
					End If
					
					.set_TextMatrix((.Rows - 1), 2, Recordobj.Fields("totQty").Value)
					grandQty = grandQty + Recordobj.Fields("totQty").Value
					catTotQty = catTotQty + Recordobj.Fields("totQty").Value
					
					.set_TextMatrix((.Rows - 1), 3, Recordobj.Fields("totfree").Value)
					grandTotFree = grandTotFree + Recordobj.Fields("totfree").Value
					catTotFree = catTotFree + Recordobj.Fields("totfree").Value
					
					.set_TextMatrix((.Rows - 1), 4, Format(Recordobj.Fields("totAmt").Value, "#0.00"))
					grandAmt = grandAmt + Recordobj.Fields("totAmt").Value
					totsale = totsale + Recordobj.Fields("totAmt").Value
					
					subTot = subTot + 1
					totCount = totCount + 1
					If (Not grp) Then
						' myrowcount counts product rows in plain mode but companies in grouped
						' mode. So one company with five products gets no grand total, while two
						' plain products do.
						myrowcount = myrowcount + 1
					End If
					Recordobj.MoveNext()
					
					' After MoveNext, the next record's company is compared with the current one.
					' At EOF nextCode is "" and never equals mCatCode, which is at least "BLANK",
					' so the last company is always closed.
					If grp Then
						Dim nextCode As String = ""
						If Recordobj.EOF Then
							nextCode = ""
						Else
							nextCode = IIf(IsDBNull(Recordobj.Fields("company").Value), "BLANK", Recordobj.Fields("company").Value)
						End If
						If mCatCode <> nextCode Then
							' A company with a single product line gets no subtotal row. Its
							' counters are still reset below.
							If subTot > 1 Then
								
								.Rows = .Rows + 1
								.row = .Rows - 1
								.col = 0
								.cellfontbold = True
								.set_TextMatrix(.Rows - 1, 0, "COMP TOTAL : " & subTot)
								
								.row = .Rows - 1
								.col = 2
								.cellfontbold = True
								.set_TextMatrix(.Rows - 1, 2, (grandQty))
								
								.row = .Rows - 1
								.col = 3
								.cellfontbold = True
								.set_TextMatrix(.Rows - 1, 3, (grandTotFree))
								
								.row = .Rows - 1
								.col = 4
								.cellfontbold = True
								.set_TextMatrix(.Rows - 1, 4, Format(grandAmt, "#0.00"))
								
								' Italic is applied to columns 0 through 3; the amount column is
								' bold only.
								.Row = .Rows - 1
								.Col = 0
								.CellFontItalic = True
								.Col = 1
								.CellFontItalic = True
								.Col = 2
								.CellFontItalic = True
								.Col = 3
								.CellFontItalic = True
							End If
							subTot = 0
							grandQty = 0
							grandTotFree = 0
							grandAmt = 0
						End If
					End If
				Loop 
			End If
			
			If (myrowcount > 1) Then
				' Three rows are added and the totals go in the middle one, leaving a blank row
				' before and after. For example, with Rows at 10 the totals land on row 11.
				.Rows = .Rows + 3
				.set_TextMatrix((.Rows - 2), 0, "G TOTAL : " & totCount)
				.set_TextMatrix((.Rows - 2), 2, (catTotQty))
				.set_TextMatrix((.Rows - 2), 3, (catTotFree))
				.set_TextMatrix((.Rows - 2), 4, Format(totsale, "#0.00"))
				.Row = .Rows - 2
				.Col = 0
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				.Col = 2
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				.Col = 3
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				
				.Col = 4
				.CellBackColor = System.Drawing.Color.Yellow
				.CellFontBold = True
				
			End If
			' FixedRows of 1 keeps the header row frozen while scrolling.
			.FixedCols = 0
			.FixedRows = 1
			' The cursor lands on row 3 in grouped mode, which is the first product row under the
			' first company header, and on row 2 otherwise.
			If grp Then
				.Col = 0
				.Row = 3
			Else
				.Col = 0
				.Row = 2
			End If
			
		End With
		cn_.Close()
		Recordobj = Nothing
		GC.Collect()
	End Sub
End Class
