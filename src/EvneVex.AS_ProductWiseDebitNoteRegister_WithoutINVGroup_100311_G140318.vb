' Builds a debit note register in the caller's grid, listing product rows by company, with
' subtotals by status and running totals. Selections come from the grids and check box of
' Sk_ModCusparty.SK_FrmCusparty: its first grid supplies company codes, its second grid supplies
' product codes, and its third grid plus Check1 choose which status letters to include. For each
' company it runs one grouped ADODB query over debit details, optionally joined by UNION ALL with
' purchase-return and transfer-in-return details. Rows are written under the company header in
' status order with subtotal, company total and grand total lines.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Globalization

Partial Public Class EvneVex

	''' <summary>
	''' Callers must set cdt1 and cdt2 first, since every query and the caption use them as the date
	''' range. Because of On Error Resume Next, a failing statement is skipped and execution
	''' continues with the next one. If a recordset fails to open, its State is not 1 and that
	''' company adds nothing to the output.
	''' </summary>
	Public Sub AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311_G140318(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True)
		On Error Resume Next

		Dim cn As New ADODB.Connection
		Dim Query As String = ""
		Dim Query1 As String = ""
		Dim Query2 As String = ""
		Dim v, k, q, i, qty, tq, ta, tf, gr, GA, GF As Object
		Dim l As Object
		Dim pn As String = ""
		Dim pn1 As String = ""
		Dim pnlist As String = ""
		Dim pn1list As String = ""
		Dim f, f1, f2, f3 As String
		Dim c0 As Object

		cn.Open(constring)

		' Clears the output grid so rows from an earlier run are not kept.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)

		pn = ""
		pn1 = ""
		l = 0
		' A row counts as ticked when column 1 equals 1. Column 3 of each ticked row is appended
		' to pn with ":" between values, so each company later becomes one loop pass. If no row is
		' ticked (l stays 0), the next loop takes every row instead.
		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
				If pn = "" Then
					pn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					pn = pn + ":" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If pn = "" Then
					pn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					pn = pn + ":" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
			Next
		End If
		l = 0
		' pn1 gathers column 2 of the same grid, each value quoted, using the same rule: ticked
		' rows only, or all rows if none are ticked.
		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
				If pn1 = "" Then
					pn1 = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) + "'"
				Else
					pn1 = pn1 + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) + "'"
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If pn1 = "" Then
					pn1 = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) + "'"
				Else
					pn1 = pn1 + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) + "'"
				End If
			Next
		End If

		' The same ticked-or-all rule is applied to the second grid, collecting column 3 and
		' quoted column 2 values.
		l = 0
		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
				If pnlist = "" Then
					pnlist = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					pnlist = pnlist + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If pnlist = "" Then
					pnlist = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					pnlist = pnlist + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
			Next
		End If
		l = 0
		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
				If pn1list = "" Then
					pn1list = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) + "'"
				Else
					pn1list = pn1list + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) + "'"
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If pn1list = "" Then
					pn1list = "'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) + "'"
				Else
					pn1list = pn1list + ",'" + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) + "'"
				End If
			Next
		End If

		' Because of the ticked-or-all fallback, pn and pnlist are empty only when both grids
		' supply no codes. In that case nothing is drawn and the connection is closed.
		If pn = "" And pnlist = "" Then
			cn.Close()
			Exit Sub
		End If
		' Rows 1 to 3 of the third grid switch the status letters F, B and E on or off, and Check1
		' switches P.
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			f = "F"
		Else
			f = ""
		End If
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
			f1 = "B"
		Else
			f1 = ""
		End If
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
			f2 = "E"
		Else
			f2 = ""
		End If
		If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked Then
			f3 = "P"
		Else
			f3 = ""
		End If
		' The lists are cleared and rebuilt with comma separators so SqlNumberList can split them.
		pnlist = ""
		pn1list = ""
		Dim Slist() As String = Split(pn1, ":")
		l = 0

		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
				If pnlist = "" Then
					pnlist = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					pnlist = pnlist + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If pnlist = "" Then
					pnlist = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					pnlist = pnlist + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
			Next
		End If
		' pn1list takes column 3 of the second grid and later becomes prodcodes, the product
		' filter applied to every company's query.
		l = 0
		For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
				If pn1list = "" Then
					pn1list = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					pn1list = pn1list + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				l = 1
			End If
		Next
		If l = 0 Then
			For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If pn1list = "" Then
					pn1list = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					pn1list = pn1list + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
			Next
		End If

		Dim wherecond As String = ""
		' When Check1 is set, only 'P' rows are requested and the F/B/E choices are ignored.
		' Otherwise the ticked letters are joined; for example, ticking rows 1 and 3 gives
		' "'F','E'". If nothing is ticked, wherecond stays empty and the queries use status <>
		' 'P'.
		If f3 <> "" Then
			wherecond = "'" & f3 & "'"
		Else
			wherecond = ""
			If f <> "" Then
				If wherecond = "" Then
					wherecond = "'" & f & "'"
				Else
					wherecond = wherecond & ",'" & f & "'"
				End If
			End If
			If f1 <> "" Then
				If wherecond = "" Then
					wherecond = "'" & f1 & "'"
				Else
					wherecond = wherecond & ",'" & f1 & "'"
				End If
			End If
			If f2 <> "" Then
				If wherecond = "" Then
					wherecond = "'" & f2 & "'"
				Else
					wherecond = wherecond & ",'" & f2 & "'"
				End If
			End If
		End If

		' Six columns are set up, and Rows = 2 leaves row 0 for headings and row 1 empty, so the
		' first company header lands at row 2. Alignment 1 is used for text columns and 7 for the
		' quantity and amount columns.
		myform.MSHFlexGrid1.set_Cols(6)
		myform.MSHFlexGrid1.Rows = 2
		myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT")
		myform.MSHFlexGrid1.set_ColWidth(0, "3500")
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PNO")
		myform.MSHFlexGrid1.set_ColWidth(1, "1500")
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		myform.MSHFlexGrid1.set_TextMatrix(0, 2, "BATCHNO")
		myform.MSHFlexGrid1.set_ColWidth(2, "1500")
		myform.MSHFlexGrid1.set_ColAlignment(2, 1)
		myform.MSHFlexGrid1.set_TextMatrix(0, 3, "QTY")
		myform.MSHFlexGrid1.set_ColWidth(3, "1000")
		myform.MSHFlexGrid1.set_ColAlignment(3, 7)
		myform.MSHFlexGrid1.set_TextMatrix(0, 4, "FREE")
		myform.MSHFlexGrid1.set_ColWidth(4, "1000")
		myform.MSHFlexGrid1.set_ColAlignment(4, 7)
		myform.MSHFlexGrid1.set_TextMatrix(0, 5, "AMOUNT")
		myform.MSHFlexGrid1.set_ColWidth(5, "1600")
		myform.MSHFlexGrid1.set_ColAlignment(5, 7)
		Dim query3 As String = ""

		Dim Pnlist1() As String = Split(pn, ":")
		Dim Pn1list1() As String = Split(pn1, ":")
		Dim cnt As Integer
		' tqrt, tfrt and tarb hold the current company's totals and are reset after each company.
		' gqty, gfree and gacount keep growing across all companies to give the grand total.
		Dim tqrt As Long = 0
		Dim tfrt As Long = 0
		Dim tarb As Double = 0
		Dim gqty, gfree, garb As Long
		Dim ucount As Long
		Dim dcnt, rcnt, tcnt As Long
		Dim gacount As Double
		Dim flag As Boolean
		Dim prodcodes As String = SqlNumberList(pn1list)
		' Each entry of pn becomes one pass and one query. SqlNumberList drops the entry if it is
		' not numeric, so the company filter may hold no codes.
		For cnt = LBound(Pnlist1) To UBound(Pnlist1)
			flag = False
			Dim compcode As String = SqlNumberList(Pnlist1(cnt))
			If wherecond <> "" Then
				' Dates go into the SQL as #-delimited literals in month/day/year order. With
				' status letters chosen, each source filters its own status column with IN.
				query1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and debitdetail.pno1 in (" & prodcodes & ") AND debitdetail.status in (" & wherecond & ")"
				query2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and purreturndetail.pno1 in (" & prodcodes & ") AND purreturndetail.status in (" & wherecond & ")"
				query3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and tinreturndetail.pno1 in (" & prodcodes & ") AND tinreturndetail.status in (" & wherecond & ")"
			Else
				query1 = " where debit.creditdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and debitdetail.pno1 in (" & prodcodes & ") AND debitdetail.status <>'P'"
				query2 = " where purchase.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and purreturndetail.pno1 in (" & prodcodes & ") AND purreturndetail.status <>'P'"
				query3 = " where transferin.sdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and product.company in (" & compcode & ") and tinreturndetail.pno1 in (" & prodcodes & ") AND tinreturndetail.status <>'P'"
			End If
			Dim pQuery As String
			Dim prQuery As String
			Dim tinrQuery As String
			' The right outer joins keep every debit and debitdetail row reached by the join even
			' when no product matches it. In that case the product and company columns come back
			' Null.
			pQuery = "SELECT batchno,product.pname, product.pno, product.pno1, debitdetail.quantity AS TotalQty, debitdetail.amount AS TotalAmount, debitdetail.quantityfree AS TotalFree, party.pname AS companyName, debitdetail.status FROM (((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN debit ON debitdetail.creditno = debit.creditno) " & query1
			' Each flag appends a UNION ALL branch. Every branch has the same nine columns in the
			' same order, so the outer SELECT can treat them as one table.
			If PurRet = True Then
				prQuery = "Union ALL SELECT batchno,product.pname, product.pno, product.pno1, PurReturnDetail.quantity AS TotalQty,  PurReturnDetail.amount AS totalAmount, PurReturnDetail.quantityfree AS TotalFree, party.pname AS companyName, PurReturnDetail.status " & "FROM ((purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN product ON PurReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode " & query2
			Else
				k = ""
			End If
			If tinret = True Then
				tinrQuery = "Union ALL SELECT batchno, product.pname, product.pno, product.pno1, tinReturnDetail.quantity AS TotalQty,  tinReturnDetail.amount AS totalAmount, tinReturnDetail.quantityfree AS TotalFree, party.pname AS companyName, tinreturndetail.status " & "FROM (((transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN product ON TinReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode) " & query3
			Else
				tinrQuery = ""
			End If

			' UNION ALL keeps identical rows from the debit, purchase-return and
			' transfer-return sources for the outer SUM. Rows then group by batch, product,
			' company and status.
			query = "SELECT batchno, pname, pno, pno1, sum(TotalQty) as TotalQty, Sum(totalAmount) as TotalAmount, sum(totalFree) as TotalFree, CompanyName, Status FROM ( " & pQuery & " " & prQuery & " " & tinrQuery & ") GROUP BY batchno,pname, pno, pno1, companyname, status order by status, pname"

			Dim rs2 As New ADODB.Recordset
			If rs2.State = 1 Then rs2.Close()
			' A static cursor is opened so that RecordCount gives the real row count, which is
			' used both for the empty check and for the company total label.
			rs2.Open(query, cn, CursorTypeEnum.adOpenStatic)
			Dim sqty As Long = 0
			Dim sfree As Long = 0
			Dim samt As Double = 0
			If rs2.State = 1 AndAlso rs2.RecordCount > 0 Then
				' gr counts only companies that returned rows, and it is the figure shown in the
				' grand total label.
				gr = gr + 1
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				' The yellow bold header takes CompanyName from the first grouped row.
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, rs2.Fields("CompanyName").Value)
				myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.CellBackColor = Color.Yellow
				myform.MSHFlexGrid1.CellFontBold = True
				Dim wc As String = ""
				Dim wcc As String = ""
				ucount = 0
				Dim wcch As String = ""
				' Status breaks depend on the ORDER BY status in the query, which keeps rows of
				' the same status together. On the first row, wc is empty and a status heading is
				' written.
				Do While rs2.EOF = False
					If wc = "" Or wc <> rs2.Fields("status").Value Then
						' A subtotal row is written only when the finished status had two or more
						' rows. For example, a status with one product row goes straight into the
						' next heading with no TOTAL line.
						If ucount > 1 Then
							myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
							myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "TOTAL " & wcc & " : " & ucount)
							myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, sqty)
							myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, sfree)
							myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, Format(samt, "#0.00"))
							myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
							myform.MSHFlexGrid1.Col = 0
							myform.MSHFlexGrid1.CellFontItalic = True
						End If

						' Status letters map to captions. A letter outside E, B, F and P keeps the
						' caption of the previous status.
						wcch = rs2.Fields("Status").Value
						If wcch = "E" Then wcc = "EXPIRED"
						If wcch = "B" Then wcc = "BREAKAGE"
						If wcch = "F" Then wcc = "PURCHASE RETURN"
						If wcch = "P" Then wcc = "PRICE DIFF"
						ucount = 0
						sqty = 0
						sfree = 0
						samt = 0
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, wcc)
						myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellFontBold = True
						wc = rs2.Fields("status").Value
					End If

					' Each grouped row adds its quantity, free quantity and amount to three levels
					' of totals: status (s*), company (t*) and grand (g* / gacount).
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, rs2.Fields("pname").Value)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, rs2.Fields("pno").Value)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, rs2.Fields("batchno").Value)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, rs2.Fields("TotalQty").Value)
					sqty = sqty + rs2.Fields("TotalQty").Value
					tqrt = tqrt + rs2.Fields("TotalQty").Value
					gqty = gqty + rs2.Fields("TotalQty").Value
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, rs2.Fields("totalFree").Value)
					sfree = sfree + rs2.Fields("totalFree").Value
					tfrt = tfrt + rs2.Fields("totalFree").Value
					gfree = gfree + rs2.Fields("totalFree").Value
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, Format(rs2.Fields("totalAmount").Value, "#0.00"))
					samt = samt + rs2.Fields("totalAmount").Value
					tarb = tarb + rs2.Fields("totalAmount").Value
					gacount = gacount + rs2.Fields("totalAmount").Value
					ucount = ucount + 1
					rs2.MoveNext()
				Loop
				' The last status of the company is closed here, because no further status change
				' inside the loop will trigger its subtotal.
				If ucount > 1 Then
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "TOTAL " & wcc & " : " & ucount)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, sqty)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, sfree)
					myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, Format(samt, "#0.00"))
					myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
					myform.MSHFlexGrid1.Col = 0
					myform.MSHFlexGrid1.CellFontItalic = True
				End If
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				' The count on the company total line is the number of grouped rows, not the
				' number of underlying debit lines.
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & rs2.RecordCount)
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, tqrt)
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, tfrt)
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, Format(tarb, "#0.00"))
				tqrt = 0
				tfrt = 0
				tarb = 0
				myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.CellFontItalic = True
				myform.MSHFlexGrid1.CellFontBold = True
				wc = ""
			End If
		Next
		' Three rows are added and the grand total goes in the middle one, leaving a blank row on
		' each side of it.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
		myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & gr)
		myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 3, gqty)
		myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 4, gfree)
		myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 5, Format(gacount, "#0.00"))
		myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.Col = 3
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.Col = 4
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.Col = 5
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		' The heading row stays fixed while scrolling, and the cursor is placed on row 2, the
		' first company header.
		myform.MSHFlexGrid1.FixedCols = 0
		myform.MSHFlexGrid1.FixedRows = 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.Row = 2
		myform.Text = "Company Wise / Supplier Wise Debit Note Register"
		' The start date is shown with a two-digit year and the end date with four digits.
		myform.Label3.Text = "Company Wise Debit Note Register From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yyyy")
		If cn.State = 1 Then cn.Close()
	End Sub

	''' <summary>
	''' Builds a comma list for a SQL IN clause by keeping only items that parse as Decimal, written
	''' with invariant culture. For example, " 12, x ,7" becomes "12,7", and an empty input becomes
	''' "".
	''' </summary>
	Private Function SqlNumberList(ByVal list As String) As String
		Dim result As String = ""
		Dim item As String
		Dim value As Decimal
		For Each item In Split(list, ",")
			If Decimal.TryParse(Trim(item), value) Then
				' A comma is added only after an earlier accepted item, so skipped items leave no
				' empty slots.
				If result <> "" Then result = result & ","
				result = result & value.ToString(CultureInfo.InvariantCulture)
			End If
		Next
		Return result
	End Function
End Class
