' Builds a supplier-wise grid of unpaid type-2 invoices on the passed form, with one amount column
' per distinct due date in the range. A first query fixes those date columns. A second query walks
' the invoices ordered by party and invoice date. For each party it writes a header block, then
' one row per invoice with its balance under the matching due-date column, then a subtotal row.
' Per-party totals in temptotal and report totals in temptotal1 feed the subtotal and grand-total
' rows. p_tprod is spliced into an IN list and p_Dt1 and p_Dt2 into # date literals, so callers
' must pass them already in those forms.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	
	''' <summary>
	''' myform must expose Text, Show, Label3 and MSHFlexGrid1, since every access is late-bound.
	''' </summary>
	Public Sub MR_Salesduereport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_tprod As String, ByVal LoginOperator As String)
		' A failing statement does not stop the method; it is skipped and execution carries on
		' with whatever values the variables already hold.
		On Error Resume Next
		Dim objclserrorlog As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim query As String
		Dim pname As String
		Dim str1 As String
		Dim cprogressbarrow As String
		Dim str2 As String
		Dim clevel As Long
		Dim x1 As Integer
		Dim partyrow As Integer
		Dim cproc As Integer
		Dim temprow As Integer
		Dim tempcol As Integer
		Dim cpos As Integer
		Dim col As Integer
		Dim startcol As Integer
		Dim headrow As Integer
		Dim NoOfRows As Integer
		Dim y As Integer
		Dim row As Integer
		Dim temptotal() As Double
		Dim temptotal1() As Double
		Dim rs As New ADODB.Recordset
		myform.Text = "|| Supplier Wise Sales OutStanding Accounts Register || "
		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Label3.Text = "Supplier Wise Sales OutStanding From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Show()

		query = "select distinct duedate from sale where sale.pcode in (" & p_tprod & ") and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2 and sale.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by sale.duedate"
		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(query, cn, ADODB.CursorTypeEnum.adOpenStatic)
		' The static cursor makes RecordCount a real count. Each total array gets NoOfRows+1
		' slots, and slot k holds grid column k+2. With three due dates, columns 2 to 4 use slots
		' 0 to 2.
		NoOfRows = rs.RecordCount
		ReDim temptotal(NoOfRows)
		ReDim temptotal1(NoOfRows)
		row = 0
		col = 0
		startcol = 2
		y = 0
		headrow = 0
		myform.MSHFlexGrid1.ClearStructure()
		myform.MSHFlexGrid1.Clear()
		myform.MSHFlexGrid1.Rows = 3
		' Two fixed text columns come first, for bill number and address or date, followed by one
		' column per due date.
		myform.MSHFlexGrid1.set_Cols(2 + NoOfRows)
		myform.MSHFlexGrid1.fixedRows = 1

		myform.MSHFlexGrid1.set_TextMatrix(row, col, "BILL NO")
		myform.MSHFlexGrid1.set_ColWidth(col, 1400)
		myform.MSHFlexGrid1.set_ColAlignment(col, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
		col = col + 1
		myform.MSHFlexGrid1.set_TextMatrix(row, col, "SUPPLIER ADDRESS / BILL DATE")
		myform.MSHFlexGrid1.set_ColWidth(col, 3500)
		myform.MSHFlexGrid1.set_ColAlignment(col, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
		col = col + 1


		While rs.EOF = False
			' The invoice loop finds its column by comparing against this exact dd/MM/yy text, so
			' the header must keep this form until matching is finished.
			myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(rs.Fields("duedate").Value, "dd/MM/yy"))
			myform.MSHFlexGrid1.set_ColWidth(col, 1500)
			myform.MSHFlexGrid1.set_ColAlignment(col, 7)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)
			col = col + 1
			rs.MoveNext()
		End While

		If IsNothing(rs) = False Then
			If rs.State = 1 Then rs.Close()
			rs = Nothing
		End If
		query = "select party.pname,party.pcode,party.city,party.address1,party.address2,party.address3,sale.invno,sale.invdate,sale.duedate,sale.gross,sale.paid,sale.type from sale left join party on sale.pcode=party.pcode  where sale.pcode in (" & p_tprod & ") and int(sale.gross-sale.paid)> 0 and sale.invoicetype=2 and sale.duedate between # " & p_Dt1 & "# and # " & p_Dt2 & " # order by party.pname,sale.invdate"
		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(query, cn, ADODB.CursorTypeEnum.adOpenStatic)
		' Invoice rows start at 2, so row 1 stays empty under the header.
		row = 2
		pname = ""
		str2 = ""
		While rs.EOF = False
			cpos = rs.AbsolutePosition
			clevel = cpos
			cprogressbarrow = "Supplier Wise Sale Outstanding From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			If Val(clevel) = 1 Then
				cproc = pmsSetProcess("Please Wait !!! Preparing Report.....", cprogressbarrow)
			Else
				If pmsProcessStatus(cproc, "") = True Then
					If rs.State = 1 Then rs.Close()
					cn.Close()
					Exit Sub
				End If
			End If
			str1 = "Gathering Information....."
			col = 0
			pname = rs.Fields("pname").Value
			' str2 holds the previous record's party name, and the names are compared
			' case-insensitively.
			If UCase(pname) <> UCase(str2) Then
				' A subtotal row is written only when the previous party had two or more invoices.
				' A party with one invoice gets no TOTAL row, but its amount is still in
				' temptotal1.
				If temprow > 1 Then
					myform.MSHFlexGrid1.Row = row
					myform.MSHFlexGrid1.Col = tempcol
					myform.MSHFlexGrid1.Cellfontbold = True
					myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, "TOTAL : " & CStr(Val(temprow)))
					For y = startcol To myform.MSHFlexGrid1.get_Cols - 1
						myform.MSHFlexGrid1.Row = row
						myform.MSHFlexGrid1.Col = y
						myform.MSHFlexGrid1.Cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(row, y, Format(temptotal(y - 2), "########0.00"))
					Next
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					row = row + 1
				End If
				' x1 counts invoices across all parties and feeds the G TOTAL label.
				x1 = x1 + temprow
				temprow = 0
				For y = 0 To NoOfRows
					temptotal(y) = 0
				Next
				' Each new party takes three rows in column 1: the name on yellow, then CITY, then
				' ADDRESS from address1.
				partyrow = row
				tempcol = 1
				myform.MSHFlexGrid1.Row = row
				myform.MSHFlexGrid1.Col = tempcol
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, rs.Fields("pname").Value)
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				row = row + 1
				myform.MSHFlexGrid1.Row = row
				myform.MSHFlexGrid1.Col = tempcol
				myform.MSHFlexGrid1.Cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, "CITY : " & rs.Fields("city").Value)
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				row = row + 1
				myform.MSHFlexGrid1.Row = row
				myform.MSHFlexGrid1.Col = tempcol
				myform.MSHFlexGrid1.Cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, "ADDRESS : " & rs.Fields("address1").Value)
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				row = row + 1
			End If
			str2 = rs.Fields("pname").Value
			' Columns to the left of the matching due date are filled with 0.00. The loop leaves y
			' on the matching column, or on Cols when none matches. A due date in the third date
			' column fills columns 2 and 3 and leaves y at 4.
			For y = startcol To myform.MSHFlexGrid1.get_Cols - 1
				If CStr(myform.MSHFlexGrid1.get_TextMatrix(headrow, y)) = Format(rs.Fields("duedate").Value, "dd/MM/yy") Then Exit For
				myform.MSHFlexGrid1.set_TextMatrix(row, y, "0.00")
			Next
			' Types other than SALE and TOUT leave the bill number cell blank.
			If rs.Fields("type").Value = "SALE" Then
				myform.MSHFlexGrid1.set_TextMatrix(row, col, "SALE-" & Trim(rs.Fields("invno").Value))
			ElseIf rs.Fields("type").Value = "TOUT" Then
				myform.MSHFlexGrid1.set_TextMatrix(row, col, "TOUT-" & Trim(rs.Fields("invno").Value))
			End If
			col = col + 1
			myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(rs.Fields("invdate").Value, "dd/MM/yy"))
			' The balance is written and totalled only when a matching column was found. It equals
			' gross minus paid, so 500 gross with 120 paid adds 380.
			If y <= CInt(myform.MSHFlexGrid1.get_Cols - 1) Then
				myform.MSHFlexGrid1.set_TextMatrix(row, y, Format(Val(rs.Fields("gross").Value) - Val(rs.Fields("paid").Value), "########0.00"))
				temptotal(y - 2) = temptotal(y - 2) + Val(rs.Fields("gross").Value) - Val(rs.Fields("paid").Value)
				temptotal1(y - 2) = temptotal1(y - 2) + Val(rs.Fields("gross").Value) - Val(rs.Fields("paid").Value)
			End If
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			row = row + 1
			temprow = temprow + 1
			rs.MoveNext()
		End While
		' Closes the last party's block under the same two-invoice rule, because the loop only
		' writes a subtotal when the party changes.
		If temprow > 1 Then
			myform.MSHFlexGrid1.Row = row
			myform.MSHFlexGrid1.Col = tempcol
			myform.MSHFlexGrid1.Cellfontbold = True
			myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, "TOTAL : " & CStr(Val(temprow)))
			For y = startcol To myform.MSHFlexGrid1.get_Cols - 1
				myform.MSHFlexGrid1.Row = row
				myform.MSHFlexGrid1.Col = y
				myform.MSHFlexGrid1.Cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(row, y, Format(temptotal(y - 2), "########0.00"))
			Next
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			row = row + 1
		End If
		If IsNothing(rs) = False Then
			If rs.State = 1 Then rs.Close()
			rs = Nothing
		End If
		' Adds the last party's invoices, which no party change counted.
		x1 = x1 + temprow
		' Leaves a blank row before the grand total.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		row = row + 1
		myform.MSHFlexGrid1.Row = row
		myform.MSHFlexGrid1.Col = tempcol
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(row, tempcol, "G TOTAL : " & CStr(Val(x1)))
		For y = startcol To myform.MSHFlexGrid1.get_Cols - 1
			myform.MSHFlexGrid1.Row = row
			myform.MSHFlexGrid1.Col = y
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(row, y, Format(temptotal1(y - 2), "########0.00"))
		Next
		' Date headers are reformatted with month names only now, after every invoice has been
		' matched against the dd/MM/yy text.
		For y = startcol To myform.MSHFlexGrid1.get_Cols - 1
			myform.MSHFlexGrid1.set_TextMatrix(headrow, y, Format(CDate(myform.MSHFlexGrid1.get_TextMatrix(headrow, y)), "dd MMM yy"))
		Next
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		row = row + 1
		pmsCloseProcess(cproc)
		' Logs the caption and at most the first 200 characters of the label for the operator.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		cn.Close()
		rs = Nothing
		GC.Collect()
	End Sub
	
End Class
