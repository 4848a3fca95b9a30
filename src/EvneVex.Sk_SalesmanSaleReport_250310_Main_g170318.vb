' Prepares and launches a salesman-wise sale report. It settles the report date range and reads
' two report-word prefixes from the Parameter table. It then opens one or two selection dialogs
' through Sk_LoadCusparty and reads the user's ticks back from the SK_FrmCusparty grids. From
' those ticks it builds quoted name lists, a bill-type choice and a list of order numbers, and
' passes them with the dates to Sk_SalesmanSaleReport_250310_g170318. One ADODB connection is
' opened at the start and closed before each exit and before the report call.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	Public Sub Sk_SalesmanSaleReport_250310_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Under Resume Next, a failing step such as a missing field or a non-numeric grid cell
		' falls through to the next line, so later values can stay empty instead of raising an
		' error.
		On Error Resume Next
		Dim VarStr1 As String
		Dim VarStr2 As String
		Dim VarStr2a As String
		Dim VarStr3 As String
		Dim VarStr5 As String
		Dim VarStr6 As String
		Dim VarStr7 As String
		Dim VarStr8 As String
		Dim VarStr9 As String
		Dim VarStr10 As String
		Dim VarStr11 As String
		Dim VarStr12 As String
		Dim VarStr13 As String
		Dim VarStr4 As String
		Dim VarStr4a As String
		Dim VarConnectionObj As New ADODB.Connection
		Dim VarRecordsetObj As New ADODB.Recordset
		Dim Counter1 As Integer
		Dim VarNoPar3att As Integer
		Dim varSTOCK As Integer
		Dim varInteger As Integer
		Dim VDimension1 As Object
		Dim VDimension2 As String
		Dim VDimension3 As String
		Dim VDimension4 As String
		Dim VDimension5 As Object
		Dim VDimension6 As String
		Dim VDimension7 As String
		' This single connection serves every query here and is also handed to Sk_LoadCusparty for
		' its list queries.
		VarConnectionObj.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.cols = 0
		' cdt1, cdt2 and h_cdt1 are not declared in this method, so they are class-level state
		' that Sk_CallDateDialog and this code both use.
		cdt1 = cddt1
		cdt2 = cddt2
		' When UseReportDateUniv is False, a missing range defaults to the company's
		' yearfrom/yearto, and the date dialog is then shown. When it is True, the dialog appears
		' only if a date is missing.
		If UseReportDateUniv = False Then
			Dim RSTCHK As New ADODB.Recordset
			VarStr2 = "SELECT yearfrom, yearto,prefix From company"
			RSTCHK.Open(VarStr2, VarConnectionObj, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			' A date counts as missing when it is not a date or equals the bare time 12:00:00 AM.
			If (Not IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM") Then
				cdt1 = RSTCHK.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = RSTCHK.Fields("yearto").Value
				cdt1.AddDays(1)
				' h_cdt1 keeps the start of the company year alongside the working range.
				h_cdt1 = RSTCHK.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			RSTCHK.Close()
			RSTCHK = Nothing
			' A return value of 5 from the date dialog ends the routine, after the connection is
			' closed.
			If Sk_CallDateDialog(constring, 0) = 5 Then VarConnectionObj.Close() : Exit Sub
		Else
			If (Not IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or ((Not IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then VarConnectionObj.Close() : Exit Sub
			End If
		End If
		' The MM/dd/yyyy strings go inside #...# date literals in the SQL below. For example, 10
		' March 2025 becomes #03/10/2025#.
		VarStr6 = Format(cdt1, "MM/dd/yyyy")
		VarStr7 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		VarRecordsetObj.Open("Select * From Parameter", VarConnectionObj, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' Each prefix is stored already quoted as a SQL string literal. For example,
		' SaleReportWord INV gives 'INV-', and a null field gives ''.
		If Not IsDBNull(VarRecordsetObj.Fields("SaleReportWord").Value) Then
			VarStr4 = "'" & VarRecordsetObj.Fields("SaleReportWord").Value & "-'"
		Else
			VarStr4 = "''"
		End If
		If Not IsDBNull(VarRecordsetObj.Fields("ToutReportWord").Value) Then
			VarStr4a = "'" & VarRecordsetObj.Fields("ToutReportWord").Value & "-'"
		Else
			VarStr4a = "''"
		End If
		VarRecordsetObj.Close()
		' These settings set up the first dialog: the option list in VarStr1, a salesman list from
		' Party rows with accounttype 30, and a head-quarter list.
		VarStr1 = "|SL|DISTRIBUTION,TRANSFEROUT"
		VarStr3 = "SELECT"
		VarStr5 = "3000"
		VarStr2a = "1"
		VarStr8 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
		VarStr9 = "SALESMAN"
		VarStr11 = "3500"
		VarStr13 = "1"
		VarStr2 = "LOAD WISE SELECTION"
		VarStr10 = "HEAD QTR"
		VarStr12 = "3500"
		Dim varstr41 As String
		varstr41 = "1"
		Call Sk_LoadCusparty(VarStr1, 1, VarStr3, VarStr5, VarStr2a, 1, VarConnectionObj, 0, "", "INCLUDE PRODUCT WISE SALE DETAIL", VarStr8, 0, VarStr9, VarStr11, VarStr13, 1, VarConnectionObj, VarStr2, 1, VarStr10, VarStr12, varstr41, 1, VarConnectionObj, "", 0, "", "", "", 0, Nothing, "Saleman Wise Analysis", 1, 1, 0, 1, 0, 0, 1, False, "Select The Range", "", "", False)
		' The dialog's results are read from SK_FrmCusparty after it returns. A ticked reject box,
		' or a grid holding only its header row, ends the routine.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
			Exit Sub
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
			Exit Sub
		End If
		' Rows 1 and 2 of the first grid choose the bill types. Only row 1 gives 1 ('SALE'), only
		' row 2 gives 2 ('TOUT'), and both or neither give 3 (both types).
		If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				VDimension5 = 3
			Else
				VDimension5 = 1
			End If
		Else
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				VDimension5 = 2
			Else
				VDimension5 = 3
			End If
		End If
		' If any salesman row is ticked, Counter1 becomes 5 and VDimension1 becomes "YES", and
		' only ticked rows are collected. If none is ticked, every listed salesman is collected.
		Counter1 = 0
		For VarNoPar3att = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 1) = 1 Then
				Counter1 = 5
				VDimension1 = "YES"
				Exit For
			End If
		Next
		For VarNoPar3att = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If Counter1 = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 1) = 1 Then
				If VDimension3 = "" Then
					' For SQL, quotes inside names are doubled: O'Neil and Ray give
					' 'O''Neil','Ray'. VDimension2 keeps the raw names joined by ":$:", giving
					' O'Neil:$:Ray.
					VDimension3 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2), "'", "''") & "'"
				Else
					VDimension3 = VDimension3 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2), "'", "''") & "'"
				End If
				If VDimension2 = "" Then
					VDimension2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2)
				Else
					VDimension2 = VDimension2 & ":$:" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2)
				End If
			End If
		Next
		If SK_FrmCusparty.Check1.Checked = True Then
			varSTOCK = 1
		Else
			varSTOCK = 0
		End If
		' The report runs only when this tick is set. Otherwise the connection is closed and
		' nothing more happens.
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			varInteger = 1
		Else
			varInteger = 0
		End If
		' The form is closed only after every grid value needed from it has been read.
		SK_FrmCusparty.Close()
		If Val(varInteger) > 0 Then
			If VDimension5 = 1 Then
				VDimension7 = "'SALE'"
			End If
			If VDimension5 = 2 Then
				VDimension7 = "'TOUT'"
			End If
			If VDimension5 = 3 Then
				VDimension7 = "'SALE','TOUT'"
			End If
			' With salesmen chosen, an inner join limits orders to those names. Without a choice,
			' a left join keeps orders even when no Party row matches the salesperson.
			If LTrim(RTrim(VDimension1)) <> "" Then
				VarRecordsetObj.Open("SELECT Distinct companyorder.sno As Sno " & "FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode " & "Where Party.Pname In (" & VDimension3 & ") And companyorder.date Between #" & VarStr6 & "# And #" & VarStr7 & "# And CompanyOrderbilldetails.Type In (" & VDimension7 & ") " & "Order BY companyorder.sno" _
			 , VarConnectionObj, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			Else
				VarRecordsetObj.Open("SELECT Distinct companyorder.sno As Sno " & "FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode " & "Where companyorder.date Between #" & VarStr6 & "# And #" & VarStr7 & "# And CompanyOrderbilldetails.Type In (" & VDimension7 & ") " & "Order BY companyorder.sno" _
			 , VarConnectionObj, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			End If
			Dim varTotRecord As Object
			varTotRecord = 0
			' The static cursor makes RecordCount an actual count. With zero orders the second
			' dialog is skipped, and VDimension4 and VDimension6 stay empty.
			varTotRecord = VarRecordsetObj.RecordCount
			If varTotRecord > 0 Then
				If LTrim(RTrim(VDimension1)) <> "" Then
					' The same order query is passed as text so the second dialog can list the
					' matching order numbers for picking.
					VarStr1 = "SELECT Distinct companyorder.sno As Sno " & "FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode " & "Where Party.Pname In (" & VDimension3 & ") And companyorder.date Between #" & VarStr6 & "# And #" & VarStr7 & "# And CompanyOrderbilldetails.Type In (" & VDimension7 & ") " & "Order BY companyorder.sno"
				Else
					VarStr1 = "SELECT Distinct companyorder.sno As Sno " & "FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode " & "Where companyorder.date Between #" & VarStr6 & "# And #" & VarStr7 & "# And CompanyOrderbilldetails.Type In (" & VDimension7 & ") " & "Order BY companyorder.sno"
				End If
				VarStr3 = "LOAD-BILL NO"
				VarStr5 = "3000"
				VarStr2a = "1"
				VarStr8 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
				VarStr9 = "SALESMAN"
				VarStr11 = "3500"
				VarStr13 = "1"
				Call Sk_LoadCusparty(VarStr1, 0, VarStr3, VarStr5, VarStr2a, 1, VarConnectionObj, 0, "", "", VarStr8, 0, VarStr9, VarStr11, VarStr13, 1, VarConnectionObj, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
				If SK_FrmCusparty.cbCheckReject.Checked = True Then
					If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
					Exit Sub
				End If
				If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
					If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
					Exit Sub
				End If
				' The all-if-none-ticked rule is applied again. Order numbers are joined without
				' quotes, for example 12,15.
				Counter1 = 0
				For VarNoPar3att = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(VarNoPar3att, 1) = 1 Then
						Counter1 = 5
						Exit For
					End If
				Next
				For VarNoPar3att = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If Counter1 = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(VarNoPar3att, 1) = 1 Then
						If VDimension4 = "" Then
							VDimension4 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(VarNoPar3att, 2)
						Else
							VDimension4 = VDimension4 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(VarNoPar3att, 2)
						End If
					End If
				Next
				' VDimension6 takes only ticked salesman rows from the second dialog and has no
				' all-if-none fallback, so it is empty when nothing is ticked.
				For VarNoPar3att = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 1) = 1 Then
						If VDimension6 = "" Then
							VDimension6 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2), "'", "''") & "'"
						Else
							VDimension6 = VDimension6 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(VarNoPar3att, 2), "'", "''") & "'"
						End If
					End If
				Next
				SK_FrmCusparty.Close()
			End If
			VarRecordsetObj.Close()
			If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
			' The report routine receives the connection string rather than this connection, which
			' is already closed, together with every list and flag built above.
			Call Sk_SalesmanSaleReport_250310_g170318(myform, constring, cdt1, cdt2, VarStr6, VarStr7, VDimension6, VDimension4, VDimension5, VDimension2, VDimension3, VDimension1, varInteger, VarStr4, VarStr4a, LoginOperator, varSTOCK)
		Else
			If VarConnectionObj.State = 1 Then VarConnectionObj.Close()
		End If
	End Sub
End Class
