' Builds a product-by-salesman challan report for a chosen period. It settles the period from
' shared date fields, the company's year or a date dialog, asks for salesmen and options through
' SK_FrmCusparty, and joins the ticked salesmen into a comma list for SQL IN clauses. It then
' gives every product the salesmen handled to one source in a fixed priority (sale, transfer-out,
' company order, order-in) and builds one grouped SQL text, or a temp-table query when
' Sk_SalesmanBillsToTemp returns text. Each dialog must be read before it is closed, and the four
' product lists must be built in that order because each later list excludes the earlier ones. The
' run's settings go into a new DispRecord row and, with the raised DispStack, back to the caller
' through retval11, while ProductLedgerBySalesMan_Time_Original fills myform.
Option Strict Off
Option Explicit On
Imports ADODB.OleDb
Partial Public Class EvneVex
	''' <summary>
	''' Returns retval11, holding the raised stack number under key "1" and the record array under
	''' key "2", or Nothing when the routine leaves early through one of its Exit Function paths;
	''' LoginOperator, RptMenuPath and RptLegend are only forwarded to the report routine.
	''' </summary>
	Function ProductLedgerBySalesMan_Time_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		Dim i As Object
		Dim salesmani As String
		Dim count As Integer
		Dim pcodetempstring As Integer
		' A statement that throws is skipped and the next one runs, so a failed query, a missing
		' grid cell or an empty recordset does not stop the routine; the affected variables keep
		' their earlier or default contents.
		On Error Resume Next
		Dim PmsErrorLog As New clsPmsErrorLog
		'UPGRADE_WARNING: New ADODB.Connection is new and has different default property values in VB.NET. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="DFCDE711-9694-47D7-9C50-45A99CD8E91E"'
		Dim rsconn As New ADODB.Connection
		' This ADO connection serves the company lookup, both dialogs and the final party lookup,
		' and it is closed on the dialog-reject exits, the date-dialog exits and at the end; the
		' product-list queries open their own OleDb connections instead.
		rsconn.Open(constring)

		''''''''''''''''''''''''''
		'Refresh existing grid
		''''''''''''''''''''''''
		myform.mshflexgrid1.rows = 0
		' The target grid is emptied of rows and columns first, so output from an earlier run on
		' the same form does not mix with this one.
		myform.mshflexgrid1.set_cols(0)

		''''for sales man----------------
		myform.Label3.Text = ""
		' The label and the form caption are blanked before the new report writes to the form.
		myform.text = ""

		'''''''''''''''''''''''''''''''''''''''
		Dim alphadatefrom As String
		Dim partystring, colheaders, colwidths, colparts As String
		Dim opt1, opt1title, opt1width, opt1parts As String
		Dim opt2, opt2title, opt2width, opt2parts, opt3 As String
		Dim dialogtitle As String
		Dim dbcmd As String
		Dim cmd As String
		Dim alphadateto1 As String
		Dim fromdate As Date
		Dim TY, slen, BarCd, investment, count1 As Integer
		Dim retvalstring As String
		Dim cmd1, salecmd, cmd2, cmd3, cmd4 As String
		Dim invtypetitle, invtypewidth, invtypeparts As String
		Dim ratetype As String
		Dim dispp1 As Integer
		Dim word As String

		Dim rs As New ADODB.Recordset
		Dim rs4 As New ADODB.Recordset
		' One DataTable is reused for every product-list lookup; Clear before each Fill removes
		' the previous rows, so a list does not carry products from the query before it.
		Dim PartyDT As New DataTable
		Dim temppnolist As String = ""
		' Each pnoList string holds comma-separated pno1 values ready to paste into an SQL IN
		' (...) clause, for example "12,15,40"; an empty string means no product.
		Dim pnoListLedger As String = ""
		Dim pnoListSale As String = ""
		Dim pnoListcmpOrderdetail As String = ""
		Dim pnoListOrderIndetail As String = ""
		Dim pnoListTransferout As String = ""

		'''''''''''''''For date Dialog
		cdt1 = cddt1
		' cdt1 and cdt2 are declared outside this method, so they keep a period between calls;
		' here the incoming cddt1 and cddt2 overwrite them before any check.
		cdt2 = cddt2

		Dim response As System.Windows.Forms.DialogResult
		' With UseReportDateUniv False the date dialog is shown on every run, after cdt1 and cdt2
		' receive the company's yearfrom and yearto when no period is set; otherwise the dialog
		' appears only when no period has been set yet.
		If UseReportDateUniv = False Then
			'''''''If No use of Report Date    Then

			Dim rsdb As ADODB.Recordset
			rsdb = New ADODB.Recordset
			dbcmd = "SELECT yearfrom, yearto,prefix From company"
			' Only the first company row is read, through the Fields calls below.
			rsdb.Open(dbcmd, rsconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
			'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			If (IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM")) Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
				'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				'''take period after checking
				cdt1 = rsdb.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rsdb.Fields("yearto").Value
				cdt1.AddDays(1)
				fromdate = CDate(rsdb.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rsdb.Close()

			' A return value of 5 from Sk_CallDateDialog ends the report with the connection
			' closed; any other value carries on with whatever cdt1 and cdt2 hold afterwards.
			If Sk_CallDateDialog(constring, 0) = 5 Then rsconn.Close() : Exit Function
		Else
			''''''Call for DATE once for all modules
			''''''''''''''''''''''''''''''''''''''''''
			'''''''''''''''''If date is not yet selected
			''''''''''''''''''''''''''''''''''''''''''

			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
				' Same exit rule as above. The dialog is reached only when either date equals
				' CDate("12:00:00 AM"), which is the Date default (midnight of 1/1/0001) and so
				' marks a period that was never set.
				If Sk_CallDateDialog(constring, 0) = 5 Then rsconn.Close() : Exit Function
			End If

		End If
		' Dates are formatted month first because they go between # marks in Jet/Access SQL, which
		' reads such literals as month/day/year; for example the 5th day of the 4th month becomes
		' 04/05 followed by the year.
		alphadatefrom = Format(cdt1, "MM/dd/yyyy")
		alphadateto1 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		If Not IsDate(cdt1) Then Exit Function
		If Not IsDate(cdt2) Then Exit Function

		''''For Sales Cusparty Form''''''''''
		'''''''''Value to be passed'''''''''''''''''''''''''

StartHere:
		' Builds the salesman dialog: parties with accounttype 30 and status 'Continue', ordered
		' by name. StartHere is jumped back to when the user confirms after ticking nobody, so the
		' whole dialog is rebuilt each time.
		partystring = "select party.pname as pname, party.pcode as pcode  from party where accounttype = 30 and status='Continue' order by Pname"
		colheaders = "Sales Man, Pcode"
		colwidths = "3000,2000"
		colparts = "1,1"
		' Each opt string feeds one option grid of the dialog, and those grids are read back below
		' by row number, so reordering the items here changes which setting each row controls.
		opt1 = "Order Challan,|SL|All Data"
		opt1title = "Report Type"
		opt1width = "3000"
		opt1parts = "1"
		opt2 = "|SL|Sales Return"
		opt2title = "Select Type"
		opt3 = "|SL|Use Case"
		opt2width = "3000"
		opt2parts = "1"
		dialogtitle = "select Salesman Wise Challan Report"
		' Sk_LoadCusparty shows SK_FrmCusparty; the code below reads its grids and check boxes
		' after the call returns, so the form must stay open until every setting has been read.
		Sk_LoadCusparty(partystring, 0, colheaders, colwidths, colparts, 2, rsconn, 0, "", "Use Ready Stock", opt1, 1, opt1title, opt1width, opt1parts, 2, rsconn, opt2, 1, opt2title, opt2width, opt2parts, 1, rsconn, opt3, 1, opt2title, opt2width, opt2parts, 1, rsconn, "", 0, 0, 0, 0, 0, 0, 0, False, dialogtitle, "", "", False)
		' A ticked reject box ends the report with the connection closed.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			rsconn.Close()
			Exit Function
		End If

		''''''''''''''''''''''For current SalesMan Wise
		count1 = 0
		' A grid holding only its header row offers no salesman, so the report stops here.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
		' Rows whose column 1 reads 1 are ticked, and their column 3 values are joined with
		' commas. For example, ticked rows holding 101 and 104 give salesmani "101,104", which is
		' pasted unquoted into every salespersonno IN (...) clause; count and count1 count the
		' ticked rows.
		For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
				If salesmani = "" Then
					salesmani = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
				Else
					salesmani = salesmani & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
				End If
				count = count + 1
				count1 = count1 + 1
			End If
		Next i
		' response starts as Cancel, so it holds a defined value when no message box is shown.
		response = System.Windows.Forms.DialogResult.Cancel
		' An empty selection asks the user: OK closes the dialog and jumps back to StartHere to
		' reopen it, and Cancel ends the routine.
		If salesmani = "" Then
			response = MsgBox("No SalesPerson Selected!!, " & vbNewLine & " Select Cancel to Exit...", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Information")
			If response = System.Windows.Forms.DialogResult.OK Then
				SK_FrmCusparty.Close()
				GoTo StartHere
			Else
				Exit Function
			End If
		End If

		' slen is 1 when row 1 of MSHFlexGrid2 is ticked and 0 otherwise; if both rows are ticked,
		' row 1 wins because of the If/ElseIf order.
		slen = 0
		If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
			slen = 1
		ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
			slen = 0
		End If

		BarCd = 0
		TY = 1
		' TY follows row 1 of MSHFlexGrid4 and defaults to 1; BarCd below follows row 1 of
		' MSHFlexGrid3. Both values are only passed on to the report routine and DispRecord.
		If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
			TY = 1
		Else
			TY = 0
		End If

		If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
			BarCd = 1
		End If

		' investment follows the dialog's Check1 box and later selects the product-name listing
		' query.
		investment = 0
		If SK_FrmCusparty.Check1.Checked = True Then
			investment = 1
		End If

		' The dialog is closed only after all its grids and boxes are read, because the second
		' dialog reuses the same form and would replace their contents.
		SK_FrmCusparty.Close()

		'''''''''for sales
		retvalstring = Sk_SalesmanBillsToTemp(salesmani, cdt1, cdt2, constring, 0, 0)
		' When investment and slen are both set, the pair is treated as slen alone, so the query
		' choice sees at most one flag. For example, investment=1 with slen=1 becomes investment=0
		' with slen=1 and picks the company-order-only query.
		If investment = 1 And slen = 1 Then
			investment = 0
		End If

		' Four per-source queries list pno1 for the chosen salesmen and period: sale and
		' transfer-out filter on invdate, while order-in and company order filter on their [date]
		' column.
		pnoListSale = "select saledetail.pno1 as pno1 from (saledetail left join sale on saledetail.invno = sale.invno) where Sale.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and sale.salespersonno in (" & salesmani & ")  "
		pnoListTransferout = "select transferoutdetail.pno1 as Pno1 from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno) where Transferout.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and transferout.salespersonno in (" & salesmani & ") "
		pnoListOrderIndetail = "SELECT OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# "
		pnoListcmpOrderdetail = "select companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# "

		'Sale/Sale return
		cmd = "Select distinct pno1 from (" & pnoListSale & " Union " & pnoListTransferout & " Union " & pnoListOrderIndetail & " Union " & pnoListcmpOrderdetail & ")"
		' The union of the four sources becomes pnoListLedger, the full set of products any chosen
		' salesman touched in the period, and every later list is limited to it.
		PartyDT.Clear()
		' Each query runs on its own OleDbConnection built from constring; Fill opens a closed
		' connection itself and closes it when done.
		Using rsadodaset As Object = New OleDbDataAdapter(cmd, New OleDbConnection(constring.ToString))
			rsadodaset.Fill(PartyDT)
		End Using
		' ''''''''''Adding PNOLIST into A STRING
		word = ","
		' Joins the pno1 value of every returned row with commas: rows 12, 15 and 40 give
		' "12,15,40", and no rows give an empty string.
		temppnolist = String.Join(word, (From row In PartyDT.Rows Select row.item("pno1")).ToArray())
		pnoListLedger = temppnolist.ToString
		PartyDT.Dispose()

		'' '''''''''''''''''''''basic of same pnolist in sale and ledger
		cmd = "select distinct saledetail.pno1 as pno1 from (saledetail left join sale on saledetail.invno = sale.invno) where Sale.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and sale.salespersonno in (" & salesmani & ") and saledetail.pno1 in(" & pnoListLedger & ") "
		' Products sold in the period form pnoListSale, the first-priority source.
		PartyDT.Clear()
		Using rsadodaset As Object = New OleDbDataAdapter(cmd, New OleDbConnection(constring.ToString))
			rsadodaset.Fill(PartyDT)
		End Using
		word = ","
		temppnolist = String.Join(word, (From row In PartyDT.Rows Select row.item("pno1")).ToArray())
		pnoListSale = temppnolist.ToString
		PartyDT.Dispose()

		''''''''''''''''''For Transferout
		If pnoListSale <> "" Then
			' Transfer-out products leave out those already in pnoListSale. The NOT IN clause is
			' dropped when the sale list is empty, because NOT IN () with no values is not valid
			' SQL.
			cmd = "select distinct transferoutdetail.pno1 as Pno1 from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno) where Transferout.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and transferout.salespersonno in (" & salesmani & ") and transferoutdetail.pno1 in(" & pnoListLedger & ") and transferoutdetail.pno1 not in(" & pnoListSale & ")"
		Else
			cmd = "select distinct transferoutdetail.pno1 as Pno1 from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno) where Transferout.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and transferout.salespersonno in (" & salesmani & ") and transferoutdetail.pno1 in(" & pnoListLedger & ") "
		End If
		PartyDT.Clear()
		Using rsadodaset As Object = New OleDbDataAdapter(cmd, New OleDbConnection(constring.ToString))
			rsadodaset.Fill(PartyDT)
		End Using

		'''For  Transferout List
		word = ","
		temppnolist = String.Join(word, (From row In PartyDT.Rows Select row.item("pno1")).ToArray())
		pnoListTransferout = temppnolist.ToString
		PartyDT.Dispose()

		'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		''''''' For CMP Left after Sale And TR
		If pnoListSale <> "" And pnoListTransferout <> "" Then
			' Company-order products leave out both earlier lists. The four branches cover every
			' combination of those two lists being empty or not, adding a NOT IN clause only for a
			' non-empty list.
			cmd = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and companyorderdetail.pno1 in(" & pnoListLedger & ") and companyorderdetail.pno1 not in(" & pnoListSale & ") and companyorderdetail.pno1 not in(" & pnoListTransferout & ")"
		ElseIf pnoListSale <> "" Then
			cmd = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and companyorderdetail.pno1 in(" & pnoListLedger & ") and companyorderdetail.pno1 not in(" & pnoListSale & ") "
		ElseIf pnoListTransferout <> "" Then
			cmd = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and companyorderdetail.pno1 in(" & pnoListLedger & ") and companyorderdetail.pno1 not in(" & pnoListTransferout & ") "
		Else
			cmd = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and companyorderdetail.pno1 in(" & pnoListLedger & ") "
		End If
		PartyDT.Clear()
		Using rsadodaset As Object = New OleDbDataAdapter(cmd, New OleDbConnection(constring.ToString))
			rsadodaset.Fill(PartyDT)
		End Using

		'' For CMP Left after Sale And Tr
		word = ","
		temppnolist = String.Join(word, (From row In PartyDT.Rows Select row.item("pno1")).ToArray())
		pnoListcmpOrderdetail = temppnolist.ToString
		PartyDT.Dispose()

		''''For ORder Then Sale And TR
		If pnoListcmpOrderdetail <> "" And pnoListSale <> "" And pnoListTransferout <> "" Then
			' Order-in products leave out all three earlier lists, with the eight branches
			' covering the empty and non-empty combinations. For example, if product 12 appears in
			' sales and order-in and product 40 only in order-in, the result is pnoListSale "12"
			' and pnoListOrderIndetail "40".
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListSale & ") and Orderindetail.pno1 not in(" & pnoListTransferout & ") and Orderindetail.pno1 not in(" & pnoListcmpOrderdetail & ")"
		ElseIf pnoListcmpOrderdetail <> "" And pnoListSale <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListSale & ") and Orderindetail.pno1 not in(" & pnoListcmpOrderdetail & ")"
		ElseIf pnoListcmpOrderdetail <> "" And pnoListTransferout <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListTransferout & ") and Orderindetail.pno1 not in(" & pnoListcmpOrderdetail & ")"
		ElseIf pnoListSale <> "" And pnoListTransferout <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListSale & ") and Orderindetail.pno1 not in(" & pnoListTransferout & ")"
		ElseIf pnoListSale <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListSale & ") "
		ElseIf pnoListTransferout <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListTransferout & ") "
		ElseIf pnoListcmpOrderdetail <> "" Then
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") and Orderindetail.pno1 not in(" & pnoListcmpOrderdetail & ") "
		Else
			cmd = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and Orderindetail.pno1 in(" & pnoListLedger & ") "
		End If
		PartyDT.Clear()
		Using rsadodaset As Object = New OleDbDataAdapter(cmd, New OleDbConnection(constring.ToString))
			rsadodaset.Fill(PartyDT)
		End Using
		word = ","
		temppnolist = String.Join(word, (From row In PartyDT.Rows Select row.item("pno1")).ToArray())
		pnoListOrderIndetail = temppnolist.ToString
		PartyDT.Dispose()

		' An empty list becomes "0" so that the IN (...) clauses in the grouped queries stay
		' valid; such a clause then matches only a product whose pno1 is 0.
		If pnoListSale = "" Then
			pnoListSale = "0"
		End If
		If pnoListTransferout = "" Then
			pnoListTransferout = "0"
		End If
		If pnoListcmpOrderdetail = "" Then
			pnoListcmpOrderdetail = "0"
		End If
		If pnoListOrderIndetail = "" Then
			pnoListOrderIndetail = "0"
		End If

		'salerate
		ratetype = "PurchaseRate"
		' An empty result from Sk_SalesmanBillsToTemp leads to a second dialog for invoice type
		' and rate type, then to the grouped multi-source query. Any other result skips the dialog
		' and builds cmd from the temp table's dstring invoice numbers joined to sale and
		' saledetail.
		If retvalstring = "" Then
			cmd = "|SL|Sale, Transferout"
			invtypewidth = "2000"
			invtypeparts = "1"
			invtypetitle = "Select Type"
			opt2 = "|SL|PurchaseRate, SaleRate, Mrp, NetRate, TradeRate, InstRate"
			opt2title = "Rate Type"
			opt2width = "2000"
			opt2parts = "1"
			dialogtitle = "Select Invoice Type"
			' The second dialog reuses SK_FrmCusparty, so from here MSHFlexGrid1 holds the
			' invoice-type rows and MSHFlexGrid3 holds the rate-type rows, not the salesman data
			' read earlier.
			Sk_LoadCusparty(cmd, 1, invtypetitle, invtypewidth, invtypeparts, 1, rsconn, 0, "", "", "", 0, "", "", "", 0, Nothing, opt2, 1, opt2title, opt2width, opt2parts, 2, rsconn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, dialogtitle, "", "", False)
			' Rejecting this dialog also ends the report with the connection closed.
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				rsconn.Close()
				Exit Function
			End If
			''''''''''''''''''''''''''''''''''''''''''''''''''
			salecmd = "select saledetail.pno1 as pno1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe22,sum((quantity+freequantity+repqty) * saledetail.rate) AS qwe55,saledetail.mrp as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,Product.NoofCase from (saledetail left join sale on saledetail.invno = sale.invno)left join Product on saledetail.pno1 = product.pno1 where Sale.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and sale.salespersonno in (" & salesmani & ") and saledetail.pno1 in(" & pnoListSale & ") group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "

			' Every per-source query returns the same twelve columns in the same order and fills
			' only its own trio (qwe for sale and transfer-out, co for company order, ord for
			' order-in), with zeros elsewhere, so the results can be unioned and summed per
			' product. Quantity is quantity+freequantity+repqty, and value is that quantity times
			' rate: 10+2+0 at rate 5 gives 12 and 60.
			cmd1 = "select transferoutdetail.pno1 as Pno1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe22,sum((quantity+freequantity+repqty) * transferoutdetail.rate) AS qwe55,transferoutdetail.mrp as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,Product.NoofCase from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno)left join Product on transferoutdetail.pno1 = product.pno1 where Transferout.invdate between  # " & alphadatefrom & "# and # " & alphadateto1 & "# and transferout.salespersonno in (" & salesmani & ") and transferoutdetail.pno1 in(" & pnoListTransferout & ") group by transferoutdetail.pno1,product.pname, transferoutdetail.mrp,noofcase "

			' Order-in quantity is quantity+free, and only products in pnoListOrderIndetail are
			' taken.
			cmd2 = "SELECT OrderIndetail.pno1 AS pnO1, product.pname AS prod,0 as qwe22,0 as qwe55,0 as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2, sum(OrderIndetail.quantity+OrderIndetail.free) AS ordqwe22, sum((OrderIndetail.quantity+OrderIndetail.free)* OrderIndetail.rate) AS ordqwe55, OrderIndetail.mrp as ordMsale2, product.noofcase AS noofcase FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in (" & salesmani & ") and OrderIn.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and OrderIndetail.pno1 in(" & pnoListOrderIndetail & ") group by OrderIndetail.pno1,product.pname,OrderIndetail.mrp,product.noofcase"

			' Company-order rows are limited to pnoListcmpOrderdetail, so a product already
			' claimed by sale or transfer-out adds nothing here.
			cmd3 = "select companyorderdetail.pno1 as pnO1,product.pname as prod,0 as qwe22,0 as qwe55,0 as MSale2,sum(companyorderdetail.quantity+companyorderdetail.free) as coqwe22, sum((companyorderdetail.quantity+companyorderdetail.free)*companyorderdetail.rate) as coqwe55,companyorderdetail.mrp as comsale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,product.noofcase as noofcase from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "# and companyorderdetail.pno1 in(" & pnoListcmpOrderdetail & ") group by companyorderdetail.pno1,product.pname,companyorderdetail.mrp,product.noofcase"

			' Same as the query above but without the product-list filter, so it covers every
			' company-order product of the chosen salesmen in the period, whatever the priority
			' lists hold.
			cmd4 = "select companyorderdetail.pno1 as pnO1,product.pname as prod,0 as qwe22,0 as qwe55,0 as MSale2,sum(companyorderdetail.quantity+companyorderdetail.free) as coqwe22, sum((companyorderdetail.quantity+companyorderdetail.free)*companyorderdetail.rate) as coqwe55,companyorderdetail.mrp as comsale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,product.noofcase as noofcase from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in (" & salesmani & ") and companyorder.[date] between # " & alphadatefrom & "# and # " & alphadateto1 & "#  group by companyorderdetail.pno1,product.pname,companyorderdetail.mrp,product.noofcase"


			' The code treats row 1 of the invoice-type grid as Sale and row 2 as Transferout.
			' With neither ticked, all four sources are used; row 1 leaves out transfer-out, and
			' row 2 leaves out sale; with both ticked, the row 1 branch is taken.
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0)) Then
				If investment = 1 And slen = 0 Then
					' With investment set, cmd lists each salesman's distinct product numbers and
					' names across the sources, with no date filter and no priority lists, ordered
					' by name.
					cmd = " select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & salesmani & ")  " & " union" & " select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & salesmani & ")  " & " union" & " select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & salesmani & ")  " & " union" & " select distinct(transferoutdetail.pno1), product.pname AS prod from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & salesmani & ") " & " order by prod,pno1"

				ElseIf investment = 0 And slen = 1 Then
					' With slen set, only the unfiltered company-order query is summed.
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & cmd4 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				Else
					' The outer query sums each column per product, name, case count and MRP
					' triple, so a product sold at two MRPs gives two rows. Because the priority
					' lists do not overlap, a product's figures come from a single source: product
					' 12 above shows sale quantities with order-in zeros.
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & salecmd & " Union " & cmd1 & " Union " & cmd2 & " Union " & cmd3 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				End If

				' pcodetempstring is 3, 1 or 2 depending on the branch taken and is only passed
				' on, to the report routine and DispRecord slot 14.
				pcodetempstring = 3 'Product from Sale, Ledger salePno have to be same
			ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then    ''from Sale
				If investment = 1 And slen = 0 Then
					cmd = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & salesmani & ")    union select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & salesmani & ")    union select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & salesmani & ")    order by prod,pno1"

				ElseIf investment = 0 And slen = 1 Then
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & cmd4 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				Else
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & salecmd & " Union " & cmd2 & " Union " & cmd3 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				End If
				pcodetempstring = 1
			ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
				''''''''''''''''''''''From Salereturn , order , CmpOrder
				If investment = 1 And slen = 0 Then
					cmd = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & salesmani & ")  " & " union" & " select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & salesmani & ")  " & " union" & " select distinct(transferoutdetail.pno1), product.pname AS prod from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & salesmani & ")" & "  order by prod,pno1 "

				ElseIf investment = 0 And slen = 1 Then
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & cmd4 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				Else
					cmd = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & cmd1 & " Union " & cmd2 & " Union " & cmd3 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
				End If
				pcodetempstring = 2
			End If


			' The rate-type rows are tested in order and each tick overwrites the previous value,
			' so the highest ticked row decides; with none ticked, "PurchaseRate" stays.
			ratetype = "PurchaseRate"
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
				ratetype = "purchaserate+Excise"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
				ratetype = "salerate"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
				ratetype = "mrp"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1) = 1 Then
				ratetype = "netrate"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(5, 1) = 1 Then
				ratetype = "traderate"
			End If
			If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(6, 1) = 1 Then
				ratetype = "instrate"
			End If

		Else

			''''''''''''''''''''''''''''''''''''''''''''''''''''''''From Temp
			'Formed for ledger SuchType
			cmd = "select saledetail.pno1 as PNO1,product.Pname as Prod, sum(quantity+freequantity+repqty) as qwe2,sum((quantity+freequantity+repqty) * saledetail.rate) AS qwe5,saledetail.mrp as MSale,0 as coqwe2,0 as coqwe5,0 as coMSale,0 as ordqwe2,0 as ordqwe5,0 as ordMSale,Product.NoofCase from ((temp left join sale on temp.dstring=sale.invno) left join saledetail on sale.invno=saledetail.invno) left join Product on saledetail.pno1 = product.pno1 where temp.dstring<>'' group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "
		End If

		dispp1 = 0
		cddt1 = cdt1
		cddt2 = cdt2

		' Looks up the chosen salesmen in party by pcode; only the first row is used below, and
		' the row order is left to the provider.
		cmd1 = "select party.pname,party.pcode from party where party.pcode in(" & salesmani & ")"
		rs.Open(cmd1, rsconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

		'UPGRADE_WARNING: Couldn't resolve default property of object DispStack. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispStack = DispStack + 1
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 0). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 0) = "Road Challan|PMS|" & 5
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 1). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 1) = myform
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 2). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 2) = constring
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 3). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 3) = alphadatefrom
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 4). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 4) = alphadateto1
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 5). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 5) = CStr(cdt1)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 6). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 6) = CStr(cdt2)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 7). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 7) = salesmani
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 8). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 8) = CStr(slen)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 9). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 9) = CStr(BarCd)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 10). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 10) = CStr(investment)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 11). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 11) = cmd
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 12). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 12) = ratetype
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 13). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 13) = retvalstring
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 14). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 14) = CStr(pcodetempstring)
		'UPGRADE_WARNING: Couldn't resolve default property of object DispRecord(DispStack, 15). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		DispRecord(DispStack, 15) = CStr(TY)

		''''''''''''''''''''''''''''''''
		rs.MoveFirst()

		' salesmani is replaced by the first returned pcode. ProductLedgerBySalesMan_Time_Original
		' therefore receives a single code, while DispRecord slot 7 keeps the full comma list and
		' cmd keeps every salesman in its IN clauses.
		salesmani = rs.Fields("pcode").Value
		' The report routine gets the period both as text and as dates, plus the flags, the query
		' text, the rate type and the temp result, and fills myform from them.
		ProductLedgerBySalesMan_Time_Original(myform, constring, alphadatefrom, alphadateto1, cdt1, cdt2, salesmani, slen, BarCd, investment, cmd, ratetype, retvalstring, pcodetempstring, TY, LoginOperator, RptMenuPath, RptLegend)

		rs.Close()

		''''''''''''''''''''''''''
		retval11.Clear()
		' DispStack is passed ByVal, so its increment reaches the caller only through key "1". The
		' DispRecord row under key "2" holds sixteen values for this run: the caption "Road
		' Challan|PMS|5", the form, the connection string, both date formats, both dates, the
		' salesman list, slen, BarCd, investment, cmd, ratetype, retvalstring, pcodetempstring and
		' TY. MisReport_Click copies keys "1" and "2" back into its own fields.
		retval11.Add("1", DispStack) 'Stack No
		retval11.Add("2", DispRecord) 'All Record
		' The shared connection is closed only after the report routine and the party recordset
		' are finished with it.
		rsconn.Close()
		ProductLedgerBySalesMan_Time_Main = retval11
	End Function

End Class
