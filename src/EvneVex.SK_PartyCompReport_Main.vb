' Collects a date range and filter choices for a party and company product sale report, runs
' SK_PartyCompReport with them, and returns the updated display stack. It opens its own ADODB
' connection from constring. The period comes from the passed dates, the company table's financial
' year or the date dialog. A first SK_LoadCusparty call asks for invoice type, grouping direction
' and amount options, which are read back from SK_FrmCusparty's grids. A second call lists the
' parties and companies active in the period so codes can be picked, and the picks become
' comma-separated lists recorded in DispRecord.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	''' <summary>
	''' Every cancel or empty-selection path closes the connection and leaves without a value
	''' (Nothing). A finished run returns retval11 holding the incremented DispStack under key "1"
	''' and DispRecord under key "2".
	''' </summary>
	Function SK_PartyCompReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' A failing statement is skipped and execution continues, so a failed query or grid read
		' leaves the affected variables at their defaults instead of raising.
		On Error Resume Next
		Dim i As Object
		Dim lsterr As New clsPmsErrorLog
		Dim _Cn As New ADODB.Connection
		_Cn.Open(constring)
		' Clears the caller's grid, label and caption before the report fills them.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		' cdt1 and cdt2 are not locals, so the period they hold stays on the instance after this
		' call.
		cdt1 = cddt1
		cdt2 = cddt2
		Dim dt1 As String
		Dim dt2 As String
		Dim sSelectClause As String
		Dim pname2 As String
		Dim vtitle As String
		Dim sOptionTitle1 As String
		Dim sInitial1 As String
		Dim x1 As String
		Dim y1 As String
		Dim vchklesscrnote As Double
		Dim vtitle5 As String
		Dim vtitle3 As String
		Dim vchkcrsaleprofomat As Integer
		Dim vchkcresaleprofomat As Integer
		Dim ldate As Date
		Dim vtitle4 As String
		Dim vchkcompany As Integer
		Dim vptcodelist1 As String
		Dim vtitle1 As String
		Dim vcustitle As String
		Dim sql2 As String
		Dim sql1 As String
		Dim Counter As Integer
		Dim Counter1 As Integer
		If UseReportDateUniv = False Then

			Dim rscomp As New ADODB.Recordset
			Dim SqlStr As String
			SqlStr = "SELECT yearfrom, yearto,prefix From company"
			rscomp.Open(SqlStr, _Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' A Date compared with "12:00:00 AM" matches only the default midnight date, so unset
			' dates fall back to the company's financial year.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				cdt1 = rscomp.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rscomp.Fields("yearto").Value
				cdt1.AddDays(1)
				' ldate gets the financial-year start only on this path; otherwise it keeps its
				' default and is still passed to the report and stored in column 12.
				ldate = rscomp.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rscomp.Close()
			' A dialog result of 5 stops the report before any option dialog is shown.
			If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then _Cn.Close() : Exit Function
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then _Cn.Close() : Exit Function
			End If
		End If
		' Month-first text is needed because these strings go between # delimiters in the SQL
		' below, which reads dates in that order.
		dt1 = Format(cdt1, "MM/dd/yyyy")
		dt2 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		vchklesscrnote = 0
		vcustitle = ""
		' These three title, width and option groups set up the three grids of the first dialog;
		' their ticks are read back below from column 1 of rows 1 and 2 of each grid.
		vcustitle = "|SL|PARTY / COMPANY, COMPANY / PARTY"
		sSelectClause = "Select type"
		sInitial1 = "2000"
		sOptionTitle1 = "1"

		vtitle1 = "|SL|SALE, TRANSFEROUT"
		sSelectClause = "Select type"
		vtitle3 = "2000"
		sOptionTitle1 = "1"

		pname2 = "SHOW NET AMT,LESS CREDIT NOTE"
		vtitle = "Select:"
		vtitle4 = "2100"
		sOptionTitle1 = "1"

		vtitle5 = "Select Invoice Type / Company Or Party Wise / Show Amt"
		SK_LoadCusparty((vcustitle), 1, (sSelectClause), (sInitial1), (sOptionTitle1), 2, _Cn, (0), "", "", (vtitle1), 1, (sSelectClause), (vtitle3), (sOptionTitle1), 1, _Cn, (pname2), 1, (vtitle), (vtitle4), (sOptionTitle1), 1, _Cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (vtitle5), "", "", False)
		' A ticked reject box means the dialog was dismissed, so nothing is queried.
		If SK_FrmCusparty.cbCheckReject.Checked Then
			_Cn.Close()
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
			vchkcompany = 1
		Else
			vchkcompany = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
			vchkcrsaleprofomat = 1
		Else
			vchkcrsaleprofomat = 0
		End If
		' Ticking both source rows or neither gives "Both"; for example row 1 ticked and row 2
		' clear gives "Distribution".
		If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 0) Then
			vptcodelist1 = "Both"
		ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
			vptcodelist1 = "Distribution"
		ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
			vptcodelist1 = "TransferOut"
		End If
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			vchklesscrnote = 1
		Else
			vchklesscrnote = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
			vchkcresaleprofomat = 1
		Else
			vchkcresaleprofomat = 0
		End If
		' The option ticks are cleared so they are not left in the grids that the picker dialogs
		' fill next.
		SK_FrmCusparty.MSHFlexGrid1.Clear()
		SK_FrmCusparty.MSHFlexGrid2.Clear()
		SK_FrmCusparty.MSHFlexGrid3.Clear()
		SK_FrmCusparty.MSHFlexGrid4.Clear()
		' sql1 lists parties with invoices in the range; sql2 lists companies whose products
		' appear on those invoices' detail lines. The "Both" case joins sale and transfer-out
		' results with Union, which also removes duplicates.
		If vptcodelist1 = "Distribution" Then
			sql1 = "Select Distinct Party.Pname As Party, party.pcode From Party INNER Join sale On sale.pcode = Party.Pcode Where sale.invdate between #" & dt1 & "# And #" & dt2 & "# Order By Party.Pname "
			sql2 = "Select Distinct Party.pname As Company, party.pcode From Party ,Product ,saledetail,Sale Where Sale.invno = Saledetail.invno And saledetail.Pno1 = Product.pno1 And Product.Company = Party.Pcode And sale.invdate between #" & dt1 & "# And #" & dt2 & "#  order by Party.Pname"
		ElseIf vptcodelist1 = "TransferOut" Then
			sql1 = "Select Distinct Party.Pname As Party, party.pcode From Party INNER Join transferout On transferout.pcode = Party.Pcode Where transferout.invdate between #" & dt1 & "# And #" & dt2 & "# Order By Party.Pname "
			sql2 = "Select Distinct Party.pname As Company, party.pcode From Party ,Product ,transferoutdetail,transferout Where transferout.invno = transferoutdetail.invno And transferoutdetail.Pno1 = Product.pno1 And Product.Company = Party.Pcode And transferout.invdate between #" & dt1 & "# And #" & dt2 & "#  order by Party.Pname"
		ElseIf vptcodelist1 = "Both" Then
			sql1 = "Select Distinct Party.Pname As Party, party.pcode From Party INNER Join sale On sale.pcode = Party.Pcode Where sale.invdate between #" & dt1 & "# And #" & dt2 & "# Union Select Distinct Party.Pname As Party, party.pcode From Party INNER Join transferout On transferout.pcode = Party.Pcode Where transferout.invdate between #" & dt1 & "# And #" & dt2 & "# "
			sql2 = "Select Distinct Party.pname As Company, party.pcode From Party ,Product ,saledetail,Sale Where Sale.invno = Saledetail.invno And saledetail.Pno1 = Product.pno1 And Product.Company = Party.Pcode And sale.invdate between #" & dt1 & "# And #" & dt2 & "#  Union Select Distinct Party.pname As Company, party.pcode From Party ,Product ,transferoutdetail,transferout Where transferout.invno = transferoutdetail.invno And transferoutdetail.Pno1 = Product.pno1 And Product.Company = Party.Pcode And transferout.invdate between #" & dt1 & "# And #" & dt2 & "#"
		End If
		' Both pickers can run when both direction flags are set; the second passes the company
		' list before the party list.
		If vchkcompany = 1 Then
			vtitle5 = "Select Party Company Wise Report"
			SK_LoadCusparty((sql1), 0, "SELECT PARTY,PCODE", "5000,1500", "1,1", 1, _Cn, (0), "", "", (sql2), 0, "SELECT COMPANY,PCODE", "5000,1500", "1,1", 1, _Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (vtitle5), "", "", False)
		End If
		If vchkcrsaleprofomat = 1 Then
			vtitle5 = "Select Company Party Wise"
			SK_LoadCusparty((sql2), 0, "SELECT COMPANY,PCODE", "5000,1500", "1,1", 1, _Cn, (0), "", "", (sql1), 0, "SELECT PARTY,PCODE", "5000,1500", "1,1", 1, _Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (vtitle5), "", "", False)
		End If

		If SK_FrmCusparty.cbCheckReject.Checked Then
			_Cn.Close()
			Exit Function
		End If
		Counter = 0
		' A grid with only its header row has nothing to choose from, so the report is abandoned.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then _Cn.Close() : Exit Function
		' Each ticked row adds its column-3 code to x1, e.g. ticked codes P1 and P7 give "P1,P7".
		For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
				If x1 = "" Then
					x1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					x1 = x1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				Counter1 = Counter1 + 1
				Counter = Counter + 1
			End If
		Next
		' When no row is ticked, every listed code is used, so selecting none means selecting all.
		If Counter = 0 Then
			For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If x1 = "" Then
					x1 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				Else
					x1 = x1 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
				End If
				Counter1 = Counter1 + 1
			Next
		End If
		' Counter restarts for the second grid while Counter1 keeps counting across both grids.
		Counter = 0
		If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then _Cn.Close() : Exit Function
		For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
				If y1 = "" Then
					y1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					y1 = y1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				Counter1 = Counter1 + 1
				Counter = Counter + 1
			End If
		Next
		If Counter = 0 Then
			For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If y1 = "" Then
					y1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				Else
					y1 = y1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
				End If
				Counter1 = Counter1 + 1
			Next
		End If
		' Both code lists must be non-empty before the report runs.
		If y1 = "" Then _Cn.Close() : Exit Function
		If x1 = "" Then _Cn.Close() : Exit Function
		' The new stack entry stores the report title and the dates, code lists and flags passed
		' to SK_PartyCompReport in columns 0 to 13.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Party Wise/Company Wise Product Sale Report|PMS|" & 5
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = dt1
		DispRecord(DispStack, 4) = dt2
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = x1
		DispRecord(DispStack, 8) = y1
		DispRecord(DispStack, 9) = vptcodelist1
		DispRecord(DispStack, 10) = CStr(vchkcompany)
		DispRecord(DispStack, 11) = CStr(vchkcrsaleprofomat)
		DispRecord(DispStack, 12) = CStr(ldate)
		DispRecord(DispStack, 13) = CStr(vchklesscrnote)
		SK_PartyCompReport(myform, constring, dt1, dt2, cdt1, cdt2, x1, y1, vptcodelist1, vchkcompany, vchkcrsaleprofomat, ldate, vchklesscrnote, vchkcresaleprofomat, LoginOperator, RptMenuPath, RptLegend, letterformat)
		' retval11 is cleared and refilled so the caller receives the current stack depth and
		' records together.
		Me.retval11.Clear()
		Me.retval11.Add("1", DispStack)
		Me.retval11.Add("2", DispRecord)
		_Cn.Close()
		Return Me.retval11
	End Function
End Class
