' Builds an MRP-wise sales summary into a form's hierarchical flex grid from sale records,
' transfer-out records or both, for a date range and a list of salesman, party or district codes.
' ToSqlValueList first turns the caller's code list into a SQL IN list. An inner query per source
' works out sale amount, two percentage discounts split from an "a+b" string, cases and weight,
' and an outer query re-sums these by product and MRP, and by group name when grouping is on. The
' sorted rows are then written to the grid while per-group and report-wide totals are kept, with
' group header, subtotal and grand total rows inserted along the way.
Option Strict Off
Option Explicit On
Imports MSHierarchicalFlexGridLib
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

	''' <summary>
	''' ReportFor picks the filter column: 1 is sale/transferout salespersonno, 2 is pcode, 3 is the
	''' party's district. DataFrom 1 reads sales, 2 reads transfer-outs, and any other value reads
	''' both through UNION ALL. With isGroup, rows are grouped and subtotalled by party name (1, 2)
	''' or district name (3), and 'BLANK' is used where the join finds no name.
	''' </summary>
	Public Sub AS_RaiseReport_241111(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal ItemCode As String, ByVal isGroup As Boolean, ByVal DataFrom As Integer, ByVal ReportFor As Integer, ByVal loginoperator As String)
		' Every runtime error resumes at the next statement. If rs1.Open fails, for example,
		' rs1.State is not 1, the row loop is skipped and the grid keeps only its header.
		On Error Resume Next
		Dim ShowScreen As Object
		Dim eh As New clsPmsErrorLog
		Dim cn1 As New ADODB.Connection
		' The connection stays open for the whole report. It is closed at the end, or in the
		' cancel branch inside the loop.
		cn1.Open(constring)
		Dim iGroupName, xPname, ctitle, xProcessMsg, xDataSource As String
		Dim ixTotSaleAmt, ixTotDis1Amt, ixwindow, xBatchToPrint, ixTotSaleAmt2, xGroupName As String
		Dim isize As Double
		Dim xTotQty, xTotSaleAmt, xTotDis1Amt, xTotDis2Amt, xTotODis, xTotNetAmt, xTotCases, xTotWt As Double
		Dim xTotQty1, xTotSaleAmt1, xTotDis1Amt1, xTotDis2Amt1, xTotODis1, xTotNetAmt1, xTotCases1, xTotWt1 As Double
		Dim xTotFreeQty, xTotFreeQty1 As Double
		Dim tsql As String
		Dim gstr, xbatchtoprint2, xbatchtoprint1, xbatchtoprint3, ReportHead, GroupWise, sqlstring, sqlstring1, xbatchtoprint4, DataID, DataFromHead As String
		Dim xGrandTots, xTotODis4, xTotODis2, xPage As Double
		Dim TotalCount As Long
		Dim nextrno, ProcessID As Integer
		Dim rs1 As New ADODB.Recordset
		ReportHead = ""
		' An empty code list becomes "" and then "NULL", and malformed input comes back as "NULL"
		' directly, so the filter becomes "in (NULL)" and matches no rows.
		ItemCode = ToSqlValueList(ItemCode)
		If ItemCode = "" Then ItemCode = "NULL"

		' ShowScreen is never assigned, so it holds Nothing. Under late binding that compares
		' equal to 0, and the form is shown.
		If ShowScreen = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		' ReportHead is still empty here because the report names are set further down, so the
		' label shows only the date range.
		myform.Label3.Text = ReportHead & "  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Text = "|| SM-HQ-PY MRP WISE SALE RPT (Special Report) ||"
		With myform
			With .MSHFlexGrid1
				'set column header
				.set_Cols(11)
				.Rows = 0
				.Rows = .Rows + 1
				.set_TextMatrix(.Rows - 1, 0, "PARTY / PRODUCT / HQtr / SALESMAN")
				.set_ColWidth(0, 4200)
				.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
				.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
				.set_TextMatrix(.Rows - 1, 1, "MRP")
				.set_ColWidth(1, 1200)
				.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 2, "QTY")
				.set_ColWidth(2, 1000)
				.set_ColAlignment(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 3, "FREE")
				.set_ColWidth(3, 1000)
				.set_ColAlignment(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 4, "SALE AMT")
				.set_ColWidth(4, 1500)
				.set_ColAlignment(4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(4, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 5, "DISC1 AMT")
				.set_ColWidth(5, 1500)
				.set_ColAlignment(5, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(5, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 6, "DISC2 AMT")
				.set_ColWidth(6, 1500)
				.set_ColAlignment(6, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(6, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 7, "OTHER DISC")
				.set_ColWidth(7, 1500)
				.set_ColAlignment(7, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(7, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 8, "NET AMT")
				.set_ColWidth(8, 1500)
				.set_ColAlignment(8, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(8, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 9, "CASE")
				.set_ColWidth(9, 1000)
				.set_ColAlignment(9, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(9, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_TextMatrix(.Rows - 1, 10, "WEIGHT")
				.set_ColWidth(10, 1000)
				.set_ColAlignment(10, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
				.set_ColAlignmentFixed(10, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

				' In group mode a blank row 1 follows the header, which is why the final selection
				' moves to row 2 instead of row 1.
				If isGroup = True Then
					.Rows = .Rows + 1
					'format The Grid
				End If

				sqlstring1 = ""
				' Ordering by group first keeps each group's rows together. The group-change check
				' inside the loop relies on this to emit exactly one header per group.
				If isGroup = True Then
					sqlstring1 = " order by groupname,pname,mrp"
				Else
					sqlstring1 = " order by pname,mrp"
				End If

				xbatchtoprint2 = ""
				xGroupName = ""
				xbatchtoprint1 = ""
				xbatchtoprint4 = ""

				ixwindow = " iif(transferoutdetail.batchtoprint='',trim(str(transferoutdetail.discountper))+'+0',transferoutdetail.batchtoprint) "
				xBatchToPrint = "xBatchToPrint"
				ixTotSaleAmt2 = ixwindow
				' batchtoprint carries the two discount percentages as "left+right". When it has
				' no '+' or is null, discountper with "+0" is used instead, so a discountper of 5
				' gives "5+0".
				xbatchtoprint2 = ", iif(instr(saledetail.batchtoprint, '+') = 0 OR saledetail.batchtoprint IS NULL, trim(str(saledetail.discountper)) + '+0', saledetail.batchtoprint) AS xBatchToPrint, "
				xbatchtoprint3 = ", iif(instr(transferoutdetail.batchtoprint, '+') = 0 OR transferoutdetail.batchtoprint IS NULL, trim(str(transferoutdetail.discountper)) + '+0', transferoutdetail.batchtoprint) AS xBatchToPrint, "
				' LeftSide and RightSide split the string at '+'. Dis1Amt applies the left
				' percentage to saleamt, and Dis2Amt applies the right percentage to what remains.
				' For saleamt 1000 and "10+5": Dis1Amt = 100 and Dis2Amt = (1000-100)*5/100 = 45.
				xbatchtoprint1 = xbatchtoprint2 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"
				xbatchtoprint4 = xbatchtoprint3 & " mid(xBatchToPrint,1,instr(xBatchToPrint,'+')-1) as LeftSide, mid(xBatchToPrint,instr(xBatchToPrint,'+')+1,len(xBatchToPrint)) as RightSide, (saleamt*leftside/100) as Dis1Amt, (saleamt-Dis1Amt)*RightSide/100 as Dis2Amt"
				' Cases divides all units, paid and free, by the product's units per case, and
				' gives 0 when noofcase is not positive so no division by zero happens. For 240
				' units and noofcase 24 that is 10 cases. Weight is units times the product's
				' weight.
				ixTotSaleAmt = "  iif([product].[noofcase] > 0,SUM(saledetail.quantity+Saledetail.freequantity)/[product].[noofcase],0) as Cases,SUM(saledetail.quantity+Saledetail.freequantity)*[product].[weight] as Weight "
				ixTotDis1Amt = "  iif([product].[noofcase] > 0,SUM(transferoutdetail.quantity+transferoutdetail.freequantity)/[product].[noofcase],0) as Cases,SUM(transferoutdetail.quantity+transferoutdetail.freequantity)*[product].[weight] as Weight "

				' Each inner query groups by batchtoprint and discountper as well as product and
				' MRP, so every discount scheme gets its own Dis1Amt/Dis2Amt row before the outer
				' query adds them up.
				If ReportFor = 1 Then
					' Dates go inside # # as MM/dd/yyyy literals, so the database reads them the
					' same way whatever the machine locale. BETWEEN includes both end dates.
					DataFromHead = "SELECT [product].[pname], saledetail.mrp, SUM(saledetail.quantity) AS TotQty,  SUM(saledetail.freequantity) AS FreeQty, SUM(saledetail.quantity * saledetail.rate) AS SaleAmt " _
					& xbatchtoprint1 _
					& ", SUM(saledetail.quantity * saledetail.rate - saledetail.discount) AS NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis , iif(party.pname IS NULL, 'BLANK', party.pname) AS GroupName, " & ixTotSaleAmt _
					& "  FROM    (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT OUTER JOIN party ON sale.salespersonno = party.pcode) LEFT OUTER JOIN product ON saledetail.pno1 = [product].[pno1]) where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND sale.salespersonno in (" & ItemCode & ") GROUP BY [product].[pname], saledetail.mrp, saledetail.batchtoprint,party.pname,[product].[noofcase],[product].[weight],saledetail.discountper"

					' The transfer-out query returns the same columns in the same order as the
					' sale query, which the UNION ALL for DataFrom values other than 1 and 2
					' requires.
					DataID = "SELECT [product].[pname], transferoutdetail.mrp, SUM(transferoutdetail.quantity) AS TotQty,  SUM(transferoutdetail.freequantity) AS FreeQty, SUM(transferoutdetail.quantity * transferoutdetail.rate) AS SaleAmt " _
					& xbatchtoprint4 _
					& ", SUM(transferoutdetail.quantity * transferoutdetail.rate - transferoutdetail.discount) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis , iif(party.pname IS NULL, 'BLANK', party.pname) AS GroupName, " & ixTotDis1Amt _
					& "  FROM    (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT OUTER JOIN party ON transferout.salespersonno = party.pcode) LEFT OUTER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND transferout.salespersonno in (" & ItemCode & ") GROUP BY [product].[pname], transferoutdetail.mrp, transferoutdetail.discountper,transferoutdetail.batchtoprint,party.pname,[product].[noofcase],[product].[weight],transferoutdetail.discountper"

					ReportHead = "SalesMan's MRP Wise Sale Report"
				ElseIf ReportFor = 2 Then
					DataFromHead = "SELECT [product].[pname], saledetail.mrp, SUM(saledetail.quantity) AS TotQty,  SUM(saledetail.freequantity) AS FreeQty, SUM(saledetail.quantity * saledetail.rate) AS SaleAmt " _
					& xbatchtoprint1 _
					& ", SUM(saledetail.quantity * saledetail.rate - saledetail.discount) AS NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis , iif(party.pname IS NULL, 'BLANK', party.pname) AS GroupName, " & ixTotSaleAmt _
					& " FROM    (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN product ON saledetail.pno1 = [product].[pno1]) where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND sale.pcode in (" & ItemCode & ") GROUP BY [product].[pname], saledetail.mrp, saledetail.batchtoprint,party.pname,[product].[noofcase],[product].[weight],saledetail.discountper"

					DataID = "SELECT [product].[pname], transferoutdetail.mrp, SUM(transferoutdetail.quantity) AS TotQty,  SUM(transferoutdetail.freequantity) AS FreeQty, SUM(transferoutdetail.quantity * transferoutdetail.rate) AS SaleAmt " _
					& xbatchtoprint4 _
					& ", SUM(transferoutdetail.quantity * transferoutdetail.rate - transferoutdetail.discount) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis , iif(party.pname IS NULL, 'BLANK', party.pname) AS GroupName, " & ixTotDis1Amt _
					& " FROM    (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT OUTER JOIN party ON transferout.pcode= party.pcode) LEFT OUTER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND transferout.pcode in (" & ItemCode & ") GROUP BY [product].[pname], transferoutdetail.mrp, transferoutdetail.discountper,transferoutdetail.batchtoprint,party.pname,[product].[noofcase],[product].[weight],transferoutdetail.discountper"

					ReportHead = "Party's MRP Wise Sale Report"
				ElseIf ReportFor = 3 Then
					' Here the filter is on party.partydistrict reached through the party join,
					' and the group name comes from the district table.
					DataFromHead = "SELECT [product].[pname], saledetail.mrp, SUM(saledetail.quantity) AS TotQty,  SUM(saledetail.freequantity) AS FreeQty, SUM(saledetail.quantity * saledetail.rate) AS SaleAmt " _
					& xbatchtoprint1 _
					& ", SUM(saledetail.quantity * saledetail.rate - saledetail.discount) AS NetAmt,sum(saledetail.discountrs+saledetail.disfornet) as ODis , iif(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, " & ixTotSaleAmt _
					& " FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN party ON sale.pcode= party.pcode) LEFT JOIN product ON saledetail.pno1 = [product].[pno1]) LEFT JOIN district ON party.partydistrict = district.districtno where sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND party.partydistrict in (" & ItemCode & ") GROUP BY [product].[pname], saledetail.mrp, saledetail.batchtoprint,district.districtname,[product].[noofcase],[product].[weight],saledetail.discountper"

					DataID = "SELECT [product].[pname], transferoutdetail.mrp, SUM(transferoutdetail.quantity) AS TotQty,  SUM(transferoutdetail.freequantity) AS FreeQty, SUM(transferoutdetail.quantity * transferoutdetail.rate) AS SaleAmt " _
					& xbatchtoprint4 _
					& ", SUM(transferoutdetail.quantity * transferoutdetail.rate - transferoutdetail.discount) AS NetAmt,sum(transferoutdetail.discountrs+transferoutdetail.disfornet) as ODis , iif(district.districtname IS NULL, 'BLANK', district.districtname) AS GroupName, " & ixTotDis1Amt _
					& " FROM (((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN party ON transferout.pcode= party.pcode) LEFT JOIN product ON transferoutdetail.pno1 = [product].[pno1]) LEFT JOIN district ON party.partydistrict = district.districtno where transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# AND party.partydistrict in (" & ItemCode & ") GROUP BY [product].[pname], transferoutdetail.mrp, transferoutdetail.discountper,transferoutdetail.batchtoprint,district.districtname,[product].[noofcase],[product].[weight],transferoutdetail.discountper"

					ReportHead = "HQtr's MRP Wise Sale Report"
				End If

				' GroupWise adds groupname to the outer SELECT, and sqlstring adds it to the GROUP
				' BY. Both must stay in line with the groupname ordering chosen above.
				If isGroup = True Then
					GroupWise = " groupname , "
					sqlstring = " Group by groupname,pname,mrp "
				Else
					GroupWise = ""
					sqlstring = " Group by pname,mrp "
				End If

				If DataFrom = 1 Then
					' The outer query re-sums the inner rows per product and MRP. format() returns
					' text with two decimals and no thousands separator, so the amount fields
					' reach the loop as strings that Val can read whole.
					tsql = "Select " & GroupWise & " pname,mrp,format(sum(saleAmt),'########0.00') as xsaleAmt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'########0.00') as SaleAmt,format(sum(Dis1Amt),'########0.00') as Dis1Amt,  format(sum(dis2amt),'########0.00') as Dis2Amt,format(sum(NetAmt),'########0.00') as NetAmt,format(sum(odis),'########0.00') as Odis,format(sum(cases),'########0.00') as TotCase,format(sum(weight),'########0.00') as TotWt  from (" & DataFromHead & ") " & sqlstring & " " & sqlstring1
					gstr = "(Sale)"
				ElseIf DataFrom = 2 Then
					tsql = "Select " & GroupWise & " pname,mrp,format(sum(saleAmt),'#0.00') as xsaleamt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'########0.00') as SaleAmt,format(sum(Dis1Amt),'########0.00') as Dis1Amt,  format(sum(dis2amt),'########0.00') as Dis2Amt,format(sum(NetAmt),'########0.00') as NetAmt,format(sum(odis),'########0.00') as Odis,format(sum(cases),'########0.00') as TotCase,format(sum(weight),'########0.00') as TotWt  from (" & DataID & ") " & sqlstring & " " & sqlstring1
					gstr = "(Tout)"
				Else
					tsql = "Select " & GroupWise & " pname,mrp,format(sum(saleAmt),'########0.00') as xsaleamt,sum(totQty)  as TotQty,  sum(FreeQty) as FreeQty, format(sum(SaleAmt),'########0.00') as SaleAmt,format(sum(Dis1Amt),'########0.00') as Dis1Amt,  format(sum(dis2amt),'########0.00') as Dis2Amt,format(sum(NetAmt),'########0.00') as NetAmt,format(sum(odis),'########0.00') as Odis,format(sum(cases),'########0.00') as TotCase,format(sum(weight),'########0.00') as TotWt  from (" & DataFromHead & " union all " & DataID & " ) " & sqlstring & " " & sqlstring1
					gstr = "(Sale/Tout)"
				End If
				rs1 = Nothing
				rs1 = New ADODB.Recordset
				' A static cursor is opened so that RecordCount and AbsolutePosition used below
				' are available.
				rs1.Open(tsql, cn1, CursorTypeEnum.adOpenStatic)

				' Totals without a suffix belong to the current group, and those ending in 1 cover
				' the whole report. xPage counts groups and xGrandTots counts rows in the current
				' group.
				xTotQty = 0
				xTotFreeQty = 0
				xTotSaleAmt = 0
				xTotDis1Amt = 0
				xTotDis2Amt = 0
				xTotNetAmt = 0
				xTotCases = 0
				xTotWt = 0
				xTotODis = 0
				xTotQty1 = 0
				xTotFreeQty1 = 0
				xTotSaleAmt1 = 0
				xTotDis1Amt1 = 0
				xTotDis2Amt1 = 0
				xTotNetAmt1 = 0
				xTotCases1 = 0
				xTotWt1 = 0
				xTotODis1 = 0
				xPage = 0
				xGrandTots = 0
				If DataFrom = 1 Then
					xDataSource = "SALE"
				ElseIf DataFrom = 2 Then
					xDataSource = "TRANSFEROUT"
				Else
					xDataSource = "SALE/TRANSFEROUT"
				End If

				' State 1 means the recordset is open. An empty result leaves the grid with only
				' its header rows.
				If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
					xTotODis4 = 0
					Do While Not rs1.EOF
						' AbsolutePosition is 1-based. The first record opens the progress
						' display, and each later record checks pmsProcessStatus. When that
						' returns true, the recordset and connection are closed and the method
						' returns before the grid setup and user log at the end.
						nextrno = rs1.AbsolutePosition
						TotalCount = nextrno
						ctitle = "SM-HQ-PY MRP Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
						If Val(TotalCount) = 1 Then
							ProcessID = pmsSetProcess("Please Wait !!! Preparing Report.....", ctitle)
						Else
							If pmsProcessStatus(ProcessID, "") Then
								rs1.Close()
								cn1.Close()
								Exit Sub
							End If
						End If
						xProcessMsg = "Gathering Information....."

						If isGroup Then
							' A new group starts on the first row (iGroupName is still empty) or
							' when the name changes. xTotODis4 counts rows already written, so a
							' value above 0 means an earlier group needs closing.
							If iGroupName = "" Or iGroupName <> rs1!GroupName Then
								If xTotODis4 > 0 Then
									' A subtotal is written only when the closing group had more
									' than one row, because a single-row subtotal would repeat
									' that row.
									If xGrandTots > 1 Then
										'Add Two Lines (Total on Page)
										.Rows = .Rows + 2
										.set_TextMatrix(.Rows - 1, 0, "TOTAL : " & CStr(xGrandTots))
										.Row = .Rows - 1
										.Col = 0
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 2, CStr(xTotQty))
										.Row = .Rows - 1
										.Col = 2
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 3, CStr(xTotFreeQty))
										.Row = .Rows - 1
										.Col = 3
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 4, Format(xTotSaleAmt, "#0.00"))
										.Row = .Rows - 1
										.Col = 4
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 5, Format(xTotDis1Amt, "#0.00"))
										.Row = .Rows - 1
										.Col = 5
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 6, Format(xTotDis2Amt, "#0.00"))
										.Row = .Rows - 1
										.Col = 6
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 7, Format(xTotODis, "#0.00"))
										.Row = .Rows - 1
										.Col = 7
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 8, Format(xTotNetAmt, "#0.00"))
										.Row = .Rows - 1
										.Col = 8
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 9, Format(xTotCases, "#0.00"))
										.Row = .Rows - 1
										.Col = 9
										.CellFontBold = True
										.set_TextMatrix(.Rows - 1, 10, Format(xTotWt, "#0.00"))
										.Row = .Rows - 1
										.Col = 0
										.CellFontBold = True
										.Row = .Rows - 1
										isize = 10

										' Bolds every cell of the subtotal row, including the MRP
										' column, which has no value.
										For isize = 0 To (.get_Cols() - 1)
											.Col = isize
											.CellFontBold = True
										Next

									End If
									'---------------------------------------------------------------------------

									'Add Line For "Group Wise Total"
									.Rows = .Rows + 1
									'---------------------------------------------------------------------------

								End If

								' The group header row gets a yellow, bold first cell. The group
								' counters are reset here so that the next subtotal covers this
								' group only.
								.Rows = .Rows + 1

								.set_TextMatrix(.Rows - 1, 0, rs1!GroupName)
								iGroupName = rs1!GroupName
								.Row = .Rows - 1
								.Col = 0
								.CellBackColor = System.Drawing.Color.Yellow
								.CellFontBold = True
								xPname = ""
								xPage = xPage + 1
								xGrandTots = 0
								xTotQty = 0
								xTotFreeQty = 0
								xTotSaleAmt = 0
								xTotDis1Amt = 0
								xTotDis2Amt = 0
								xTotNetAmt = 0
								xTotCases = 0
								xTotWt = 0
								xTotODis = 0
							End If
						End If

						'add new line on every entry
						.Rows = .Rows + 1

						.set_TextMatrix(.Rows - 1, 0, rs1!pname)
						.set_TextMatrix(.Rows - 1, 1, Format(rs1!mrp, "#0.00"))
						' TotQty and FreeQty are plain sums and are shown unformatted.
						.set_TextMatrix(.Rows - 1, 2, rs1!totQty)
						xTotQty = xTotQty + rs1!totqty
						xTotQty1 = xTotQty1 + rs1!totqty
						.set_TextMatrix(.Rows - 1, 3, rs1!FreeQty)
						xTotFreeQty = xTotFreeQty + rs1!freeqty
						xTotFreeQty1 = xTotFreeQty1 + rs1!freeqty
						' xsaleAmt is the formatted text from the query. Val turns it into a
						' number for display, and the additions below rely on Option Strict Off
						' converting the string.
						.set_TextMatrix(.Rows - 1, 4, Format(Val(rs1!xsaleAmt), "#0.00"))
						xTotSaleAmt = xTotSaleAmt + rs1!xsaleamt
						xTotSaleAmt1 = xTotSaleAmt1 + rs1!xsaleamt
						.set_TextMatrix(.Rows - 1, 5, Format(Val(rs1!Dis1Amt), "#0.00"))
						xTotDis1Amt = xTotDis1Amt + rs1!Dis1Amt
						xTotDis1Amt1 = xTotDis1Amt1 + rs1!Dis1Amt
						.set_TextMatrix(.Rows - 1, 6, Format(Val(rs1!Dis2Amt), "#0.00"))
						xTotDis2Amt = xTotDis2Amt + rs1!Dis2Amt
						xTotDis2Amt1 = xTotDis2Amt1 + rs1!Dis2Amt
						.set_TextMatrix(.Rows - 1, 7, Format(Val(rs1!odis), "#0.00"))
						xTotODis = xTotODis + rs1!odis
						xTotODis1 = xTotODis1 + rs1!odis

						xTotODis2 = 0
						' Net amount is worked out here instead of using the query's NetAmt: sale
						' amount minus both discounts and the other discount. For 1000 - (100 + 45
						' + 5) that is 850.
						xTotODis2 = rs1!xsaleamt - (Val(rs1!dis1amt) + Val(rs1!dis2amt) + Val(rs1!odis))
						.set_TextMatrix(.Rows - 1, 8, Format(xTotODis2, "#0.00"))
						xTotNetAmt = xTotNetAmt + xTotODis2
						xTotNetAmt1 = xTotNetAmt1 + xTotODis2
						.set_TextMatrix(.Rows - 1, 9, Format(Val(rs1!TotCase), "#0.00"))
						xTotCases = xTotCases + rs1!TotCase
						xTotCases1 = xTotCases1 + rs1!TotCase
						.set_TextMatrix(.Rows - 1, 10, Format(Val(rs1!totWt), "#0.00"))
						xTotWt = xTotWt + rs1!TotWt
						xTotWt1 = xTotWt1 + rs1!TotWt
						xPname = rs1!pname

						' xGrandTots counts rows in the current group and is never reset in
						' non-group mode, so there it counts all rows. xTotODis4 always counts all
						' rows.
						xGrandTots = xGrandTots + 1
						xTotODis4 = xTotODis4 + 1
						rs1.MoveNext()
					Loop

					' The final group has no following header to trigger its subtotal, so it is
					' closed here with the same more-than-one-row rule, followed by a blank row.
					If isGroup Then
						If xGrandTots > 1 Then
							'Add Two Lines (Total on Page)
							.Rows = .Rows + 2
							.set_TextMatrix(.Rows - 1, 0, "TOTAL : " & CStr(xGrandTots))
							.set_TextMatrix(.Rows - 1, 2, CStr(xTotQty))
							.set_TextMatrix(.Rows - 1, 3, CStr(xTotFreeQty))
							.set_TextMatrix(.Rows - 1, 4, Format(xTotSaleAmt, "#0.00"))
							.set_TextMatrix(.Rows - 1, 5, Format(xTotDis1Amt, "#0.00"))
							.set_TextMatrix(.Rows - 1, 6, Format(xTotDis2Amt, "#0.00"))
							.set_TextMatrix(.Rows - 1, 7, Format(xTotODis, "#0.00"))
							.set_TextMatrix(.Rows - 1, 8, Format(xTotNetAmt, "#0.00"))
							.set_TextMatrix(.Rows - 1, 9, Format(xTotCases, "#0.00"))
							.set_TextMatrix(.Rows - 1, 10, Format(xTotWt, "#0.00"))
							.Row = .Rows - 1
							isize = 0
							For isize = 0 To (.get_Cols() - 1)
								.Col = isize
								.CellFontBold = True
							Next
							.Rows = .Rows + 1
						End If

						' A grand total is written only when there was more than one group, since
						' with a single group it would equal that group's subtotal. It goes on the
						' first of the two new rows and is highlighted yellow.
						If xPage > 1 Then
							'Add Two Lines for Grand Total
							.Rows = .Rows + 2
							.set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : ")
							.set_TextMatrix(.Rows - 2, 2, CStr(xTotQty1))
							.set_TextMatrix(.Rows - 2, 3, CStr(xTotFreeQty1))
							.set_TextMatrix(.Rows - 2, 4, Format(xTotSaleAmt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 5, Format(xTotDis1Amt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 6, Format(xTotDis2Amt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 7, Format(xTotODis1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 8, Format(xTotNetAmt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 9, Format(xTotCases1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 10, Format(xTotWt1, "#0.00"))

							.Row = .Rows - 2
							isize = 0
							For isize = 0 To (.get_Cols() - 1)
								.Col = isize
								.CellFontBold = True
								.CellBackColor = System.Drawing.Color.Yellow
							Next
						End If
					Else
						' Without grouping, the grand total needs more than one row. Three rows
						' are added and the total goes on the middle one, leaving a blank row
						' after it.
						If xGrandTots > 1 Then
							'Add Lines for Grand Total
							.Rows = .Rows + 3
							.set_TextMatrix(.Rows - 2, 0, "GRNAD TOTAL : " & CStr(xGrandTots))
							.set_TextMatrix(.Rows - 2, 2, CStr(xTotQty1))
							.set_TextMatrix(.Rows - 2, 3, CStr(xTotFreeQty1))
							.set_TextMatrix(.Rows - 2, 4, Format(xTotSaleAmt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 5, Format(xTotDis1Amt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 6, Format(xTotDis2Amt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 7, Format(xTotODis1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 8, Format(xTotNetAmt1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 9, Format(xTotCases1, "#0.00"))
							.set_TextMatrix(.Rows - 2, 10, Format(xTotWt1, "#0.00"))

							.Row = .Rows - 2
							isize = 0
							For isize = 0 To (.get_Cols() - 1)
								.Col = isize
								.CellFontBold = True
								.CellBackColor = System.Drawing.Color.Yellow
							Next
						End If
						'-------------------------------------------------------------
					End If

				End If
				'-------------------------------------------------------------------------------------
				On Error Resume Next
				' Fixes the header row and puts the current cell on the first row after it: row 2
				' in group mode because of the blank row 1, otherwise row 1.
				.FixedRows = 1
				.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
				.Col = 1
				If isGroup = True Then
					.Row = 2
				Else
					.Row = 1
				End If
			End With
			' Logs the form caption and at most the first 200 characters of the label text.
			WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, loginoperator)
			' ProcessID is set only when at least one record was read. Otherwise it is still 0
			' when passed here.
			pmsCloseProcess(ProcessID)
			If IsNothing(rs1) = False Then
				If rs1.State = 1 Then
					rs1.Close()
				End If
				rs1 = Nothing
			End If
		End With

		cn1.Close()
		rs1 = Nothing
		' Forces a garbage collection after the recordset and connection references have been
		' dropped.
		GC.Collect()
	End Sub

	''' <summary>
	''' Parses a comma-separated list of numbers and quoted strings into a SQL value list. Null or
	''' blank input gives "", and any malformed input gives "NULL". For 5, "O'Neil", 'A''B' it
	''' returns 5,'O''Neil','A''B'.
	''' </summary>
	Private Function ToSqlValueList(ByVal codes As String) As String
		If codes Is Nothing OrElse codes.Trim() = "" Then Return ""
		Dim items As New System.Collections.Generic.List(Of String)
		Dim i As Integer = 0
		Dim n As Integer = codes.Length
		Do
			' Skips leading whitespace. Reaching the end here can only follow a comma, so a
			' trailing comma as in "5," returns "NULL".
			While i < n AndAlso Char.IsWhiteSpace(codes(i))
				i += 1
			End While
			If i >= n Then Return "NULL"
			Dim c As Char = codes(i)
			' A string item may be delimited by ' or ". Its text is collected without the
			' delimiters.
			If c = "'"c OrElse c = """"c Then
				Dim sb As New System.Text.StringBuilder
				Dim closed As Boolean = False
				i += 1
				While i < n
					If codes(i) = c Then
						' A doubled delimiter stands for one literal delimiter character, so
						' 'A''B' yields A'B.
						If i + 1 < n AndAlso codes(i + 1) = c Then
							sb.Append(c)
							i += 2
						Else
							i += 1
							closed = True
							Exit While
						End If
					Else
						sb.Append(codes(i))
						i += 1
					End If
				End While
				' An unclosed quote rejects the whole list.
				If Not closed Then Return "NULL"
				' Output always uses single quotes, with embedded single quotes doubled, whichever
				' delimiter the input used.
				items.Add("'" & sb.ToString().Replace("'", "''") & "'")
			Else
				Dim start As Integer = i
				' A bare item ends at a comma or whitespace. An empty item, as in "5,,6", gives an
				' empty token and is rejected below.
				While i < n AndAlso codes(i) <> ","c AndAlso Not Char.IsWhiteSpace(codes(i))
					i += 1
				End While
				Dim token As String = codes.Substring(start, i - start)
				Dim num As Double
				' Bare items must parse as invariant-culture numbers, so "." is the decimal point
				' and exponents are accepted. Valid tokens are kept exactly as typed, so "1e3"
				' stays "1e3".
				If token = "" OrElse Not Double.TryParse(token, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, num) Then Return "NULL"
				items.Add(token)
			End If
			While i < n AndAlso Char.IsWhiteSpace(codes(i))
				i += 1
			End While
			If i >= n Then Exit Do
			' After an item only a comma or the end of input may follow, so "5 6" returns "NULL".
			If codes(i) <> ","c Then Return "NULL"
			i += 1
		Loop
		' Items are joined with bare commas, ready to go inside "in ( )".
		Return String.Join(",", items.ToArray())
	End Function
End Class
